/*
 * A modal dialog that maps each personalised-message variable, plus a leading phone number row, to
 * a spreadsheet column picked from a combo box, with a tick box for using a cell's displayed text.
 * Callers pass in the variables and sheet columns before showing it, because Load throws when
 * either is empty and then builds one grid row per entry. OK closes the dialog only when every row
 * has a column, after which getVariablesColumns reads the grid. The Options button opens a second
 * dialog, and its accepted results are kept in fields that the three other getters return.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Global = Fenvirel.xlMessenger.UI.Global;

namespace Fenvirel.xlMessenger.UI.Messaging.SMS
{
    public class PersonalisedValuesColumnsDlg : Form
    {
        /// <summary>
        /// Column names offered in every combo box. The constructor starts it as an empty list, and
        /// setSheetColumns replaces it with the caller's list reference.
        /// </summary>
        List<string> _sheetColumns;
        string[] _variables;
        List<string[]> _exlusionRows;
        /// <summary>
        /// Set only from an accepted options dialog, so getMissingReplacements returns null until
        /// then.
        /// </summary>
        Dictionary<string, string> _missingReplacements;
        /// <summary>
        /// Defaults to true when the options dialog is never accepted.
        /// </summary>
        bool _ignoreMissing = true;
        /// <summary>
        /// Built once from Global.AppName, and also used as the caption of the OK check's message
        /// box.
        /// </summary>
        private static string _dlgTitle = "Personalised Values - " + Global.AppName;

        private System.ComponentModel.IContainer components = null;
        private DataGridView dataGridView1;
        private Label lblInfo;
        private Button btnOptions;
        private Button btnOK;
        private Button btnCancel;
        private DataGridViewTextBoxColumn colVariable;
        private DataGridViewComboBoxColumn colExcelColumn;
        private DataGridViewCheckBoxColumn colDisplayedText;

        public PersonalisedValuesColumnsDlg()
        {
            InitializeComponent();
            this.Text = _dlgTitle;
            _sheetColumns = new List<string>();
            this.dataGridView1.DataError += new DataGridViewDataErrorEventHandler(DataGridError);
        }

        /// <summary>
        /// Matches the exception message text exactly. When a combo cell holds a value that is not
        /// in its column's item list, the value is added to that list and the error is suppressed.
        /// Any other data error keeps the grid's default handling.
        /// </summary>
        private void DataGridError(object sender, DataGridViewDataErrorEventArgs e)
        {
            // http://stackoverflow.com/questions/2494305/applying-tablestyles-datagridviewcomboboxcolumn-gallery-to-datagridview-not-work

            if (e.Exception.Message == "DataGridViewComboBoxCell value is not valid.")
            {
                object value = this.dataGridView1.Rows[e.RowIndex].Cells[e.ColumnIndex].Value;
                
                if (!((DataGridViewComboBoxColumn)this.dataGridView1.Columns[e.ColumnIndex]).Items.Contains(value))
                {
                    ((DataGridViewComboBoxColumn)this.dataGridView1.Columns[e.ColumnIndex]).Items.Add(value);
                    // Suppressed only after the value was added; if the column already contains
                    // the value, the error is raised as usual.
                    e.ThrowException = false;
                }
            }
        }

        /// <summary>
        /// Rows are checked top to bottom, and the first row with no column shows a message and
        /// stops the close.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            for (int i = 0; i < dataGridView1.Rows.Count; i++)
            {
                DataGridViewRow row = dataGridView1.Rows[i];

                DataGridViewComboBoxCell cellComboBox = row.Cells[1] as DataGridViewComboBoxCell;
                if ((cellComboBox.Value == null) ||
                    ((string.IsNullOrEmpty(cellComboBox.Value.ToString()))))
                {
                    string variable = row.Cells[0].Value.ToString();
                    // The word "variable" is left out for the phone number row.
                    MessageBox.Show("You must specify a column for " + (variable == "Phone Number" ? "" : "variable")  + " '" + variable + "'.", _dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                    // Returning here leaves DialogResult unset, so the form stays open for the
                    // user to fix the row.
                    return;
                }
            }

            // Setting DialogResult on a modal form already ends ShowDialog; Close follows it.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        public void setSheetColumns(List<string> columns)
        {
            // A null list is ignored, and the current list is kept.
            if (columns == null)
                return;

            _sheetColumns = columns;
        }

        /// <summary>
        /// Appends the names in list order, one call per combo cell.
        /// </summary>
        private void addColumns(DataGridViewComboBoxCell ccell)
        {
            for (int i = 0; i < _sheetColumns.Count; i++)
            {
                ccell.Items.Add(_sheetColumns[i]);
            }
        }

        public void setVariables(string[] vars)
        {
            // A null or empty array is ignored, and Load then throws if no variables were ever
            // set.
            if ((vars == null) || (vars.Length == 0))
                return;

            _variables = vars;
        }

        private void populateVariables()
        {
            DataGridViewRow row = new DataGridViewRow();

            DataGridViewTextBoxCell cellTextBox = new DataGridViewTextBoxCell();
            // Row 0 is always the phone number row, and the variables follow in their given order.
            cellTextBox.Value = "Phone Number";
            DataGridViewComboBoxCell cellComboBox = new DataGridViewComboBoxCell();
            // Each combo box gets its own copy of the sheet column list, so setSheetColumns has no
            // effect once the form has loaded.
            addColumns(cellComboBox);
            DataGridViewCheckBoxCell cellCheckbox = new DataGridViewCheckBoxCell();
            // Fixed bool true/false values keep the (bool) cast in getVariablesColumns valid.
            cellCheckbox.TrueValue = true;
            cellCheckbox.FalseValue = false;
            cellCheckbox.Value = true;
            // Cells go in a fixed order (name, column, displayed text); the other methods read
            // them by index 0, 1 and 2.
            row.Cells.AddRange(cellTextBox, cellComboBox, cellCheckbox);
            this.dataGridView1.Rows.Add(row);

            // One row per variable after the phone number row, so three variables give a grid of
            // four rows.
            for (int i = 0; i < _variables.Length; i++)
            {
                row = new DataGridViewRow();

                cellTextBox = new DataGridViewTextBoxCell();
                cellTextBox.Value = _variables[i];

                cellComboBox = new DataGridViewComboBoxCell();
                addColumns(cellComboBox);

                cellCheckbox = new DataGridViewCheckBoxCell();
                cellCheckbox.TrueValue = true;
                cellCheckbox.FalseValue = false;
                cellCheckbox.Value = true;

                row.Cells.AddRange(cellTextBox, cellComboBox, cellCheckbox);
                this.dataGridView1.Rows.Add(row);
            }

            this.autoNumberRows();
        }

        /// <summary>
        /// Numbers every row header from 1. For example, four rows get "1" to "4", each padded with
        /// trailing spaces to 20 characters.
        /// </summary>
        private void autoNumberRows()
        {
            if (dataGridView1 != null)
            {
                for (int i = 1; i <= dataGridView1.Rows.Count; i++)
                {
                    // Row headers show 1-based numbers, left-aligned in a 20-character field.
                    dataGridView1.Rows[i-1].HeaderCell.Value = string.Format("{0, -20}", i.ToString());
                }
            }

            // Sets a fixed header width of 60 pixels, whatever the length of the padded text.
            dataGridView1.RowHeadersWidth = 60;
        }

        /// <summary>
        /// The designer also gives this button DialogResult.Cancel, so Esc and a click both end the
        /// dialog as cancelled.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// Meant to be read after OK. The phone number row appears under the key "Phone Number",
        /// and the entries come from the grid's current cells, not from a stored copy.
        /// </summary>
        public Dictionary<string, object[]> getVariablesColumns()
        {
            Dictionary<string, object[]> maps = new Dictionary<string, object[]>();
            for (int i = 0; i < this.dataGridView1.Rows.Count; i++)
            {
                DataGridViewRow row = this.dataGridView1.Rows[i];
                string variable = row.Cells[0].Value.ToString();
                // Assumes every row has a column chosen, which btnOK_Click checks before closing
                // with OK.
                string column = ((DataGridViewComboBoxCell)row.Cells[1]).Value.ToString();
                // Each value is { column, "1" } when the row's displayed-text box is ticked, else
                // { column, "0" }. For example, "Name" mapped to column "C" and unticked gives {
                // "C", "0" }.
                int colValue = (bool)((DataGridViewCheckBoxCell)row.Cells[2]).Value ? 1 : 0;
                // Keyed by variable name, so a repeated name, or a variable called "Phone Number",
                // makes Add throw ArgumentException.
                maps.Add(variable, new object[] { column, colValue.ToString() });
            }

            return maps;
        }

        /// <summary>
        /// The options dialog gets the same variables array. Any exception thrown while it is
        /// built, shown or read is shown in a plain message box and is not passed on.
        /// </summary>
        private void btnOptions_Click(object sender, EventArgs e)
        {
            try
            {
                using (PersonalisedValuesOptionsDlg dlgOptions = new PersonalisedValuesOptionsDlg())
                {
                    dlgOptions.setVariables(_variables);

                    // Options are taken only when that dialog returns OK, so a cancel keeps the
                    // earlier settings.
                    if (dlgOptions.ShowDialog() == DialogResult.OK)
                    {
                        this._missingReplacements = dlgOptions.getMissingValuesReplacements();
                        this._exlusionRows = dlgOptions.getExclusionRows();
                        this._ignoreMissing = dlgOptions.ignoreMissing();
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        public List<string[]> getExclusionRows()
        {
            // This stays null until the options dialog has been accepted.
            return this._exlusionRows;
        }

        public Dictionary<string,string> getMissingReplacements()
        {
            return this._missingReplacements;
        }

        /// <summary>
        /// True unless an accepted options dialog returned false.
        /// </summary>
        public bool ignoreMissing()
        {
            return this._ignoreMissing;
        }

        /// <summary>
        /// Both inputs are checked before any row is built, so the grid is never half filled.
        /// </summary>
        private void PersonalisedValuesColumnsDlg_Load(object sender, EventArgs e)
        {
            if ((this._variables == null) || (this._variables.Length == 0))
                throw new Exception("No variables have been set for showing data columns.");

            if ((this._sheetColumns == null) || (this._sheetColumns.Count == 0))
                throw new Exception("No sheet columns have been set for variables.");

            this.populateVariables();
        }

        /// <summary>
        /// Disposes the designer's component container when disposing, then the base form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds a grid of three columns in which users can neither add nor delete rows, so the
        /// row count stays as populateVariables built it. OK and Cancel are set as the accept and
        /// cancel buttons, so Enter and Esc trigger them.
        /// </summary>
        private void InitializeComponent()
        {
            DataGridViewCellStyle displayedTextStyle = new DataGridViewCellStyle();
            this.dataGridView1 = new DataGridView();
            this.colVariable = new DataGridViewTextBoxColumn();
            this.colExcelColumn = new DataGridViewComboBoxColumn();
            this.colDisplayedText = new DataGridViewCheckBoxColumn();
            this.lblInfo = new Label();
            this.btnOptions = new Button();
            this.btnOK = new Button();
            this.btnCancel = new Button();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).BeginInit();
            this.SuspendLayout();
            // 
            // dataGridView1
            // 
            this.dataGridView1.AllowUserToAddRows = false;
            this.dataGridView1.AllowUserToDeleteRows = false;
            this.dataGridView1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridView1.Columns.AddRange(new DataGridViewColumn[] {
                this.colVariable,
                this.colExcelColumn,
                this.colDisplayedText});
            this.dataGridView1.Location = new System.Drawing.Point(10, 80);
            this.dataGridView1.Name = "dataGridView1";
            this.dataGridView1.Size = new System.Drawing.Size(536, 249);
            this.dataGridView1.TabIndex = 0;
            // 
            // colVariable
            // 
            this.colVariable.HeaderText = "Variable Name";
            this.colVariable.Name = "colVariable";
            this.colVariable.ReadOnly = true;
            this.colVariable.Width = 190;
            // 
            // colExcelColumn
            // 
            this.colExcelColumn.HeaderText = "Excel Column";
            this.colExcelColumn.Name = "colExcelColumn";
            this.colExcelColumn.Width = 140;
            // 
            // colDisplayedText
            // 
            displayedTextStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.colDisplayedText.DefaultCellStyle = displayedTextStyle;
            this.colDisplayedText.HeaderText = "Use Displayed Text";
            this.colDisplayedText.Name = "colDisplayedText";
            this.colDisplayedText.Width = 160;
            // 
            // lblInfo
            // 
            this.lblInfo.Location = new System.Drawing.Point(13, 25);
            this.lblInfo.Margin = new Padding(4, 0, 4, 0);
            this.lblInfo.Name = "lblInfo";
            this.lblInfo.Size = new System.Drawing.Size(534, 45);
            this.lblInfo.TabIndex = 4;
            this.lblInfo.Text = "Select column for each variable for reading values. Displayed Text option indicates whether to use the Text as displayed in a cell or use the internal cell value.\r\n";
            // 
            // btnOptions
            // 
            this.btnOptions.Location = new System.Drawing.Point(164, 345);
            this.btnOptions.Name = "btnOptions";
            this.btnOptions.Size = new System.Drawing.Size(100, 28);
            this.btnOptions.TabIndex = 5;
            this.btnOptions.Text = "O&ptions";
            this.btnOptions.UseVisualStyleBackColor = true;
            this.btnOptions.Click += new EventHandler(this.btnOptions_Click);
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(316, 345);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(100, 28);
            this.btnOK.TabIndex = 6;
            this.btnOK.Text = "&OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(426, 345);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(100, 28);
            this.btnCancel.TabIndex = 7;
            this.btnCancel.Text = "&Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            // 
            // PersonalisedValuesColumnsDlg
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(558, 385);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnOptions);
            this.Controls.Add(this.lblInfo);
            this.Controls.Add(this.dataGridView1);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PersonalisedValuesColumnsDlg";
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "PersonalisedValuesColumnsDlg";
            this.Load += new EventHandler(this.PersonalisedValuesColumnsDlg_Load);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).EndInit();
            this.ResumeLayout(false);
        }
    }
}

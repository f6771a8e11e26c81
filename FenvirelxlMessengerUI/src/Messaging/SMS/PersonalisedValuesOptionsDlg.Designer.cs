namespace Fenvirel.xlMessenger.UI.Messaging.SMS
{
    partial class PersonalisedValuesOptionsDlg
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.chkIgnoreMissing = new System.Windows.Forms.CheckBox();
            this.lblReplacements = new System.Windows.Forms.Label();
            this.dgvReplacements = new System.Windows.Forms.DataGridView();
            this.colVariable = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colReplacement = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.lblExcludeRows = new System.Windows.Forms.Label();
            this.txtExcludeRows = new System.Windows.Forms.TextBox();
            this.lblStopRow = new System.Windows.Forms.Label();
            this.txtStopRow = new System.Windows.Forms.TextBox();
            this.btnOK = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.dgvReplacements)).BeginInit();
            this.SuspendLayout();
            // 
            // chkIgnoreMissing
            // 
            this.chkIgnoreMissing.AutoSize = true;
            this.chkIgnoreMissing.Checked = true;
            this.chkIgnoreMissing.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkIgnoreMissing.Location = new System.Drawing.Point(13, 15);
            this.chkIgnoreMissing.Name = "chkIgnoreMissing";
            this.chkIgnoreMissing.Size = new System.Drawing.Size(330, 21);
            this.chkIgnoreMissing.TabIndex = 0;
            this.chkIgnoreMissing.Text = "&Skip rows with a missing value and no replacement";
            this.chkIgnoreMissing.UseVisualStyleBackColor = true;
            // 
            // lblReplacements
            // 
            this.lblReplacements.AutoSize = true;
            this.lblReplacements.Location = new System.Drawing.Point(13, 45);
            this.lblReplacements.Name = "lblReplacements";
            this.lblReplacements.Size = new System.Drawing.Size(230, 17);
            this.lblReplacements.TabIndex = 1;
            this.lblReplacements.Text = "Replacement for a missing value:";
            // 
            // dgvReplacements
            // 
            this.dgvReplacements.AllowUserToAddRows = false;
            this.dgvReplacements.AllowUserToDeleteRows = false;
            this.dgvReplacements.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvReplacements.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
                this.colVariable,
                this.colReplacement});
            this.dgvReplacements.Location = new System.Drawing.Point(13, 68);
            this.dgvReplacements.Name = "dgvReplacements";
            this.dgvReplacements.RowHeadersVisible = false;
            this.dgvReplacements.Size = new System.Drawing.Size(420, 150);
            this.dgvReplacements.TabIndex = 2;
            // 
            // colVariable
            // 
            this.colVariable.HeaderText = "Variable Name";
            this.colVariable.Name = "colVariable";
            this.colVariable.ReadOnly = true;
            this.colVariable.Width = 200;
            // 
            // colReplacement
            // 
            this.colReplacement.HeaderText = "Replacement";
            this.colReplacement.Name = "colReplacement";
            this.colReplacement.Width = 200;
            // 
            // lblExcludeRows
            // 
            this.lblExcludeRows.AutoSize = true;
            this.lblExcludeRows.Location = new System.Drawing.Point(13, 232);
            this.lblExcludeRows.Name = "lblExcludeRows";
            this.lblExcludeRows.Size = new System.Drawing.Size(220, 17);
            this.lblExcludeRows.TabIndex = 3;
            this.lblExcludeRows.Text = "Rows to skip (for example 1, 3):";
            // 
            // txtExcludeRows
            // 
            this.txtExcludeRows.Location = new System.Drawing.Point(250, 229);
            this.txtExcludeRows.Name = "txtExcludeRows";
            this.txtExcludeRows.Size = new System.Drawing.Size(183, 22);
            this.txtExcludeRows.TabIndex = 4;
            // 
            // lblStopRow
            // 
            this.lblStopRow.AutoSize = true;
            this.lblStopRow.Location = new System.Drawing.Point(13, 262);
            this.lblStopRow.Name = "lblStopRow";
            this.lblStopRow.Size = new System.Drawing.Size(150, 17);
            this.lblStopRow.TabIndex = 5;
            this.lblStopRow.Text = "Stop reading at row:";
            // 
            // txtStopRow
            // 
            this.txtStopRow.Location = new System.Drawing.Point(250, 259);
            this.txtStopRow.Name = "txtStopRow";
            this.txtStopRow.Size = new System.Drawing.Size(80, 22);
            this.txtStopRow.TabIndex = 6;
            // 
            // btnOK
            // 
            this.btnOK.Location = new System.Drawing.Point(223, 300);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(100, 28);
            this.btnOK.TabIndex = 7;
            this.btnOK.Text = "&OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(333, 300);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(100, 28);
            this.btnCancel.TabIndex = 8;
            this.btnCancel.Text = "&Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // PersonalisedValuesOptionsDlg
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(446, 342);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.txtStopRow);
            this.Controls.Add(this.lblStopRow);
            this.Controls.Add(this.txtExcludeRows);
            this.Controls.Add(this.lblExcludeRows);
            this.Controls.Add(this.dgvReplacements);
            this.Controls.Add(this.lblReplacements);
            this.Controls.Add(this.chkIgnoreMissing);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PersonalisedValuesOptionsDlg";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "PersonalisedValuesOptionsDlg";
            ((System.ComponentModel.ISupportInitialize)(this.dgvReplacements)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private System.Windows.Forms.CheckBox chkIgnoreMissing;
        private System.Windows.Forms.Label lblReplacements;
        private System.Windows.Forms.DataGridView dgvReplacements;
        private System.Windows.Forms.DataGridViewTextBoxColumn colVariable;
        private System.Windows.Forms.DataGridViewTextBoxColumn colReplacement;
        private System.Windows.Forms.Label lblExcludeRows;
        private System.Windows.Forms.TextBox txtExcludeRows;
        private System.Windows.Forms.Label lblStopRow;
        private System.Windows.Forms.TextBox txtStopRow;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
    }
}

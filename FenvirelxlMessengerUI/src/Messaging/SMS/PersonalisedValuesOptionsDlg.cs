using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Fenvirel.xlMessenger.UI.Messaging.SMS
{
    /// <summary>
    /// Options for reading personalised values: what to do with a missing value (skip the row, or
    /// use a replacement per variable) and which sheet rows not to read.
    /// </summary>
    public partial class PersonalisedValuesOptionsDlg : Form
    {
        private static string _dlgTitle = "Personalised Values Options - " + Global.AppName;

        public PersonalisedValuesOptionsDlg()
        {
            InitializeComponent();
            this.Text = _dlgTitle;
        }

        public void setVariables(string[] vars)
        {
            if (vars == null)
                return;

            foreach (string variable in vars)
                dgvReplacements.Rows.Add(variable, "");
        }

        /// <summary>
        /// The replacement text of each variable that has one, keyed by variable name.
        /// </summary>
        public Dictionary<string, string> getMissingValuesReplacements()
        {
            Dictionary<string, string> replacements = new Dictionary<string, string>();

            foreach (DataGridViewRow row in dgvReplacements.Rows)
            {
                string value = Convert.ToString(row.Cells[1].Value);

                if (!string.IsNullOrEmpty(value))
                    replacements[row.Cells[0].Value.ToString()] = value;
            }

            return replacements;
        }

        /// <summary>
        /// Each row to skip as { row }; the row reading stops at as { row, "$" }.
        /// </summary>
        public List<string[]> getExclusionRows()
        {
            List<string[]> rows = new List<string[]>();

            foreach (string row in txtExcludeRows.Text.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (row.Trim().Length > 0)
                    rows.Add(new string[] { row.Trim() });
            }

            if (txtStopRow.Text.Trim().Length > 0)
                rows.Add(new string[] { txtStopRow.Text.Trim(), "$" });

            return rows;
        }

        public bool ignoreMissing()
        {
            return chkIgnoreMissing.Checked;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            int number;

            // The reader takes every entry as a row number.
            foreach (string[] row in getExclusionRows())
            {
                if (!int.TryParse(row[0], out number) || number < 1)
                {
                    MessageBox.Show("Invalid row number '" + row[0] + "'.", _dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }
            }

            DialogResult = DialogResult.OK;
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
        }
    }
}

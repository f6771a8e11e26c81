using System;
using System.Windows.Forms;

namespace Fenvirel.xlMessenger.UI
{
      /// <summary>
      /// Chooses whether all scheduled messages are loaded or only those scheduled within a range
      /// of days.
      /// </summary>
      public partial class ScheduledSpecifierDlg : Form
      {
            private static string dlgTitle = "Scheduled Messages - " + Global.AppName;

            public ScheduledSpecifierDlg()
            {
                  InitializeComponent();

                  this.Text = dlgTitle;
            }

            #region Properties

            internal bool loadAllMessages
            {
                  get { return rbAllMessages.Checked; }
            }

            /// <summary>
            /// The start of the first day of the range.
            /// </summary>
            internal DateTime DateRangeFrom
            {
                  get { return dtpFrom.Value.Date; }
            }

            /// <summary>
            /// The last second of the last day of the range.
            /// </summary>
            internal DateTime DateRangeTo
            {
                  get { return dtpTo.Value.Date.AddDays(1).AddSeconds(-1); }
            }

            #endregion

            #region GUI EVENT HANDLERS

            private void rbDateRange_CheckedChanged(object sender, EventArgs e)
            {
                  dtpFrom.Enabled = dtpTo.Enabled = rbDateRange.Checked;
            }

            private void btnOK_Click(object sender, EventArgs e)
            {
                  DialogResult = DialogResult.OK;
            }

            private void btnCancel_Click(object sender, EventArgs e)
            {
                  DialogResult = DialogResult.Cancel;
            }

            #endregion
      }
}

/*
 * Modal prompt for one message reference. OK and Cancel only set the dialog result, and the caller
 * reads MessageId once ShowDialog returns OK.
 */
using System;
using System.Windows.Forms;

namespace Fenvirel.xlMessenger.UI
{
      /// <summary>
      /// Asks for the reference of a submitted message whose delivery report is wanted.
      /// </summary>
      public partial class SpecificMessageReportDlg : Form
      {
            private static string dlgTitle = "Message Report - " + Global.AppName;

            public SpecificMessageReportDlg()
            {
                  InitializeComponent();

                  this.Text = dlgTitle;
            }

            #region Properties

            internal string MessageId
            {
                  // The text is trimmed on each read, so "  ab1 " gives "ab1". Blank input gives
                  // an empty string, which this dialog does not refuse.
                  get { return txtMessageId.Text.Trim(); }
            }

            #endregion

            #region GUI EVENT HANDLERS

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

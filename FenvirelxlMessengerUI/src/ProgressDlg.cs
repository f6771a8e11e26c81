using System;
using System.Windows.Forms;

namespace Fenvirel.xlMessenger.UI
{
      /// <summary>
      /// Modal progress window shown while an AsyncWorker runs; the worker's completion handler
      /// closes it.
      /// </summary>
      public partial class ProgressDlg : Form
      {
            public delegate void CancelRequest(object sender);

            /// <summary>
            /// Raised with this dialog when the user presses Cancel; the dialog itself stays open
            /// for the subscriber to close.
            /// </summary>
            public event CancelRequest onCancelRequest;

            public ProgressDlg()
            {
                  InitializeComponent();

                  this.Text = Global.AppName;
            }

            #region Properties

            public string ProgressText
            {
                  get { return lblProgress.Text; }
                  set { lblProgress.Text = value; }
            }

            public string Title
            {
                  set { this.Text = value; }
            }

            public bool AllowCancel
            {
                  set { btnCancel.Enabled = value; }
            }

            public ProgressBarStyle Style
            {
                  set { pbProgress.Style = value; }
            }

            #endregion

            public void step(int percent)
            {
                  pbProgress.Value = percent;
            }

            #region GUI EVENT HANDLERS

            private void btnCancel_Click(object sender, EventArgs e)
            {
                  if (onCancelRequest != null)
                        onCancelRequest(this);
            }

            #endregion
      }
}

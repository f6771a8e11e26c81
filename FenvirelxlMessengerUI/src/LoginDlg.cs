using System;
using System.Windows.Forms;

namespace Fenvirel.xlMessenger.UI
{
      /// <summary>
      /// Asks for the account login and password; the same instance is shown again after a failed
      /// sign-in, so the entries are kept.
      /// </summary>
      public partial class LoginDlg : Form
      {
            private static string dlgTitle = "Account Login - " + Global.AppName;

            public LoginDlg()
            {
                  InitializeComponent();

                  this.Text = dlgTitle;
            }

            #region Properties

            internal string Login
            {
                  get { return txtLogin.Text.Trim(); }
            }

            internal string Password
            {
                  get { return txtPassword.Text; }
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

/*
 * Fills the about box once at construction. The OK button is both the accept and the cancel
 * button, so Enter or Escape closes the dialog.
 */
using System;
using System.Reflection;
using System.Windows.Forms;

namespace Fenvirel.xlMessenger.UI
{
      /// <summary>
      /// Shows the add-in's name, version and purpose.
      /// </summary>
      public partial class AboutxMobileDlg : Form
      {
            public AboutxMobileDlg()
            {
                  InitializeComponent();

                  this.Text = "About " + Global.AppName;
                  lblAppName.Text = Global.AppName;
                  // The version is that of the assembly holding this code, not of the host
                  // application.
                  lblVersion.Text = "Version " + Assembly.GetExecutingAssembly().GetName().Version.ToString();
            }

            #region GUI EVENT HANDLERS

            private void btnOK_Click(object sender, EventArgs e)
            {
                  DialogResult = DialogResult.OK;
            }

            #endregion
      }
}

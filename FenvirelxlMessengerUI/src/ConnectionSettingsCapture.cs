/*
 * Collects the service domain and, on OK, probes it over HTTPS before closing. Callers read
 * Captured, HostDomain and IsHttpsSuccessful after the dialog returns. Captured becomes true only
 * on the OK path that passes the empty check, so Cancel or closing the window leaves both flags
 * false.
 */
using System;
using System.Net;
using System.Windows.Forms;

namespace Fenvirel.xlMessenger.UI
{
      /// <summary>
      /// First-run capture of the service domain; on OK it tries the domain over HTTPS so the
      /// settings can fall back to HTTP when no secure answer comes.
      /// </summary>
      public partial class ConnectionSettingsCapture : Form
      {
            private static string dlgTitle = "Connection Settings - " + Global.AppName;
            private bool _captured = false;
            private bool _isHttpsSuccessful = false;

            public ConnectionSettingsCapture()
            {
                  InitializeComponent();

                  this.Text = dlgTitle;
            }

            #region Properties

            internal bool Captured
            {
                  get { return _captured; }
            }

            /// <summary>
            /// Trimmed on every read, so "  example.com " comes back as "example.com", and the
            /// probe and the caller see the same text.
            /// </summary>
            internal string HostDomain
            {
                  get { return txtDomain.Text.Trim(); }
            }

            internal bool IsHttpsSuccessful
            {
                  get { return _isHttpsSuccessful; }
            }

            #endregion

            /// <summary>
            /// Returns true when the HEAD request gets any HTTP response. A failure with no
            /// response, such as hitting the 10000 ms timeout or an unreachable host, yields false.
            /// Exceptions other than WebException are not caught here.
            /// </summary>
            private static bool tryHttps(string domain)
            {
                  try
                  {
                        HttpWebRequest req = (HttpWebRequest)WebRequest.Create(string.Format("https://{0}", domain));
                        req.Method = "HEAD";
                        req.Timeout = 10000;
                        xMobileUI.setSecurityProtocol();
                        req.GetResponse().Close();
                        return true;
                  }
                  catch (WebException ex)
                  {
                        // Any answer over HTTPS, even an error status, shows that HTTPS works.
                        return ex.Response != null;
                  }
            }

            #region GUI EVENT HANDLERS

            private void btnOK_Click(object sender, EventArgs e)
            {
                  // Because HostDomain is trimmed, a whitespace-only entry also keeps the dialog
                  // open with this message.
                  if (string.IsNullOrEmpty(HostDomain))
                  {
                        MessageBox.Show("Please enter the host domain.", dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return;
                  }

                  Cursor = Cursors.WaitCursor;
                  // The probe blocks this handler for up to the 10000 ms timeout, which is why the
                  // wait cursor is shown around it.
                  _isHttpsSuccessful = tryHttps(HostDomain);
                  Cursor = Cursors.Default;
                  _captured = true;

                  DialogResult = DialogResult.OK;
            }

            private void btnCancel_Click(object sender, EventArgs e)
            {
                  DialogResult = DialogResult.Cancel;
            }

            #endregion
      }
}

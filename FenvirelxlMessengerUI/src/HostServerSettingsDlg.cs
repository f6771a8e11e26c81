/*
 * Edits host, scheme and port through properties that the caller sets before showing the dialog
 * and reads after an OK result. The list must be filled with setSchemes before Scheme is assigned,
 * since the setter can only select an item already present. Picking a scheme by hand then replaces
 * the port with that scheme's default.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Fenvirel.xlMessenger.UI
{
      /// <summary>
      /// Edits the service domain, connection scheme and port kept in the connection settings.
      /// </summary>
      public partial class HostServerSettingsDlg : Form
      {
            private static string dlgTitle = "Connection Settings - " + Global.AppName;

            public HostServerSettingsDlg()
            {
                  InitializeComponent();

                  this.Text = dlgTitle;
            }

            #region Properties

            internal string Host
            {
                  get { return txtHost.Text.Trim(); }
                  set { txtHost.Text = value; }
            }

            internal string Scheme
            {
                  get { return cmbScheme.Text; }
                  // The setter compares ignoring case and scans every item, so with duplicates the
                  // last match stays selected. A value with no match leaves nothing selected.
                  set
                  {
                        // The file keeps the scheme in lower case while the list is upper case.
                        cmbScheme.SelectedIndex = -1;
                        for (int i = 0; i < cmbScheme.Items.Count; i++)
                        {
                              if (string.Equals(cmbScheme.Items[i].ToString(), value, StringComparison.OrdinalIgnoreCase))
                                    cmbScheme.SelectedIndex = i;
                        }
                  }
            }

            /// <summary>
            /// The setter throws ArgumentOutOfRangeException for values outside the control's 1 to
            /// 65535 range. The getter always lies within that range.
            /// </summary>
            internal int Port
            {
                  get { return Convert.ToInt32(nudPort.Value); }
                  set { nudPort.Value = value; }
            }

            #endregion

            /// <summary>
            /// Clearing first means each call replaces the list, and it also drops any current
            /// selection.
            /// </summary>
            internal void setSchemes(List<string> schemes)
            {
                  cmbScheme.Items.Clear();
                  foreach (string scheme in schemes)
                        cmbScheme.Items.Add(scheme);
            }

            #region GUI EVENT HANDLERS

            /// <summary>
            /// An item equal to _PTCL_HTTPS_ (ignoring case) sets DEF_HTTPS_PORT, and any other
            /// item sets DEF_HTTP_PORT. This event fires only on a user choice, not when Scheme is
            /// set in code, so a loaded port survives loading.
            /// </summary>
            private void cmbScheme_SelectionChangeCommitted(object sender, EventArgs e)
            {
                  // Choosing a scheme proposes its usual port.
                  Port = string.Equals(cmbScheme.SelectedItem as string, ConnectionSettings._PTCL_HTTPS_, StringComparison.OrdinalIgnoreCase) ?
                              ConnectionSettings.DEF_HTTPS_PORT : ConnectionSettings.DEF_HTTP_PORT;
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

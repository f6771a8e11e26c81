/*
 * Fills a list view with one row per scheduled message: a running number, template id, sender, the
 * text of SMS messages and the first schedule entry. Each row keeps its message in Tag.
 */
using System;
using System.Windows.Forms;

using Fenvirel.Notify.Collections;
using Fenvirel.Notify.Compose;

namespace Fenvirel.xlMessenger.UI
{
      /// <summary>
      /// Lists scheduled messages loaded from the service, one row per message.
      /// </summary>
      public partial class MessagesViewDlg : Form
      {
            private static string dlgTitle = "Scheduled Messages - " + Global.AppName;

            public MessagesViewDlg()
            {
                  InitializeComponent();

                  this.Text = dlgTitle;
            }

            internal void addScheduledMessages(MessageComposerList messages)
            {
                  foreach (MessageComposer message in messages)
                  {
                        // Numbering continues from the current item count, so calling this again
                        // after three rows appends rows 4, 5 and so on.
                        ListViewItem item = new ListViewItem((lvMessages.Items.Count + 1).ToString());
                        item.SubItems.Add(message.getTemplateId());
                        item.SubItems.Add(message.getSender());
                        // Only text messages carry text to show.
                        item.SubItems.Add(message is SMSComposer ? (message as SMSComposer).getMessage() : "N/A");
                        // Unscheduled messages get an empty cell.
                        item.SubItems.Add(message.schedule() ? message.getScheduleInfo()[0].ToString() : "");

                        item.Tag = message;

                        lvMessages.Items.Add(item);
                  }
            }

            #region GUI EVENT HANDLERS

            private void btnClose_Click(object sender, EventArgs e)
            {
                  // Setting DialogResult closes the dialog when it is shown modally.
                  DialogResult = DialogResult.Cancel;
            }

            #endregion
      }
}

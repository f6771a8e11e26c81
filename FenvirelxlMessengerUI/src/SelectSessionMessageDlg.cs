/*
 * Lists the session messages a caller hands in, optionally limited to one category, and lets the
 * user pick one. The caller sets Messages, and optionally Category and IsMessageSelect, before
 * showing the dialog. Load then builds one row per kept message and stores the message in that
 * row's Tag. Selecting a single row enables the action button and shows SMS details. The action
 * button copies that row's message into SelectedMessage and sets DialogResult to OK. All state
 * lives in static fields, so it is shared by every instance and carries over from one showing to
 * the next.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Fenvirel.Notify.Compose;
using Fenvirel.Notify.Enums;

namespace Fenvirel.xlMessenger.UI
{
      public partial class SelectSessionMessageDlg : Form
      {
            private static string dlgTitle = "Select Session Message - " + Global.AppName;
            private static List<SessionMessage> _messages = null;
            /// <summary>
            /// Only the action button writes this, so after a Cancel it still holds whatever an
            /// earlier OK stored.
            /// </summary>
            private static SessionMessage _selectedMessage = null;
            private static MessageCategory? _category = null;
            private static bool _isMessageSelect = false;
            /// <summary>
            /// Load puts one of these two labels on the action button, depending on
            /// _isMessageSelect.
            /// </summary>
            private static string _LBL_SELECT_MSG_ = "&Select";
            private static string _LBL_FORWARD_MSG_ = "&Forward";

            public SelectSessionMessageDlg()
            {
                  InitializeComponent();

                  this.Text = dlgTitle;
            }

            #region Properties

            internal List<SessionMessage> Messages
            {
                  set { _messages = value; }
            }

            internal SessionMessage SelectedMessage
            {
                  get { return _selectedMessage; }
            }

            internal bool IsMessageSelect
            {
                  set { _isMessageSelect = value; }
            }

            /// <summary>
            /// Lists only messages of this category; null lists them all.
            /// </summary>
            internal MessageCategory? Category
            {
                  set { _category = value; }
            }

            /// <summary>
            /// True whenever select mode is off, including the default false, which gives the
            /// forward label.
            /// </summary>
            internal bool CanForwardMessage
            {
                  get { return !_isMessageSelect; }
            }

            #endregion

            #region GUI EVENT HANDLERS

            private void lvSessionMessages_SelectedIndexChanged(object sender, EventArgs e)
            {
                  // MultiSelect is off, so the count is 0 or 1. Both boxes are cleared first, so
                  // deselecting leaves them empty.
                  btnQueryReport.Enabled = lvSessionMessages.SelectedItems.Count == 1;
                  txtMessage.Text  = txtTemplateId.Text = string.Empty;

                  if (lvSessionMessages.SelectedItems.Count == 1)
                  {
                        showSelectedMessageDetails();                        
                  }
            }

            private void showSelectedMessageDetails()
            {
                  if (lvSessionMessages.SelectedItems.Count == 1)
                  {
                        SessionMessage sessionMessage = lvSessionMessages.SelectedItems[0].Tag as SessionMessage;

                        // Only SMS messages fill the detail boxes; USSD and Voice rows leave them
                        // blank.
                        if (sessionMessage.Composer.getCategory() == MessageCategory.MC_SMS)
                        {
                              SMSComposer composer = sessionMessage.Composer as SMSComposer;

                              txtMessage.Text     = composer.getMessage();
                              txtTemplateId.Text  = sessionMessage.TemplateId;
                        }
                  }
            }

            private void btnSelectMessage_Click(object sender, EventArgs e)
            {
                  if (lvSessionMessages.SelectedItems.Count != 1)
                  {
                        MessageBox.Show("Please select a session message.", dlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return;
                  }

                  // The Tag was set to the SessionMessage when Load built the row.
                  _selectedMessage = lvSessionMessages.SelectedItems[0].Tag as SessionMessage;

                  DialogResult = DialogResult.OK;
            }

            private void SessionMessagesDlg_Load(object sender, EventArgs e)
            {
                  lvSessionMessages.Items.Clear();
                  // The label is chosen before the null check, so it is set even when Load then
                  // throws.
                  btnQueryReport.Text = _isMessageSelect ? _LBL_SELECT_MSG_ : _LBL_FORWARD_MSG_;

                  // Messages must be set before the dialog is shown; otherwise Load throws before
                  // any row is added.
                  if (_messages == null)
                  {
                        throw new Exception("Session messages data has not been set.");
                  }

                  foreach(SessionMessage message in _messages)
                  {
                        MessageCategory category = message.Composer.getCategory();
                        // With no category set, every message is listed; otherwise non-matching
                        // ones are skipped.
                        if (_category.HasValue && _category != category)
                              continue;

                        // Numbering counts only rows already shown. For example, if the second of
                        // three messages is filtered out, the rows read 1 and 2.
                        ListViewItem item = new ListViewItem((lvSessionMessages.Items.Count + 1).ToString());
                        item.SubItems.Add(getMessageCategoryLabel(category));

                        // Non-SMS messages show N/A for both type and sender.
                        string msgType = "N/A";
                        string senderId = "N/A";
                        if (category == MessageCategory.MC_SMS)
                        {
                              msgType = getSMSTypeLabel((message.Composer as SMSComposer).getMessageType());
                              senderId = (message.Composer as SMSComposer).getSender();
                        }

                        item.SubItems.Add(msgType);
                        item.SubItems.Add(senderId);

                        item.SubItems.Add(message.SubmitDateTime.ToString());

                        item.Tag = message;

                        lvSessionMessages.Items.Add(item);
                  }
            }

            /// <summary>
            /// Any category other than these three throws, which stops Load partway through the
            /// list.
            /// </summary>
            private string getMessageCategoryLabel(MessageCategory category)
            {
                  switch (category)
                  {
                        case MessageCategory.MC_SMS:
                              return "SMS";
                        case MessageCategory.MC_USSD:
                              return "USSD";
                        case MessageCategory.MC_VOICE:
                              return "Voice";
                        default:
                              throw new Exception("Unknown message category for session message.");
                  }
            }

            /// <summary>
            /// Any SMS type not listed here throws, in the same way as an unknown category.
            /// </summary>
            private string getSMSTypeLabel(TextMessageType type)
            {
                  switch (type)
                  {
                        case TextMessageType.TEXT:
                              return "TEXT (GSM Default)";
                        case TextMessageType.UNICODE:
                              return "UNICODE";
                        case TextMessageType.FLASH_TEXT:
                              return "FLASH (GSM Default)";
                        case TextMessageType.FLASH_UNICODE:
                              return "FLASH (UNICODE)";
                        case TextMessageType.WAP_PUSH:
                              return "WAP PUSH";
                        default:
                              throw new Exception("Unknown SMS type for session message.");
                  }
            }

            private void btnClose_Click(object sender, EventArgs e)
            {
                  // btnClose is also the form's CancelButton, so Escape gives the same Cancel
                  // result.
                  DialogResult = DialogResult.Cancel;
            }
            #endregion                        
      }
}

/*
 * Holds the messages submitted during the current run in one static list and lets the user pick
 * from them through a dialog. Callers append with addMessage. showMessages opens the dialog for
 * browsing across all categories and raises onForwardSessionMessage for a forwardable selection.
 * getMessage opens it in selection mode for one category and returns the pick. Both stop with an
 * information box when the list is empty.
 */
using System;
using System.Collections.Generic;
using Fenvirel.Notify.Compose;
using Fenvirel.Notify.Enums;
using System.Windows.Forms;

using ProgressStatusForm = Fenvirel.xlMessenger.UI.ProgressDlg;
using Fenvirel.Notify;

namespace Fenvirel.xlMessenger.UI
{
    internal class SessionMessage
    {
        private string _templateId { get; set; }
        private MessageComposer _composer { get; set; }
        /// <summary>
        /// Set when the object is created, so it holds creation time unless a caller assigns
        /// SubmitDateTime.
        /// </summary>
        private DateTime _submitDateTime = DateTime.Now;

        internal SessionMessage()
        { }

        internal string TemplateId
        {
            get { return _templateId; }
            set { _templateId = value; }
        }

        internal MessageComposer Composer
        {
            get { return _composer; }
            set { _composer = value; }
        }

        internal DateTime SubmitDateTime
        {
            get { return _submitDateTime; }
            set { _submitDateTime = value; }
        }
    }

    internal class SessionMessages
    {
        internal delegate void ForwardSessionMessage(ForwardSessionMessageEventArgs ea);
        internal static event ForwardSessionMessage onForwardSessionMessage;
        /// <summary>
        /// Static and shared by every caller; this class never removes entries, so it only grows
        /// during a run.
        /// </summary>
        private static List<SessionMessage> _messages = new List<SessionMessage>();

        internal static void showMessages()
        {
            if (_messages.Count == 0)
            {
                notifyNoneSessionMessages();
                return;
            }

            using (SelectSessionMessageDlg dlg = new SelectSessionMessageDlg())
            {
                dlg.Messages = _messages;
                // False opens the dialog for browsing and forwarding; getMessage sets true to pick one
                // for reuse. Browsing lists every category.
                dlg.IsMessageSelect = false;
                dlg.Category = null;

                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    // OK alone is not enough; the dialog must also report that the selection can
                    // be forwarded.
                    if (dlg.CanForwardMessage)
                    {
                        // Skipping the call when no handler is subscribed avoids a
                        // NullReferenceException from invoking a null delegate.
                        if (SessionMessages.onForwardSessionMessage != null)
                            SessionMessages.onForwardSessionMessage(new ForwardSessionMessageEventArgs(dlg.SelectedMessage));
                    }
                }
            }
        }

        internal static void addMessage(SessionMessage message)
        {
            // Appends in submission order, with no check for null or repeats.
            _messages.Add(message);
        }

        internal static int getMessagesCount()
        {
            return _messages.Count;
        }

        internal static SessionMessage getMessage(MessageCategory category)
        {
            // Null comes back both here and on cancel, so callers must handle null.
            if (_messages.Count == 0)
            {
                notifyNoneSessionMessages();
                return null;
            }

            using (SelectSessionMessageDlg dlg = new SelectSessionMessageDlg())
            {
                dlg.Messages = _messages;
                dlg.IsMessageSelect = true;
                // Only messages of the asked category are offered.
                dlg.Category = category;

                if (dlg.ShowDialog() != DialogResult.OK)
                    return null;

                return dlg.SelectedMessage;
            }
        }

        /// <summary>
        /// Both dialog paths use this message box for the empty case, with the app name in its
        /// title.
        /// </summary>
        private static void notifyNoneSessionMessages()
        {
            MessageBox.Show("There are no submitted messages in your current session.",
                "Session Messages - " + xMobileUI.getAppName(),
                MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }
}

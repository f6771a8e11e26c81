/*
 * Keeps one static list of composers for the whole process; the class is sealed and exposes
 * nothing outside itself.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Fenvirel.Notify;
using Fenvirel.Notify.Enums;
using Fenvirel.Notify.Compose;

using ProgressStatusForm = Fenvirel.xlMessenger.UI.ProgressDlg;

namespace Fenvirel.xlMessenger.UI
{
    internal sealed class ScheduledMessages
    {
        /// <summary>
        /// Static, so all code in the class shares this single list.
        /// </summary>
        private static List<Fenvirel.Notify.Compose.Composer> messages = new List<Fenvirel.Notify.Compose.Composer>();
        private static void addMessage(Fenvirel.Notify.Compose.Composer message)
        {
        }
    }
}

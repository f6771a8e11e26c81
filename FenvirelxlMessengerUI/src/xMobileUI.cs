/*
 * Runs an Excel add-in's messaging commands: sign-in, credit balance, scheduled-message lookup,
 * delivery reports, sending SMS through a modeless dialog, and opening the service website or
 * manual. Connection settings are read as a list of host, scheme and port, and the Authentication
 * object built from them supplies the profile for every request; commands that need it fail when
 * no sign-in has happened. The Excel application is held statically so the send dialog and the
 * sheet writer work on the same workbook, and delivery responses are written back into the sheet.
 * Slow requests run on an AsyncWorker, whose progress dialog blocks the caller until the worker
 * closes it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Windows.Forms;
using System.ComponentModel;
using System.Net;

using NetOffice.ExcelApi;
using Excel = NetOffice.ExcelApi.Tools;

using Fenvirel.Notify;
using Fenvirel.Notify.Enums;
using Fenvirel.Notify.Request;
using Fenvirel.Notify.Compose;
using Fenvirel.Notify.Response;
using Fenvirel.Notify.Collections;

using Fenvirel.xlMessenger.UI.Messaging.SMS;

namespace Fenvirel.xlMessenger.UI
{
    public class xMobileUI
    {
        #region MEMBERS
        /// <summary>
        /// The most recently opened send dialog; both its FormClosed and Disposed handlers reset
        /// this to null, so a non-null value means a dialog is still open.
        /// </summary>
        private SendSMSDlg msgDlg;
        /// <summary>
        /// Static, so every instance and the static helpers share the last application passed to
        /// setExcelApp.
        /// </summary>
        private static NetOffice.ExcelApi.Application _excelApp;
        /// <summary>
        /// Columns found in use on the sheet when the send dialog was last opened.
        /// </summary>
        private List<string> sheetCols;
        private Authentication _auth;
        #endregion

        #region CONSTANTS
        internal const string PHONE_NUMBER_LABEL = "Phone Number";
        #endregion

        #region CONSTRUCTION
        /// <summary>
        /// Clears any earlier profile and subscribes to the static forward event; the event then
        /// keeps a reference to this instance for as long as it stays subscribed.
        /// </summary>
        public xMobileUI()
        {
            Global.AuthProfile = null;
            SessionMessages.onForwardSessionMessage += new SessionMessages.ForwardSessionMessage(OnForwardSessionMessage);
        }
        #endregion

        #region EXCEL
        /// <summary>
        /// Stores the application both here and in ExcelApplication, which updateColumns later asks
        /// for used columns, so it must be called before any send or report command.
        /// </summary>
        public void setExcelApp(NetOffice.ExcelApi.Application excelApp)
        {
            _excelApp = excelApp;
            ExcelApplication.setExcelApp(excelApp);
        }

        public static string getAppName() { return Global.AppName; }

        internal static NetOffice.ExcelApi.Application getExcelApplication() { return _excelApp; }
        #endregion

        #region APP DATA DIRECTORY
        /// <summary>
        /// Gives the folder that holds the running assembly, not a per-user application data
        /// folder.
        /// </summary>
        internal static string getAppDataDirectory()
        {
            return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        }
        #endregion

        #region SETTINGS
        public void hostServerSettings()
        {
            try
            {
                ConnectionSettings.showSettings();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, xMobileUI.getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
        #endregion
        
        #region SECURITY PROTOCOL
        /// <summary>
        /// Assigns rather than adds flags, so the process then allows only TLS 1.1 and 1.2 for
        /// ServicePointManager connections.
        /// </summary>
        internal static void setSecurityProtocol()
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        }
        #endregion

        #region PROGRESS
        /// <summary>
        /// Spins until the dialog is shown and has a window handle, because Invoke needs a handle
        /// to post to; the step itself then runs on the dialog's UI thread.
        /// </summary>
        internal static void updateProgressStep(ProgressDlg pgs, int step)
        {
            while (!pgs.Visible || !pgs.IsHandleCreated) System.Threading.Thread.Sleep(10);

            pgs.Invoke((MethodInvoker)delegate
            {
                pgs.step(step);
            });
        }
        #endregion

        #region CREDIT BALANCE
        /// <summary>
        /// A false return from sendRequest ends the command with no message. The text depends on
        /// pricing: currency-priced with code USD and balance 12 gives "Your current balance is
        /// USD12."; otherwise a balance of 40 gives "Your current balance is 40 SMS credit."
        /// </summary>
        public void creditBalance()
        {
            try
            {
                BalanceRequest req = new BalanceRequest();
                req.AuthProfile = _auth.getAuthProfile();

                if (!req.sendRequest()) return;

                CreditBalanceResponse response = req.getBalanceInfo();
                bool isCredit = response.isCurrencyPriced();

                string title = "Credit Balance - " + getAppName();
                MessageBox.Show(string.Format("Your current balance is {0}{1}{2}.", isCredit ? response.getCurrencyCode() : "", response.getBalance(), isCredit ? "" : " SMS credit"), title, MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, xMobileUI.getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
        #endregion

        #region SCHEDULED MESSAGES
        /// <summary>
        /// Reads an optional date range from a dialog, fetches scheduled SMS on a worker thread
        /// while a cancellable marquee dialog is shown, then lists the results.
        /// </summary>
        public void scheduledMessages()
        {
            ScheduledSpecifierDlg dlg = new ScheduledSpecifierDlg();
            if (dlg.ShowDialog() != DialogResult.OK) return;

            DateTime? dtFrom = null;
            DateTime? dtTo = null;

            // When all messages are wanted both dates stay null, which makes the worker call the
            // overload without a range.
            if (!dlg.loadAllMessages)
            {
                dtFrom = dlg.DateRangeFrom;
                dtTo = dlg.DateRangeTo;
            }

            AsyncWorker worker = new AsyncWorker();
            worker.WorkerSupportsCancellation = true;
            worker.DoWork += new DoWorkEventHandler(scheduledMessagesRequest_DoWork);
            worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(scheduledMessagesRequest_RunCompleted);

            worker.Progress.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            worker.Progress.AllowCancel = true;
            worker.Progress.Title = "Scheduled Messages Request";
            worker.Progress.ProgressText = "Requesting for scheduled messages...";
            // The same array reaches DoWork as e.Argument, so a result written into it there can
            // be read back here after the dialog returns.
            object[] param = { worker, dtFrom, dtTo, new object() };
            worker.RunWorkerAsync(param);
            // Blocks here until the completion handler closes the dialog.
            worker.Progress.ShowDialog();

            if (worker.Error)
            {
                MessageBox.Show(worker.ErrorMsg, Global.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // This point is reached only when DoWork did not call setError, so slot 1 now holds
            // the result of loadMessages and no longer holds the start date; the library gives
            // null rather than an empty list when none is scheduled.
            MessageComposerList composers = param[1] as MessageComposerList;

            if (composers == null || composers.getCount() == 0)
            {
                MessageBox.Show("There are no scheduled messages.", Global.AppName, MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            MessagesViewDlg msgWin = new MessagesViewDlg();
            msgWin.addScheduledMessages(composers);
            msgWin.ShowDialog();
        }

        /// <summary>
        /// Runs once the worker finishes and closes its progress dialog, which releases the
        /// ShowDialog call in scheduledMessages.
        /// </summary>
        void scheduledMessagesRequest_RunCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            ((AsyncWorker)sender).Progress.Close();
        }

        /// <summary>
        /// Catches every failure and records it with setError instead of letting it reach
        /// RunWorkerCompleted, so the caller only has to check worker.Error.
        /// </summary>
        void scheduledMessagesRequest_DoWork(object sender, DoWorkEventArgs e)
        {
            object[] args = ((object[])e.Argument);
            AsyncWorker asyncsender = (args[0] as AsyncWorker);
            DateTime? dtFrom = args[1] as DateTime?;
            DateTime? dtTo = args[2] as DateTime?;

            try
            {
                // Takes the profile from Global.AuthProfile rather than from _auth, unlike the
                // other requests here.
                ScheduledMessageRequest scheduleReq = new ScheduledMessageRequest(Global.AuthProfile);
                MessageCategory category = MessageCategory.MC_SMS;

                // A range is used only when both ends are set; with one date missing, every
                // scheduled message is requested.
                if (dtFrom.HasValue && dtTo.HasValue)
                    args[1] = scheduleReq.loadMessages(category, dtFrom.Value, dtTo.Value);
                else
                    args[1] = scheduleReq.loadMessages(category);

                // Holds the worker for one more second after the request before it ends.
                System.Threading.Thread.Sleep(1000);
            }
            catch (Exception ex)
            {
                asyncsender.setError(ex.Message);
            }
        }
        #endregion

        #region MESSAGE REPORTING

        /// <summary>
        /// Creates a fresh writer on each call and points it at the shared Excel application before
        /// writing the response into the workbook.
        /// </summary>
        private void writeMessageResponse(MessageResponse response)
        {
            SheetDataWriter writer = new SheetDataWriter();
            writer.setExcelApp(_excelApp);

            writer.writeMessageResponse(response);
        }

        /// <summary>
        /// Asks for the summary report of one template rather than per-destination detail; if
        /// submit returns false nothing is written.
        /// </summary>
        private void getMessageReport(string templateId)
        {
            MessageReportingRequest req = new MessageReportingRequest();
            req.IsDestinationsReportRequest = false;
            req.AuthProfile = _auth.getAuthProfile();
            req.TemplateId = templateId;

            if (!req.submit()) return;

            writeMessageResponse(req.Response);
        }

        /// <summary>
        /// A null from getMessage ends the command quietly with no report.
        /// </summary>
        public void sessionMessagesReport()
        {
            try
            {
                SessionMessage message = SessionMessages.getMessage(MessageCategory.MC_SMS);

                if (message == null)
                    return;

                getMessageReport(message.TemplateId);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, xMobileUI.getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        public void specificMessageReport()
        {
            try
            {
                SpecificMessageReportDlg dlg = new SpecificMessageReportDlg();
                if (dlg.ShowDialog() != DialogResult.OK) return;

                getMessageReport(dlg.MessageId);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, xMobileUI.getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
        #endregion

        #region SESSION MESSAGES
        public void sessionMessages()
        {
            try
            {
                SessionMessages.showMessages();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Handles a session message forwarded for resending: it opens a send dialog pre-filled
        /// with that message's composer, and skips messages without one.
        /// </summary>
        private void OnForwardSessionMessage(ForwardSessionMessageEventArgs e)
        {
            try
            {
                if (e.Message != null && e.Message.Composer != null)
                    sendSMS(e.Message.Composer);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Reopens the send dialog with the composer of a message picked from this session; a null
        /// pick does nothing.
        /// </summary>
        public void sendSMSFromSessionMessages()
        {
            try
            {
                SessionMessage message = SessionMessages.getMessage(MessageCategory.MC_SMS);

                if (message == null)
                    return;

                sendSMS(message.Composer);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
        #endregion

        #region SEND SMS
        /// <summary>
        /// Opens an empty send dialog; any failure, including not being signed in, is shown with an
        /// "Error: " prefix.
        /// </summary>
        public void sendSMS()
        {
            try
            {
                sendSMS(null);
            }
            catch (Exception ex)
            {
                MessageBox.Show(string.Format("Error: {0}", ex.Message), xMobileUI.getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Each call builds a new dialog and replaces the msgDlg reference, so only the newest
        /// dialog is tracked. Show is modeless, so this returns at once and the work continues in
        /// the dialog's event handlers.
        /// </summary>
        private void sendSMS(MessageComposer composer)
        {
            if (!authenticated())
                throw new Exception("You have not been authenticated to send SMS.");

            msgDlg = new SendSMSDlg();
            msgDlg.ExcelApp = _excelApp;
            msgDlg.AuthProfile = _auth.getAuthProfile();

            msgDlg.FormClosed += new FormClosedEventHandler(msgDlg_FormClosed);
            msgDlg.Disposed += new EventHandler(msgDlg_Disposed);
            msgDlg.OnMessageSubmitted += new SendSMSDlg.MessageSubmitted(onMessageSubmitted);

            // The composer is cast to SMSComposer, so a composer of another kind throws here and
            // the caller's handler shows the error.
            if (composer != null)
                msgDlg.Composer = (SMSComposer)composer;

            // Has to follow the msgDlg assignment, because updateColumns returns at once while
            // msgDlg is null.
            updateColumns();
            msgDlg.Show();
        }

        private void msgDlg_FormClosed(object sender, FormClosedEventArgs e)
        {
            msgDlg = null;
        }

        /// <summary>
        /// Raised by the send dialog after a submit: records the message in the session list with
        /// the local submit time, then writes the service response to the sheet. If recording
        /// fails, the response is not written.
        /// </summary>
        private void onMessageSubmitted(MessageSubmittedEventArgs ea)
        {
            try
            {
                SessionMessages.addMessage(new SessionMessage()
                {
                    TemplateId = ea.TemplateId,
                    Composer = ea.Composer,
                    SubmitDateTime = DateTime.Now
                });

                writeMessageResponse(ea.Response);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, xMobileUI.getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Takes a snapshot of the used columns when the dialog opens; later edits to the sheet are
        /// not picked up while it stays open.
        /// </summary>
        private void updateColumns()
        {
            if (msgDlg == null)
                return;

            sheetCols = ExcelApplication.getUsedSheetColumns();
            msgDlg.setSheetColumns(sheetCols);
        }

        private void msgDlg_Disposed(object sender, EventArgs e)
        {
            msgDlg = null;
        }

        /// <summary>
        /// Turns a column letter name into its 1-based number, reading the letters as base 26 with
        /// A=1. "C" gives 3·26⁰ + 0 = 3; "AB" gives 1·26 + 2 = 28; "ABC" gives 1·676 +
        /// columnNameToNumber("BC") = 676 + (2·26 + 3) = 731. Null or empty input throws
        /// ArgumentNullException.
        /// </summary>
        internal static int columnNameToNumber(string columnName)
        {
            if (string.IsNullOrEmpty(columnName)) throw new ArgumentNullException("columnName");

            columnName = columnName.ToUpperInvariant();

            char[] chars = columnName.ToUpper().ToCharArray();

            return (int)Math.Pow(26, chars.Length - 1) * (System.Convert.ToInt32(chars[0]) - 64) // calculate multiple of left-most character
                 + (chars.Length > 2 ? columnNameToNumber(columnName.Substring(1, columnName.Length - 1)) // recursive calculation of the bit to the right
                 : chars.Length == 2 ? (System.Convert.ToInt32(chars[chars.Length - 1]) - 64) // calculate char value of right-most When only 2 chars remain (recursive bottom case)
                 : 0); // the last bit to the right has no value (bottom recursion case)
        }
        #endregion

        #region GO TO WEBSITE
        public void gotoWebsite()
        {
            try
            {
                List<string> settings = ConnectionSettings.getSettings();

                if (settings != null)
                {
                    // The settings list is read by position: host first, then scheme, with the
                    // port third as used in authenticate.
                    string host = settings[0];
                    string scheme = settings[1];

                    if (string.IsNullOrEmpty(host))
                    {
                        MessageBox.Show("Host website domain has not been set.", xMobileUI.getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return;
                    }

                    if (string.IsNullOrEmpty(scheme))
                    {
                        MessageBox.Show("Connection scheme has not been set.", xMobileUI.getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return;
                    }

                    string url = string.Format("{0}://{1}", scheme, host);

                    openWebURL(url);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, xMobileUI.getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
        #endregion

        #region USER GUIDE
        /// <summary>
        /// Opens the manual page below the host, at /apps/ followed by the lowercased app name and
        /// /manual, after the same host and scheme checks as gotoWebsite.
        /// </summary>
        public void userGuide()
        {
            try
            {
                List<string> settings = ConnectionSettings.getSettings();

                if (settings != null)
                {
                    if (string.IsNullOrEmpty(settings[0]))
                    {
                        MessageBox.Show("Website domain has not been set in connection settings.", getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }

                    if (string.IsNullOrEmpty(settings[1]))
                    {
                        MessageBox.Show("Website connection scheme has not been set.", getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        return;
                    }

                    string url = string.Format("{0}://{1}/apps/{2}/manual", settings[1], settings[0], xMobileUI.getAppName().ToLower());

                    openWebURL(url);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// With UseShellExecute the OS opens the URL with its default handler instead of treating
        /// it as a program to run.
        /// </summary>
        private void openWebURL(string url)
        {
            Process url_process = new Process();
            url_process.StartInfo.UseShellExecute = true;
            url_process.StartInfo.FileName = url;
            // Mono on Linux does not pass a URL on to the desktop's opener, so it is named here.
            if (Environment.OSVersion.Platform == PlatformID.Unix)
            {
                url_process.StartInfo.FileName = "xdg-open";
                url_process.StartInfo.Arguments = url;
            }
            url_process.Start();
        }
        #endregion

        #region ABOUT
        public void about()
        {
            try
            {
                AboutxMobileDlg dlg = new AboutxMobileDlg();
                dlg.ShowDialog();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, getAppName(), MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
        #endregion

        #region LOGOUT
        /// <summary>
        /// Ends the current session but keeps the object, so authenticated() afterwards reports
        /// whatever the terminated session says.
        /// </summary>
        public void logout()
        {
            if (_auth != null) _auth.terminate();
        }
        #endregion

        #region AUTHENTICATED
        /// <summary>
        /// False until authenticate has created an Authentication object.
        /// </summary>
        public bool authenticated()
        {
            if (_auth == null) return false;
            return _auth.authenticated();
        }
        #endregion

        #region AUTHENTICATE
        /// <summary>
        /// Every call with settings present replaces _auth before signing in, even when that
        /// sign-in then fails. The API host is the website domain prefixed with "api.", so domain d
        /// becomes api.d. A port that is not a number throws in Convert.ToInt32, which is shown and
        /// returns false.
        /// </summary>
        public bool authenticate()
        {
            try
            {
                List<string> settings = ConnectionSettings.getSettings();

                if (settings != null)
                {
                    _auth = new Authentication();
                    _auth.setHost(string.Format("api.{0}", settings[0]));
                    _auth.setScheme(settings[1]);
                    _auth.setPort(Convert.ToInt32(settings[2]));
                    return _auth.authenticate();
                }

                // No settings means no attempt, and _auth is left as it was.
                return false;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, Global.AppName, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
        }
        #endregion

        /// <summary>
        /// Sets the app name through Global.CustomAppName.
        /// </summary>
        public void setCustomAppName(string name)
        {
            Global.CustomAppName = name;
        }
    }

    /// <summary>
    /// A BackgroundWorker that carries its own progress dialog and an error flag with message, so
    /// DoWork handlers can report a failure without throwing and the caller can read it after the
    /// dialog closes.
    /// </summary>
    public class AsyncWorker: BackgroundWorker
    {
        #region MEMBERS
        private object result;
        private bool cancelled;
        private bool error;
        private string errmsg = string.Empty;
        private ProgressDlg progress;
        #endregion

        #region CONSTRUCTION
        public AsyncWorker() 
        {
            // Created up front so callers can set the dialog's style, title and text before
            // RunWorkerAsync.
            progress = new ProgressDlg();
            progress.ProgressText = "Processing, please wait...";
        }
        #endregion

        #region GETTERS/SETTERS
        public ProgressDlg Progress
        {
            get { return progress; }
        }

        public bool Error
        {
            get { return error; }
        }

        public string ErrorMsg
        {
            get { return errmsg; }
        }

        /// <summary>
        /// Refuses a null or empty message, so whenever Error is true ErrorMsg holds text.
        /// </summary>
        public void setError(string msg)
        {
            if (string.IsNullOrEmpty(msg))
                throw new Exception("Invalid reference to error message.");

            error = true;
            errmsg = msg;
        }

        /// <summary>
        /// Resets the flag and message so the same worker can be run again without an old error
        /// showing.
        /// </summary>
        public void clearError()
        {
            errmsg = string.Empty;
            error = false;
        }

        public object Result
        {
            get { return result; }
            set { result = value; }
        }

        public bool Cancelled
        {
            get { return cancelled; }
            set { cancelled = value; }
        }
        #endregion
    }
}

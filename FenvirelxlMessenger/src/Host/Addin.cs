/*
 * Connects an Excel COM add-in to its ribbon and passes each ribbon button on to an xMobileUI
 * instance, which does the messaging, reporting and account work. The constructor only hooks the
 * startup and disconnection events. The xMobileUI object is created once Excel reports that
 * startup is complete, and it is given the Excel Application and the caption; every ribbon
 * callback then calls into it. Login state lives in xMobileUI: the visibility callback asks it
 * whether a session is open, and after a login or logout refreshControls invalidates the ribbon
 * controls so Office calls those callbacks again. Exceptions from callbacks are shown to the user
 * in message boxes instead of being passed back to Office.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Windows.Forms;
using Excel = NetOffice.ExcelApi;
using NetOffice;
using NetOffice.Tools;
using Fenvirel.xlMessenger.UI;

namespace Fenvirel.xlMessenger.Host
{
    [COMAddinAttribute("xlMessenger", "Send SMS and Voice messages from Excel application", 3)]
    [GuidAttribute("00FAED7E-DB88-4416-8E89-06CABDD36997"), ProgId("Fenvirel.xlMessenger")]
    [RegistryLocation((RegistrySaveLocation)3)]
    [CustomUIAttribute("Fenvirel.xlMessenger.Host.RibbonUI.xml")]
    [ComVisible(true)]
    public class Addin : Excel.Tools.COMAddin
    {
        /// <summary>
        /// Caption for the add-in's own error boxes, and the custom name handed to xMobileUI at
        /// startup; the callbacks' boxes take their caption from xMobileUI.getAppName instead.
        /// </summary>
        private static string appName = "xlMessenger";

        private static string LBL_LOGIN = "Login";
        private static string LBL_LOGOUT = "Logout";

        /// <summary>
        /// Read only by getLabel, to choose between the login and logout captions for the login
        /// button.
        /// </summary>
        private bool authed = false;

        /// <summary>
        /// Created in Addin_OnStartupComplete, so it stays null until Excel has finished starting;
        /// isControlVisible checks for that, and a callback run earlier throws inside its try block
        /// and shows the error box.
        /// </summary>
        private Fenvirel.xlMessenger.UI.xMobileUI xMobileApp;

        /// <summary>
        /// Ribbon control ids, compared with control.Id in the label and visibility callbacks and
        /// passed to InvalidateControl, so each must equal the id of the matching control in the
        /// ribbon XML.
        /// </summary>
        private const string __CTLBL_BTN_LOGIN__ = "btnLogin";
        private const string __CTLBL_BTN_LOGOUT__ = "btnLogout";
        private const string __CTLBL_GRP_REPORTING__ = "grpReporting";
        private const string __CTLBL_GRP_MY_ACCOUNT__ = "grpMyAccount";
        private const string __CTLBL_GRP_MESSAGING__ = "grpMessaging";

        public Addin()
        {
           // Turns on visual styles for the Windows Forms message boxes and dialogs before any of
           // them is shown.
           System.Windows.Forms.Application.EnableVisualStyles();

            // Only event wiring happens here; xMobileUI is built when the startup-complete event
            // fires.
            base.OnStartupComplete += new OnStartupCompleteEventHandler(Addin_OnStartupComplete);
            base.OnDisconnection += new OnDisconnectionEventHandler(Addin_OnDisconnection);
        }

        void Addin_OnDisconnection(NetOffice.Tools.ext_DisconnectMode RemoveMode, ref Array custom)
        {
        }

        /// <summary>
        /// Runs once Excel finishes starting; setExcelApp and setCustomAppName act on the instance
        /// created just before them.
        /// </summary>
        void Addin_OnStartupComplete(ref Array custom)
        {
            // initialize main Add-In
            xMobileApp = new Fenvirel.xlMessenger.UI.xMobileUI();

            // set the ExcelApp object
            xMobileApp.setExcelApp(this.Application);

            // set the custom Application Name
            xMobileApp.setCustomAppName(appName);
        }

        /// <summary>
        /// Handles errors raised while running the Add-In's methods
        /// </summary>
        /// <param name="methodKind">the kind of method in which the error was raised</param>
        /// <param name="exception">the exception which was raised during execution</param>
        protected override void OnError(NetOffice.Tools.ErrorMethodKind methodKind, Exception exception)
        {
            // Shows the method kind and the exception message in a box captioned with appName;
            // unlike RegisterErrorHandler below, the stack trace is not shown.
            MessageBox.Show("An error has occured in " + methodKind.ToString() + ", " + exception.Message, appName);
        }

        /// <summary>
        /// registers a static method which will be called by all Wrappers when events of late bindings are occured
        /// </summary>
        /// <remarks>use events on early bindings</remarks>
        [RegisterErrorHandler]
        public static void RegisterErrorHandler(NetOffice.Tools.RegisterErrorMethodKind methodKind, Exception exception)
        {
            // Shows the stack trace instead of the message, under the same appName caption.
            MessageBox.Show("An error occured in " + methodKind.ToString() + "; " + exception.StackTrace, appName);
        }

        /// <summary>
        /// Returns the label of the Buttons and Groups in the Add-In.
        /// </summary>
        /// <param name="control">Ribbon control element</param>
        public string getLabel(NetOffice.OfficeApi.IRibbonControl control)
        {
            string lbl = "";

            // Example: for the id btnLogin the label is Login while authed is false and Logout
            // once it is true; any other id, including the groups, gets Default Label.
            if (control.Id == Addin.__CTLBL_BTN_LOGIN__)
            {
                if (!this.authed)
                {
                    lbl = Addin.LBL_LOGIN;
                }
                else
                {
                    lbl = Addin.LBL_LOGOUT;
                }
            }
            else
            {
                lbl = "Default Label";
            }

            return lbl;
        }

        /// <summary>
        /// Callback for the SMS Messaging Ribbon control
        /// </summary>
        public void rc_SendSMS(NetOffice.OfficeApi.IRibbonControl ribbonControl)
        {
            // Each rc_ callback below follows this pattern: it forwards to xMobileApp and turns
            // any exception into a box captioned by xMobileUI.getAppName; this one alone uses the
            // exclamation icon, while the others use the error icon.
            try
            {
                xMobileApp.sendSMS();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message , xMobileUI.getAppName(),
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        public void rc_sendSMSFromSessionMessage(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.sendSMSFromSessionMessages();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(),
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        public void rc_SendVoiceMessage()
        {
        }

        public void rc_SessionMessagesReport(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.sessionMessagesReport();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(),
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }            
        }

        public void rc_SpecificMessageReport(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.specificMessageReport();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(),
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        public void rc_SessionMessages(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.sessionMessages();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(),
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }                        
        }

        public void rc_ScheduledMessages(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.scheduledMessages();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(),
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }            
        }

        public void rc_creditBalance(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.creditBalance();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(),
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }            
        }

        public void rcGotoWebsite(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.gotoWebsite();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(), 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }            
        }

        public void rc_Login(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                // This local, not the authed field, decides whether the ribbon is refreshed, so a
                // failed or cancelled login leaves the controls as they are.
                bool authed = xMobileApp.authenticate();

                if (authed == true)
                {
                    refreshControls();
                }
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(), 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        public void rcUserGuide(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.userGuide();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(), 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }            
        }

        public void rcAbout(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.about();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(), 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }            
        }

        public void rcLogout(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                // Button2 (No) is the default, so pressing Enter keeps the session.
                DialogResult result = MessageBox.Show("Are you sure you want to terminate your session?",
                    xMobileUI.getAppName(), MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                    MessageBoxDefaultButton.Button2);

                // Logout and the refresh run only on Yes; No closes the box with nothing changed.
                if (result == DialogResult.Yes)
                {
                    xMobileApp.logout();

                    refreshControls();
                }                
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(), 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }            
        }

        private void refreshControls()
        {
            try
            {
                // Invalidating these five ids makes Office call their callbacks, such as
                // isControlVisible, again, so the login button, the logout button and the three
                // groups change visibility to match the new session state.
                base.RibbonUI.InvalidateControl(Addin.__CTLBL_BTN_LOGIN__);
                base.RibbonUI.InvalidateControl(Addin.__CTLBL_BTN_LOGOUT__);
                base.RibbonUI.InvalidateControl(Addin.__CTLBL_GRP_MESSAGING__);
                base.RibbonUI.InvalidateControl(Addin.__CTLBL_GRP_REPORTING__);
                base.RibbonUI.InvalidateControl(Addin.__CTLBL_GRP_MY_ACCOUNT__);
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(), 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Before xMobileApp exists, and for any id not listed, the answer is false, so every
        /// listed control starts hidden until startup completes. Example: once authenticated() is
        /// true, the login button is hidden and the logout button and the three groups are shown;
        /// when it is false, the reverse holds.
        /// </summary>
        public bool isControlVisible(NetOffice.OfficeApi.IRibbonControl control)
        {
            if (xMobileApp != null)
            {
                switch (control.Id)
                {
                    case __CTLBL_BTN_LOGIN__:
                        return !xMobileApp.authenticated();
                    case __CTLBL_BTN_LOGOUT__:
                        return xMobileApp.authenticated();
                    case __CTLBL_GRP_MESSAGING__: 
                        return xMobileApp.authenticated();
                    case __CTLBL_GRP_MY_ACCOUNT__:
                        return xMobileApp.authenticated();
                    case __CTLBL_GRP_REPORTING__:
                        return xMobileApp.authenticated();
                    default:
                        break;
                }
            }

            return false;
        }

        public void rc_Host(NetOffice.OfficeApi.IRibbonControl ribbon)
        {
            try
            {
                xMobileApp.hostServerSettings();
            }
            catch (Exception exp)
            {
                MessageBox.Show(exp.Message, xMobileUI.getAppName(), 
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
    }
}

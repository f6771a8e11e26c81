/*
 * Signs a user in against a configured host. A login dialog loops until it is dismissed, an
 * attempt is cancelled, or one succeeds. Each attempt runs an AuthRequest on a background
 * AsyncWorker while a modal progress dialog blocks the UI thread. setHost, setScheme and setPort
 * must all be called before authenticate, or validateAuthValues throws. A successful sign-in
 * stores the profile both in this object and in Global.AuthProfile, and terminate clears both.
 */
using System;
using System.Windows.Forms;
using Fenvirel.Notify;
using Fenvirel.Notify.Store;
using Fenvirel.Notify.Enums;
using Fenvirel.Notify.Request;
using System.Threading;

namespace Fenvirel.xlMessenger.UI {
    internal class Authentication {
        private String _scheme;
        private String _host;
        private int _port;
        private bool _authed;
        private AuthProfile _authProfile;
        private AsyncWorker _asyncWorker;

        internal Authentication() {
        }

        internal void setHost(String host) {
            if (String.IsNullOrEmpty(host)) throw new Exception("Invalid connection host for authentication.");
            _host = host;
        }

        internal void setPort(int port) {
            if (port <= 0) throw new Exception("Invalid connection port for authentication.");
            _port = port;
        }

        internal void setScheme(String scheme) {
            if (String.IsNullOrEmpty(scheme)) throw new Exception("Invalid connection scheme for authentication.");
            _scheme = scheme;
        }

        private void validateAuthValues() {
            if (String.IsNullOrEmpty(_host)) throw new Exception("Connection host domain has not been set for authentication.");
            if (String.IsNullOrEmpty(_scheme)) throw new Exception("Connection scheme has not been set for authentication.");
            if (_port <= 0) throw new Exception("Connection port has not been set for authentication.");
        }

        /// <summary>
        /// Returns false when the login dialog is not confirmed or the attempt is cancelled, and
        /// true only when the worker ends without Cancelled or Error. Any error is shown, and the
        /// loop asks for credentials again.
        /// </summary>
        internal bool authenticate() {
            validateAuthValues();
            // Disposed once the loop is left, by any of its returns or its break.
            using (LoginDlg login = new LoginDlg())
            while (true) {
                try {
                    if (login.ShowDialog() != DialogResult.OK) return false;

                    _asyncWorker = new AsyncWorker();
                    _asyncWorker.WorkerSupportsCancellation = true;
                    _asyncWorker.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(asyncWorker_RunCompleted);
                    _asyncWorker.Progress.onCancelRequest += new ProgressDlg.CancelRequest(asyncWorker_OnCancelRequest);
                    _asyncWorker.DoWork += new System.ComponentModel.DoWorkEventHandler(asyncWorker_DoWork);
                    _asyncWorker.Progress.Title = "Account Login - " + Global.AppName;
                    _asyncWorker.Progress.ProgressText = "Authenticating...";
                    // DoWork unpacks this array by position: progress dialog, login, password.
                    object[] args = { _asyncWorker.Progress, login.Login, login.Password };
                    _asyncWorker.RunWorkerAsync(args);
                    // Blocks until asyncWorker_RunCompleted or the cancel handler closes the
                    // dialog. Only then are the worker's Cancelled and Error flags read.
                    _asyncWorker.Progress.ShowDialog();

                    if (_asyncWorker.Cancelled) return false;

                    if (_asyncWorker.Error) {
                        MessageBox.Show("Error: " + _asyncWorker.ErrorMsg, Global.AppName, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        continue;
                    }

                    break;
                }
                catch (Exception ex) {
                    MessageBox.Show(ex.Message, Global.AppName, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    continue;
                }
            }
            return true;
        }

        private void asyncWorker_DoWork(Object sender, System.ComponentModel.DoWorkEventArgs e) {
            AsyncWorker worker = sender as AsyncWorker;
            // Cleared at the start of every run, so a flag left from an earlier attempt cannot end
            // this one.
            worker.Cancelled = false;
            try {
                object[] args = e.Argument as object[];
                ProgressDlg progress = args[0] as ProgressDlg;
                String login = args[1] as String;
                String password = args[2] as String;

                while (!progress.IsHandleCreated) Thread.Sleep(100);

                progress.Invoke(new MethodInvoker(() => {
                    progress.ProgressText = "Authenticating...";
                }));

                Thread.Sleep(1000);

                AuthRequest req = new AuthRequest();
                req.setHostEx(_host);
                // The scheme is compared without regard to case. For example, "https" selects a
                // secure connection on _port, and "http" does not.
                req.useSecureConnectionEx(_scheme.ToLower() == ConnectionSettings._PTCL_HTTPS_.ToLower(), _port);
                req.setAuthModel(AuthModel.PORTAL_PASS);
                req.setAuthLogin(login);
                req.setAuthPassword(password);
                xMobileUI.setSecurityProtocol();

                AuthProfile profile = req.authenticate();
                // Set only once authenticate returns without throwing and the sign-in was not
                // cancelled meanwhile, so a failed or cancelled attempt leaves the earlier state
                // unchanged.
                if (worker.CancellationPending) return;
                _authProfile = profile;
                _authed = true;
                Global.AuthProfile = _authProfile;

                Thread.Sleep(800);
            }
            catch (RequestException x) {
                // Failures are recorded on the worker instead of thrown, so authenticate can read
                // Error and ErrorMsg and prompt again.
                worker.setError(x.Message);
            }
            catch (Exception x) {
                worker.setError(x.Message);
            }
        }

        /// <summary>
        /// Runs when the progress dialog requests cancellation. Cancelled is set before the dialog
        /// is closed, so authenticate sees it as soon as ShowDialog returns and returns false.
        /// </summary>
        private void asyncWorker_OnCancelRequest(Object sender) {
            ProgressDlg progress = sender as ProgressDlg;
            progress.Invoke(new MethodInvoker(() => {
                progress.ProgressText = "Cancelling...";
            }));
            _asyncWorker.Cancelled = true;
            _asyncWorker.CancelAsync();
            _asyncWorker.Progress.Close();
        }

        private void asyncWorker_RunCompleted(Object sender, System.ComponentModel.RunWorkerCompletedEventArgs e) {
            AsyncWorker worker = (AsyncWorker)sender;

            // Closing here unblocks the progress ShowDialog call in authenticate.
            worker.Progress.Close();
        }

        internal AuthProfile getAuthProfile() { return _authProfile; }

        internal void terminate() {
            // After this call, authenticated() returns false and getAuthProfile() returns null.
            _authProfile = null;
            _authed = false;
            Global.AuthProfile = null;
        }

        internal bool authenticated() { return _authed; }
    }
}

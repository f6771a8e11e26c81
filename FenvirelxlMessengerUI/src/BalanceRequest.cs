/*
 * Fetches the account's credit balance on a background worker while a modal marquee progress
 * dialog blocks the caller. The caller sets AuthProfile, calls sendRequest, then reads
 * getBalanceInfo. sendRequest validates the profile, starts the worker and waits in ShowDialog
 * until the completion handler closes the dialog. Errors caught inside the worker are recorded on
 * it and rethrown on the calling thread.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using Fenvirel.Notify.Response;
using Fenvirel.Notify.Store;
using Fenvirel.Notify.Request;

namespace Fenvirel.xlMessenger.UI
{
    class BalanceRequest
    {
        private AuthProfile _authProfile;
        private AsyncWorker _asyncWorker;
        private CreditBalanceResponse _balanceResponse;


        #region Custom Types And Properties

        internal AuthProfile AuthProfile
        {
            set { _authProfile = value; }
        }

        #endregion


        #region Private Methods

        private void validateRequest()
        {
            if (_authProfile == null)
                throw new Exception("Invalid authentication profile data.");

            if (!_authProfile.authenticated())
                throw new Exception("Request is not authenticated.");
        }        

        #endregion


        #region Public Methods

        /// <summary>
        /// Null until a request has finished and the service returned a CreditBalanceResponse; the
        /// as cast also yields null for any other response type.
        /// </summary>
        internal CreditBalanceResponse getBalanceInfo()
        {
            return _balanceResponse;
        }

        /// <summary>
        /// Returns true when the worker finished without being cancelled and false when it was
        /// cancelled; throws when the profile is missing or unauthenticated, or when the request
        /// failed.
        /// </summary>
        internal bool sendRequest()
        {
            validateRequest();

            //Create the async worker object.
            _asyncWorker = new AsyncWorker();
            _asyncWorker.WorkerSupportsCancellation = true;
            _asyncWorker.DoWork += new DoWorkEventHandler(requestBalanceAsync);
            _asyncWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(requestBalanceCompleted);
            //Prepare the progress dialog.
            _asyncWorker.Progress.AllowCancel = true;
            _asyncWorker.Progress.Style = ProgressBarStyle.Marquee;
            _asyncWorker.Progress.Text = "Balance Request - " + xMobileUI.getAppName();
            _asyncWorker.Progress.ProgressText = "Requesting credit balance...";

            //Run the worker.
            object[] args = new object[] { _asyncWorker };
            // The worker passes itself in the argument array so the DoWork handler can record
            // errors on it.
            _asyncWorker.RunWorkerAsync(args);

            //Open the progress dialog.
            _asyncWorker.Progress.ShowDialog();

            //Check for the occurrence of errors.
            if (_asyncWorker.Error)
                throw new Exception(_asyncWorker.ErrorMsg);

            if (_asyncWorker.Cancelled)
                return false;
            else
                return true;
        }

        #endregion


        private void requestBalanceAsync(object sender, DoWorkEventArgs e)
        {
            object[] args = e.Argument as object[];
            AsyncWorker worker = args[0] as AsyncWorker;

            try
            {
                CreditBalanceRequest balanceRequest = new CreditBalanceRequest(_authProfile);
                _balanceResponse = balanceRequest.submit() as CreditBalanceResponse;
            }
            catch (Exception ex)
            {
                // Only the message is kept; sendRequest wraps it in a new Exception once the
                // dialog has closed.
                worker.setError(ex.Message);
            }
        }

        private void requestBalanceCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            AsyncWorker worker = sender as AsyncWorker;
            // Closing the dialog ends the ShowDialog call in sendRequest, which then inspects the
            // worker's state.
            worker.Progress.Close();
        }
    }
}

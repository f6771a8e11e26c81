/*
 * Requests a delivery report for a message template on a background worker behind a modal progress
 * dialog. It asks for either the plain template report or, when message IDs are supplied, a
 * destinations report for those IDs. Callers set AuthProfile and TemplateId, optionally
 * MessageIds, then call submit and read Response. submit validates the settings, starts the
 * worker, blocks in ShowDialog until the completion handler closes the dialog, and then rethrows
 * any error the worker recorded.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.ComponentModel;
using Fenvirel.Notify.Request;
using Fenvirel.Notify.Response;
using Fenvirel.Notify.Store;

namespace Fenvirel.xlMessenger.UI
{
    /// <summary>
    /// This class provides methods and properties to initiate message reporting
    /// requests, using the Notify .NET API.
    /// </summary>
    class MessageReportingRequest
    {
        private AuthProfile _authProfile;
        private string _templateId;
        private List<string> _messageIds;
        /// <summary>
        /// Chooses the request type. Assigning MessageIds turns it on, even for an empty list,
        /// which validate then rejects. The IsDestinationsReportRequest setter can change it
        /// afterwards, so the order of assignment matters.
        /// </summary>
        private bool _isDestsReport;
        private MessageResponse _messageResponse;


        #region Public Custom Types And Properties

        internal AuthProfile AuthProfile
        {
            set { _authProfile = value; }
        }

        internal string TemplateId
        {
            set { _templateId = value; }
        }

        internal List<string> MessageIds
        {
            set { 
                _messageIds = value;
                _isDestsReport = true;
            }
        }

        /// <summary>
        /// Setting this true without MessageIds makes validate throw; setting it false after
        /// MessageIds keeps the IDs but sends the plain template report.
        /// </summary>
        internal bool IsDestinationsReportRequest
        {
            set { _isDestsReport = value; }
        }

        /// <summary>
        /// Null before submit has completed, after a failed request, or when the service's response
        /// is not a MessageResponse.
        /// </summary>
        internal MessageResponse Response
        {
            get
            {
                if (_messageResponse != null)
                    return _messageResponse;
                
                return null;
            }
        }

        #endregion


        #region Private Methods

        private void validate()
        {
            //Check if authentication profile is valid and authenticated.
            if (_authProfile == null)
                throw new Exception("Invalid authentication profile for sending request.");

            if(!_authProfile.authenticated())
                throw new Exception("Request has not been authenticated.");

            //Check template identifier.
            if (String.IsNullOrEmpty(_templateId))
                throw new Exception("Message template identifier has not been set.");

            // The background request sends these IDs with the template ID for a destinations
            // report.
            if (_isDestsReport)
            {
                //Check if the identifiers of the messages to get report for, are valid.
                if (_messageIds == null || _messageIds.Count == 0)
                    throw new Exception("Message IDs have not been set for destinations report request.");
            }
        }

        #endregion


        #region Public Methods

        /// <summary>
        /// Returns true when the worker finished without being cancelled and false when it was
        /// cancelled; throws on invalid settings or when the request failed, carrying the worker's
        /// recorded message.
        /// </summary>
        internal bool submit()
        {
            validate();

            //Create the async worker object.
            AsyncWorker worker = new AsyncWorker();
            worker.WorkerSupportsCancellation = true;
            worker.DoWork += new DoWorkEventHandler(requestMessageReportAsync);
            worker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(requestMessageReportCompleted);
            //Prepare the progress dialog.
            worker.Progress.AllowCancel = true;
            worker.Progress.Style = ProgressBarStyle.Marquee;
            worker.Progress.Text = "Message Report - " + xMobileUI.getAppName();
            worker.Progress.ProgressText = "Requesting message report...";

            //Run the worker.
            object[] args = new object[] { worker };
            // The worker passes itself in the argument array so the handler can record errors on
            // it.
            worker.RunWorkerAsync(args);

            //Open the progress dialog.
            worker.Progress.ShowDialog();

            //Check for the occurrence of errors.
            if (worker.Error)
                throw new Exception(worker.ErrorMsg);

            if (worker.Cancelled)
                return false;
            else
                return true;
        }

        #endregion


        #region Event Handlers For The Async Worker Object

        private void requestMessageReportAsync(object sender, DoWorkEventArgs e)
        {
            object[] args = e.Argument as object[];
            AsyncWorker worker = args[0] as AsyncWorker;

            try
            {
                // A destinations report sends both the template ID and the message IDs; the early
                // return keeps the plain template report from also running.
                if (_isDestsReport)
                {
                    DestinationsDeliveryRequest destsReq = new DestinationsDeliveryRequest(_authProfile);
                    destsReq.setTemplateId(_templateId);
                    destsReq.setDestinations(_messageIds);
                    _messageResponse = destsReq.submit() as MessageResponse;
                    return;
                }

                MessageDeliveryRequest deliveryReq = new MessageDeliveryRequest(_authProfile);
                deliveryReq.setTemplateId(_templateId);
                _messageResponse = deliveryReq.submit() as MessageResponse;
            }
            catch (Exception ex)
            {
                // The exception is not rethrown here; submit turns the recorded message into a new
                // Exception after the dialog closes.
                worker.setError(ex.Message);
            }
        }

        private void requestMessageReportCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            AsyncWorker worker = sender as AsyncWorker;
            // Closing the dialog releases the ShowDialog call in submit.
            worker.Progress.Close();
        }

        #endregion
    }
}

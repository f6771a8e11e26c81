/*
 * Carries the outcome of a message submission to event handlers: the service response, the
 * composer used and the template ID. The internal constructor rejects a null composer but accepts
 * a null response or template ID. The parameterless constructor is private, so every instance is
 * built through the internal one.
 */
using System;
using Fenvirel.Notify.Response;
using Fenvirel.Notify.Compose;

namespace Fenvirel.xlMessenger.UI
{
    class MessageSubmittedEventArgs : EventArgs
    {
        private MessageResponse _response;
        private MessageComposer _composer;
        private string _templateId;


        private MessageSubmittedEventArgs(){}


        internal MessageSubmittedEventArgs(MessageResponse response, MessageComposer composer, string templateId)
        {
            if (composer == null)
                throw new Exception("Invalid message composer object for submitted messages event.");

            _response = response;
            _composer = composer;
            _templateId = templateId;
        }

        #region Custom Types And Properties

        internal MessageResponse Response
        {
            get { return _response; }
        }

        internal MessageComposer Composer
        {
            get { return _composer; }
        }

        internal string TemplateId
        {
            get { return _templateId; }
        }

        #endregion
    }
}

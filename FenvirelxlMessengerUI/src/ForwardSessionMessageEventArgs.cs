/*
 * Event data carrying one SessionMessage, set once at construction and exposed read-only through
 * the Message property.
 */
namespace Fenvirel.xlMessenger.UI
{
    using System;

    internal class ForwardSessionMessageEventArgs : EventArgs
    {
        private SessionMessage _message;

        internal ForwardSessionMessageEventArgs(SessionMessage sessMessage)
        {
            _message = sessMessage;
        }

        internal SessionMessage Message
        {
            get { return _message; }
        }
    }
}

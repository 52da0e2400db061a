/*
 * Carries one text message as event data; it is set at construction and only readable afterwards.
 */
using System;

namespace USB_Checker
{
    public class CMessageArgs : EventArgs
    {
        private string _message;
        public CMessageArgs(string message) 
        { 
            _message = message;
        }
        public string Message
        {
            get { return _message; }
        }
    }
}

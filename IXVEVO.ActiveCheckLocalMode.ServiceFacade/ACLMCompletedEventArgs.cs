/*
 * Immutable outcome of an asynchronous run: an error or null, a cancellation flag and the caller's
 * state object, all set once in the constructor and exposed through read-only properties.
 */
using System;
using System.Security.Permissions;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    [Serializable, HostProtection(SecurityAction.LinkDemand, SharedState = true)]
    public class ACLMCompletedEventArgs : EventArgs
    {
        private Exception error;
        private bool cancelled;
        private object userState;

        public ACLMCompletedEventArgs(Exception error, bool cancelled, object userState)
        {
            this.error = error;
            this.cancelled = cancelled;
            this.userState = userState;
        }

        /// <summary>
        /// Throw a exception.
        /// </summary>
        protected void RaisedExceptionIfNecessary()
        { 
            // Derived classes can call this before reading their own results; a stored error is
            // thrown as-is, and a null error lets the call return without effect.
            if (error != null)
            { 
                throw error; 
            }
        }

        public Exception Error
        {
            get { return error; }
        }

        public bool Cancelled
        {
            get { return cancelled; }
        }

        public object UserState
        {
            get { return userState; }
        }
    }
}

/*
 * Sealed exception type whose constructors hand a message and an optional inner exception to
 * Exception, adding no state.
 */
using System;
using System.Runtime.Serialization;
namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    [Serializable]
    public sealed class UpdatingFailedException : Exception
    {
        /// <summary>
        /// Called by the runtime when a serialized instance is read back.
        /// </summary>
        private UpdatingFailedException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
        public UpdatingFailedException(string message) : base(message)
        {
        }
        public UpdatingFailedException()
        {
        }
        public UpdatingFailedException(string message, Exception innerException) : base(message, innerException)
        {
        }

    }
}

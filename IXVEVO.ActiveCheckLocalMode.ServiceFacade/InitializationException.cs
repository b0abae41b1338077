/*
 * Sealed exception type carrying only a message and an optional inner exception, both handed to
 * Exception.
 */
using System;
using System.Runtime.Serialization;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{

    [Serializable]
    public sealed class InitializationException : Exception
    {
        /// <summary>
        /// Lets the runtime rebuild a serialized instance from its stored data.
        /// </summary>
        private InitializationException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
        public InitializationException(string message) : base(message)
        {
        }
        public InitializationException()
        {
        }
        public InitializationException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}

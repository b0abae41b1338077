/*
 * Sealed exception type with no state of its own; each constructor forwards its arguments to
 * Exception.
 */
using System;
using System.Runtime.Serialization;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    [Serializable]
    public sealed class HPDObjectFailedException : Exception
    {
        /// <summary>
        /// Used by the runtime to restore an instance from serialized data.
        /// </summary>
        private HPDObjectFailedException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
        public HPDObjectFailedException(string message) : base(message)
        {
        }
        public HPDObjectFailedException()
        {
        }
        public HPDObjectFailedException(string message, Exception innerException) : base(message, innerException)
        {
        }

    }
}

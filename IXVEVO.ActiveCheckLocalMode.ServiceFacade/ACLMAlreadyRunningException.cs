/*
 * Sealed exception type with no state of its own; each constructor passes its arguments straight
 * to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    [Serializable]
    public sealed class ACLMAlreadyRunningException : Exception
    {
        /// <summary>
        /// Called by the runtime to rebuild a serialized instance from its stored data.
        /// </summary>
        private ACLMAlreadyRunningException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
        public ACLMAlreadyRunningException(string message) : base(message)
        {
        }
        public ACLMAlreadyRunningException()
        {
        }
        public ACLMAlreadyRunningException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}

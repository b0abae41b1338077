/*
 * Exception that HPAsset throws, with the original error as inner exception, when launching,
 * running or releasing the executable fails.
 */
using System;
using System.Runtime.Serialization;

namespace IXVEVO.ActiveCheckLocalMode.ServiceFacade
{
    [Serializable]
    public sealed class HPAssetFailedException : Exception
    {
        /// <summary>
        /// Called by the runtime to rebuild a serialized instance.
        /// </summary>
        private HPAssetFailedException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
        public HPAssetFailedException(string message) : base(message)
        {
        }
        public HPAssetFailedException()
        {
        }
        public HPAssetFailedException(string message, Exception innerException) : base(message, innerException)
        {
        }

    }
}

/*
 * An exception type with no state of its own: its public constructors forward the message and
 * inner exception to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace brilevio.Licensing.Utilities
{
    [Serializable]
    public class ServerReachedWithNonSuccessErrorCodeException : Exception
    {
        public ServerReachedWithNonSuccessErrorCodeException()
        {

        }

        public ServerReachedWithNonSuccessErrorCodeException(string message) : base(message)
        {

        }

        public ServerReachedWithNonSuccessErrorCodeException(string message, Exception inner) : base(message, inner)
        {

        }

        /// <summary>
        /// Together with [Serializable], this lets runtime serialization rebuild the exception from
        /// SerializationInfo.
        /// </summary>
        protected ServerReachedWithNonSuccessErrorCodeException(SerializationInfo info, StreamingContext context) :
            base(info, context)
        {

        }
    }
}

using System;

namespace CalraVia.Core.Exceptions
{
    /// <summary>
    /// The application's own exception: a message, an error code or both.
    /// </summary>
    [Serializable]
    public class BTException : Exception
    {
        #region Constants

        /// <summary>
        /// Error code: a device configuration parameter is not valid
        /// </summary>
        public const int glcErrInvalDevConfigParam = 10002;

        /// <summary>
        /// Error code: the error is told by the message text
        /// </summary>
        public const int glcErrString = 10003;

        #endregion

        #region Constructors

        public BTException()
        {
        }

        public BTException(string message)
            : base(message)
        {
        }

        public BTException(int code)
            : base(String.Format("Error code {0}", code))
        {
            HResult = code;
        }

        public BTException(int code, string message)
            : base(message)
        {
            HResult = code;
        }

        public BTException(int code, Exception innerException)
            : base(String.Format("Error code {0}", code), innerException)
        {
            HResult = code;
        }

        #endregion
    }
}

using System;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>An error raised by the class library with its numeric code.</summary>
    public class SILException : Exception
    {
        public SILException(string message) : base(message) { }
        public SILException(int errorCode, string message) : base(message) { ErrorCode = errorCode; }
        public SILException(string message, Exception inner) : base(message, inner) { }

        public int ErrorCode { get; set; }
        public string ErrorDescription => Message;

        /// <summary>Error codes raised by the pages for common failures.</summary>
        public enum CommonErrorCodes
        {
            /// <summary>The signed-on user of the session could not be loaded.</summary>
            CouldNotVerifyIdentity = 2050
        }
    }
}

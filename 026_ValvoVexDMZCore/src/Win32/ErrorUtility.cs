using System;
using System.ComponentModel;

namespace ValvoVex.DMZ.Core.Win32
{
    public static class ErrorUtility
    {
        /// <summary>
        /// A failed Windows API call: what was attempted, the system error code and its text.
        /// </summary>
        public class WinAPIException : Exception
        {
            public WinAPIException(string message, int systemErrorCode)
                : base(message)
            {
                SystemErrorCode = systemErrorCode;
                SystemErrorDescription = new Win32Exception(systemErrorCode).Message;
            }

            public int SystemErrorCode { get; private set; }

            public string SystemErrorDescription { get; private set; }
        }
    }
}

/*
 * Builds an exception message with String.Format, so literal braces in the format string must be
 * doubled.
 */
using System;

namespace Priveren.Common.Util
{
    /// <summary>
    /// Generic exception wrapper.
    /// </summary>
    public class SimpleException : System.ApplicationException
    {
        public SimpleException(String msg, params object[] data) : base(
            String.Format(msg,data))
        {
        }
    }
}

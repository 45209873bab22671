using System;
using System.Web;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>What AS2Receiver.aspx takes from the globals: the application state (its MDN table) and the key of its MDN files.</summary>
    public partial class SILGlobals
    {
        /// <summary>The application state of the site (null outside a web request).</summary>
        public HttpApplicationState MyApplicationState => MyApplication;

        /// <summary>
        /// The hash of organization 0 that, with the application key, makes the key of the MDN
        /// files. The code keeps that key to itself: this fails plainly.
        /// </summary>
        public string GetOrg0Hash()
        {
            throw new NotSupportedException("The key of organization 0 is not available here");
        }
    }

    /// <summary>Keys of the server's own encryption (hidden in the code): none is given here, each fails plainly.</summary>
    public static class Crypt
    {
        public static string aiApplication => throw new NotSupportedException("The application key is not available here");
    }

    public partial class SILUtility
    {
        /// <summary>The text's characters as bytes, one each (ISO-8859-1), as the raw request headers are written.</summary>
        public byte[] StrToBuf(string text)
        {
            return System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(text ?? string.Empty);
        }
    }
}

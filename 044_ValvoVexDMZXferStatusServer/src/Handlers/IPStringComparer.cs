using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace ValvoVex.DMZ.XferStatusServer.Handlers
{
    /// <summary>
    /// Used to sort IP strings - we don't want things like "10" to sort after "9" as string :(
    /// </summary>
    class IPStringComparer : IComparer<object>
    {
        /// <summary>
        /// Ordering: valid IP addresses first, compared by their bytes; then strings that are not
        /// IPs, compared as strings; then null.
        /// </summary>
        public int Compare(object x, object y)
        {
            string xStr = (string)x;
            string yStr = (string)y;

            bool xIsNull = xStr is null;
            bool yIsNull = yStr is null;

            if (ShouldBeComparedAsNulls(xIsNull, yIsNull, out int result))
                return result;


            // Both strings are parsed up front; ShouldBeComparedAsStrings decides whether the
            // parsed addresses get used.
            var xIsIp = IPAddress.TryParse(xStr, out IPAddress xIp);
            var yIsIp = IPAddress.TryParse(yStr, out IPAddress yIp);

            if (ShouldBeComparedAsStrings(xIsIp, yIsIp, xStr, yStr, out result))
                return result;
            else
                return CompareIps(xIp, yIp);

        }

        private static bool ShouldBeComparedAsStrings(bool xIsIp, bool yIsIp, string xStr, string yStr, out int compareResult)
        {
            compareResult = 0;
            if (!xIsIp && !yIsIp)
            {
                compareResult = Comparer<string>.Default.Compare(xStr, yStr);
                return true;
            }

            // A non-IP string sorts after any address.
            if (!xIsIp)
            {
                compareResult = 1;
                return true;
            }

            if (!yIsIp)
            {
                compareResult = -1;
                return true;
            }

            return false;
        }

        private static bool ShouldBeComparedAsNulls(bool xIsNull, bool yIsNull, out int compareResult)
        {
            compareResult = 0;
            if (xIsNull && yIsNull)
            {
                compareResult = 0;
                return true;
            }

            if (xIsNull)
            {
                compareResult = 1;
                return true;
            }

            if (yIsNull)
            {
                compareResult = -1;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Both addresses must be non-null; the caller only reaches here after both strings parsed.
        /// </summary>
        public int CompareIps(IPAddress xIp, IPAddress yIp)
        {

            var xBytes = xIp.GetAddressBytes();
            var yBytes = yIp.GetAddressBytes();

            // If the two addresses are different types, we can't perform
            // meaningful pairwise comparisons, so we'll just handle that by
            // comparing lengths.
            if (xBytes.Length == yBytes.Length)
            {
                return xBytes.Zip(yBytes, (x, y) => CompareInts(x, y)).Aggregate(0, (acc, val) => acc != 0 ? acc : val);
            }

            // Neither of these values can be negative, so I think it's safe to
            // do the more specific "- length" subtraction instead of the regular
            // "compare" we generally only see in this file and, indeed, this
            // project :)
            return xBytes.Length - yBytes.Length;
        }

        public int CompareInts(int x, int y)
        {
            return Comparer<int>.Default.Compare(x, y);
        }
    }
}

using System;
using System.Net;
using System.Net.Sockets;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// A number of utilities for working with IPAddress objects
    /// and providing the ability to remap IPv6 addresses into a
    /// short form (suppressed leading zeros) shortest form (which
    /// removes a sequence of 0:0:0..:0 across a maximum number of
    /// IPv6 parts.
    /// </summary>
    public static class IPAddressUtilities
    {
        /// <summary>
        /// These values are only compared by name. Their numbers are not used as a sign.
        /// </summary>
        private enum TestResult
        {
            OneGreaterThanTwo = -1,
            Equal = 0,
            TwoGreaterThanOne = 1
        }

        /// <summary>
        /// Examines the ipString argument and returns true if it represents
        /// an IP address, and otherwise false.
        /// </summary>
        /// <param name="ipString"></param>
        /// <returns></returns>
        public static bool IsIPAddress(string ipString)
        {
            var Addr = (IPAddress)null;
            return IPAddress.TryParse(ipString, out Addr);
        }


        /// <summary>
        /// Transforms an IPv6 IP Address to a form in which
        /// leading zeros are suppressed but the address is
        /// otherwise the same.
        /// </summary>
        /// <param name="Addr"></param>
        /// <returns></returns>
        public static string ToLongIPv6String(IPAddress Addr)
        {
            if (Addr.AddressFamily == AddressFamily.InterNetworkV6)
            {
                byte[] Bytes = Addr.GetAddressBytes();
                System.Text.StringBuilder Str = new System.Text.StringBuilder();
                for (int i = 0; i < 16; i = i + 2)
                {
                    if (Str.Length > 0) Str.Append(":");
                    // Every byte gets two digits, so each group is four lower-case hex digits. For
                    // example, ::1 becomes 0000:0000:0000:0000:0000:0000:0000:0001.
                    Str.Append(Bytes[i].ToString("X").PadLeft(2, '0'));
                    Str.Append(Bytes[i + 1].ToString("X").PadLeft(2, '0'));
                }
                return Str.ToString().ToLower();
            }
            else
            {
                return Addr.ToString();
            }
        }



        /// <summary>
        /// Transforms an IPv6 IP Address to a form in which
        /// leading zeros are suppressed and remaining zero values
        /// ('0') are replaced with the single character '0'.
        /// </summary>
        /// <param name="Addr"></param>
        /// <returns></returns>
        public static string ToShortIPv6String(IPAddress Addr)
        {
            if (Addr.AddressFamily == AddressFamily.InterNetworkV6)
            {
                string LongForm = ToLongIPv6String(Addr);
                System.Text.StringBuilder Str = new System.Text.StringBuilder();
                foreach (string s in LongForm.Split(":".ToCharArray()))
                {
                    // Leading zeros are stripped but one digit is kept, so "0000" becomes "0" and
                    // "0db8" becomes "db8".
                    string a = s;
                    while ((a.StartsWith("0") && a.Length > 1)) a = a.Substring(1);
                    if (Str.Length > 0) Str.Append(":");
                    Str.Append(a);
                }
                return Str.ToString().ToLower();
            }
            else
            {
                return Addr.ToString();
            }
        }

        /// <summary>
        /// Transforms an IPv6 IP Address to a form in which
        /// leading zeros are suppressed and the maximum number
        /// of consecutive zero ('0') parts are replaced by a
        /// single double-colon '::' which represents such
        /// omitted parts.
        /// </summary>
        /// <param name="Addr"></param>
        /// <returns></returns>
        public static string ToShortShortIPv6String(IPAddress Addr)
        {
            if (Addr.AddressFamily == AddressFamily.InterNetworkV6)
            {
                string ShortForm = ToShortIPv6String(Addr);
                // After the short form, a group starting with '0' is exactly "0". Dropping that
                // digit leaves a leading ':', so a zero run at the start can be found like any
                // other.
                if (ShortForm.StartsWith("0")) ShortForm = ShortForm.Substring(1);
                System.Text.StringBuilder Search = new System.Text.StringBuilder(":");
                // The search grows as ":0:", ":0:0:", and so on, up to the longest run of zero
                // groups present. IndexOf then picks the first occurrence of that run.
                while (true)
                {
                    if (ShortForm.Contains(Search.ToString() + @"0:"))
                    {
                        Search.Append(@"0:");
                    }
                    else break;
                }
                if (ShortForm.StartsWith(":") && ShortForm.IndexOf(Search.ToString()) != 0) ShortForm = "0" + ShortForm;
                // There are no zero groups and no leading one, so there is nothing to compress.
                if (Search.Length == 1 && !ShortForm.StartsWith(":")) return ShortForm;
                // The "zzzz" marker, which hex output cannot contain, pins the replacement to the
                // chosen run; a plain Replace would collapse every occurrence.
                // "2001:db8:0:0:0:0:0:1" gives "2001:db8::1", and ":0:0:0:0:0:0:1" gives "::1".
                return ShortForm.Insert(ShortForm.IndexOf(Search.ToString()), "zzzz").Replace("zzzz" + Search.ToString(), "::");
            }
            else
            {
                return Addr.ToString();
            }
        }

        /// <summary>
        /// Returns true when Addr1 is at or above Addr2 in numeric order.
        /// </summary>
        public static bool IsGreaterThanOrEqualTo(IPAddress Addr1, IPAddress Addr2)
        {
            var Result = CompareAddresses(Addr1, Addr2);
            return (Result == TestResult.OneGreaterThanTwo) || (Result == TestResult.Equal);
        }

        public static bool IsLessThanOrEqualTo(IPAddress Addr1, IPAddress Addr2)
        {
            var Result = CompareAddresses(Addr1, Addr2);
            return (Result == TestResult.TwoGreaterThanOne) || (Result == TestResult.Equal);
        }

        private static TestResult CompareAddresses(IPAddress addr1, IPAddress addr2)
        {
            // This throws for mixed families, so callers must check the family first.
            if (addr1.AddressFamily != addr2.AddressFamily) throw new ArgumentException("Cannot compare addresses of different families");
            if (addr1.Equals(addr2)) return TestResult.Equal;
            var bytes1 = addr1.GetAddressBytes();
            var bytes2 = addr2.GetAddressBytes();
            // Address bytes are most significant first, so the first differing byte decides the
            // numeric order.
            for (int i = 0; i < bytes1.Length; i++)
            {
                if (bytes1[i] > bytes2[i]) return TestResult.OneGreaterThanTwo;
                if (bytes2[i] > bytes1[i]) return TestResult.TwoGreaterThanOne;
            }
            return TestResult.Equal;
        }

        /// <summary>
        /// Checks if the host value matches the mask value, where the mask
        /// could be a regex-styled mask such as "192.168.17.*" or
        /// "192.168.34.207-99".  Syntax supported here are the asterisk ('*')
        /// which will match any sequence of characters and the hyphen ('-')
        /// which separates two numeric values that specify a range bound.
        /// </summary>
        /// <param name="mask"></param>
        /// <param name="host"></param>
        /// <returns></returns>
        public static bool MaskMatchesWithoutDNS(string mask, string host)
        {
            var X = false;
            // A case-insensitive exact match wins before any parsing.
            if (mask.ToLower() == host.ToLower())
            {
                X = true;
            }
            else if (@"*" == mask)
            {
                X = true;
            }
            else if (mask.IndexOfAny(new char[] { ':', '*', '-' }) >= 0
               || host.IndexOfAny(new char[] { ':', '*', '-' }) >= 0)
            {
                //ok - See if there is a range specificed here.  The only valid syntax
                //     uses RangeHyphen seperators.  Let's examine both.
                var Am = AddressMask.Parse(mask);
                if (Am is MatchAllMask) // Probably not necessary since we catch @"*" earlier, but for completeness -
                    X = true;
                else if (Am is HostnameMask)
                {
                    if (Am.IsMatch(host)) X = true;
                }
                else if (Am is IPAddressRange)
                {
                    // A host that is not an IP literal never matches a range, because no name
                    // lookup is done.
                    var IPR = (IPAddressRange)Am;
                    var Addr = (IPAddress)null;
                    if (IPAddress.TryParse(host, out Addr)
                    && IPR.IsInThisRange(Addr))
                        X = true;
                }
                else
                {
                    var Addr = (IPAddress)null;
                    if (IPAddress.TryParse(host, out Addr))
                    {
                        if (Am.IsMatch(ToShortIPv6String(Addr)))
                            X = true;
                    }
                }
            }
            else
            {
                X = mask.ToLower() == host.ToLower();
            }
            return X;
        }
    }
}

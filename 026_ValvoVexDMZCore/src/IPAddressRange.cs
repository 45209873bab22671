using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Collections.Generic;
using System.Globalization;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Version of IPAddressAllowRule that allows an IP Address to be
    /// tested against a range.
    /// </summary>
    public class IPAddressRange : IAddressMask
    {

        public const string MAX_IPV4 = @"255.255.255.255";
        public const string MAX_IPV6 = @"ffff:ffff:ffff:ffff:ffff:ffff:ffff:ffff";
        public const string MIN_IPV4 = @"0.0.0.0";
        public const string MIN_IPV6 = @"::0";
        /// <summary>
        /// Representation of the starting IP address in an IPAddressRange.
        /// The starting and ending address must be of the same address
        /// family (i.e. IPv4 & IPv4 or IPv6/IPv6 only).
        /// </summary>
        public readonly IPAddress StartingAddress;
        /// <summary>
        /// Representation of the ending IP address in an IPAddressRange.
        /// The starting and ending address must be of the same address
        /// family (i.e. IPv4 & IPv4 or IPv6/IPv6 only).
        /// </summary>
        public readonly IPAddress EndingAddress;
        // Set for ranges parsed from a pattern, where each octet (IPv6: each group) is bounded separately.
        private bool OctetPattern;
        /// <summary>
        /// Property to report the address family of the instance, which will
        /// be the same for both the starting and ending address properties.
        /// </summary>
        public AddressFamily RangeAddressFamily
        {
            get
            {
                // This is also the ending address's family, since the constructor enforces it.
                return StartingAddress.AddressFamily;
            }
        }

        /// <summary>
        /// Constructor.  The starting and ending address must be of the same
        /// address family (IPv4 and IPv6).
        /// </summary>
        /// <param name="StartingAddress"></param>
        /// <param name="EndingAddress"></param>
        public IPAddressRange(IPAddress StartingAddress, IPAddress EndingAddress)
        {
            // Mixed families would make every later comparison throw, so they are rejected up
            // front. A null endpoint throws NullReferenceException here.
            if (StartingAddress.AddressFamily != EndingAddress.AddressFamily)
            {
                throw new ArgumentException(
                    @"IPAddressRange endpoints must be of the same address family");
            }
            this.StartingAddress = StartingAddress;
            this.EndingAddress = EndingAddress;
        }

        /// <summary>
        /// IsInThisRange is a method which accepts an IPAddress object which
        /// is evaluated to whether it is within the bounds represented by the
        /// starting and ending properties of the instance (inclusive of those
        /// addresses).  Addresses in another address family will never match.
        /// </summary>
        /// <param name="Addr"></param>
        /// <returns></returns>
        public bool IsInThisRange(IPAddress Addr)
        {
            if (OctetPattern && Addr.AddressFamily == RangeAddressFamily)
            {
                var a = Addr.GetAddressBytes();
                var s = StartingAddress.GetAddressBytes();
                var e = EndingAddress.GetAddressBytes();
                int w = a.Length == 4 ? 1 : 2;
                for (int i = 0; i < a.Length; i += w)
                {
                    int x = a[i], lo = s[i], hi = e[i];
                    if (w == 2) { x = x << 8 | a[i + 1]; lo = lo << 8 | s[i + 1]; hi = hi << 8 | e[i + 1]; }
                    if (x < lo || x > hi) return false;
                }
                return true;
            }
            // The family test must come first, because CompareAddresses throws for mixed families
            // and && stops before reaching it. Both bounds are inclusive.
            return (Addr.AddressFamily == RangeAddressFamily)
               && (IPAddressUtilities.IsGreaterThanOrEqualTo(
                       Addr, StartingAddress))
               && (IPAddressUtilities.IsLessThanOrEqualTo(
                       Addr, EndingAddress));
        }

        /// <summary>
        /// IsMatch is method which accepts a string which is evaluated according
        /// to whether it represents an IPAddress which falls in the range bounded
        /// by the starting and ending addresses of this range instance (inclusion
        /// boundaries according to the endpoint values represented by the
        /// starting and ending properties).
        /// </summary>
        /// <param name="Address"></param>
        /// <returns></returns>
        public bool IsMatch(string Address)
        {
            var Addr = (IPAddress)null;
            // A string that is not an address yields false instead of throwing.
            return (IPAddress.TryParse(Address, out Addr))
                && IsInThisRange(Addr);
        }

        /// <summary>
        /// Parse is a static method that creates an IPAddressRange object
        /// using a parsed string representation.
        /// </summary>
        /// <param name="RangeString"></param>
        /// <returns></returns>
        public static IPAddressRange Parse(string RangeString)
        {
            // Any string containing '.' is read as IPv4, even if it also has ':'. A null string
            // throws NullReferenceException, which TryParse also turns into false.
            if (RangeString.Contains(@"."))
                return IPv4RangeFromString(RangeString);
            else if (RangeString.Contains(@":"))
                return IPv6RangeFromString(RangeString);
            else
                throw new ArgumentException(
                    @"Unknown IPAddressRange string format");
        }

        /// <summary>
        /// TryParse is a static method that will return a value of true if
        /// the supplied RangeString argument's parsed value is a valid range
        /// representation.  Otherwise, a false value is returned.
        /// </summary>
        /// <param name="RangeString"></param>
        /// <returns></returns>
        public static bool TryParse(string RangeString)
        {
            var Range = (IPAddressRange)null;
            return TryParse(RangeString, out Range);
        }

        /// <summary>
        /// TryParse method allows evaluation of the RangeString argument
        /// as an IPAddressRange, returning the result through the
        /// RangeObject argument.
        /// </summary>
        /// <param name="RangeString"></param>
        /// <param name="RangeObject"></param>
        /// <returns></returns>
        public static bool TryParse(string RangeString, out IPAddressRange RangeObject)
        {
            try
            {
                // Every failure, including null input, is reported as false with a null range, and
                // the cause is discarded.
                RangeObject = Parse(RangeString);
                return true;
            }
            catch
            {
                RangeObject = null;
                return false;
            }
        }

        private static IPAddressRange IPv4RangeFromString(string IPv4Range)
        {
            // Only this exact form gives the full IPv4 range.
            if (IPv4Range == @"*.*.*.*") return new IPAddressRange(IPAddress.Parse(MIN_IPV4), IPAddress.Parse(MAX_IPV4));
            var start = new byte[4] { 0, 0, 0, 0 };
            var end = new byte[4] { 0, 0, 0, 0 };
            try
            {
                // At least four dot-separated parts are required. Fewer throw
                // IndexOutOfRangeException, which is wrapped below.
                string[] bytestrings = IPv4Range.Split(".".ToCharArray());
                for (int i = 0; i < 4; i++)
                {
                    if (bytestrings[i] == "*")
                    {
                        start[i] = 0;
                        end[i] = 255;
                    }
                    else if (bytestrings[i].Contains("-"))
                    {
                        string[] bytetuple = bytestrings[i].Split("-".ToCharArray());
                        // Values above 255 overflow in ToByte, and the string is reported as not a
                        // range.
                        start[i] = Convert.ToByte(Convert.ToInt32(bytetuple[0]));
                        end[i] = Convert.ToByte(Convert.ToInt32(bytetuple[1]));

                    }
                    else
                    {
                        start[i] = end[i] = Convert.ToByte(Convert.ToInt32(bytestrings[i]));
                    }
                }
                var range = new IPAddressRange(new IPAddress(start), new IPAddress(end));
                range.OctetPattern = true;
                return range;
            }
            catch (Exception e)
            {
                throw new ArgumentException("Argument is not an address range", e);
            }
        }

        private static IPAddressRange IPv6RangeFromString(string IPv6Range)
        {
            if (IPv6Range == @"*:*:*:*:*:*:*:*") return new IPAddressRange(IPAddress.Parse(MIN_IPV6), IPAddress.Parse(MAX_IPV6));
            var start = new List<string>();
            var end = new List<string>();
            try
            {
                // iterate through as a string first
                foreach (var bytestring in IPv6Range.Split(":".ToCharArray()))
                {

                    // Each empty part comes from "::" and marks where the zero groups go.
                    if (bytestring == "")
                    {
                        start.Add(bytestring); end.Add(bytestring);
                    }
                    else if (bytestring == "*")
                    {
                        // "*" spans a whole 16-bit group, from bytes 00 00 to FF FF.
                        start.Add(0.ToString("X")); start.Add(0.ToString("X"));
                        end.Add(255.ToString("X")); end.Add(255.ToString("X"));
                    }
                    else if (bytestring.Contains("-"))
                    {
                        string[] bytetuple = bytestring.Split("-".ToCharArray());
                        // Each end of "a-b" is a full group, split into its high and low byte.
                        string[] bytesubtuple = SplitIPv6AddressGroup(bytetuple[0]);
                        start.Add(bytesubtuple[0]); start.Add(bytesubtuple[1]);
                        bytesubtuple = SplitIPv6AddressGroup(bytetuple[1]);
                        end.Add(bytesubtuple[0]); end.Add(bytesubtuple[1]);
                    }
                    else
                    {
                        string[] bytetuple = SplitIPv6AddressGroup(bytestring);
                        start.Add(bytetuple[0]); start.Add(bytetuple[1]);
                        end.Add(bytetuple[0]); end.Add(bytetuple[1]);
                    }
                }
                // Empty markers are inserted at the first one until there are 16 byte entries,
                // which expands "::". For "fe80::1", the entries fe,80,"",00,01 get 11 more
                // markers. With no "::" and fewer than 16 entries, Insert(-1) throws and the
                // string is not a range.
                while (start.Count < 16)
                {
                    start.Insert(start.IndexOf(""), "");
                    end.Insert(end.IndexOf(""), "");
                }

                var startbytes = new byte[16];
                var endbytes = new byte[16];
                for (int i = 0; i < 16; i++)
                {
                    // Markers stand for zero bytes. Every other entry is parsed as hex.
                    if (start[i] == "") startbytes[i] = 0; else startbytes[i] = byte.Parse(start[i], NumberStyles.HexNumber);
                    if (end[i] == "") endbytes[i] = 0; else endbytes[i] = byte.Parse(end[i], NumberStyles.HexNumber);
                }

                var range = new IPAddressRange(new IPAddress(startbytes), new IPAddress(endbytes));
                range.OctetPattern = true;
                return range;
            }
            catch (Exception e)
            {
                throw new ArgumentException("Argument is not an address range", e);
            }
        }

        private static string[] SplitIPv6AddressGroup(string IPv6AddressGroup)
        {
            // Padding turns "1" into "0001", giving bytes "00" and "01".
            IPv6AddressGroup = IPv6AddressGroup.PadLeft(4, '0');
            return new string[] { IPv6AddressGroup.Substring(0, 2), IPv6AddressGroup.Substring(2, 2) };
        }
    }
}

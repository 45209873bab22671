using System.Net;

namespace ValvoVex.DMZ.Core
{
    public static class IPUtility
    {
        /// <summary>
        /// True when the port is a usable TCP/UDP port number (1-65535), or also 0 when allowed.
        /// </summary>
        public static bool IsValidIpPortRange(int port, bool allowZero)
        {
            return (allowZero ? port >= 0 : port >= 1) && port <= IPEndPoint.MaxPort;
        }

        /// <summary>
        /// True when the host is a loopback address or the name "localhost".
        /// </summary>
        public static bool IsLoopBackIP(string host)
        {
            if (string.IsNullOrWhiteSpace(host))
                return false;
            host = host.Trim();
            if (string.Equals(host, "localhost", System.StringComparison.OrdinalIgnoreCase))
                return true;
            return IPAddress.TryParse(host, out IPAddress address) && IPAddress.IsLoopback(address);
        }
    }
}

/*
 * Creates a new, unconnected ICAP client for the given server address on each call.
 */
using System;

namespace ValvoVex.Net.Icap
{
    public class IcapClientFactory : IIcapClientFactory
    {
        public IIcapClient GetClient(Uri serverUri)
        {
            return new IcapClient(serverUri);
        }
    }
}

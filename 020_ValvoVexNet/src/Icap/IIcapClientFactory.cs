/*
 * Declares a factory that returns an IIcapClient for a given server Uri.
 */
using System;

namespace ValvoVex.Net.Icap
{
    public interface IIcapClientFactory
    {
        IIcapClient GetClient(Uri serverUri);
    }
}

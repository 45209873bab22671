/*
 * Exposes the HttpRequestMessage of the request being handled.
 */
using System.Net.Http;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public interface ICurrentHttpRequestProvider
    {
        HttpRequestMessage CurrentMessage { get; }
    }
}

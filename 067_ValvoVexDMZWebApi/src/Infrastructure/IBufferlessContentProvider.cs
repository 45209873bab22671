/*
 * Supplies the HttpContent to use for a given request message.
 */
using System.Net.Http;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public interface IBufferlessContentProvider
    {
        HttpContent GetContent(HttpRequestMessage request);
    }
}

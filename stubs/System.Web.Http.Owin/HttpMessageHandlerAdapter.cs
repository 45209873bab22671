// Stand-in for the Microsoft.AspNet.WebApi.Owin NuGet package, which cannot be restored here (the
// Owin package it needs is not served). Web API itself is the real Microsoft.AspNet.WebApi.Core
// package: this is only the adapter that app.UseWebApi(config) puts into the OWIN pipeline
// (written from its caller, 067 Startup).

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Owin;
using System.Web.Http.Routing;
using Microsoft.Owin;

namespace System.Web.Http.Owin
{
    /// <summary>
    /// Hands each OWIN request to a Web API HttpServer as an HttpRequestMessage (method, URL,
    /// headers, body, user) and copies the HttpResponseMessage back. A request no Web API route
    /// matches goes on to the next middleware.
    /// </summary>
    public class HttpMessageHandlerAdapter : OwinMiddleware
    {
        private const string NoRouteMatchedKey = "MS_NoRouteMatched";

        private readonly HttpConfiguration _configuration;
        private readonly HttpMessageInvoker _invoker;

        public HttpMessageHandlerAdapter(OwinMiddleware next, HttpConfiguration configuration)
            : base(next)
        {
            _configuration = configuration ?? throw new ArgumentNullException(nameof(configuration));
            _invoker = new HttpMessageInvoker(new HttpServer(configuration), true);
        }

        public override async Task Invoke(IOwinContext context)
        {
            HttpRequestMessage request = CreateRequest(context);
            HttpResponseMessage response = null;
            try
            {
                response = await _invoker.SendAsync(request, context.Get<CancellationToken>("owin.CallCancelled"));

                if (response.StatusCode == HttpStatusCode.NotFound && request.Properties.ContainsKey(NoRouteMatchedKey))
                {
                    await Next.Invoke(context);
                    return;
                }

                await CopyResponse(response, context.Response);
            }
            finally
            {
                request.Dispose();
                response?.Dispose();
            }
        }

        private HttpRequestMessage CreateRequest(IOwinContext context)
        {
            IOwinRequest owinRequest = context.Request;
            var request = new HttpRequestMessage(new HttpMethod(owinRequest.Method), owinRequest.Uri);

            Stream body = owinRequest.Body ?? Stream.Null;
            if (body.CanSeek)
            {
                body.Position = 0;
            }
            request.Content = new StreamContent(new NonClosingStream(body));

            foreach (var header in owinRequest.Headers)
            {
                if (!request.Headers.TryAddWithoutValidation(header.Key, header.Value))
                {
                    request.Content.Headers.TryAddWithoutValidation(header.Key, header.Value);
                }
            }

            request.Properties["MS_OwinEnvironment"] = context.Environment;
            request.Properties["MS_OwinContext"] = context;
            var httpContextBase = context.Get<HttpContextBase>(typeof(HttpContextBase).FullName);
            if (httpContextBase != null)
            {
                request.Properties["MS_HttpContext"] = httpContextBase;
            }

            string pathBase = owinRequest.PathBase.Value;
            var requestContext = new HttpRequestContext
            {
                Configuration = _configuration,
                Principal = owinRequest.User,
                VirtualPathRoot = string.IsNullOrEmpty(pathBase) ? "/" : pathBase,
                IsLocal = context.Get<bool>("server.IsLocal"),
                Url = new UrlHelper(request),
                IncludeErrorDetail = _configuration.IncludeErrorDetailPolicy == IncludeErrorDetailPolicy.Always,
            };
            request.SetRequestContext(requestContext);
            return request;
        }

        private static async Task CopyResponse(HttpResponseMessage response, IOwinResponse owinResponse)
        {
            owinResponse.StatusCode = (int)response.StatusCode;
            owinResponse.ReasonPhrase = response.ReasonPhrase;

            foreach (var header in response.Headers)
            {
                ((IDictionary<string, string[]>)owinResponse.Headers)[header.Key] = header.Value.ToArray();
            }

            HttpContent content = response.Content;
            if (content == null)
            {
                owinResponse.Headers.Set("Content-Length", "0");
                return;
            }

            foreach (var header in content.Headers)
            {
                ((IDictionary<string, string[]>)owinResponse.Headers)[header.Key] = header.Value.ToArray();
            }
            await content.CopyToAsync(owinResponse.Body);
        }

        /// <summary>
        /// Web API disposes request content; the OWIN request body belongs to the host.
        /// </summary>
        private sealed class NonClosingStream : Stream
        {
            private readonly Stream _inner;

            public NonClosingStream(Stream inner)
            {
                _inner = inner;
            }

            public override bool CanRead => _inner.CanRead;
            public override bool CanSeek => _inner.CanSeek;
            public override bool CanWrite => false;
            public override long Length => _inner.Length;

            public override long Position
            {
                get => _inner.Position;
                set => _inner.Position = value;
            }

            public override void Flush()
            {
            }

            public override int Read(byte[] buffer, int offset, int count) => _inner.Read(buffer, offset, count);

            public override Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken)
                => _inner.ReadAsync(buffer, offset, count, cancellationToken);

            public override long Seek(long offset, SeekOrigin origin) => _inner.Seek(offset, origin);

            public override void SetLength(long value) => throw new NotSupportedException();

            public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();
        }
    }
}

namespace Owin
{
    public static class WebApiAppBuilderExtensions
    {
        public static IAppBuilder UseWebApi(this IAppBuilder builder, HttpConfiguration configuration)
        {
            return builder.Use(typeof(HttpMessageHandlerAdapter), configuration);
        }
    }
}

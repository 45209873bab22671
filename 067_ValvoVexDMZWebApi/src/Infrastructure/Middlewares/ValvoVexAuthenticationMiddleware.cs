/*
 * An OWIN middleware that lets error data set by later components reshape the token endpoint's
 * responses. Requests whose path has no "/token" pass straight through. For the rest, the response
 * body is swapped for an in-memory buffer before the downstream pipeline runs. Afterwards, a 400
 * response whose headers yield error data from GetValvovexError gets that data's status code and a
 * JSON body built from its error model; any other response has its buffered body copied out
 * unchanged. The original body stream is restored on every path, including when downstream throws.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using Microsoft.Owin;
using Newtonsoft.Json;
using System.Net.Http;
using ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling;
using ValvoVex.DMZ.WebApi.Auth.Signon.ErrorHeaders;

namespace ValvoVex.DMZ.WebApi.Infrastructure.Middlewares
{
    public class ValvoVexAuthenticationMiddleware : OwinMiddleware
    {
        public ValvoVexAuthenticationMiddleware(OwinMiddleware next)
            : base(next)
        {
        }

        public override async Task Invoke(IOwinContext context)
        {
            //Bypasses after the AuthorizationServerProvider.GrantCustomExtension and AuthorizationServerProvider.GrantResourceOwnerCredentials method in AuthorizationServerProvider.cs
            if (context.Request.Uri.LocalPath.IndexOf("/token", StringComparison.OrdinalIgnoreCase) == -1)
            {
                await Next.Invoke(context);
                return;
            }

            var originalResponse = context.Response;
            Stream originalResponseStream = originalResponse.Body;

            var responseBuffer = new MemoryStream();
            // The body is swapped before Next runs so that everything written downstream lands in
            // the buffer and can still be replaced.
            originalResponse.Body = responseBuffer;

            try
            {
                await Next.Invoke(context);
            }
            catch (Exception)
            {
                // Whatever was written before the exception is flushed and the real stream is
                // restored before rethrowing, so outer middlewares write to the real response.
                responseBuffer.Position = 0;
                await responseBuffer.CopyToAsync(originalResponseStream);

                originalResponse.Body = originalResponseStream;
                throw;
            }

            
            SignonErrorHeadersDto errorData = context.Response.Headers.GetValvovexError();
            if (context.Response.StatusCode == 400 && errorData != null)
            {
                // Convert.ToInt16 throws if ErrorStatus cannot be converted to a 16-bit integer.
                context.Response.StatusCode = Convert.ToInt16(errorData.ErrorStatus);

                // In this branch the buffered body from downstream is dropped, and only the
                // serialized error model is sent.
                var content = new StringContent(JsonConvert.SerializeObject(errorData.GetErrorModel()));
                Stream customResponseStream = await content.ReadAsStreamAsync();

                await customResponseStream.CopyToAsync(originalResponseStream);

                originalResponse.ContentType = "application/json";
                originalResponse.ContentLength = customResponseStream.Length;
                originalResponse.Body = originalResponseStream;
            }
            else
            {
                // Rewind first, since the buffer's position is left at its end after the
                // downstream writes.
                responseBuffer.Position = 0;
                await responseBuffer.CopyToAsync(originalResponseStream);
                originalResponse.Body = originalResponseStream;
            }
        }
    }
}

/*
 * OWIN middleware that runs the rest of the pipeline and turns exceptions into JSON error
 * responses. The authorization, bad-request and forbidden exceptions map to 401, 400 and 403 with
 * their own message, and ArgumentNullException also maps to 400. Any other exception becomes a 500
 * with a generic message, and only that case is logged. When the downstream call completes
 * normally, the response is left untouched.
 */
using ValvoVex.DMZ.Core;
using Microsoft.Owin;
using Newtonsoft.Json;
using System;
using System.Threading.Tasks;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling
{
    public class ValvoVexExceptionMiddleware : OwinMiddleware
    {
        private ILogger _logger;

        public ValvoVexExceptionMiddleware(OwinMiddleware next, ILogger logger)
            : base(next)
        {
            _logger = logger;
        }

        public async override Task Invoke(IOwinContext context)
        {
            var errorMessage = string.Empty;
            // Starts true and is cleared only after Next completes, so every catch branch leaves
            // it set.
            var exceptionCaught = true;

            try
            {
                await Next.Invoke(context);
                exceptionCaught = false;
            }
            catch (ValvoVexAuthorizationException auth)
            {
                context.Response.StatusCode = 401;
                errorMessage = auth.Message;
            }
            catch (ValvoVexBadRequestException bad)
            {
                context.Response.StatusCode = 400;
                errorMessage = bad.Message;
            }
            catch (ValvoVexForbiddenException forbidden)
            {
                context.Response.StatusCode = 403;
                errorMessage = forbidden.Message;
            }
            catch (ArgumentNullException arg)
            {
                context.Response.StatusCode = 400;
                errorMessage = arg.Message;
            }
            catch (Exception ex)
            {
                context.Response.StatusCode = 500;
                errorMessage = "Internal Server Error";
                // The full exception text goes to the log, while the client sees only the generic
                // message.
                _logger.LogMessage(LogLev.Error, ex.ToString());
            } 

            if (exceptionCaught)
            {
                context.Response.ContentType = "application/json";
                // Body is an object with one errorMessage field; e.g. a forbidden exception yields
                // 403 with its message there.
                await context.Response.WriteAsync(JsonConvert.SerializeObject(new { errorMessage }));
            }
        }
    }
}

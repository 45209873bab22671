/*
 * Web API exception handler that rethrows the caught exception instead of building a response.
 */
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http.ExceptionHandling;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling
{
    public class ValvoVexApiExceptionHandler : ExceptionHandler
    {
        public override Task HandleAsync(ExceptionHandlerContext context, CancellationToken cancellationToken)
        {
            // ExceptionDispatchInfo keeps the original stack trace while the exception leaves the
            // Web API pipeline.
            ExceptionDispatchInfo.Capture(context.Exception).Throw();
            return base.HandleAsync(context, cancellationToken);
        }
    }
}

/*
 * Web API exception logger that passes each reported exception to the injected SILDebug instance.
 */
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http.ExceptionHandling;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling
{
    public class ValvoVexApiExceptionLogger : ExceptionLogger
    {
        private SILDebug _silDebug;

        public ValvoVexApiExceptionLogger(SILDebug silDebug)
        {
            _silDebug = silDebug;
        }
        
        public override Task LogAsync(ExceptionLoggerContext context, CancellationToken cancellationToken)
        {
            // The logger's own type name is used as the path, not the failing controller or
            // action.
            var path = GetType().Name;
            var ex = context.Exception;

            _silDebug.LogException(path, ex);

            return base.LogAsync(context, cancellationToken);
        }
    }
}

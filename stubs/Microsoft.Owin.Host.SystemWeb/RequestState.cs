using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Web;

namespace Microsoft.Owin.Host.SystemWeb
{
    using AppFunc = Func<IDictionary<string, object>, Task>;

    /// <summary>
    /// One request's run of the pipeline across the ASP.NET events: which event runs now, where a
    /// stage marker paused the pipeline, and the signal that lets ASP.NET go on.
    /// </summary>
    internal class RequestState
    {
        private const string ItemKey = "Microsoft.Owin.Host.SystemWeb.RequestState";
        private const string EnvironmentKey = "Microsoft.Owin.Host.SystemWeb.RequestState";

        private readonly object _sync = new object();
        private readonly HttpApplication _application;
        private readonly HttpContext _context;
        private TaskCompletionSource<object> _eventDone;
        private Action _resume;
        private bool _passedThrough;

        public RequestState(HttpContext context, HttpApplication application, OwinHttpModule owner)
        {
            _application = application;
            _context = context;
            Owner = owner;
            Environment = new SystemWebEnvironment(context);
            Environment.SetRaw(EnvironmentKey, this);
            context.Items[ItemKey] = this;
        }

        public OwinHttpModule Owner { get; }

        public SystemWebEnvironment Environment { get; }

        public int CurrentEvent { get; private set; }

        public int ResumeEvent { get; private set; } = -1;

        /// <summary>
        /// The pipeline answered the request itself.
        /// </summary>
        public bool Answered { get; private set; }

        public static RequestState From(HttpContext context)
        {
            return context.Items[ItemKey] as RequestState;
        }

        public static RequestState From(IDictionary<string, object> environment)
        {
            return environment is SystemWebEnvironment web ? web.GetRaw(EnvironmentKey) as RequestState : null;
        }

        public Task Start(AppFunc app, int eventIndex)
        {
            TaskCompletionSource<object> done = BeginEvent(eventIndex);
            Task chain;
            try
            {
                chain = app(Environment);
            }
            catch (Exception ex)
            {
                var failed = new TaskCompletionSource<object>();
                failed.SetException(ex);
                chain = failed.Task;
            }
            chain.ContinueWith(ChainCompleted, TaskContinuationOptions.ExecuteSynchronously);
            return done.Task;
        }

        public Task Resume(int eventIndex)
        {
            TaskCompletionSource<object> done = BeginEvent(eventIndex);
            Action resume;
            lock (_sync)
            {
                resume = _resume;
                _resume = null;
                ResumeEvent = -1;
            }
            resume?.Invoke();
            return done.Task;
        }

        /// <summary>
        /// Called by a stage marker: the rest of the pipeline waits for a later event, and the
        /// current event ends.
        /// </summary>
        public Task PauseUntil(int eventIndex, Func<Task> rest)
        {
            var resumed = new TaskCompletionSource<object>();
            TaskCompletionSource<object> done;
            lock (_sync)
            {
                ResumeEvent = eventIndex;
                _resume = () =>
                {
                    Task next;
                    try
                    {
                        next = rest();
                    }
                    catch (Exception ex)
                    {
                        resumed.TrySetException(ex);
                        return;
                    }
                    next.ContinueWith(t =>
                    {
                        if (t.IsFaulted)
                        {
                            resumed.TrySetException(t.Exception.InnerExceptions);
                        }
                        else if (t.IsCanceled)
                        {
                            resumed.TrySetCanceled();
                        }
                        else
                        {
                            resumed.TrySetResult(null);
                        }
                    }, TaskContinuationOptions.ExecuteSynchronously);
                };
                done = _eventDone;
            }
            done.TrySetResult(null);
            return resumed.Task;
        }

        /// <summary>
        /// The pipeline reached its end: ASP.NET goes on with the request's own handler.
        /// </summary>
        public void PassThrough()
        {
            TaskCompletionSource<object> done;
            lock (_sync)
            {
                _passedThrough = true;
                done = _eventDone;
            }
            Environment.ApplyResponseHeaders();
            done.TrySetResult(null);
        }

        public void ApplyResponseHeaders()
        {
            Environment.ApplyResponseHeaders();
        }

        private TaskCompletionSource<object> BeginEvent(int eventIndex)
        {
            var done = new TaskCompletionSource<object>();
            lock (_sync)
            {
                CurrentEvent = eventIndex;
                _eventDone = done;
            }
            return done;
        }

        private void ChainCompleted(Task chain)
        {
            TaskCompletionSource<object> done;
            bool passedThrough;
            lock (_sync)
            {
                done = _eventDone;
                passedThrough = _passedThrough;
            }

            if (chain.IsFaulted)
            {
                done.TrySetException(chain.Exception.InnerExceptions);
                return;
            }

            if (!passedThrough)
            {
                // The request's own handler is replaced by one that does nothing, and the module
                // ends the request again at its next event.
                Answered = true;
                Environment.ApplyResponseHeaders();
                _context.Handler = AnsweredHandler.Instance;
                _application.CompleteRequest();
            }
            done.TrySetResult(null);
        }
    }

    /// <summary>
    /// Stands in for the request's own handler once the OWIN pipeline has answered.
    /// </summary>
    internal sealed class AnsweredHandler : IHttpHandler
    {
        public static readonly AnsweredHandler Instance = new AnsweredHandler();

        public bool IsReusable => true;

        public void ProcessRequest(HttpContext context)
        {
        }
    }
}

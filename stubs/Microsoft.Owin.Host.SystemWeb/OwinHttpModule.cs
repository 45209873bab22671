using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Web;

namespace Microsoft.Owin.Host.SystemWeb
{
    using AppFunc = Func<IDictionary<string, object>, Task>;

    /// <summary>
    /// Runs the OWIN pipeline inside the ASP.NET request: the first segment at the first marked
    /// stage's event, each later segment at its own event. A pipeline that answers the request
    /// ends it (CompleteRequest); one that reaches its end lets the ASP.NET handler run.
    /// </summary>
    public sealed class OwinHttpModule : IHttpModule
    {
        public void Init(HttpApplication application)
        {
            OwinAppContext app = OwinApplication.Instance;
            if (app.App == null)
            {
                return;
            }

            application.AddOnAuthenticateRequestAsync(Begin(application, app, 0), End);
            application.AddOnPostAuthenticateRequestAsync(Begin(application, app, 1), End);
            application.AddOnAuthorizeRequestAsync(Begin(application, app, 2), End);
            application.AddOnPostAuthorizeRequestAsync(Begin(application, app, 3), End);
            application.AddOnResolveRequestCacheAsync(Begin(application, app, 4), End);
            application.AddOnPostResolveRequestCacheAsync(Begin(application, app, 5), End);
            application.AddOnPostMapRequestHandlerAsync(Begin(application, app, 6), End);
            application.AddOnAcquireRequestStateAsync(Begin(application, app, 7), End);
            application.AddOnPostAcquireRequestStateAsync(Begin(application, app, 8), End);
            application.AddOnPreRequestHandlerExecuteAsync(Begin(application, app, 9), End);
            application.EndRequest += (sender, e) => RequestState.From(((HttpApplication)sender).Context)?.ApplyResponseHeaders();
        }

        private BeginEventHandler Begin(HttpApplication application, OwinAppContext app, int eventIndex)
        {
            return (sender, e, callback, extraData) =>
            {
                HttpContext context = ((HttpApplication)sender).Context;
                RequestState state = RequestState.From(context);
                Task work;
                if (state != null && state.Answered)
                {
                    ((HttpApplication)sender).CompleteRequest();
                    return Completed(callback, extraData);
                }
                if (state == null)
                {
                    if (eventIndex != app.FirstEvent)
                    {
                        return Completed(callback, extraData);
                    }
                    state = new RequestState(context, (HttpApplication)sender, this);
                    work = state.Start(app.App, eventIndex);
                }
                else if (state.Owner == this && state.ResumeEvent == eventIndex)
                {
                    work = state.Resume(eventIndex);
                }
                else
                {
                    return Completed(callback, extraData);
                }
                // Mono's request pipeline only sees CompleteRequest from an event handler that
                // completes before it returns, so the request thread waits for this stage here.
                try
                {
                    work.Wait();
                }
                catch (AggregateException)
                {
                }
                return ToAsyncResult(work, callback, extraData);
            };
        }

        private static void End(IAsyncResult result)
        {
            ((Task)result).GetAwaiter().GetResult();
        }

        private static IAsyncResult Completed(AsyncCallback callback, object extraData)
        {
            var done = new TaskCompletionSource<object>(extraData);
            done.SetResult(null);
            callback?.Invoke(done.Task);
            return done.Task;
        }

        private static IAsyncResult ToAsyncResult(Task work, AsyncCallback callback, object extraData)
        {
            var result = new TaskCompletionSource<object>(extraData);
            work.ContinueWith(t =>
            {
                if (t.IsFaulted)
                {
                    result.TrySetException(t.Exception.InnerExceptions);
                }
                else if (t.IsCanceled)
                {
                    result.TrySetCanceled();
                }
                else
                {
                    result.TrySetResult(null);
                }
                callback?.Invoke(result.Task);
            }, TaskContinuationOptions.ExecuteSynchronously);
            return result.Task;
        }

        public void Dispose()
        {
        }
    }

    /// <summary>
    /// Runs the whole OWIN pipeline as the request's handler (stage markers do not split it); a
    /// request that nothing in the pipeline answers gets 404.
    /// </summary>
    public sealed class OwinHttpHandler : IHttpAsyncHandler
    {
        public bool IsReusable => true;

        public void ProcessRequest(HttpContext context)
        {
            EndProcessRequest(BeginProcessRequest(context, null, null));
        }

        public IAsyncResult BeginProcessRequest(HttpContext context, AsyncCallback callback, object extraData)
        {
            AppFunc app = OwinApplication.Instance.App;
            var environment = new SystemWebEnvironment(context);
            var result = new TaskCompletionSource<object>(extraData);
            Task work;
            try
            {
                work = app != null ? app(environment) : OwinApplication.Instance.Exit(environment);
            }
            catch (Exception ex)
            {
                var failed = new TaskCompletionSource<object>();
                failed.SetException(ex);
                work = failed.Task;
            }
            work.ContinueWith(t =>
            {
                environment.ApplyResponseHeaders();
                if (t.IsFaulted)
                {
                    result.TrySetException(t.Exception.InnerExceptions);
                }
                else
                {
                    result.TrySetResult(null);
                }
                callback?.Invoke(result.Task);
            }, TaskContinuationOptions.ExecuteSynchronously);
            return result.Task;
        }

        public void EndProcessRequest(IAsyncResult result)
        {
            ((Task)result).GetAwaiter().GetResult();
        }
    }
}

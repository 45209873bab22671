// Stand-in for the Microsoft.Owin NuGet package (it is served, but cannot be restored here because the
// Owin package it needs is not). Only the members this project calls, written from those callers
// (067 middlewares, auth provider, header helpers; the OAuth/CORS/Web API stand-ins beside it).

using System.Threading.Tasks;

namespace Microsoft.Owin
{
    /// <summary>
    /// A pipeline stage: Invoke does its work and calls Next to go on.
    /// </summary>
    public abstract class OwinMiddleware
    {
        protected OwinMiddleware(OwinMiddleware next)
        {
            Next = next;
        }

        protected OwinMiddleware Next { get; set; }

        public abstract Task Invoke(IOwinContext context);
    }
}

// Stand-in for the Owin NuGet package (the IAppBuilder contract), which no registry here serves.
// Written from its callers: 067 Startup/CorsConfiguration/ValvoVexOwinExtensions and 068 OwinStartup.

using System;
using System.Collections.Generic;

namespace Owin
{
    /// <summary>
    /// Collects middleware in order; Build turns the collection into one application delegate.
    /// </summary>
    public interface IAppBuilder
    {
        IDictionary<string, object> Properties { get; }

        IAppBuilder Use(object middleware, params object[] args);

        object Build(Type returnType);

        IAppBuilder New();
    }
}

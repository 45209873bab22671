/*
 * Message-only exception that the exception middleware turns into an HTTP 401 response.
 */
using System;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling
{
    public class ValvoVexAuthorizationException : Exception
    {
        public ValvoVexAuthorizationException(string message)
            : base(message)
        {
        }
    }
}

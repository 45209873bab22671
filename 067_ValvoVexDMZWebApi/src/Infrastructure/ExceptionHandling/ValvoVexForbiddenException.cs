/*
 * Message-only exception that the exception middleware turns into an HTTP 403.
 */
using System;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling
{
    public class ValvoVexForbiddenException : Exception
    {
        public ValvoVexForbiddenException(string message)
            : base(message)
        {
        }
    }
}

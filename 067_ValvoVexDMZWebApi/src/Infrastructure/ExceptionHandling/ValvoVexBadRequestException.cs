/*
 * Message-only exception that the exception middleware turns into an HTTP 400.
 */
using System;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Infrastructure.ExceptionHandling
{
    public class ValvoVexBadRequestException : Exception
    {
        public ValvoVexBadRequestException(string message)
            : base(message)
        {
        }
    }
}

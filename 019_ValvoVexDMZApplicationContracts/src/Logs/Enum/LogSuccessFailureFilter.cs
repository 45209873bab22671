/*
 * Outcome filter for logs: Success is 1 and Error 2, with None and Default both 0.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Logs.Enum
{
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum LogSuccessFailureFilter
    {
        None = 0,
        Default = None,
        Success = 1,
        Error = 2
    }
}

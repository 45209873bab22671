/*
 * Size filter direction: LargerOrEqual is 1 and SmallerOrEqual -1, with None and Default both 0.
 */
using System;


namespace ValvoVex.DMZ.Application.Contracts.Logs.Enum
{
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum LogSizeComparisonFilter
    {
        None = 0,
        Default = None,
        LargerOrEqual = 1,
        SmallerOrEqual = -1
    }
}

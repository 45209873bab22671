namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess
{
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum RemoteAccessRulePriorities
    {
        /// <summary>
        /// A lower number means a higher priority.
        /// </summary>
        Highest = 0,
        Middle = 1,
        Lowest = 2,

        // Names other parts use for the same values.
        High = Middle,
        Low = Lowest
    }
}

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess
{
    public enum RemoteAccessRulePriorities
    {
        /// <summary>
        /// A lower number means a higher priority.
        /// </summary>
        Highest = 0,
        Middle = 1,
        Lowest = 2
    }
}

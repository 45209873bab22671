namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum FolderCharSetType
    {
        /// <summary>
        /// -1 defers to the parent folder setting; 0 means no limits.
        /// </summary>
        CheckParentFolder = -1,
        NoRestrictions = 0,
        WindowsNtfs,
        CustomDisallow,
        CustomAllow,

        // Names other parts use for the same values.
        Limited = CustomAllow,
        Custom = CustomDisallow,

        // Used by other parts, with no counterpart above.
        UnicodeNoDotDashSpace = 4
    }
}

namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Stored package kind; drafts and templates are not sent.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum PackageType
    {
        General = 0,

        Draft = 1,

        Template = 2,

        // Names other parts use for the same values.
        Package = General,
        ServerReceived = General,
        Saved = Template
    }
}

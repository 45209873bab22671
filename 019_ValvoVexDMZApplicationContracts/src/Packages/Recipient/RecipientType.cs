namespace ValvoVex.DMZ.Application.Contracts.Packages.Recipient
{
    /// <summary>
    /// Unreg recipients use contact ids with the unreg_ prefix.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum RecipientType
    {
        User,
        Group,
        Unreg,
        Unverified,

        // Names other parts use for the same values.
        UnRegistered = Unreg
    }
}

namespace ValvoVex.DMZ.Application.Contracts.Packages.Recipient
{
    /// <summary>
    /// How a recipient is addressed on a package.
    /// </summary>
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum RecipientRole
    {
        To,
        CC,
        BCC,

        // Names other parts use for the same values.
        Cc = CC,
        Bcc = BCC
    }
}

namespace ValvoVex.DMZ.Application.Contracts.Packages.Recipient
{
    /// <summary>
    /// How a recipient is addressed on a package.
    /// </summary>
    public enum RecipientRole
    {
        To,
        CC,
        BCC
    }
}

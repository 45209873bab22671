namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>An address book entry of an unregistered recipient.</summary>
    public class SILContact
    {
        public string Identifier { get; set; }
        public string Name { get; set; }
        public string Email { get; set; }
        public ValvoVex.DMZ.Application.Contracts.Packages.Recipient.RecipientType Type { get; set; } = ValvoVex.DMZ.Application.Contracts.Packages.Recipient.RecipientType.Unreg;
    }
}

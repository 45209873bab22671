namespace ValvoVex.DMZ.ClassLib.Authentication.Federated
{
    /// <summary>The organization's own SAML service provider (its entity ID and signing/encryption certificates).</summary>
    public class SPInformation : EntityInformation
    {
    }
}

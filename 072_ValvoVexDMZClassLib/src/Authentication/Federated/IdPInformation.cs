using System.Collections.Generic;

namespace ValvoVex.DMZ.ClassLib.Authentication.Federated
{
    /// <summary>A SAML identity provider of the organization (fedidps) with its endpoints (fedidpendpoints) and certificates (fedidpcerts).</summary>
    public class IdPInformation : EntityInformation
    {
        public List<EndpointInformation> SingleSignonEndpoints { get; } = new List<EndpointInformation>();

        public List<EndpointInformation> SingleLogoutEndpoints { get; } = new List<EndpointInformation>();
    }
}

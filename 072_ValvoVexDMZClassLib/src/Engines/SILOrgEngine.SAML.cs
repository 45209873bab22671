using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ValvoVex.DMZ.ClassLib.Authentication.Federated;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The SAML parties of the current organization: its identity providers (fedidps, with
    /// fedidpcerts and fedidpendpoints). The schema keeps no service provider of an organization,
    /// so it has none: SAML is not configured for it (InstGetSAMLSP gives null).
    /// </summary>
    public partial class SILOrgEngine
    {
        public SPInformation InstGetSAMLSP() => null;

        /// <summary>The identity provider of that row ID in the organization, or null.</summary>
        public IdPInformation InstGetSAMLIdP(string idpId) =>
            LoadIdPs("ID=@k", idpId).Find(i => true);

        /// <summary>The identity provider of that entity ID in the organization, or null.</summary>
        public IdPInformation InstGetSAMLIdPByEntityID(string entityId) =>
            string.IsNullOrEmpty(entityId) ? null : LoadIdPs("IdPID=@k", entityId).Find(i => true);

        /// <summary>The organization's service provider (when it has one) and identity providers.</summary>
        public List<EntityInformation> InstGetSAMLEntities(bool reserved, bool reserved2)
        {
            var all = new List<EntityInformation>();
            SPInformation sp = InstGetSAMLSP();
            if (sp != null)
                all.Add(sp);
            all.AddRange(LoadIdPs(null, null));
            return all;
        }

        private List<IdPInformation> LoadIdPs(string where, string key)
        {
            Engine.ClearError();
            var list = new List<IdPInformation>();
            DataTable t = Rows("SELECT * FROM fedidps WHERE InstID=@i" + (where == null ? string.Empty : " AND " + where) + " ORDER BY Name",
                P("@i", User.InstID, "@k", key ?? string.Empty));
            if (t == null)
                return list;
            foreach (DataRow r in t.Rows)
            {
                var idp = new IdPInformation { DatabaseID = S(r, "ID"), Name = S(r, "Name"), EntityID = S(r, "IdPID") };
                string encryptionCert = S(r, "SAMLEncryptionCertID");
                DataTable certs = Rows("SELECT CertData, CertID FROM fedidpcerts WHERE IdPID=@d", P("@d", idp.DatabaseID));
                foreach (DataRow c in certs?.Rows.Cast<DataRow>() ?? new DataRow[0])
                {
                    CertificateInformation info = CertificateInformation.FromText(S(c, "CertData"));
                    if (info == null)
                        continue;
                    if (encryptionCert != "0" && S(c, "CertID") == encryptionCert)
                        idp.EncryptionCertificates.Add(info);
                    else
                        idp.SigningCertificates.Add(info);
                }
                // ServiceType: the metadata element of the endpoint (SingleSignOnService or SingleLogoutService).
                DataTable endpoints = Rows("SELECT Binding, Location, ServiceType FROM fedidpendpoints WHERE IdPID=@d ORDER BY ID", P("@d", idp.DatabaseID));
                foreach (DataRow e in endpoints?.Rows.Cast<DataRow>() ?? new DataRow[0])
                    if (Uri.TryCreate(S(e, "Location"), UriKind.Absolute, out Uri location))
                        (S(e, "ServiceType") == "SingleLogoutService" ? idp.SingleLogoutEndpoints : idp.SingleSignonEndpoints)
                            .Add(new EndpointInformation { EndPoint = location, Binding = EndpointInformation.BindingOf(S(e, "Binding")) });
                list.Add(idp);
            }
            return list;
        }
    }
}

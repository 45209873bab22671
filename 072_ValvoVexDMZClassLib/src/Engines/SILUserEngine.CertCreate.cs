using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// A client certificate the server makes for a user (ViewFile.aspx, transaction
    /// usercreateclientcertreally), made with BouncyCastle (CertificateRequest is missing on Mono).
    /// </summary>
    public partial class SILUserEngine
    {
        /// <summary>Days a made client certificate is valid when the form gives none.</summary>
        public const int DefaultClientCertDays = 365;

        /// <summary>
        /// Makes a client certificate (self-signed, RSA 2048, SHA-256, for client authentication)
        /// for the user: subject CN <paramref name="commonName"/>, E, O, OU, L and ST from the form
        /// fields (given XHTML-cleaned, as the page cleans them), valid for <paramref name="days"/>
        /// days (365 when empty). Its thumbprint is stored as the user's certificate (certinfo
        /// CertType 1, DataType 1), which client certificate sign-on and clientcertcheck look up;
        /// <paramref name="fileData"/> gets the certificate with its private key as PKCS#12 (PFX),
        /// protected by <paramref name="password"/>. The PFX is made in memory, so the page's
        /// <paramref name="chunkSize"/> (its read buffer) is not needed.
        /// </summary>
        public bool UserCertCreate(string userId, string commonName, string email, string days, string organization,
            string organizationalUnit, string locality, string state, string password, ref byte[] fileData, ref int chunkSize)
        {
            Engine.ClearError();
            SILUser user = Managed(userId);
            if (user == null)
                return false;
            string cn = SILUtility.XHTMLUnClean(commonName ?? string.Empty).Trim();
            if (cn.Length == 0)
                return Fail(ErrBadValue, "The certificate needs a name");
            int validDays = DefaultClientCertDays;
            if (!string.IsNullOrWhiteSpace(days) && (!int.TryParse(days, NumberStyles.None, CultureInfo.InvariantCulture, out validDays) || validDays <= 0))
                return Fail(ErrBadValue, "Invalid number of days " + days);

            var oids = new List<DerObjectIdentifier> { X509Name.CN };
            var values = new List<string> { cn };
            void AddField(DerObjectIdentifier oid, string value)
            {
                string text = SILUtility.XHTMLUnClean(value ?? string.Empty).Trim();
                if (text.Length == 0)
                    return;
                oids.Add(oid);
                values.Add(text);
            }
            AddField(X509Name.EmailAddress, email);
            AddField(X509Name.O, organization);
            AddField(X509Name.OU, organizationalUnit);
            AddField(X509Name.L, locality);
            AddField(X509Name.ST, state);
            var subject = new X509Name(oids, values);

            var random = new SecureRandom();
            var keyGenerator = new RsaKeyPairGenerator();
            keyGenerator.Init(new KeyGenerationParameters(random, 2048));
            AsymmetricCipherKeyPair keys = keyGenerator.GenerateKeyPair();
            var generator = new X509V3CertificateGenerator();
            generator.SetSerialNumber(new BigInteger(128, random).Add(BigInteger.One));
            generator.SetIssuerDN(subject);
            generator.SetSubjectDN(subject);
            generator.SetNotBefore(DateTime.UtcNow.AddMinutes(-5));
            generator.SetNotAfter(DateTime.UtcNow.AddDays(validDays));
            generator.SetPublicKey(keys.Public);
            generator.AddExtension(X509Extensions.BasicConstraints, true, new BasicConstraints(false));
            generator.AddExtension(X509Extensions.KeyUsage, true, new KeyUsage(KeyUsage.DigitalSignature | KeyUsage.KeyEncipherment));
            generator.AddExtension(X509Extensions.ExtendedKeyUsage, false, new ExtendedKeyUsage(KeyPurposeID.IdKPClientAuth));
            Org.BouncyCastle.X509.X509Certificate cert = generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", keys.Private, random));

            Pkcs12Store store = new Pkcs12StoreBuilder().Build();
            store.SetKeyEntry(cn, new AsymmetricKeyEntry(keys.Private), new[] { new X509CertificateEntry(cert) });
            byte[] pfx;
            using (var ms = new MemoryStream())
            {
                store.Save(ms, (password ?? string.Empty).ToCharArray(), random);
                pfx = ms.ToArray();
            }

            string thumbprint = new X509Certificate2(cert.GetEncoded()).Thumbprint;
            if (AddCertRow(user, CertTypeUser, DataTypeThumbprint, thumbprint, string.Empty).Length == 0)
                return false;
            Engine.LogAuditLong(AuditLogActions.User.AddCertKey, user.OrgID, User.Username, 0, string.Empty, 0, string.Empty, user.ID, user.LoginName,
                User.IPAddress, 0, parm1: thumbprint, parm2: cn);
            fileData = pfx;
            return true;
        }
    }
}

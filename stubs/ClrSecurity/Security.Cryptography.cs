// Stand-in for the "CLR Security" library (Security.Cryptography namespace): only the members the
// installer parts call. The work is done by .NET's own CNG classes (CngKey, RSACng, ECDsaCng) and
// CertificateRequest; where the platform has no CNG (Mono), those classes throw as they would.
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Security.Cryptography.X509Certificates;

namespace Security.Cryptography
{
    public static class CngProviderExtensionMethods
    {
        private static readonly CngAlgorithm[] candidates =
        {
            CngAlgorithm.Rsa,
            CngAlgorithm.ECDsaP256,
            CngAlgorithm.ECDsaP384,
            CngAlgorithm.ECDsaP521,
            CngAlgorithm.ECDiffieHellmanP256,
            CngAlgorithm.ECDiffieHellmanP384,
            CngAlgorithm.ECDiffieHellmanP521,
        };

        /// <summary>The key algorithms the provider can make a key for: each is tried with a
        /// short-lived key in that provider.</summary>
        public static IEnumerable<CngAlgorithm> GetSupportedAlgorithms(this CngProvider provider)
        {
            List<CngAlgorithm> supported = new List<CngAlgorithm>();
            foreach (CngAlgorithm algorithm in candidates)
            {
                try
                {
                    CngKeyCreationParameters p = new CngKeyCreationParameters { Provider = provider };
                    using (CngKey.Create(algorithm, null, p))
                    {
                        supported.Add(algorithm);
                    }
                }
                catch (CryptographicException)
                {
                }
            }
            return supported;
        }
    }

    public static class CngKeyExtensionMethods
    {
        /// <summary>A certificate for the key's own subject, signed by the key itself.</summary>
        public static X509Certificate2 CreateSelfSignedCertificate(this CngKey key, X509CertificateCreationParameters creationParameters)
        {
            if (key == null)
                throw new ArgumentNullException(nameof(key));
            if (creationParameters == null)
                throw new ArgumentNullException(nameof(creationParameters));

            HashAlgorithmName hash;
            bool ecdsa;
            switch (creationParameters.SignatureAlgorithm)
            {
                case X509CertificateSignatureAlgorithm.RsaSha1: hash = HashAlgorithmName.SHA1; ecdsa = false; break;
                case X509CertificateSignatureAlgorithm.RsaSha256: hash = HashAlgorithmName.SHA256; ecdsa = false; break;
                case X509CertificateSignatureAlgorithm.RsaSha384: hash = HashAlgorithmName.SHA384; ecdsa = false; break;
                case X509CertificateSignatureAlgorithm.RsaSha512: hash = HashAlgorithmName.SHA512; ecdsa = false; break;
                case X509CertificateSignatureAlgorithm.ECDsaSha1: hash = HashAlgorithmName.SHA1; ecdsa = true; break;
                case X509CertificateSignatureAlgorithm.ECDsaSha256: hash = HashAlgorithmName.SHA256; ecdsa = true; break;
                case X509CertificateSignatureAlgorithm.ECDsaSha384: hash = HashAlgorithmName.SHA384; ecdsa = true; break;
                case X509CertificateSignatureAlgorithm.ECDsaSha512: hash = HashAlgorithmName.SHA512; ecdsa = true; break;
                default: throw new ArgumentOutOfRangeException(nameof(creationParameters));
            }

            CertificateRequest request;
            if (ecdsa)
                request = new CertificateRequest(creationParameters.SubjectName, new ECDsaCng(key), hash);
            else
                request = new CertificateRequest(creationParameters.SubjectName, new RSACng(key), hash, RSASignaturePadding.Pkcs1);
            foreach (X509Extension extension in creationParameters.Extensions)
                request.CertificateExtensions.Add(extension);

            if ((creationParameters.CertificateCreationOptions & X509CertificateCreationOptions.DoNotSignCertificate) != 0)
                throw new NotSupportedException("An unsigned certificate cannot be made.");
            return request.CreateSelfSigned(creationParameters.StartTime, creationParameters.EndTime);
        }
    }
}

namespace Security.Cryptography.X509Certificates
{
    public enum X509CertificateSignatureAlgorithm
    {
        RsaSha1,
        RsaSha256,
        RsaSha384,
        RsaSha512,
        ECDsaSha1,
        ECDsaSha256,
        ECDsaSha384,
        ECDsaSha512,
    }

    [Flags]
    public enum X509CertificateCreationOptions
    {
        None = 0x00000000,
        DoNotSignCertificate = 0x00000001,
        DoNotLinkKeyInformation = 0x00000002,
    }

    public sealed class X509CertificateCreationParameters
    {
        public X509CertificateCreationParameters(X500DistinguishedName subjectName)
        {
            SubjectName = subjectName ?? throw new ArgumentNullException(nameof(subjectName));
            StartTime = DateTime.UtcNow;
            EndTime = StartTime.AddYears(1);
        }

        public X500DistinguishedName SubjectName { get; set; }

        public DateTime StartTime { get; set; }

        public DateTime EndTime { get; set; }

        public X509CertificateSignatureAlgorithm SignatureAlgorithm { get; set; } = X509CertificateSignatureAlgorithm.RsaSha1;

        /// <summary>Whether the certificate takes over the key; the certificate made here holds
        /// its own handle to the key either way, so the caller's key stays usable.</summary>
        public bool TakeOwnershipOfKey { get; set; } = true;

        public X509CertificateCreationOptions CertificateCreationOptions { get; set; } = X509CertificateCreationOptions.None;

        public X509ExtensionCollection Extensions { get; } = new X509ExtensionCollection();
    }

    public static class X509CertificateExtensionMethods
    {
        /// <summary>True when the certificate's private key is held by CNG.</summary>
        public static bool HasCngKey(this X509Certificate certificate)
        {
            X509Certificate2 cert = certificate as X509Certificate2 ?? new X509Certificate2(certificate);
            return X509Certificate2ExtensionMethods.GetCngPrivateKey(cert) != null;
        }
    }

    public static class X509Certificate2ExtensionMethods
    {
        /// <summary>The CNG key behind the certificate's private key, or null when it has none in CNG.</summary>
        public static CngKey GetCngPrivateKey(this X509Certificate2 certificate)
        {
            if (!certificate.HasPrivateKey)
                return null;
            if (certificate.GetRSAPrivateKey() is RSACng rsa)
                return rsa.Key;
            if (certificate.GetECDsaPrivateKey() is ECDsaCng ecdsa)
                return ecdsa.Key;
            return null;
        }
    }
}

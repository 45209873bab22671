using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using Windows.Services.Iis.Metabase;
using Xunit;

namespace InstCert.Tests
{
    // Under Mono the current user's certificate stores live under XDG_CONFIG_HOME, set here (once
    // per test run: Mono keeps the first path it sees) to a temporary folder; the metabase
    // stand-in writes to MSADMINBASE_FILE.
    public sealed class CertFixture : IDisposable
    {
        public readonly string Root = Path.Combine(Path.GetTempPath(), "h8-011-" + Guid.NewGuid().ToString("N"));
        public readonly string Pfx;
        public readonly string Serial;

        public CertFixture()
        {
            Directory.CreateDirectory(Path.Combine(Root, ".mono", "certs", "My"));
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root);
            Environment.SetEnvironmentVariable("MSADMINBASE_FILE", Path.Combine(Root, "MetaBase.xml"));
            Run("openssl", "req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -days 30 -subj \"/CN=InstCert Test CA\"");
            Run("openssl", "pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -in c.pem -inkey k.pem -out cert1.pfx -passout \"pass:<pfx-password>\"");
            Pfx = Path.Combine(Root, "cert1.pfx");
            Serial = new X509Certificate2(File.ReadAllBytes(Path.Combine(Root, "c.pem"))).SerialNumber;
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("MSADMINBASE_FILE", null);
            Directory.Delete(Root, true);
        }

        private void Run(string file, string args)
        {
            ProcessStartInfo psi = new ProcessStartInfo(file, args) { WorkingDirectory = Root, UseShellExecute = false, RedirectStandardError = true };
            using (Process p = Process.Start(psi))
            {
                p.StandardError.ReadToEnd();
                p.WaitForExit();
                Assert.Equal(0, p.ExitCode);
            }
        }
    }

    public class CManipCertTests : IClassFixture<CertFixture>
    {
        private readonly string pfx;
        private readonly string serial;

        public CManipCertTests(CertFixture fixture)
        {
            pfx = fixture.Pfx;
            serial = fixture.Serial;
        }

        // The command line gives the serial as byte pairs in reverse order, as the certificate
        // viewer shows them.
        private string ViewerSerial() => string.Join(" ", Enumerable.Range(0, serial.Length / 2).Select(i => serial.Substring(i * 2, 2)).Reverse());

        // Mono opens a store asked for with MaxAllowed (as ImportCert does) read-only, so the
        // certificate goes into the store here.
        [Fact]
        public void Install_WritesTheThumbprintToTheSitesMetabaseNode()
        {
            using (X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser))
            {
                store.Open(OpenFlags.ReadWrite);
                store.Add(new X509Certificate2(pfx, "<pfx-password>", X509KeyStorageFlags.PersistKeySet));
            }
            CManipCert cc = new CManipCert(StoreLocation.CurrentUser, StoreName.My);
            Assert.True(cc.InstallCert("7", "InstCert Test CA", ViewerSerial()), cc.ErrorString);

            byte[] hash = (byte[])new MSAdminBaseClass().GetMetabaseData(5506, "/W3SVC/7");
            string thumbprint = new X509Certificate2(pfx, "<pfx-password>").Thumbprint;
            Assert.Equal(thumbprint, string.Concat(hash.Select(b => b.ToString("X2"))));
            Assert.Equal("My", new MSAdminBaseClass().GetMetabaseData(5511, "/W3SVC/7"));
        }

        // The metabase stand-in cannot save to a folder, so both writes of the hash fail.
        [Fact]
        public void Install_FailsWhenTheCertificateHashCannotBeWritten()
        {
            using (X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser))
            {
                store.Open(OpenFlags.ReadWrite);
                store.Add(new X509Certificate2(pfx, "<pfx-password>", X509KeyStorageFlags.PersistKeySet));
            }
            string file = Environment.GetEnvironmentVariable("MSADMINBASE_FILE");
            Environment.SetEnvironmentVariable("MSADMINBASE_FILE", Path.GetDirectoryName(file));
            try
            {
                CManipCert cc = new CManipCert(StoreLocation.CurrentUser, StoreName.My);
                Assert.False(cc.InstallCert("9", "InstCert Test CA", ViewerSerial()));
                Assert.Contains("Unable to set the certificate hash for website 9", cc.ErrorString);
            }
            finally
            {
                Environment.SetEnvironmentVariable("MSADMINBASE_FILE", file);
            }
        }

        [Fact]
        public void Install_FailsForAnUnknownIssuerAndWritesNothing()
        {
            CManipCert cc = new CManipCert(StoreLocation.CurrentUser, StoreName.My);
            Assert.False(cc.InstallCert("8", "No Such Issuer", ViewerSerial()));
            Assert.Contains("No Certificate matches the Issuer", cc.ErrorString);
            Assert.Null(new MSAdminBaseClass().GetMetabaseData(5506, "/W3SVC/8"));
        }
    }
}

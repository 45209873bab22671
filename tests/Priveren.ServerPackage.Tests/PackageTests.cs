using System;
using System.Collections.Generic;
using System.IO;
using Priveren.Common.Util;
using Xunit;

namespace Priveren.ServerPackage.Tests
{
    /// <summary>
    /// A server summary written by the export side (typed fields, export mode) is packaged through
    /// 031's writer and read back by the import side (import mode) through 031's reader.
    /// </summary>
    public class PackageTests
    {
        private class ListLogger : IMiniLogger
        {
            public readonly List<string> Lines = new List<string>();
            public bool Silent { get; set; }
            public void Log(string msg, params object[] values) { Lines.Add(string.Format(msg, values)); }
            public void Log(string msg) { Lines.Add(msg); }
            public void Close() { }
            public void ReleaseLogFile() { }
            public void AttachLogFile() { }
            public FileInfo CloneLogFile() { return null; }
        }

        private static string NewBase()
        {
            return Path.Combine(Path.GetTempPath(), "serverpackage-" + Guid.NewGuid().ToString("N"));
        }

        /// <summary>Writes a package of one host with a group, two users and a shared folder tree.</summary>
        private static FileInfo Export(string password)
        {
            string pkg = NewBase();
            using (PackageManager pm = new PackageManager(new FileInfo(pkg), password))
            {
                SysAdmin sa = pm.Summary.AddSysAdmin();
                sa.Login = "root1";
                sa.FullName = "Root One";
                sa.PasswordMustChange = true;
                Host h = pm.Summary.AddHost();
                h.Name = "Acme";
                h.PasswordStrength = PasswordStrength.Strength_High;
                h.PasswordMinChar = 8;
                Group g = h.AddGroup("5");
                g.Name = "Sales";
                User u = h.AddUser("11");
                u.Login = "ann";
                u.FullName = "Ann A";
                u.Email = "ann@example.test";
                u.Groups.Add("5");
                u.UserRole = UserRole.Role_Administrator;
                u.Inactive = true;
                User t = h.AddUser("12");
                t.Login = "tom";
                t.UserRole = UserRole.Temporary;
                TopFolder tf = h.AddTopFolder();
                tf.Name = "Shared1";
                SubFolder sf = tf.AddFolder("In");
                Perm p = sf.AddPerm();
                p.Option = "RWL";
                p.Groups.Add("5");
                p.Users.Add("11");
                Assert.True(pm.ValidateSettings(new ListLogger(), ValidateMode.Accounts, null, null, null, null, null, null, null));
                pm.Package();
            }
            return new FileInfo(pkg + (password != null ? ".zip.3des" : ".zip"));
        }

        [Fact]
        public void ExportedPackageIsReadBackByTheImport()
        {
            FileInfo pkg = Export("s3cret-pass");
            Assert.True(pkg.Exists);
            var seen = new List<string>();
            using (PackageManager pm = new PackageManager(pkg, "s3cret-pass"))
            {
                pm.Load();
                Assert.True(pm.ValidateSettings(new ListLogger(), ValidateMode.WarnSkip,
                    (vc, sa) => seen.Add("sysadmin " + sa.Login), null,
                    (vc, u) => { if (vc.Phase == ValidatePhase.Main) seen.Add("user " + u.Login); },
                    null, null, null, null));
                Assert.Equal(new[] { "sysadmin root1", "user ann", "user tom" }, seen.FindAll(s => s.StartsWith("sysadmin") || s.StartsWith("user")).ToArray());

                SysAdmin sa2 = pm.Summary.SysAdmins[0];
                Assert.True(sa2.PasswordMustChange);
                Host h = Assert.Single(pm.Summary.Hosts);
                Assert.Equal("Acme", h.Name);
                Assert.Equal(PasswordStrength.High, h.PasswordStrength);
                Assert.Equal(8, h.PasswordMinChar);
                Assert.Equal("Sales", h.QueryGroupByID("5").Name);
                User ann = h.QueryUserByID("11");
                Assert.Equal(UserRole.Admin, ann.UserRole);
                Assert.True(ann.Inactive);
                Assert.Equal(new[] { "5" }, ann.Groups.ToArray());
                Assert.Equal(UserRole.TempUser, h.QueryUserByID("12").UserRole);
                Assert.Equal("tom", h.QueryUserByID("12").FullName);
                TopFolder tf = Assert.Single(h.TopFolders);
                Assert.Equal(TopFolderType.Shared, tf.Type);
                SubFolder sf = Assert.Single(tf.Folders);
                Assert.Equal("In", sf.Name);
                Perm p = Assert.Single(sf.Perms);
                Assert.Equal(PermsConverter.DMZRead | PermsConverter.DMZWrite | PermsConverter.DMZList, p.OptionAsDMZ);
                Assert.False(p.Rejected);
            }
        }

        [Fact]
        public void DamagedOrWrongPasswordPackageIsRefused()
        {
            FileInfo pkg = Export("s3cret-pass");
            using (PackageManager pm = new PackageManager(pkg, "other-pass!"))
                Assert.Throws<SimpleException>(() => pm.Load());

            FileInfo plain = Export(null);
            byte[] data = System.IO.File.ReadAllBytes(plain.FullName);
            for (int i = 40; i < data.Length - 40; i++)
                data[i] ^= 0x5a;
            System.IO.File.WriteAllBytes(plain.FullName, data);
            using (PackageManager pm = new PackageManager(plain))
            {
                SimpleException ex = Assert.Throws<SimpleException>(() => pm.Load());
                Assert.StartsWith("Unable to expand package", ex.Message);
            }
        }

        [Fact]
        public void ServerCertificatesOfTheSummaryAreLoaded()
        {
            string pkg = NewBase();
            string xml = pkg + "-summary.xml";
            System.IO.File.WriteAllText(xml, "<Server xmlns=\"http://xmlns.summary.example/server-data-summary/1.0\">"
                + "<ServerX509Certificate Path=\"site.pfx\" Password=\"pfx-pass\"></ServerX509Certificate>"
                + "<ServerX509Certificate Path=\"other.pfx\"></ServerX509Certificate>"
                + "<SysAdmin Login=\"root1\"/></Server>");
            new Priveren.Common.Package.PackageWriter(pkg, new[] { new Priveren.Common.Package.PackageEntry("ServerSummary.xml", new FileInfo(xml)) }).MakePackage();
            using (PackageManager pm = new PackageManager(new FileInfo(pkg + ".zip")))
            {
                pm.Load();
                Assert.Equal(new[] { "site.pfx|pfx-pass", "other.pfx|" }, pm.Summary.ServerCertificates.ConvertAll(c => c.Path + "|" + c.Password).ToArray());
                Assert.Equal("root1", Assert.Single(pm.Summary.SysAdmins).Login);
            }
        }

        [Fact]
        public void ImportRejectsUnknownReferencesAndClampsHostSettings()
        {
            string pkg = NewBase();
            using (PackageManager pm = new PackageManager(new FileInfo(pkg)))
            {
                Host h = pm.Summary.AddHost();
                h.Name = new string('h', 140);
                h.PasswordMinChar = 3;
                h.PasswordHistory = 150;
                User u = h.AddUser("1");
                u.Login = "bob";
                u.Groups.Add("99");
                User t = h.AddUser("2");
                t.Login = "tmp";
                t.UserRole = UserRole.Temporary;
                TopFolder home = h.AddTopFolder();
                home.Type = TopFolderType.Home;
                home.Name = "tmp";
                home.Owner = t;
                Perm p = home.AddPerm();
                p.Option = "RXQ";
                Assert.True(pm.ValidateSettings(new ListLogger(), ValidateMode.Accounts, null, null, null, null, null, null, null));
                pm.Package();
            }
            using (PackageManager pm = new PackageManager(new FileInfo(pkg + ".zip")))
            {
                pm.Load();
                var log = new ListLogger();
                Assert.True(pm.ValidateSettings(log, ValidateMode.WarnSkip, null, null, null, null, null, null, null));
                Host h = pm.Summary.Hosts[0];
                Assert.Equal(128, h.Name.Length);
                Assert.Equal(6, h.PasswordMinChar);
                Assert.Equal(99, h.PasswordHistory);
                Assert.True(h.QueryUserByID("1").Rejected);
                Assert.False(h.QueryUserByID("2").Rejected);
                TopFolder home = h.TopFolders[0];
                Assert.True(home.Rejected);
                Assert.True(home.Perms[0].Rejected);
                Assert.Contains(log.Lines, l => l.Contains("Temp users do not have a home folder"));
            }
        }

        [Fact]
        public void HomeFolderPathFindsTheNamedSubfolder()
        {
            using (PackageManager pm = new PackageManager(new FileInfo(NewBase())))
            {
                Host h = pm.Summary.AddHost();
                TopFolder home = h.AddTopFolder();
                home.Type = TopFolderType.Home;
                home.Owner = h.AddUser("11");
                SubFolder docs = home.AddFolder("Docs");
                SubFolder old = docs.AddFolder("Old");
                Assert.Same(home, h.QueryFolderByPath("Home:11"));
                Assert.Same(docs, h.QueryFolderByPath("Home:11:/Docs"));
                Assert.Same(old, h.QueryFolderByPath("Home:11:/Docs/Old"));
                Assert.Null(h.QueryFolderByPath("Home:11:/Other"));
            }
        }

        [Fact]
        public void DefaultFolderSetOnTheExportSideIsSavedAndFoundByTheImport()
        {
            string pkg = NewBase();
            using (PackageManager pm = new PackageManager(new FileInfo(pkg)))
            {
                Host h = pm.Summary.AddHost();
                User ann = h.AddUser("1");
                ann.Login = "ann";
                User bob = h.AddUser("2");
                bob.Login = "bob";
                TopFolder shared = h.AddTopFolder();
                shared.Name = "Shared1";
                TopFolder home = h.AddTopFolder();
                home.Type = TopFolderType.Home;
                home.Owner = bob;
                ann.DefaultFolder = shared.AddFolder("In").AddFolder("Deep");
                bob.DefaultFolder = home;
                Assert.True(pm.ValidateSettings(new ListLogger(), ValidateMode.Accounts, null, null, null, null, null, null, null));
                pm.Package();
            }
            using (PackageManager pm = new PackageManager(new FileInfo(pkg + ".zip")))
            {
                pm.Load();
                Assert.True(pm.ValidateSettings(new ListLogger(), ValidateMode.WarnSkip, null, null, null, null, null, null, null));
                Host h = pm.Summary.Hosts[0];
                Assert.Same(h.TopFolders[0].Folders[0].Folders[0], h.QueryUserByID("1").DefaultFolder);
                Assert.Same(h.TopFolders[1], h.QueryUserByID("2").DefaultFolder);

                h.QueryUserByID("1").DefaultFolder = h.TopFolders[0];
                Assert.True(pm.ValidateSettings(new ListLogger(), ValidateMode.Accounts, null, null, null, null, null, null, null));
                Assert.Same(h.TopFolders[0], h.QueryUserByID("1").DefaultFolder);
                pm.Save(new FileInfo(pkg + "-changed.xml"));
            }
            Assert.Contains("DefaultFolder=\"Shared:/Shared1\"", System.IO.File.ReadAllText(pkg + "-changed.xml"));
        }
    }
}

using System;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using MySql.Data.MySqlClient;
using Priveren.DMZ.Import.API;
using Priveren.ServerPackage;
using Xunit;
using File = System.IO.File;

namespace Priveren.DMZ.Import.Tests
{
    /// <summary>
    /// Imports into the Transfer database vvdmz of setup.sh. Without a licence the import stops at
    /// the licence key; the tests that import choose, in the registry, a licence file that is not
    /// configured, which gives the import's own fallback of one organization.
    /// </summary>
    public class ImportTests : IDisposable
    {
        private const string Cs = "Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None";
        private const string SilKey = @"SOFTWARE\Standard Networks\siLock";
        private readonly string m_tag = Guid.NewGuid().ToString("N").Substring(0, 8);
        private readonly object m_uniqueLogins;

        // The crypto engine stand-in starts unlicensed; the test moves it past that check itself
        // (organization keys and password hashes go through it).
        [DllImport(CryptoEngineName.Library, CallingConvention = CallingConvention.Cdecl)]
        private static extern int StandInSetLicensed(int licensed);

        public ImportTests()
        {
            Assert.Equal(0, StandInSetLicensed(1));
            ValvoVex.DMZ.Core.Cryptography.CryptographyCommon.SetLicenseKey("test-placeholder");
            using (RegistryKey k = Registry.LocalMachine.OpenSubKey(SilKey))
                m_uniqueLogins = k.GetValue("EnforceUniqueLoginNames");
        }

        private static object Scalar(string sql, params object[] args)
        {
            using (var c = new MySqlConnection(Cs))
            {
                c.Open();
                var cmd = new MySqlCommand(sql, c);
                for (int i = 0; i < args.Length; i++)
                    cmd.Parameters.AddWithValue("@" + i, args[i]);
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>A package of the given hosts, each with a group, two users and a shared folder with rights.</summary>
        private string MakePackage(params string[] hosts)
        {
            string pkg = Path.Combine(Path.GetTempPath(), "dmz-import-" + m_tag);
            using (var pm = new PackageManager(new FileInfo(pkg), "imp0rt-pass"))
            {
                SysAdmin sa = pm.Summary.AddSysAdmin();
                sa.Login = "sa" + m_tag;
                sa.FullName = "Admin " + m_tag;
                foreach (string name in hosts)
                {
                    Host h = pm.Summary.AddHost();
                    h.Name = name;
                    h.PasswordMinChar = 10;
                    Group g = h.AddGroup("1");
                    g.Name = "Sales";
                    User ann = h.AddUser("11");
                    ann.Login = "ann" + m_tag;
                    ann.FullName = "Ann " + m_tag;
                    ann.Password = "Ann-pass-1234";
                    ann.Groups.Add("1");
                    User tom = h.AddUser("12");
                    tom.Login = "tom" + m_tag;
                    tom.Inactive = true;
                    TopFolder drop = h.AddTopFolder();
                    drop.Name = "Drop" + m_tag;
                    Perm pg = drop.AddPerm();
                    pg.Option = "RL";
                    pg.Groups.Add("1");
                    SubFolder inbox = drop.AddFolder("In");
                    Perm pu = inbox.AddPerm();
                    pu.Option = "RWL";
                    pu.Users.Add("12");
                }
                Assert.True(pm.ValidateSettings(new Priveren.Common.Util.MiniLogger(pkg + ".log"), ValidateMode.Accounts, null, null, null, null, null, null, null));
                pm.Package();
            }
            string cfg = pkg + ".config.xml";
            File.WriteAllText(cfg, "<Config><Mode CheckOnly=\"False\" SkipServices=\"True\"/><Import SysAdmin=\"SysAdmin\" ClearSystem=\"False\"/>" +
                                   "<Package File=\"" + pkg + ".zip.3des\" Password=\"imp0rt-pass\"/></Config>");
            return cfg;
        }

        private static DMZImportRunner Run(string config, System.Collections.Generic.List<string> statuses = null)
        {
            var runner = new DMZImportRunner();
            runner.Config.LoadSettings(config);
            if (statuses != null)
                runner.StatusChangeEvent += (s, e) => statuses.Add(e.Status);
            runner.DoImport();
            return runner;
        }

        private static void SetLicenceFileNotConfigured(bool on)
        {
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(SilKey))
            {
                if (on)
                {
                    k.SetValue("LicenseType", "2");
                    k.SetValue("LicenseFile", "");
                }
                else
                {
                    k.DeleteValue("LicenseType", false);
                    k.DeleteValue("LicenseFile", false);
                }
            }
        }

        [Fact]
        public void WithoutLicenceTheImportStopsBeforeReadingThePackage()
        {
            string cfg = MakePackage("Org " + m_tag);
            using (var runner = Run(cfg))
            {
                Assert.False(runner.ReallyDone);
                Assert.Equal("Failed to connect to one of the databases, unable to continue.", runner.Status);
            }
            Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM institutions WHERE Name=@0", "Org " + m_tag)));
        }

        [Fact]
        public void ImportCreatesOrganizationUsersGroupsFoldersAndRights()
        {
            string cfg = MakePackage("Org " + m_tag);
            SetLicenceFileNotConfigured(true);
            try
            {
                using (var runner = Run(cfg))
                    Assert.True(runner.ReallyDone, File.ReadAllText(runner.MsgLogPath));
            }
            finally
            {
                SetLicenceFileNotConfigured(false);
            }
            long org = Convert.ToInt64(Scalar("SELECT ID FROM institutions WHERE Name=@0", "Org " + m_tag));
            Assert.Equal(10L, Convert.ToInt64(Scalar("SELECT PassLength FROM institutions WHERE ID=@0", org)));
            string ann = (string)Scalar("SELECT Username FROM users WHERE InstID=@0 AND LoginName=@1", org, "ann" + m_tag);
            string tom = (string)Scalar("SELECT Username FROM users WHERE InstID=@0 AND LoginName=@1", org, "tom" + m_tag);
            Assert.Equal("suspended", Scalar("SELECT Status FROM users WHERE Username=@0", tom));
            // Each user gets the home folder the import names (/Home/<login>), owned by the user, with the
            // home folder rights the import gives the organization (15728645).
            Assert.Equal("/Home/ann" + m_tag, Scalar("SELECT folders.FolderPath FROM users JOIN folders ON folders.ID=users.HomeFolder AND folders.Owner=users.Username WHERE users.Username=@0", ann));
            Assert.Equal(15728645L, Convert.ToInt64(Scalar("SELECT folderuser.Relationship FROM users JOIN folderuser ON folderuser.FolderID=users.HomeFolder AND folderuser.Username=users.Username WHERE users.Username=@0", ann)));
            long sales = Convert.ToInt64(Scalar("SELECT ID FROM groups WHERE InstID=@0 AND Name='Sales'", org));
            Assert.Equal(1L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM groupuser WHERE GroupID=@0 AND Username=@1", sales, ann)));
            long drop = Convert.ToInt64(Scalar("SELECT ID FROM folders WHERE InstID=@0 AND Name=@1", org, "Drop" + m_tag));
            long inbox = Convert.ToInt64(Scalar("SELECT ID FROM folders WHERE ParentID=@0 AND Name='In'", drop));
            Assert.Equal(0x100000L | 0x400000L, Convert.ToInt64(Scalar("SELECT Relationship FROM folderuser WHERE FolderID=@0 AND GroupID=@1", drop, sales)));
            Assert.Equal(0x100000L | 0x200000L | 0x400000L, Convert.ToInt64(Scalar("SELECT Relationship FROM folderuser WHERE FolderID=@0 AND Username=@1", inbox, tom)));
        }

        [Fact]
        public void MoreOrganizationsThanTheLicenceAllowsAreRefused()
        {
            string cfg = MakePackage("Org A " + m_tag, "Org B " + m_tag);
            SetLicenceFileNotConfigured(true);
            try
            {
                var statuses = new System.Collections.Generic.List<string>();
                using (var runner = Run(cfg, statuses))
                {
                    Assert.False(runner.ReallyDone);
                    Assert.Contains("Failed to read or validate the server data package, unable to continue.", statuses);
                    Assert.DoesNotContain(statuses, st => st.StartsWith("Adding Host"));
                }
            }
            finally
            {
                SetLicenceFileNotConfigured(false);
            }
            Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM institutions WHERE Name LIKE @0", "Org _ " + m_tag)));
            Assert.Equal(0L, Convert.ToInt64(Scalar("SELECT COUNT(*) FROM users WHERE LoginName=@0", "sa" + m_tag)));
        }

        [Fact]
        public void ImportRejectsAnonymousUsersAndReservedLoginNames()
        {
            var summary = new ServerSummary();
            Host h = summary.AddHost();
            h.Name = "Org " + m_tag;
            User guest = h.AddUser("1");
            guest.Login = "guest";
            guest.UserRole = UserRole.Role_Guest;
            User odd = h.AddUser("2");
            odd.Login = "@!odd";
            User plain = h.AddUser("3");
            plain.Login = "plain";
            using (var runner = new DMZImportRunner())
            {
                var vc = new ValidateContext { Logger = runner.MsgLogger, Host = h, Phase = ValidatePhase.Main, Mode = ValidateMode.WarnSkip };
                foreach (User u in h.Users)
                    runner.UserValidate(vc, u);
            }
            Assert.True(guest.Rejected);
            Assert.True(odd.Rejected);
            Assert.False(plain.Rejected);
        }

        /// <summary>Takes away what an import of this test added.</summary>
        public void Dispose()
        {
            // An import that meets duplicate logins turns unique login names off for the system.
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(SilKey))
            {
                if (m_uniqueLogins == null)
                    k.DeleteValue("EnforceUniqueLoginNames", false);
                else
                    k.SetValue("EnforceUniqueLoginNames", m_uniqueLogins);
            }
            using (var c = new MySqlConnection(Cs))
            {
                c.Open();
                var orgs = new MySqlCommand("SELECT ID FROM institutions WHERE Name LIKE @t", c);
                orgs.Parameters.AddWithValue("@t", "%" + m_tag);
                using (var r = orgs.ExecuteReader())
                    while (r.Read())
                        Registry.LocalMachine.DeleteSubKeyTree(SilKey + @"\Institutions\" + r.GetInt32(0), false);
                foreach (string sql in new[]
                {
                    "DELETE FROM folderuser WHERE InstID IN (SELECT ID FROM institutions WHERE Name LIKE @t)",
                    "DELETE FROM folderperms WHERE FolderPath IN (SELECT FolderPath FROM folders WHERE InstID IN (SELECT ID FROM institutions WHERE Name LIKE @t))",
                    "DELETE FROM folders WHERE InstID IN (SELECT ID FROM institutions WHERE Name LIKE @t)",
                    "DELETE FROM groupuser WHERE InstID IN (SELECT ID FROM institutions WHERE Name LIKE @t)",
                    "DELETE FROM groups WHERE InstID IN (SELECT ID FROM institutions WHERE Name LIKE @t)",
                    "DELETE FROM users WHERE InstID IN (SELECT ID FROM institutions WHERE Name LIKE @t) OR LoginName LIKE @l",
                    "DELETE FROM institutions WHERE Name LIKE @t",
                })
                {
                    var cmd = new MySqlCommand(sql, c);
                    cmd.Parameters.AddWithValue("@t", "%" + m_tag);
                    cmd.Parameters.AddWithValue("@l", "%" + m_tag);
                    cmd.ExecuteNonQuery();
                }
            }
        }
    }
}

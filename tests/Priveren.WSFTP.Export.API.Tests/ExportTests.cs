using System;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using MySql.Data.MySqlClient;
using Priveren.Common.Database;
using Priveren.ServerPackage;
using Xunit;

namespace Priveren.WSFTP.Export.API.Tests
{
    /// <summary>
    /// The source server's tables in MariaDB (databases wsftp_export_* from setup.sh, version 7.7 in the
    /// registry). The runner's own connection string is stored encrypted with the source server's
    /// built-in key, which is not in the tree, so DoExport stops at Connect; the tests then read the
    /// database through their own connections, behind that step.
    /// </summary>
    public class ExportTests
    {
        // A database of its own per run (setup.sh grants wsftp_export_*), so runs side by side do not meet.
        private static readonly string Db = "wsftp_export_" + Guid.NewGuid().ToString("N").Substring(0, 8);
        private static readonly string Cs = "Server=localhost;Database=" + Db + ";Uid=vvdmz;Pwd=;SslMode=None";

        /// <summary>The test's own connection to the source database.</summary>
        private class SourceConnection : IpsConnection
        {
            public override void Connect()
            {
                m_wsconn = new MySqlConnection(Cs);
                m_wsconn.Open();
            }
        }

        private static void CreateSource()
        {
            using (var c = new MySqlConnection(Cs.Replace("Database=" + Db + ";", "")))
            {
                c.Open();
                new MySqlCommand("CREATE DATABASE " + Db, c).ExecuteNonQuery();
            }
            using (var c = new MySqlConnection(Cs))
            {
                c.Open();
                new MySqlCommand(@"
CREATE TABLE hosts (hostid INT, host_name VARCHAR(100), user_database_mechanism VARCHAR(200), top_dir VARCHAR(200),
  users_top_dir VARCHAR(200), full_home_access INT, encrypt_passwords INT, pass_history_count INT, pass_required_special INT,
  pass_required_numeric INT, pass_minimum_chars INT, impersonation_domain VARCHAR(100), impersonation_username VARCHAR(100),
  impersonation_password VARCHAR(100), default_client_ip_access_flag INT);
CREATE TABLE host_users (hostid INT, userid INT, user_loginid VARCHAR(100), user_password VARCHAR(100), user_fullname VARCHAR(100),
  user_email_addr VARCHAR(100), user_home_folder VARCHAR(200), lock_to_home_folder INT, show_home_folder_as_root INT,
  account_disabled INT, force_change_password INT, sys_admin INT, host_admin INT, anon_user INT, ssl_cert_id INT,
  acct_expire_option INT, acct_expire_date DATETIME);
CREATE TABLE user_groups (groupid INT, hostid INT, group_name VARCHAR(100), group_description VARCHAR(200));
CREATE TABLE group_members (groupid INT, userid INT);
CREATE TABLE user_passwords (userid INT, old_password VARCHAR(100), old_password_date DATETIME);
INSERT INTO hosts VALUES (1, 'ftp.acme', 'ftpauth.dll', '/ftp', '/ftp/users', 1, 1, 3, 1, 1, 9, NULL, NULL, NULL, 1),
  (2, 'odbc.acme', 'ftpauthodbc.dll\tdsn', '/odbc', '/odbc/users', 0, 1, 0, 0, 0, 6, NULL, NULL, NULL, 1);
INSERT INTO host_users VALUES
  (1, 10, 'admin', '####5baa61e4c9b93f3f0682250b6cf8331b7ee68fd8', 'Site Admin', 'admin@acme.test', '/ftp/users/admin', 0, 0, 0, 0, 1, 0, 0, 0, 0, NULL),
  (1, 11, 'ann', '0cc175b9c0f1b6a831c399e269772661', 'Ann A', 'ann@acme.test', '/ftp/users/ann', 1, 0, 0, 1, 0, 1, 0, 0, 1, '2030-01-31 00:00:00'),
  (1, 12, 'guest', '####aaaa', 'Guest', NULL, '/ftp/users/guest', 0, 0, 1, 0, 0, 0, 1, 0, 0, NULL),
  (2, 20, 'odbcuser', 'x', 'Odbc User', NULL, '/odbc/users/o', 0, 0, 0, 0, 0, 0, 0, 0, 0, NULL);
INSERT INTO user_groups VALUES (100, 1, 'Everyone', 'all'), (101, 1, 'Sales', 'sales team');
INSERT INTO group_members VALUES (101, 11);
INSERT INTO user_passwords VALUES (11, 'old1', '2020-01-01'), (11, 'current', '2021-01-01');", c).ExecuteNonQuery();
            }
        }

        private static void SetField(object o, string name, object value)
        {
            o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(o, value);
        }

        [Fact]
        public void ExportWritesThePackageOfTheSourceServer()
        {
            {
                CreateSource();
                string pkg = Path.Combine(Path.GetTempPath(), "wsftp-export-" + Guid.NewGuid().ToString("N"));
                using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\WOW6432Node\Priveren\Common\iFtpSvc\Server Access Method"))
                    k.SetValue("ParamValue_1", "stored-by-the-source-server");
                using (var runner = new WSFTPExportRunner())
                {
                    runner.Config.IsReviewOnly = false;
                    runner.Config.IsSkipServices = true;
                    runner.Config.Package = new FileInfo(pkg);
                    runner.Config.PackagePassword = "pkg-pass-123";
                    runner.DoExport();
                    Assert.False(runner.ReallyDone);
                    Assert.Equal("Failed to connect to one the database, unable to continue.", runner.Status);
                    NotSupportedException plain = Assert.Throws<NotSupportedException>(() => new WSFTPConnection().Connect());
                    Assert.Contains("CRYPTO_DBCONN is not available", plain.Message);

                    // Behind the connection string: the runner's review and package steps on the
                    // test's own connections.
                    IpsConnection rdr = new SourceConnection(), conn = new SourceConnection();
                    rdr.Connect();
                    conn.Connect();
                    SetField(runner, "m_RdrConn", rdr);
                    SetField(runner, "m_Conn", conn);
                    var pm = new PackageManager(new FileInfo(pkg), "pkg-pass-123");
                    SetField(runner, "m_summpack", pm);
                    typeof(WSFTPExportRunner).GetMethod("DoVersion6UpExport", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(runner, null);
                    Assert.True(pm.ValidateSettings(runner.MsgLogger, ValidateMode.Accounts, null, null, null, null, null, null, null));
                    pm.Package();
                }

                using (var pm = new PackageManager(new FileInfo(pkg + ".zip.3des"), "pkg-pass-123"))
                {
                    pm.Load();
                    Assert.True(pm.ValidateSettings(new MiniLoggerStub(), ValidateMode.WarnSkip, null, null, null, null, null, null, null));
                    SysAdmin sa = Assert.Single(pm.Summary.SysAdmins);
                    Assert.Equal("admin", sa.Login);
                    // The ODBC host is left out; the host with the server's own users is exported.
                    Host h = Assert.Single(pm.Summary.Hosts);
                    Assert.Equal("ftp.acme", h.Name);
                    Assert.Equal(PasswordStrength.High, h.PasswordStrength);
                    Assert.Equal(9, h.PasswordMinChar);
                    Assert.Equal("sales team", h.QueryGroupByID("101").Description);
                    User ann = h.QueryUserByID("11");
                    Assert.Equal("ann", ann.Login);
                    Assert.True(ann.Chroot);
                    Assert.True(ann.PasswordMustChange);
                    Assert.Equal(UserRole.Admin, ann.UserRole);
                    Assert.Equal(new[] { "101", "100" }, ann.Groups.ToArray());
                    Assert.Equal(new DateTime(2030, 1, 31), ann.ExpireOn.Value.ToLocalTime().Date);
                    Assert.True(h.QueryUserByID("12").Inactive);
                    Assert.Null(h.QueryUserByID("10"));
                }
                using (var c = new MySqlConnection(Cs))
                {
                    c.Open();
                    new MySqlCommand("DROP DATABASE " + Db, c).ExecuteNonQuery();
                }
            }
        }

        private class MiniLoggerStub : Priveren.Common.Util.IMiniLogger
        {
            public bool Silent { get; set; }
            public void Log(string msg, params object[] values) { }
            public void Log(string msg) { }
            public void Close() { }
            public void ReleaseLogFile() { }
            public void AttachLogFile() { }
            public FileInfo CloneLogFile() { return null; }
        }
    }
}

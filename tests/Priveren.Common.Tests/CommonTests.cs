using System;
using System.Data.SqlClient;
using System.IO;
using ICSharpCode.SharpZipLib.Zip;
using MySql.Data.MySqlClient;
using Priveren.Common.Database;
using Priveren.Common.Package;
using Priveren.Common.Util;
using Xunit;

namespace Priveren.Common.Tests
{
    public class CommonTests
    {
        /// <summary>A connection of the given kind that is never opened; PrepSQL only looks at its type.</summary>
        private class Unopened : IpsConnection
        {
            public Unopened(System.Data.Common.DbConnection conn) { m_wsconn = conn; }
            public override void Connect() { }
        }

        [Fact]
        public void PrepSQLQuotesValuesForTheEngine()
        {
            const string sql = "SELECT * FROM users WHERE Login={0} AND Stamp>{1} AND ID={2} AND X='{9}'";
            var stamp = new DateTime(2024, 3, 5, 7, 8, 9);
            Assert.Equal(@"SELECT * FROM users WHERE Login='o''brien\\x' AND Stamp>'2024-03-05 07:08:09' AND ID=42 AND X='{9}'",
                new Unopened(new MySqlConnection()).PrepSQL(sql, @"o'brien\x", stamp, 42));
            Assert.Equal(@"SELECT * FROM users WHERE Login='o''brien\x' AND Stamp>'2024-03-05 07:08:09' AND ID=42 AND X='{9}'",
                new Unopened(new SqlConnection()).PrepSQL(sql, @"o'brien\x", stamp, 42));
        }

        [Fact]
        public void PermissionLettersBecomeTransferRights()
        {
            Assert.Equal(PermsConverter.DMZRead | PermsConverter.DMZList | PermsConverter.DMZSubFolders, PermsConverter.StrPermToDMZ("RLE"));
            Assert.Equal(PermsConverter.DMZAdmin | PermsConverter.DMZWrite | PermsConverter.DMZDelete | PermsConverter.DMZNotify | PermsConverter.DMZSubFolders,
                PermsConverter.StrPermToDMZ("AWDNS"));
            Assert.True(PermsConverter.IsValidPermStr("RWDLNSEA"));
            Assert.False(PermsConverter.IsValidPermStr("RX"));
        }

        [Fact]
        public void PackageEntriesOutsideTheDestinationAreRefused()
        {
            string zip = Path.Combine(Path.GetTempPath(), "package-slip-" + Guid.NewGuid().ToString("N") + ".zip");
            using (var zs = new ZipOutputStream(File.Create(zip)))
            {
                zs.PutNextEntry(new ZipEntry("../escaped.txt"));
                zs.Write(new byte[] { 65 }, 0, 1);
            }
            string dest = Path.Combine(Path.GetTempPath(), "package-slip-" + Guid.NewGuid().ToString("N"));
            var reader = new PackageReader(zip);
            SimpleException ex = Assert.Throws<SimpleException>(() => reader.ExpandPackage(dest));
            Assert.Contains("outside the destination folder", ex.Message);
            Assert.Equal(PackageProgress.Failed, reader.ExpandStatus);
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "escaped.txt")));
        }

        [Fact]
        public void APackageWrittenOverALargerOneIsReadBack()
        {
            string pkg = Path.Combine(Path.GetTempPath(), "package-over-" + Guid.NewGuid().ToString("N"));
            File.WriteAllText(pkg + ".txt", "new contents");
            File.WriteAllBytes(pkg + ".zip", new byte[200000]);
            File.WriteAllBytes(pkg + ".zip.3des", new byte[200000]);
            new PackageWriter(pkg, new[] { new PackageEntry("a.txt", new FileInfo(pkg + ".txt")) }, "pass-1234").MakePackage();
            new PackageReader(pkg + ".zip.3des", "pass-1234").ExpandPackage(pkg);
            Assert.Equal("new contents", File.ReadAllText(Path.Combine(pkg, "a.txt")));
        }
    }
}

using System;
using System.IO;
using ValvoVex.DMZ.Core;
using Xunit;

namespace DeleteParmFiles.Tests
{
    // Needs the registry and database that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares.
    public class DeleteParmFilesTests
    {
        [Fact]
        public void DeleteParmFiles_DeletesParmFilesOlderThanFiveMinutes_AndKeepsRecentOnes()
        {
            string logs = Path.Combine(SystemSettings.NonWebRoot, "Logs");
            Directory.CreateDirectory(logs);
            string oldFile = Path.Combine(logs, "parm046old.tmp");
            string newFile = Path.Combine(logs, "parm046new.tmp");
            string other = Path.Combine(logs, "keep046.tmp");
            foreach (var f in new[] { oldFile, newFile, other })
                File.WriteAllText(f, "x");
            File.SetLastWriteTime(oldFile, DateTime.Now.AddMinutes(-6));
            File.SetLastWriteTime(other, DateTime.Now.AddMinutes(-6));

            string workDir = Path.Combine(Path.GetTempPath(), "vvdmz-deleteparmfiles");
            string output = TestProgram.RunInFreshFolder(workDir, "DeleteParmFiles.exe");

            Assert.False(File.Exists(oldFile), output);
            Assert.True(File.Exists(newFile));
            Assert.True(File.Exists(other));
            Assert.Contains("parm files deleted", File.ReadAllText(Path.Combine(workDir, "DeleteParmFiles.ok")));
            File.Delete(newFile);
            File.Delete(other);
        }
    }
}

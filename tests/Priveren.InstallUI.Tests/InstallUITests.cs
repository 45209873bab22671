using System;
using System.IO;
using System.Linq;
using Xunit;

namespace Priveren.InstallUI.Tests
{
    public class RunProcessTests
    {
        // With a timeout, the captured output must be complete once the process has exited.
        [Fact]
        public void RunProcess_WithTimeout_SavesAllOutputLines()
        {
            string file = Path.GetTempFileName();
            int exitCode = -1;
            string err = "";
            int result = new InstallUI().RunProcess("/bin/sh", "-c \"seq 1 2000; seq 2001 4000 >&2\"", 1, 30, 0, "", file, "", "", ref exitCode, ref err);
            string[] lines = File.ReadAllLines(file);
            File.Delete(file);

            Assert.Equal(0, result);
            Assert.Equal(0, exitCode);
            Assert.Equal(Enumerable.Range(1, 4000).Select(i => i.ToString()), lines.OrderBy(l => int.Parse(l)));
        }
    }
}

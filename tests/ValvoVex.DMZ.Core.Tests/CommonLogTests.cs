using System.IO;
using System.Linq;
using Xunit;

namespace ValvoVex.DMZ.Core.Tests
{
    public class CommonLogTests
    {
        [Fact]
        public void RotatesKeepingTheOldFilesAskedForAndDropsFinerLevels()
        {
            string dir = Path.Combine(Path.GetTempPath(), "vvcore-commonlog-" + Path.GetRandomFileName());
            try
            {
                using (var log = new CommonLog { MaxLogFileSizeBytes = 100, MaxOldLogFiles = 2, Level = LogLev.Info })
                {
                    log.SetLogFile(Path.Combine(dir, "task.log"));
                    for (int i = 0; i < 10; i++)
                        log.LogMessage(LogLev.Info, "line " + i);
                    log.LogMessage(LogLev.Debug, "too fine");
                }

                Assert.Equal(new[] { "task.log", "task.ol1", "task.ol2" },
                    Directory.GetFiles(dir).Select(Path.GetFileName).OrderBy(n => n).ToArray());
                string current = File.ReadAllText(Path.Combine(dir, "task.log"));
                Assert.Contains("z30 line 9", current);
                Assert.DoesNotContain("too fine", current);
                Assert.DoesNotContain("line 0", File.ReadAllText(Path.Combine(dir, "task.ol2")));
            }
            finally
            {
                if (Directory.Exists(dir))
                    Directory.Delete(dir, true);
            }
        }
    }
}

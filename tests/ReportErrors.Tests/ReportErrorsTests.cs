using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using ValvoVex.DMZ.Core;
using Xunit;

namespace ReportErrors.Tests
{
    // Needs the server of tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh and an error address (this folder's setup.sh).
    public class ReportErrorsTests
    {
        private static readonly string WorkDir = Path.Combine(Path.GetTempPath(), "vvdmz-reporterrors");
        private static readonly string LogsDir = Path.Combine(SystemSettings.NonWebRoot, "Logs");
        private static readonly string MailDir = SystemSettings.NonWebRoot.TrimEnd('/') + "-mail";

        private static void Run(string task, string errText, string logText)
        {
            File.WriteAllText(Path.Combine(WorkDir, "task.err"), errText);
            File.WriteAllText(Path.Combine(WorkDir, "task.log"), logText);
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReportErrors.exe") + "\" " + task + " task.err task.log")
            {
                WorkingDirectory = WorkDir,
            };
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            TestProgram.Run(psi);
        }

        private static string[] MailsAbout(string task)
        {
            return Directory.Exists(MailDir)
                ? Directory.GetFiles(MailDir, "*.eml").Select(File.ReadAllText).Where(m => m.Contains("task: " + task)).ToArray()
                : new string[0];
        }

        // The text of a stored mail: its headers, then its body (base64 bodies decoded).
        private static string Text(string mail)
        {
            int split = mail.IndexOf("\n\n", StringComparison.Ordinal);
            string body = mail.Substring(split + 2);
            if (mail.Substring(0, split).Contains("Content-Transfer-Encoding: base64"))
                body = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(body.Replace("\n", "").Replace("\r", "")));
            return mail.Substring(0, split) + "\n\n" + body;
        }

        private static string Prepare()
        {
            string task = "rtask" + DateTime.Now.Ticks;
            if (Directory.Exists(WorkDir)) Directory.Delete(WorkDir, true);
            Directory.CreateDirectory(WorkDir);
            return task;
        }

        [Fact]
        public void ReportErrors_MailsTheErrorsOfATaskWithoutOkFile_AndMovesItsLogs()
        {
            string task = Prepare();
            Run(task, "boom in the task", "a short log");

            string mail = Text(Assert.Single(MailsAbout(task)));
            Assert.Contains("Subject: Schedule errors for task: " + task, mail);
            Assert.Contains("boom in the task", mail);
            Assert.Contains("a short log", mail);
            Assert.Equal("boom in the task", File.ReadAllText(Path.Combine(LogsDir, task + ".Err")));
            Assert.Equal("a short log", File.ReadAllText(Path.Combine(LogsDir, task + ".Log")));
            foreach (var f in Directory.GetFiles(LogsDir, task + ".*")) File.Delete(f);
        }

        [Fact]
        public void ReportErrors_AnOkFileSilencesTheMail_AndTheLastLogsMoveToOL1()
        {
            string task = Prepare();
            File.WriteAllText(Path.Combine(LogsDir, task + ".Log"), "run 1 log");
            File.WriteAllText(Path.Combine(LogsDir, task + ".Err"), "run 1 err");
            File.WriteAllText(Path.Combine(WorkDir, task + ".ok"), "done");
            Run(task, "run 2 err", "run 2 log");

            Assert.Empty(MailsAbout(task));
            Assert.Equal("run 1 log", File.ReadAllText(Path.Combine(LogsDir, task + ".Log.OL1")));
            Assert.Equal("run 1 err", File.ReadAllText(Path.Combine(LogsDir, task + ".Err.OL1")));
            Assert.Equal("run 2 log", File.ReadAllText(Path.Combine(LogsDir, task + ".Log")));
            foreach (var f in Directory.GetFiles(LogsDir, task + ".*")) File.Delete(f);
        }

        [Fact]
        public void ReportErrors_TheTamperCheckReportGoesOutUnderItsOwnSubject_WithTheErrorFileAsTheBody()
        {
            Prepare();
            foreach (var f in Directory.GetFiles(LogsDir, "tampercheck.*")) File.Delete(f);
            var before = Directory.Exists(MailDir) ? Directory.GetFiles(MailDir) : new string[0];
            Run("tampercheck", "Breaks found in org 7.", "tamper log");

            string mail = Text(Assert.Single(Directory.GetFiles(MailDir).Except(before).Select(File.ReadAllText),
                m => m.Contains("Subject: Break(s) detected in ValvoVex Transfer tamper-evident log files")));
            Assert.Contains("Breaks found in org 7.", mail);
            Assert.DoesNotContain("schedule task", mail);
            foreach (var f in Directory.GetFiles(LogsDir, "tampercheck.*")) File.Delete(f);
        }
    }
}

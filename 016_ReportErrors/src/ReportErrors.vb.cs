/*
 * Builds and sends an email report for a scheduled task, then archives that task's log files. Main
 * first sets up the logger, reads the task name, error file path and log file path from the
 * command line, and initializes the shared globals and settings. If no "<task>.ok" file exists, it
 * writes an email that reports errors or completion, sends it, and includes the task log inline or
 * as an attachment depending on its size. It then shifts older archived .Log and .Err files back
 * one generation, keeping at most four, and moves the current log and error files into the log
 * directory under the task name. All state is kept in static fields that Main fills in order.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Mail;
using static Microsoft.VisualBasic.Conversion;
using static Microsoft.VisualBasic.DateAndTime;
using static Microsoft.VisualBasic.Interaction;
using static Microsoft.VisualBasic.Strings;
using Microsoft.VisualBasic.CompilerServices;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using Microsoft.VisualBasic;

namespace ReportErrors
{
    internal static partial class ReportErrors
    {
        private static IApplicationLogger _logger;
        private static SILGlobals siGlobs;
        /// <summary>
        /// First command-line argument: the task name, used for the .ok marker, the email text and
        /// the base name of the archived logs.
        /// </summary>
        private static string Task;
        private static string ErrFile;
        private static string LogFile;
        private const string RegistryRoot = @"HKEY_LOCAL_MACHINE\Software\Standard Networks\siLock\";
        private const string FROMADDRESS = "noreply@mailer.example";
        private static bool bIsWebfarm = false;
        private static string RegFromAddress;
        /// <summary>
        /// Used for both file reads and set back to null after each one, so the null check in the
        /// second finally never closes a reader that was already closed.
        /// </summary>
        private static StreamReader textstream;
        private static string source;
        private static string emailAddress;
        private static string emailText;
        private static string emailSubject;
        /// <summary>
        /// Stays null unless the task log is larger than 10000 bytes.
        /// </summary>
        private static string emailAttach;
        private static string LogBaseDir;
        private static string FilesBaseDirUsername;
        private static string FilesBaseDirPassword;
        private static string WebfarmNode;
        private static string LogPathNoExt;

        public static void InitLogger()
        {
            SILUtility.SetConsoleToUTF8();
            var debugConfig = new DefaultConfigurationProvider().GetConfiguration<DebugLogSettings>();
            // The level never drops below 30: a configured 10 becomes 30, and a configured 50
            // stays 50.
            var logger = new SimpleLogger(Console.Out, Console.Error, new DefaultDateTimeProvider()) { Level = (LogLev)(debugConfig.DebugLevel > 30 ? debugConfig.DebugLevel : 30) };
            logger.SetStandardPrefixes();
            _logger = logger;
        }

        public static void InitArgs()
        {
            // Index 0 holds the executable path, so the task name is at index 1; any argument not
            // supplied leaves its field null.
            string[] args = Environment.GetCommandLineArgs();

            if (args.Length > 1)
                Task = args[1];

            if (args.Length > 2)
                ErrFile = args[2];

            if (args.Length > 3)
                LogFile = args[3];
        }

        [STAThread]
        public static void Main()
        {
            InitLogger();

            InitArgs();

            // init config stuff

            siGlobs = new SILGlobals();

            siGlobs.InitGlobals(_logger);

            siGlobs.InitVariables(false);

            GetRegistrysettings();

            string host = System.Net.Dns.GetHostName();

            // The marker is looked up relative to the working directory, so Task "Nightly" checks
            // for "Nightly.ok"; when the marker exists, no email is sent but log rotation still
            // runs.
            if (!File.Exists(Task + ".ok"))
            {
                _logger.Info("ERRORS");

                if (File.Exists(ErrFile))
                {
                    // LCase makes the match ignore case, so "TamperCheck" also takes this branch;
                    // here emailText is not set, so the later += leaves only the file contents.
                    if (LCase(Task) == "tampercheck")
                    {
                        emailSubject = "Break(s) detected in ValvoVex Transfer tamper-evident log files";
                    }
                    else
                    {
                        emailSubject = "Schedule errors for task: " + Task;
                        emailText = "At " + Conversions.ToString(Now) + ", schedule task " + Task + " reported errors on host '" + host + "'.\r\n\r\n";
                    }

                    try
                    {
                        // The finally closes the reader even if reading fails, but the exception
                        // still leaves Main, so neither the email nor the rotation happens.
                        textstream = new StreamReader(ErrFile);
                        source = textstream.ReadToEnd();
                    }
                    finally
                    {
                        if (textstream is object)
                        {
                            textstream.Close();
                            textstream = null;
                        }
                    }

                    if (LCase(Task) == "tampercheck")
                    {
                        emailText += source;
                    }
                    else
                    {
                        emailText = emailText + "The Error log follows: \r\n" + source + "\r\n\r\n";
                    }
                }
                else
                {
                    emailSubject = "Schedule report for task: " + Task;
                    emailText = "At " + Conversions.ToString(Now) + ", schedule task: " + Task + " completed on host '" + host + "'.\r\n\r\n";
                }

                if (File.Exists(LogFile))
                {
                    var info = new FileInfo(LogFile);
                    // Example: a 12,000-byte log is attached, while an 8,000-byte log is appended
                    // to the body.
                    if (info.Length > 10000L)
                    {
                        emailText += "The task log is attached.\r\n";
                        emailAttach = LogFile;
                    }
                    else
                    {
                        try
                        {
                            textstream = new StreamReader(info.OpenRead());
                            source = textstream.ReadToEnd();
                            emailText = emailText + "The task log follows: \r\n" + source + "\r\n\r\n";
                        }
                        finally
                        {
                            if (textstream is object)
                            {
                                textstream.Close();
                                textstream = null;
                            }
                        }
                    }
                }

                // send email
                string emailcc = "", cc1 = "", cc2 = "", cc3 = "", replyTo = "", sendTimeout = "";
                bool bareCC = false;
                // MailAddress throws when RegFromAddress is null, empty or badly formed, and this
                // exception is not caught here.
                siGlobs.objUtility.SendEmail("", emailAddress, new MailAddress(RegFromAddress), emailSubject, ref emailText, ref emailcc, ref bareCC, ref cc1, ref cc2, ref cc3, ref replyTo, ref sendTimeout, emailAttach, null, null, "");
            }

            GetFilesDirRegSettings();

            // now check for log files and rename
            LogPathNoExt = LogBaseDir + @"\" + Task;

            // Example: LogBaseDir "D:\Logs", Task "Nightly" and node "2" give "D:\Logs\Nightly_2".
            if (bIsWebfarm)
                LogPathNoExt += "_" + WebfarmNode;

            try
            {
                // Generations move from oldest to newest, and OL4 is deleted first, so each target
                // name is free before a file is moved onto it; File.Move throws if the destination
                // exists.
                if (File.Exists(LogPathNoExt + ".Log.OL4"))
                    File.Delete(LogPathNoExt + ".Log.OL4");
                if (File.Exists(LogPathNoExt + ".Err.OL4"))
                    File.Delete(LogPathNoExt + ".Err.OL4");
                if (File.Exists(LogPathNoExt + ".Log.OL3"))
                    File.Move(LogPathNoExt + ".Log.OL3", LogPathNoExt + ".Log.OL4");
                if (File.Exists(LogPathNoExt + ".Err.OL3"))
                    File.Move(LogPathNoExt + ".Err.OL3", LogPathNoExt + ".Err.OL4");
                if (File.Exists(LogPathNoExt + ".Log.OL2"))
                    File.Move(LogPathNoExt + ".Log.OL2", LogPathNoExt + ".Log.OL3");
                if (File.Exists(LogPathNoExt + ".Err.OL2"))
                    File.Move(LogPathNoExt + ".Err.OL2", LogPathNoExt + ".Err.OL3");
                if (File.Exists(LogPathNoExt + ".Log.OL1"))
                    File.Move(LogPathNoExt + ".Log.OL1", LogPathNoExt + ".Log.OL2");
                if (File.Exists(LogPathNoExt + ".Err.OL1"))
                    File.Move(LogPathNoExt + ".Err.OL1", LogPathNoExt + ".Err.OL2");
                if (File.Exists(LogPathNoExt + ".Log"))
                    File.Move(LogPathNoExt + ".Log", LogPathNoExt + ".Log.OL1");
                if (File.Exists(LogPathNoExt + ".Err"))
                    File.Move(LogPathNoExt + ".Err", LogPathNoExt + ".Err.OL1");
                // The first failure, such as a missing ErrFile after a task that succeeded, skips
                // every move after it and is logged as a warning instead of being thrown.
                File.Move(LogFile, LogPathNoExt + ".Log");
                File.Move(ErrFile, LogPathNoExt + ".Err");
            }
            catch (Exception ex)
            {
                _logger.Info("Error moving one or more log files: " + ex.Message);
                _logger.Exception(LogLev.Warn, "ReportErrors", ex);
            }

            // Runs even when moving files failed, because the catch above does not rethrow.
            siGlobs.CleanupVariables();
            siGlobs.UnmountShareIfNecessary();
        }
    }
}

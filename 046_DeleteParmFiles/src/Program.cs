/*
 * Removes old parm*.tmp files from the Logs folder under SystemSettings.NonWebRoot, deleting those
 * last written more than five minutes before the run and keeping newer ones. Main sets up the
 * logger first, because ShowMsg and SignalError write through it and SILGlobals is initialized
 * with it. Static fields carry the messages and the deleted and skipped counts through the run.
 * Main then reports once, through SignalError on failure or through ShowMsg and SignalSuccess on
 * success, and finally cleans up SILGlobals.
 */
namespace DeleteParmFiles {
    using global::DeleteParmFiles.My;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using ValvoVex.DMZ.ClassLib;
    using ValvoVex.DMZ.Core;
    using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
    using System;
    using System.IO;
    
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    internal sealed partial class DeleteParmFiles {
        
        private static IApplicationLogger _logger;
        
        private static SILGlobals siGlobs;
        
        // DeleteParmFiles
        //
        // Deletes parameter files that are more than 5 minutes old from the Logs directory
        
        // Note: no args are passed. 
        private const string ModName = "DeleteParmFiles";
        
        private static string MyMsg;
        
        /// <summary>
        /// Set only on the two failure paths, so a failure report always carries a reason.
        /// </summary>
        private static string ErrMsg;

        private static int TotalDeletedFiles;

        private static int TotalSkippedFiles;

        public static void ShowMsg(string message, LogLev logLevel = LogLev.INFO) {
            _logger.LogMessage(logLevel, message);
        }
        
        public static void InitLogger() {
            SILUtility.SetConsoleToUTF8();
            DebugLogSettings cfg = (new DefaultConfigurationProvider()).GetConfiguration<DebugLogSettings>();
            SimpleLogger tempLogger = new SimpleLogger(Console.Out, Console.Error, new DefaultDateTimeProvider());
            // The level never drops below 25: a DebugLevel of 10 gives 25, and 40 stays 40.
            tempLogger.Level = ((LogLev)((cfg.DebugLevel > 25) ? cfg.DebugLevel : 25));
            tempLogger.SetStandardPrefixes();
            DeleteParmFiles._logger = tempLogger;
        }
        
        public static void InitArgs() {
            // Not much for us to do here. No args are passed.  
        }

        /// <summary>
        /// Appends the completion message to DeleteParmFiles.ok; only the success path calls this.
        /// </summary>
        public static void SignalSuccess(string message) {
            TechBase.AppendStringToFile("DeleteParmFiles.ok", message);
        }

        /// <summary>
        /// The same text is logged twice, once as a warning and once as an error.
        /// </summary>
        public static void SignalError(string message) {           
            DeleteParmFiles._logger.Warning(message);
            DeleteParmFiles._logger.Error(message);
        }
        
        [STAThread()]
        public static void Main() {
            bool success = false;
            InitLogger();  
            InitArgs();
            
            // Create and init SILGlobals
            siGlobs = new SILGlobals(); // Allocate the global object
            siGlobs.InitGlobals(_logger); // Set things up
            siGlobs.InitVariables(false);
            
            MyMsg = string.Format("{0} starting. Transfer version {1}", DeleteParmFiles.ModName, TechBase.TransferVersion);
            DeleteParmFiles.ShowMsg(MyMsg);
            GetRegistrysettings();
            string logsdir = FileUtility.ConcatDirs(new string[] { SystemSettings.NonWebRoot, "Logs" });
            try {
                DirectoryInfo d = new DirectoryInfo(logsdir);
                // A missing directory leaves success false, so the failure path reports this
                // message.
                if (!d.Exists) {
                    ErrMsg = string.Format("Directory {0} does not exist.", logsdir);
                } else {
                    DateTime timenow;
                    TimeSpan minutes = new TimeSpan(0, 5, 0);  // 5 minutes
                    // The cutoff is five minutes before now: at 10:00 it is 9:55.
                    timenow = DateAndTime.Now.Subtract(minutes);
                    DeleteParmFiles.ShowMsg(string.Format("Deleting parm files older than {0}", timenow));
                    // Get list of parameter files from the log directory
                    FileInfo[] foundfiles = d.GetFiles("parm*.tmp");
                    FileInfo file;

                    // With no matching files the loop is skipped and the run still succeeds, with
                    // 0 deleted and 0 skipped.
                    foreach (FileInfo file_loopVariable in foundfiles) {
                        file = file_loopVariable;

                        // Only times strictly before the cutoff are deleted: with a 9:55 cutoff,
                        // 9:54 is deleted, while 9:55 and 9:56 are skipped.
                        if (file.LastWriteTime.CompareTo(timenow) < 0) {
                            DeleteParmFiles.ShowMsg(string.Format("DELETING {0}", file.FullName));
                            file.Delete();
                            TotalDeletedFiles += 1;
                        } else {
                            DeleteParmFiles.ShowMsg(string.Format("Skipping recent file {0}", file.FullName));
                            TotalSkippedFiles += 1;
                        }
                    }
                    // Reached only after every file is handled. If an exception stops the loop
                    // partway, files already deleted stay deleted and the counts are not reported.
                    success = true;
                }
            } catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                Exception e = ex;
                // The exception is turned into the failure reason instead of being rethrown, so
                // the cleanup below still runs.
                ErrMsg = "Exception: " + e.Message;
                ProjectData.ClearProjectError();
            }
            if (!success) {                
                MyMsg = string.Format("{0}: Failed. {1}", DeleteParmFiles.ModName, ErrMsg);
                DeleteParmFiles.SignalError(MyMsg);
            } else {
                MyMsg = string.Format("{0}: Complete. {1} parm files deleted; {2} skipped.",DeleteParmFiles.ModName, DeleteParmFiles.TotalDeletedFiles, DeleteParmFiles.TotalSkippedFiles);
                DeleteParmFiles.ShowMsg(MyMsg);
                DeleteParmFiles.SignalSuccess(MyMsg);
            }
            // Runs after either outcome, but not when initialization outside the try block throws.
            siGlobs.CleanupVariables();
            siGlobs.UnmountShareIfNecessary();
            return;
        }
    }
}

/*
 * Adds or removes a trusted-host row for one IP address in a database HostPermits table and
 * records the outcome in a success or error file. Main sets up the logger and shared globals,
 * parses the command line into static fields, opens the database connection, then DoMain picks the
 * action from the parsed name. Every stage returns 40 to go on and 10 to stop, and Main stops at
 * the first stage that returns anything other than 40. InitLogger must run before anything that
 * logs, because every message goes through _logger.
 */
#pragma warning disable CS0105
using System;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using ValvoVex.DMZ.Core;
using static ValvoVex.DMZ.Core.TechBase;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Crosscutting.Contracts;
using System.Diagnostics;
using System.IO;
#pragma warning restore CS0105

namespace UpdateMITForGW
{
    static class UpdateMITForGW
    {
        private const string ModName = "UpdateMITForGW";
        /// <summary>
        /// Set only by InitArgs from the -successfile value; SignalSuccess appends to it and
        /// SignalError deletes it.
        /// </summary>
        private static string SuccessFilename;
        private static string ErrorFilename;
        /// <summary>
        /// Compared case-sensitively in DoMain, so only the exact lowercase action names are
        /// accepted.
        /// </summary>
        private static string ActionName;
        private static string IPAddress;
        /// <summary>
        /// Created in Main before argument parsing; it supplies the database wrapper and the
        /// utility used for return-code comparison.
        /// </summary>
        private static SILGlobals siGlobs;
        private static ILogger _logger;

        public static string MakeStandardTimeDate(DateTime value)
        {
            // Formats as year-month-day with a 24-hour clock, used as the prefix of every ShowMsg
            // line.
            return value.ToString("yyyy-MM-dd HH:mm:ss");
        }
        public static void ShowMsg(string message, LogLev logLevel = LogLev.Warning)
        {
            _logger.LogMessage(logLevel, $"{MakeStandardTimeDate(DateAndTime.Now)}: {message}");
        }

        /// <summary>
        /// Appends a fixed text to the success file and logs the same text at Warning level.
        /// </summary>
        public static void SignalSuccess()
        {
            string sText = "UpdateMITForGW ran successfully.";
            AppendStringToFile(SuccessFilename, sText);
            ShowMsg(sText);
        }

        public static void SignalError(string ErrText)
        {
            string sText = $"UpdateMITForGW SignalError: {ErrText}";
            _logger.Warning(sText);
            _logger.Error(sText);
            // Deleting the success file means an earlier run's success file is not left beside
            // this run's error file.
            if (System.IO.File.Exists(SuccessFilename))
            {
                System.IO.File.Delete(SuccessFilename);
            }
            // Appends rather than overwrites, so errors from repeated runs build up in the same
            // file.
            AppendStringToFile(ErrorFilename, "Encountered errors updating ValvoVex Transfer: " + Environment.NewLine + ErrText);
        }

        public static void Usage()
        {
            ShowMsg("UpdateMITForGW: Program run by Gateway installer to update ValvoVex Transfer");
            ShowMsg("Usage:  UpdateMITForGW -action actionName -ip ipAddress");
            ShowMsg("   -successfile successFilename -errorfile errorFilename");
            ShowMsg("Where:");
            ShowMsg("actionName      is addtrustedhost or removetrustedhost");
            ShowMsg("ipAddress       is the ip address to make a system trusted host");
            ShowMsg("successFilename is the name of the file to write a success message");
            ShowMsg("errorFilename   is the name of the file to write an error message");
        }

        /// <summary>
        /// Fills the four argument fields and returns 40 if all were given as option-value pairs,
        /// otherwise 10 after printing usage.
        /// </summary>
        public static int InitArgs(ref string ErrStr)
        {
            string[] CommandLineArgs;
            bool arg_err = false;
            int retCode = 40;
            CommandLineArgs = Environment.GetCommandLineArgs();
            // Starts at 1 because element 0 of GetCommandLineArgs is the program itself.
            int ix = 1;
            int loopTo = CommandLineArgs.Length - 1;
            for ( ; ix <= loopTo; ix++)
            {
                string cmdl = CommandLineArgs[ix];
                // Every option takes a value, so a token in the last position can't have one and
                // counts as an error; for example, with program plus "-ip", loopTo is 1 and the
                // first token trips this check.
                if (ix == loopTo)
                {
                    arg_err = true;
                    break;
                }
                switch (cmdl)
                {
                    case "-successfile":
                        {
                            SuccessFilename = CommandLineArgs[ix + 1];
                            // Skips the value just read so the loop's increment lands on the next
                            // option name.
                            ix += 1;
                            break;
                        }
                    case "-errorfile":
                        {
                            ErrorFilename = CommandLineArgs[ix + 1];
                            ix += 1;
                            break;
                        }
                    case "-action":
                        {
                            ActionName = CommandLineArgs[ix + 1];
                            ix += 1;
                            break;
                        }
                    case "-ip":
                        {
                            IPAddress = CommandLineArgs[ix + 1];
                            ix += 1;
                            break;
                        }

                    default:
                        {
                            // An unknown token sets the error but the loop keeps going, so later
                            // options are still read.
                            arg_err = true;
                            break;
                        }
                }
            }
            // Strings.Len gives 0 for null, so an option that was never given counts as missing;
            // with no arguments at all the loop never runs and this check alone sets the error. A
            // repeated option keeps its last value.
            if(Strings.Len(SuccessFilename) == 0 || Strings.Len(ErrorFilename) == 0 || Strings.Len(ActionName) == 0 || Strings.Len(IPAddress) == 0)
            {
                arg_err = true;
            }
            if (arg_err)
            {
                ShowMsg("Command line error.");
                Usage();
                retCode = 10;
            }
            return retCode;
        }

        public static int InitializeGlobals(ref string ErrStr)
        {
            int retCode;
            string sBadDSN = "";
            retCode = 40;
            // On failure, sBadDSN is filled by reference and put into the error text that Main
            // passes to SignalError.
            if (!siGlobs.objWrap.OpenConn(ref sBadDSN, true))
            {
                ErrStr = $"I couldn't open a connection to '{sBadDSN}'--is the ODBC DSN correct?";
                retCode = 10;
                _logger.LogMessage(LogLev.Error, $"{ModName}** Error opening connection to database");
            }
            else
            {
                ShowMsg("Opened connection to database OK");
            }
            return retCode;
        }

        public static int AddTrustedHost(string IPAddressToAdd, ref string Msg)
        {
            int retCode;
            int MinRetCodeToGiveDesc;
            SILDictionary<string, string> aChanges;
            SILDictionary<string, string> aNoChanges = null;

            MinRetCodeToGiveDesc = 40;
            // An existing permit returns 40, so running the add twice still ends in success rather
            // than a duplicate row.
            if(IsTrustedHostExist(IPAddressToAdd))
            {
                Msg = string.Format("Hostpermit for {0} already present", IPAddressToAdd);
                _logger.LogMessage(LogLev.Info, $"{ModName}{Msg}");
                retCode = MinRetCodeToGiveDesc;
                return retCode;
            }
            string sTable = "HostPermits";
            aChanges = ComposeDictionaryForHostInserting(IPAddressToAdd);
            retCode = siGlobs.objWrap.DoInsertQuery(ref sTable, ref aChanges, ref aNoChanges, false);
            // IsWorseThan compares the insert's code with 40; only then is the message taken from
            // the Visual Basic Err object's description.
            if (siGlobs.objUtility.IsWorseThan(ref retCode, ref MinRetCodeToGiveDesc))
            {
                Msg = "Unable to add hostpermits: " + Information.Err().Description;
            }
            else
            {
                Msg = string.Format("Added hostpermit for {0}", IPAddressToAdd);
                _logger.LogMessage(LogLev.Info, $"{ModName}{Msg}");
            }
            return retCode;
        }

        public static SILDictionary<string, string> ComposeDictionaryForHostInserting(String IPAddressToAdd)
        {
            var retVal = new SILDictionary<string, string>(string.Empty);
            // PermitID 10 and InstID 0 are the same values IsTrustedHostExist and
            // RemoveTrustedHost filter on, so a row inserted here is the one later found and
            // deleted.
            retVal.Add("PermitID", Convert.ToString(10));
            retVal.Add("InstID", Convert.ToString(0));
            retVal.Add("Rule", "1");
            retVal.Add("Host", IPAddressToAdd);
            retVal.Add("Priority", "9990");
            retVal.Add("Comment", "ValvoVex Gateway");
            return retVal;
        }

        public static int RemoveTrustedHost(String IPAddressToRemove, ref string Msg)
        {
            int retCode;
            int MinRetCodeToGiveDesc;

            MinRetCodeToGiveDesc = 40;
            // A permit that is absent also returns 40, so removing an unknown host counts as
            // success.
            if (!IsTrustedHostExist(IPAddressToRemove))
            {
                Msg = string.Format("Hostpermit for {0} doesn't exist'", IPAddressToRemove);
                _logger.LogMessage(LogLev.Info, $"{ModName}{Msg}");
                retCode = MinRetCodeToGiveDesc;
                return retCode;
            }
            // Only the IP is caller input and goes through EscapeSqlString; the InstID and
            // PermitID values are fixed.
            string sSQL = string.Format("DELETE FROM hostpermits WHERE InstID='{0}' AND PermitID='{1}' AND Host='{2}'",
            0, 10, EscapeSqlString(IPAddressToRemove));
            // DoUpdateQuery returns a bool rather than a code, so failure is mapped to 10 here.
            if (!siGlobs.objWrap.DoUpdateQuery(sSQL))
            {
                Msg = "Unable to remove hostpermits: " + Information.Err().Description;
                retCode = 10;
                return retCode;
            }
            else
            {
                Msg = string.Format("Removed hostpermit for {0}", IPAddressToRemove);
                _logger.LogMessage(LogLev.Info, $"{ModName}{Msg}");
            }
            retCode = MinRetCodeToGiveDesc;
            return retCode;
        }

        /// <summary>
        /// Builds a one-row probe query for the host with the fixed InstID 0 and PermitID 10 and
        /// returns whether the wrapper finds a match.
        /// </summary>
        public static bool IsTrustedHostExist(string IPAddressToAdd)
        {
            string sSQLStr = "";
            bool result = false;
            sSQLStr = string.Format("SELECT 1 FROM hostpermits WHERE Host = '{0}' AND InstID = '{1}' AND PermitID = '{2}'", EscapeSqlString(IPAddressToAdd), 0, 10);

            return siGlobs.objWrap.Exists(sSQLStr, result);
        }

        private static string EscapeSqlString(string value)
        {
            // Doubles each single quote so the value stays inside its SQL literal, e.g. a'b
            // becomes a''b; null is returned unchanged.
            return value == null ? value : value.Replace("'", "''");
        }

        public static void DoMain()
        {
            string Msg = string.Empty;
            int wRetCode = 40;
            // The false argument selects binary comparison, so "AddTrustedHost" falls to the
            // invalid-action branch.
            if (Operators.CompareString(ActionName, "addtrustedhost", false) == 0)
            {
                wRetCode = AddTrustedHost(IPAddress, ref Msg);
            }
            else if (Operators.CompareString(ActionName, "removetrustedhost", false) == 0)
            {
                wRetCode = RemoveTrustedHost(IPAddress, ref Msg);
            }
            else
            {
                Usage();
                Msg = "Invalid action: " + ActionName;
                wRetCode = 10;
            }
            // Any code other than 40, including 10 from an invalid action, ends in SignalError
            // with the built message.
            if (40 == wRetCode)
            {
                SignalSuccess();
            }
            else
            {
                SignalError(Msg);
            }
        }

        public static void InitLogger()
        {
            SILUtility.SetConsoleToUTF8();
            var configProvider = new DefaultConfigurationProvider();
            var cfg = configProvider.GetConfiguration<ValvoVex.DMZ.Crosscutting.Contracts.Settings.DebugLogSettings>();
            // A configured DebugLevel whose numeric value is below Warning's is raised to Warning.
            var level = (LogLev)(cfg.DebugLevel > (int)LogLev.Warning ? cfg.DebugLevel : (int)LogLev.Warning);

            var firstLogger = new SimpleLogger(Console.Out, Console.Error, null)
            {
                Level = level
            };
            firstLogger.SetStandardPrefixes();
            _logger = firstLogger;
        }

        [STAThread]
        public static void Main()
        {
            string ErrStr = string.Empty;
            InitLogger();

            siGlobs = new SILGlobals();
            // The cast requires the SimpleLogger from InitLogger to implement IApplicationLogger,
            // otherwise it throws before any argument is read.
            siGlobs.InitGlobals((IApplicationLogger)_logger);

            // InitArgs leaves ErrStr unchanged, so this call passes the empty string; the usage
            // text has already been logged.
            if (InitArgs(ref ErrStr) != 40)
            {
                SignalError(ErrStr);
                return;
            }
            if (InitializeGlobals(ref ErrStr) != 40)
            {
                SignalError(ErrStr);
                return;
            }
            try
            {
                DoMain();
            }
            catch (Exception ex)
            {
                // Records the exception in the Visual Basic Err object while the error text is
                // built, then clears it after signalling.
                ProjectData.SetProjectError(ex);
                var wEx = ex;
                // The message, stack trace and any inner exception's message and trace all go into
                // the error file.
                string ErrText = $"Caught exception: {wEx.Message}\r\n";
                ErrText += wEx.StackTrace;
                if (wEx.InnerException != null)
                {
                    ErrText += $"\r\nInner exception exists: {wEx.InnerException.Message}\r\n";
                    ErrText += wEx.InnerException.StackTrace;
                }
                SignalError(ErrText);
                ProjectData.ClearProjectError();
            }

            // Reached after DoMain whether it finished or threw, because the catch does not
            // rethrow; the earlier returns end the run before this point.
            siGlobs.CleanupVariables();
            siGlobs.UnmountShareIfNecessary();
        }
    }
}

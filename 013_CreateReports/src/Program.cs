/*
 * Console job that opens the shared database connection, finds every institution that owns reports
 * outside the default category, and runs those of its reports whose schedule matches today,
 * writing each into its configured folder. Main sets up the logger, initialises the globals and
 * checks the connection, then calls DoReportCreation. It appends the marker file only when that
 * call returns success, then cleans up. DoReportCreation keeps one worst-result value across all
 * institutions. ShouldRunReportToday decides each report from the current local date.
 */
using System;
using System.Data;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.DMZ.Application.Contracts.Reports;

namespace CreateReports {
    class Program {
        /// <summary>
        /// Shared state for every method: Main initialises it before DoReportCreation uses its
        /// wrapper, engine, user and utility objects.
        /// </summary>
        static readonly SILGlobals siGlobs = new SILGlobals();
        static IApplicationLogger _logger;
        const string ModName = "CreateReports";

        [STAThread]
        static void Main(string[] args) {
            InitLogger();
            _logger.Debug("CreateReports starting. Transfer version 13.0.3.41");
            siGlobs.InitGlobals(_logger);
            siGlobs.InitVariables(false);
            // A failed connection returns before the cleanup calls, and no marker file is written.
            if (!siGlobs.DBConnected()) {
                _logger.Error("CreateReports: Failed to Open Database.");
                return;
            }

            if (DoReportCreation() == (int)ErrLev.eSuccess) {
                _logger.Info("CreateReports completed successfully.");
                TechBase.AppendStringToFile("CreateReports.ok", "Completed successfully.");
            } else {
                _logger.Error("CreateReports has errors.");
            }

            siGlobs.CleanupVariables();
            siGlobs.UnmountShareIfNecessary();
        }

        private static void InitLogger() {
            SILUtility.SetConsoleToUTF8();
            var settings = new DefaultConfigurationProvider().GetConfiguration<DebugLogSettings>();
            var logger = new SimpleLogger(
                Console.Out, Console.Error,
                new DefaultDateTimeProvider()) {
                Level = (LogLev)(settings.DebugLevel > (int)LogLev.Info ? settings.DebugLevel : (int)LogLev.Info),
            };
            logger.SetStandardPrefixes();
            _logger = logger;
        }

        static int DoReportCreation() {
            int funcRetval = (int)ErrLev.eSuccess;
            string oneRunResult = string.Empty;

            siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot;

            DbConn DB = siGlobs.objWrap.Connection;
            // Grouping yields each InstID once however many reports it has. The LEFT JOIN keeps
            // reports whose institution row is missing, which leaves Name empty.
            string instIds = @"SELECT reports.InstID,institutions.Name 
                            FROM reports 
                            LEFT JOIN institutions ON reports.InstID=institutions.ID 
                            WHERE reports.ReportCategory <> '{0}'
                            GROUP BY reports.InstID,institutions.Name 
                            ORDER BY reports.InstID";

            var dsInstitutions = DB.DoRead_DS(string.Format(instIds, (int)ReportCategories.Default), null);
            if (dsInstitutions == null) {
                _logger.Error("CreateReports: Unable to read institutions list.");
                // A failed read ends the whole run with eDBFailure, replacing any result gathered
                // so far.
                return (int)ErrLev.eDBFailure;
            }

            // An empty list only warns: the loop is skipped and the result stays success.
            if (dsInstitutions.Tables[0].Rows.Count == 0) {
                _logger.Warning("CreateReports: Could not locate any reports to run!");
            }

            foreach (DataRow r in dsInstitutions.Tables[0].Rows) {
                string CurrentInstID = r["InstID"].ToString();
                string CurrentInstName = r["Name"].ToString();

                // Resetting the engine error means the ErrorCode and ErrorDescription logged for a
                // failed report belong to this institution's run.
                siGlobs.objEngine.ClearError();

                _logger.Info("CreateReports: Now considering report(s) for organization '" + CurrentInstName + "' (#" + CurrentInstID + ").");

                // Runs the following reports as automation for this institution. A non-numeric or
                // empty InstID makes Convert.ToInt32 throw.
                siGlobs.objUser.ActAsAutomation(Convert.ToInt32(CurrentInstID));

                DbConn rds = siGlobs.objWrap.Connection;
                string sql = @"SELECT ID,ReportTitle,SaveInFolder,Schedule FROM reports 
                                    WHERE ReportCategory <> '{0}' AND InstID = '{1}' ORDER BY ReportTitle;";

                var dsReports = rds.DoRead_DS(string.Format(sql, (int)ReportCategories.Default, Convert.ToInt32(CurrentInstID)), null);
                if (dsReports == null) {
                    _logger.Error("CreateReports: Unable to query reports to run!");
                    // Returning here drops the counts of institutions already processed and
                    // reports eDBFailure.
                    return (int)ErrLev.eDBFailure;
                }

                if (dsReports.Tables[0].Rows.Count == 0) {
                    _logger.Warning("CreateReports: Could not locate any reports to run!");
                }

                int NumberOfReportsAttempted = 0;
                int NumberOfReportsSuccessful = 0;
                string newName = "";
                // NewReportID is passed by ref and is reused by every report of this institution.
                string NewReportID = "";

                foreach (DataRow rr in dsReports.Tables[0].Rows) {
                    string Schedule = rr["Schedule"].ToString();
                    string SaveInFolder = rr["SaveInFolder"].ToString().Trim();
                    string Name = rr["ReportTitle"].ToString();
                    string ReportID = rr["ID"].ToString();

                    if (ShouldRunReportToday(Schedule)) {
                        NumberOfReportsAttempted++;

                        // A scheduled report with a blank folder still counts as attempted but
                        // never as successful, so it marks the run as an error.
                        if (SaveInFolder.Length > 0) {
                            _logger.Debug("CreateReports: Attempting report '" + Name + "' (ID #" + ReportID + ") scheduled for '" + Schedule + "'.");

                            // On success the engine sets NewReportID, which is then used to read
                            // the stored file's OriginalFilename field for the log.
                            if (siGlobs.objEngine.reportEngine.ReportRunToFolder(ReportID, ref NewReportID)) {
                                string OriginalFilenameFieldChoice = "OriginalFilename";
                                newName = siGlobs.objEngine.fileEngine.FileGetField(
                                    NewReportID,
                                    OriginalFilenameFieldChoice,
                                    -1);
                                _logger.Info("CreateReports: Wrote report '" + Name + "' as '" + newName + "' (ID #" + NewReportID + ").");

                                NumberOfReportsSuccessful++;
                            } else {
                                _logger.Error(string.Format("{0}: Failed to create or write report '{1}' in org #{2} to folder '{3}'!  ({4}: {5})", ModName, Name, CurrentInstID, SaveInFolder, siGlobs.objEngine.ErrorCode, siGlobs.objEngine.ErrorDescription));
                            }
                        } else {
                            _logger.Error("CreateReports: Skipping report '" + Name + "' in org #" + CurrentInstID + " scheduled for '" + Schedule + "' - no destination folder has been defined.");
                        }//end if saveinfolder exists

                    } else {
                        _logger.Debug("CreateReports: Skipping report '" + Name + "' scheduled for '" + Schedule + "'.");
                    }//end if valid for today
                }//end for each report

                if (NumberOfReportsAttempted > 0) {
                    oneRunResult = string.Format("{0}: {1} reports were attempted and {2} succeeded.", ModName, NumberOfReportsAttempted, NumberOfReportsSuccessful);
                 } else {
                    oneRunResult = "CreateReports: No reports have been scheduled.";
                }

                _logger.Info(oneRunResult);

                // Any shortfall, such as 3 attempted and 2 succeeded, folds eError into the
                // running result through WorseOf.
                if (NumberOfReportsAttempted != NumberOfReportsSuccessful) {
                    funcRetval = siGlobs.objUtility.WorseOf(funcRetval, (int)ErrLev.eError);
                }

            }//end for each institution

            return funcRetval;
        }//end DoReportCreation


        static bool ShouldRunReportToday(string ScheduleString) {
            // An empty schedule means the report never runs.
            if (ScheduleString == string.Empty) return false;   //not scheduled

            // Wrapping in commas lets every entry be matched whole. For example, " 05, Mon"
            // becomes ",05,mon," and then ",5,mon," once a leading zero after each comma is
            // removed.
            ScheduleString = "," + ScheduleString.ToLower().Replace(" ", string.Empty) + ",";
            if (ScheduleString.IndexOf(",0") > -1) {
                ScheduleString = ScheduleString.Replace(",0", ",");
            }   //strip leading zeros from day numbers

            // The day of the month has no padding, e.g. "5", which matches the stripped ",5,"
            // entry.
            string today = DateTime.Now.Day.ToString();
            // The first three letters of the English day name, e.g. "monday" gives "mon".
            string desiredDayOfTheWeek = DateTime.Now.DayOfWeek.ToString().ToLower().Substring(0, 3);

            // "all" must be a complete entry between commas to match.
            if (ScheduleString.IndexOf(",all,") > -1) {
                return true;
            }   //run every day

            // There is no trailing comma here, so any entry starting with the day's three letters
            // matches, for example both "mon" and "monday".
            if (ScheduleString.IndexOf("," + desiredDayOfTheWeek) > -1) {
                return true;
            }   //run a specific day of the week

            if (ScheduleString.IndexOf("," + today + ",") > -1) {
                return true;
            }   //run a specific day of the month

            return false;
        }//end ShouldRunReportToday

    }
}

/*
 * Imports an exported server package into the DMZ database and reports its progress to a caller
 * through three events. A caller constructs the runner, adjusts Config and calls DoImport.
 * DoImport opens its own connections, reads the license to learn how many orgs are allowed, and
 * validates the package through four validator callbacks that fill shared login and full-name
 * counters. Unless the run is check-only, it then stops services, clears old data, creates
 * sysadmins, orgs, groups, users, folders, files, access rules and certificates, and starts
 * services again. Stage, status and progress counters are shared fields updated through SetStage,
 * OnStatusChange and IncrementActionProgress. A failing stage sets a local flag so that later
 * stages skip their work.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.IO;
using System.Web;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Priveren.Common.Database;
using System.Data.SqlClient;
using Priveren.Common.Util;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.ClassLib;
using Priveren.ServerPackage;

namespace Priveren.DMZ.Import.API
{  // DMZImportRunner
    /// <summary>
    /// Implements IDisposable so that Dispose releases the connections, the API wrapper, the loaded
    /// package and both loggers. A caller that only runs DoImport keeps all of these open until it
    /// disposes the runner. Every event is raised as a direct delegate call on the thread running
    /// DoImport.
    /// </summary>
    public class DMZImportRunner : IDisposable
    {
        #region Vars
        private string m_logpath = string.Empty;
        private ImportConfig m_cfg = null;
        /// <summary>
        /// Debug logger. The constructor also installs it as the static LogUtility.Logger, so
        /// logging done through LogUtility ends up in the same temp file.
        /// </summary>
        private IMiniLogger m_log = null;
        private string m_msgpath = string.Empty;
        /// <summary>
        /// User-facing message log. Every status change and every REJECTED, WARNING, INFO and ERROR
        /// line from the import is written here.
        /// </summary>
        private IMiniLogger m_msg = null;
        private IpsConnection m_DMZRdrConn = null;
        /// <summary>
        /// Connection used for every direct SQL read and write in DoImport, including seeding the
        /// validation counters.
        /// </summary>
        private IpsConnection m_DMZConn = null;
        /// <summary>
        /// API wrapper. ActInOrg on it selects the org that later API calls act in. ClearError is
        /// called after most calls, and ErrorDescription is read right after a failed call.
        /// </summary>
        private DMZLogic m_DMZLib = null;
        /// <summary>
        /// Set only at the end of DoImport when no stage reported a failure. A failure while
        /// connecting returns before that point, so it stays false.
        /// </summary>
        private bool m_reallydone = false;
        private ImportStage m_stage = ImportStage.Start;
        private long m_actions = 0;
        /// <summary>
        /// Action count within the current stage. SetStage and InitImportProgress reset it to 1,
        /// and IncrementActionProgress adds to it and reports the new value.
        /// </summary>
        private long m_action = 0;
        private long m_stages = 0;
        private string m_status = string.Empty;
        /// <summary>
        /// Login counts keyed by lower-cased login. Counts are bumped through the indexer without
        /// first adding the key, so the dictionary is relied on to supply 0 for a new key. DoImport
        /// rebuilds it before validation and sets it to null afterwards.
        /// </summary>
        private IpsDictionary<string, int> m_loginuniquecnt = new IpsDictionary<string, int>(0);
        /// <summary>
        /// Full-name counts per org. The outer key is "system" for sysadmins or a host name for org
        /// users, and the inner key is a lower-cased full name. UserValidate adds host entries
        /// itself; DoImport adds the "system" entry before validation starts.
        /// </summary>
        private IpsDictionary<string, IpsDictionary<string, int>> m_realuniquecnt = new IpsDictionary<string, IpsDictionary<string, int>>(null);
        /// <summary>
        /// Loaded package, created in DoImport and kept until Disconnect, because the import stage
        /// reads its Summary long after loading.
        /// </summary>
        private PackageManager m_summpack = null;
        /// <summary>
        /// Once set, FileValidate stops looking at files. It is never reset, so the permissions
        /// warning appears at most once per runner instance.
        /// </summary>
        private bool m_warnfileperm = false;
        /// <summary>
        /// Stays at this value when no licensed feature description starts with "Base License".
        /// Otherwise DoImport overwrites it with the parsed count.
        /// </summary>
        private int m_orgsallowed = 1;             // DMZ 12.0 will only have one org
        /// <summary>
        /// Random temporary password made once per import. It is given to every account whose
        /// imported password is empty or is in a hash format that is swapped in after creation.
        /// </summary>
        private string m_tmppwd = null;
        #endregion

        #region EventHandlers
        /// <summary>
        /// Raised with the running action count each time IncrementActionProgress runs.
        /// </summary>
        public event ProgressChangeEventHandler ActionProgressChangeEvent;
        /// <summary>
        /// Raised with the new status text after OnStatusChange has written it to the message log.
        /// </summary>
        public event StatusChangeEventHandler StatusChangeEvent;
        /// <summary>
        /// Raised by InitImportProgress and SetStage with the new stage, its action budget, an
        /// action count of 1 and an empty status.
        /// </summary>
        public event StageChangeEventHandler StageChangeEvent;
        #endregion

        #region Properties
        public ImportConfig Config { get { return m_cfg; } }
        public ImportStage Stage { get { return m_stage; } }
        public IMiniLogger Logger { get { return m_log; } }
        public string LogPath { get { return m_logpath; } }
        public IMiniLogger MsgLogger { get { return m_msg; } }
        public string MsgLogPath { get { return m_msgpath; } }
        /// <summary>
        /// Last text passed to OnStatusChange; SetStage and InitImportProgress clear it.
        /// </summary>
        public string Status { get { return m_status; } }
        public bool ReallyDone { get { return m_reallydone; } }
        #endregion

        /// <summary>
        /// Inits DMZImportRunner
        /// </summary>
        public DMZImportRunner()
        {
            // DoImport reads every option from this object, so callers change it through the
            // Config property before calling DoImport.
            m_cfg = new ImportConfig();
            m_logpath = Path.Combine( Path.GetTempPath(), "ValvoVexDMZ_Import_Debug.log" );
            m_log = new DMZMiniLogger(m_logpath);
            m_log.Silent = true;
            // The debug logger is installed as the static LogUtility.Logger, so logging done
            // elsewhere through LogUtility goes to the same temp file.
            LogUtility.Logger = (ValvoVex.DMZ.Core.ILogger)m_log;
            m_msgpath = Path.Combine( Path.GetTempPath(), "ValvoVexDMZ_Import.log" );
            // The message logger is built with the debug logger passed in. Dispose closes m_msg
            // first and m_log second.
            m_msg = new MiniLogger(m_msgpath, m_log);
            m_msg.Silent = false;
        } // DMZImportRunner

        /// <summary>
        /// Connects to DMZ databases
        /// </summary>
        /// <returns></returns>
        public void Connect()
        {
            // Both connections are opened before the API wrapper is created. If either Connect
            // call throws, DoImport's first catch reports it, and any fields already set stay open
            // until Disconnect or Dispose.
            m_DMZRdrConn = new DMZConnection();
            m_DMZRdrConn.Connect();
            m_DMZConn = new DMZConnection();
            m_DMZConn.Connect();
            m_DMZLib = new DMZLogic();
        } // Connect

        /// <summary>
        /// Disconnects from the DMZ db
        /// </summary>
        /// <returns></returns>
        public void Disconnect()
        {
            // Each resource is disposed and then nulled, so Disconnect can safely run twice, as it
            // does when Dispose follows it. One try covers all four releases, so an exception from
            // one Dispose is swallowed and the releases after it are skipped.
            try
            {
                if (m_DMZRdrConn != null)
                {
                    m_DMZRdrConn.Dispose();
                    m_DMZRdrConn = null;
                }
                if (m_DMZConn != null)
                {
                    m_DMZConn.Dispose();
                    m_DMZConn = null;
                }
                if (m_DMZLib != null)
                {
                    m_DMZLib.Dispose();
                    m_DMZLib = null;
                }
                if (m_summpack != null)
                {
                    m_summpack.Dispose();
                    m_summpack = null;
                }
            }
            catch { }
        } // Disconnect

        /// <summary>
        /// Test a user against the existing DMZ db data for presence and duplications
        /// </summary>
        /// <param name="vc"></param>
        /// <param name="sa"></param>
        /// <returns></returns>
        public void SysAdminValidate( ValidateContext vc, SysAdmin sa)
        {
            // Called by the package validator for each sysadmin, after DoImport has seeded the
            // counters from the database. Both the login and the reserved name are lower-cased, so
            // the reserved-name test ignores case.
            string lookinto = sa.Login;
            string lookfull = sa.FullName;

            if (lookinto != null)
            {
                lookinto = lookinto.ToLower();
                // The login is counted before the reserved-name test, so a rejected entry still
                // adds to its count. Example: with system data cleared, the reserved login starts
                // at 1. A package sysadmin with that login raises it to 2, and the duplicate-login
                // pass in DoImport then changes the system setting.
                m_loginuniquecnt[lookinto]++;
                if (lookinto == m_cfg.DMZSysAdmin.ToLower())
                {
                    vc.Logger.Log("REJECTED: Unable to add a user with login '{0}', that login is reserved.", m_cfg.DMZSysAdmin);
                    sa.Rejected = true;
                }
            }

            if (lookfull != null)
            {
                lookfull = lookfull.ToLower();
                // Sysadmin full names all go into the "system" bucket. DoImport adds that entry
                // before calling ValidateSettings, and this line depends on that order.
                m_realuniquecnt["system"][lookfull]++;
            }
        }

        /// <summary>
        /// Test a host against the existing DMZ db data for presence and duplications
        /// </summary>
        /// <param name="vc"></param>
        /// <param name="hst"></param>
        /// <returns></returns>
        public void HostValidate(ValidateContext vc, Host hst)
        {
            // We don't believe there is a host name field in the DMZ to validate against.  We are going to create them if they are not there and use the name as given.
        } // HostValidate

        /// <summary>
        /// Test a user against the existing DMZ db data for presence and duplications
        /// </summary>
        /// <param name="vc"></param>
        /// <param name="f"></param>
        /// <returns></returns>
        public void UserValidate( ValidateContext vc, User u)
        {
            // Lower-casing makes both the duplicate counts and the "@!" test ignore case. A null
            // login or full name is simply not counted.
            string lookinto = u.Login;
            string lookfull = u.FullName;

            if (lookinto != null) { lookinto = lookinto.ToLower(); }
            if (lookfull != null) { lookfull = lookfull.ToLower(); }

            // All checks and counting happen only in the Main phase; a call in any other phase
            // returns without effect.
            if (vc.Phase == ValidatePhase.Main)
            {
                if ( u.UserRole == UserRole.Anonymous )
                {
                    // This test runs before the null check on the login, so the logged name can be
                    // empty for a user with no login.
                    vc.Logger.Log( "REJECTED: user {0}. Valvovex Transfer does not support Anonymous users.", lookinto );
                    u.Rejected = true;
                }
                if (lookinto != null)
                {
                    m_loginuniquecnt[lookinto]++;
                    // A login starting with "@!" is rejected after it has already been counted on
                    // the line above.
                    if (lookinto.StartsWith("@!"))
                    {
                        vc.Logger.Log("REJECTED: user login name {0} is invalid, cannot start with '@!'.", lookinto);
                        u.Rejected = true;
                    }
                }
                if (lookfull != null)
                {
                    // Full names are bucketed by the host name from the validation context, so the
                    // same name in two orgs is not a duplicate. Example: "jane doe" twice in host
                    // "A" gives A/jane doe = 2, and A later gets duplicate full names allowed.
                    // Once in A and once in B gives two counts of 1.
                    if (!m_realuniquecnt.ContainsKey(vc.Host.Name))
                    {
                        m_realuniquecnt.Add(vc.Host.Name, new IpsDictionary<string, int>(0));
                    }
                    m_realuniquecnt[vc.Host.Name][lookfull]++;
                }
            }
        } // UserValidate

        /// <summary>
        /// Test a file against the existing DMZ db data for presence and duplications
        /// </summary>
        /// <param name="vc"></param>
        /// <param name="f"></param>
        /// <returns></returns>
        public void FileValidate(ValidateContext vc, Priveren.ServerPackage.File f)
        {
            // Only the first file passed to this callback is examined. The flag is set whether or
            // not that file had permissions, so a later file with permissions produces no warning.
            if( !m_warnfileperm )
            {
                if ( f.Permissions.Count > 0 )
                {
                    vc.Logger.Log("WARNING: Note that Transfer does not support file permissions.");
                }
                m_warnfileperm = true;
            }

            // We can't really do any more checking here.
        } // FileValidate

        /// <summary>
        /// Read files from package and create/configure the hosts, users, and related 
        /// resources in the DMZ database.  This process involves storage, file and 
        /// server operations that could fail.
        /// </summary>
        /// <returns></returns>
        public void DoImport()
        {
            // Sets the stage to Start and raises StageChangeEvent before anything is connected, so
            // listeners see the run begin even if Connect then fails.
            this.InitImportProgress(5);

            // Setup vars
            ConfigEditor je = new ConfigEditor();

            // Set by any later stage that fails. Once true, the remaining stages still announce
            // themselves but skip their work, except the service start.
            bool done = false;

            IEnumerable<LicenseFeatureInfo> features = null;
            // Holds the text cut from the base-license description before it is converted into an
            // org count.
            string baselic = string.Empty;

            // Connect to dmz_dbs
            try
            {
                // DoImport opens the connections itself, so a caller does not call Connect before
                // it.
                Connect();
                this.IncrementActionProgress(2);                            // 2

                // Count orgs
                je.LoadCurrentDMZ();
                // License type "1" is decoded as a license key; any other value is decoded as a
                // license file.
                if (je.LicenseType == "1")
                {
                    features = je.DecodeLicenseKey();
                }
                else
                {
                    features = je.DecodeLicenseFile();
                }
                // Only licensed features are examined. The last licensed feature whose description
                // starts with "Base License" sets m_orgsallowed.
                foreach (LicenseFeatureInfo lfi in features)
                {
                    if (lfi.Status != LicenseFeatureStatus.Unlicensed)
                    {
                        if( lfi.Description.StartsWith( "Base License" ) )
                        {
                            // Example: for "Base License -- 5 orgs", the text after "-- " is "5
                            // orgs", cutting at the first space leaves "5", and m_orgsallowed
                            // becomes 5. If no space follows the number, or the text is not
                            // numeric, Substring or Convert throws, and the catch below ends the
                            // run with the connection failure message.
                            int start = lfi.Description.IndexOf("-- ");
                            baselic = lfi.Description.Substring(start+3);
                            baselic = baselic.Substring( 0, baselic.ToLower().IndexOf(" ") );
                            m_orgsallowed = Convert.ToInt32(baselic);
                        }
                    }
                }
                this.IncrementActionProgress(2); // 4
            }
            catch (Exception bad)
            {
                // Any failure while connecting or reading the license ends DoImport at once. There
                // is no stage change, services are left alone, and ReallyDone stays false.
                m_msg.Log("ERROR: " + bad.Message + ":" + bad.StackTrace);
                this.OnStatusChange("Failed to connect to one of the databases, unable to continue.");
                return;
            }

            // In check-only mode nothing on the server is stopped, cleared or created. Only
            // connecting, license reading and package validation run.
            if (!m_cfg.IsCheckOnly )
            {
                this.SetStage(ImportStage.StopServices, 3);
                // Stop services
                try
                {
                    if (!this.m_cfg.IsSkipServices)
                    {
                        this.OnStatusChange("Stopping ValvoVex Transfer services");
                        // If stopping services fails, the failure is only logged, and the import
                        // goes on to read the package.
                        DMZManagementUtility.StopDMZ(false);
                    }
                    else
                    {
                        this.OnStatusChange("Skipped ValvoVex Transfer service stop");
                    }
                    this.IncrementActionProgress(2); // 6
                }
                catch (Exception woops)
                {
                    m_msg.Log("ERROR: (esd)" + woops.Message);
                    this.OnStatusChange("Failed to stop services, continue with import.");
                }
            }

            // Package reading runs in both modes; this is where the duplicate checks and the
            // license check happen.
            this.SetStage(ImportStage.ReadPackage, 20);
            // Hosts that need duplicate full names allowed. It is filled after validation and read
            // when each org is created.
            List<string> septhosts = new List<string>();
            // Read config summary file
            try
            {
                // The counters are rebuilt for each run and seeded from the database before
                // validation, so package entries are counted on top of existing accounts.
                m_loginuniquecnt = new IpsDictionary<string, int>(0);
                m_realuniquecnt = new IpsDictionary<string, IpsDictionary<string, int>>(null);
                m_realuniquecnt.Add("system", new IpsDictionary<string, int>(0));

                if (!m_cfg.IsClearSystemData)
                {
                    // When not clearing, every non-deleted login on the server counts once, so a
                    // package login that already exists reaches 2. Example: "Bob" exists and the
                    // package holds "bob", giving bob = 2.
                    foreach (string login in m_DMZConn.GetListOfString("SELECT LoginName FROM users WHERE Deleted <> 1"))
                    {
                        m_loginuniquecnt[login.ToLower()]++;
                    }

                    // Only existing non-deleted accounts with Permission 40 seed the system
                    // full-name bucket.
                    foreach (string full in m_DMZConn.GetListOfString("SELECT RealName FROM users WHERE Deleted <> 1 AND Permission={0}", "40"))
                    {
                        m_realuniquecnt["system"][full.ToLower()]++;
                    }
                }
                else
                {
                    // When system data will be cleared, the reserved sysadmin is the only existing
                    // account counted. An empty RealName result is not counted.
                    m_loginuniquecnt[m_cfg.DMZSysAdmin.ToLower()]++;
                    string full = m_DMZConn.ExecuteScalarAsString("SELECT RealName FROM users WHERE LoginName={0}", m_cfg.DMZSysAdmin);
                    if (full != string.Empty) { m_realuniquecnt["system"][full.ToLower()]++; }
                }

                this.IncrementActionProgress(5);
                // The package is opened with the configured path and password. Load must succeed
                // before ValidateSettings or Summary is used.
                m_summpack = new PackageManager(this.m_cfg.Package, this.m_cfg.PackagePassword);
                m_summpack.Load();
                this.IncrementActionProgress(10); // 21
                // ValidateSettings calls back into SysAdminValidate, HostValidate, UserValidate
                // and FileValidate, which may mark entries Rejected and bump the counters. Three
                // callback slots are passed as null. A false result throws and ends this stage.
                if (!m_summpack.ValidateSettings(m_msg, ValidateMode.WarnSkip, new SysAdminValidatorCallbackType(SysAdminValidate), new HostValidatorCallbackType(HostValidate), new UserValidatorCallbackType(UserValidate), null, null, null, new FileValidatorCallbackType(FileValidate)))
                {
                    throw new SimpleException("ServerSummary.xml file is not valid, see log file for details.");
                }
                this.IncrementActionProgress(2); // 23

                // The counts are now complete. In the system bucket each duplicate full name is
                // only logged. In a host bucket the first duplicate adds the host to septhosts and
                // the inner loop breaks, so each host is added at most once.
                foreach (string realorg in m_realuniquecnt.Keys)
                {
                    foreach (string fullname in m_realuniquecnt[realorg].Keys)
                    {
                        if (m_realuniquecnt[realorg][fullname] > 1)
                        {
                            if (realorg == "system")
                            {
                                m_msg.Log("REJECTED: Full name '{0}' is used {1} times in the system org, Transfer requires full names to be unique within the system org. Some SysAdmin users will fail to import.",
                                    fullname, m_realuniquecnt[realorg][fullname]);
                            }
                            else
                            {
                                m_msg.Log("Duplicate full names found for '{0}' in org {1}, Transfer settings will be changed to allow duplicate full names within this org.",
                                    fullname, realorg);
                                septhosts.Add(realorg);
                                break;
                            }
                        }
                    }
                }
                // The counters are released here and are only rebuilt by the next DoImport.
                m_realuniquecnt = null;

                // Any login counted more than once turns off unique-login enforcement system-wide.
                // Both branches break, so the setting is changed at most once whether or not the
                // call succeeds. This also runs in check-only mode.
                foreach (string login in m_loginuniquecnt.Keys)
                {
                    if (m_loginuniquecnt[login] > 1)
                    {
                        m_msg.Log("Duplicate login names found for '{0}', Transfer settings will be changed to allow duplicate login names across multiple orgs.", login);
                        if (m_DMZLib.API.sysEngine.SysChangeEnforceUniqueLoginNames("0"))
                        {
                            break;
                        }
                        else
                        {
                            m_msg.Log("Failed to change system unique login names setting. Users with duplicate login names may fail to import.");
                            break;
                        }
                    }
                }
                m_loginuniquecnt = null;

                // Hosts.Count includes hosts marked Rejected during validation. Example: two hosts
                // with m_orgsallowed 1 throw here, and the catch below stops all further work.
                if (m_summpack.Summary.Hosts.Count > m_orgsallowed)
                {
                    throw new SimpleException("The server data file contains {0} orgs, Transfer licensed for {1} org.",
                        m_summpack.Summary.Hosts.Count, m_orgsallowed);
                }

                this.IncrementActionProgress(2); // 25
            }
            catch (Exception bad)
            {
                // Setting done keeps the later stages from doing work. In a full import, services
                // stopped earlier are still started in the last stage.
                m_msg.Log("ERROR: " + bad.Message);
                this.OnStatusChange("Failed to read or validate the server data package, unable to continue.");
                done = true;
            } // end read config

            // Everything from here through the service start is skipped in check-only mode. This
            // block closes just before septhosts is cleared.
            if (!m_cfg.IsCheckOnly)
            {
            this.SetStage(ImportStage.CleanServer, 6);// 6 fixed
            if (!done)
            {
                try
                {
                    // Clearing deletes every org except ID 0, then every org-0 user other than the
                    // reserved sysadmin login. The first API failure throws and stops the import.
                    if (m_cfg.IsClearSystemData)
                    {
                        this.OnStatusChange("Clearing orgs from ValvoVex Transfer");

                        foreach (int i2 in m_DMZConn.GetListOfInt("SELECT ID FROM Institutions WHERE ID <> 0"))
                        {
                            this.OnStatusChange("Deleting org {0} from Transfer.", i2);
                            if (m_DMZLib.API.orgEngine.InstDelete(i2, "") == false)
                            {
                                throw new SimpleException("Unable to delete org {0}", i2);
                            }
                            m_DMZLib.API.ClearError();
                        }

                        this.IncrementActionProgress(2); // 8
                        // The query filters on LoginName but returns Username, which is the value
                        // UserDelete receives.
                        foreach (string s in m_DMZConn.GetListOfString("SELECT Username FROM users WHERE InstID = 0 AND LoginName <> {0}", m_cfg.DMZSysAdmin))
                        {
                            this.OnStatusChange("Deleting old sysadmin from Transfer ({0})", s);
                            if (m_DMZLib.API.userEngine.UserDelete(s, "1") == false)
                            {
                                throw new SimpleException("Unable to delete user {0}", s);
                            }
                            m_DMZLib.API.ClearError();
                        }
                        this.IncrementActionProgress(2); // 10
                        // Org-0 rows already flagged Deleted are then removed from the table
                        // outright.
                        m_DMZConn.ExecuteNonQuery("DELETE FROM users WHERE InstID = 0 AND Deleted = 1");
                        this.IncrementActionProgress(); // 11
                    }
                    else
                    {
                        this.OnStatusChange("Skipped clear orgs");
                    }
                }
                catch (Exception bad)
                {
                    m_msg.Log("ERROR: " + bad.Message);
                    this.OnStatusChange("Failed to clear host data, unable to continue.");
                    done = true;
                }
            }// end clean server

            // The import stage has a budget of 100 actions. Sysadmin creation adds 4, each
            // accepted host adds importupdate plus folder ticks, and certificate loading adds 5.
            this.SetStage(ImportStage.ImportData, 100);

            // Do Import
            if (!done)
            {
                /// Create SysAdmins
                try
                {
                    // Sysadmins belong to org 0, so the API is pointed there before any account is
                    // added.
                    m_DMZLib.ActInOrg(0);
                    m_DMZLib.API.ClearError();
                    // Get a temporary password for sysadmins and sa given passwords are wrong
                    int j = 9;
                    int p = 7;
                    // j and p are passed by reference, so the call may change them. The one
                    // password made here is shared by every account in this run that needs a
                    // temporary password.
                    m_tmppwd = m_DMZLib.Util.MakeNewRandomPassword(ref j, ref p);
                    m_DMZLib.API.ClearError();

                    foreach (SysAdmin admin in m_summpack.Summary.SysAdmins)
                    {
                        if (!admin.Rejected)
                        {
                            // Add admin
                            this.OnStatusChange("Adding SysAdmin: {0} - {1}", admin.Login, admin.FullName);
                            // Setup vars
                            string username = m_DMZLib.DMZStyleXMLEncode2(admin.Login);
                            // Names, emails and notes go through DMZStyleXMLEncode2 before
                            // reaching the API. The encoded login also forms the home folder, so
                            // login "ann" gives "/Home/ann".
                            string realname = m_DMZLib.DMZStyleXMLEncode2(admin.FullName);
                            string email = m_DMZLib.DMZStyleXMLEncode2(admin.Email);
                            string homeFolder = "/Home/"+username;
                            string newusername = string.Empty;
                            string licplus = string.Empty;
                            string userDir = string.Empty;
                            string r2 = string.Empty;
                            string certs = string.Empty;
                            string certs2 = string.Empty;
                            string tFolder = string.Empty;
                            string n2 = string.Empty;
                            string quickname = string.Empty;

                            // UserAdd
                            string notes = (admin.Notes != null ? m_DMZLib.DMZStyleXMLEncode2(admin.Notes) : string.Empty);
                            bool n = true;
                            bool preventpassreuse = false;
                            bool preventloginone = false;
                            int LoginFailureLock = 3;
                            int disablereset = 3;
                            string mustchangepass = (admin.PasswordMustChange ? "1" : "0");
                            // Sysadmins always get the sysadmin permission constant and org 0. The
                            // lock and reset values of 3 match those used for org users below.
                            int permission = SILCurrentUser.PERMISSION_SYSADMIN;
                            int orgid = 0;
                            string password = admin.Password;
                            // For the two hash formats, the account is first created with the
                            // temporary password and the stored hash is written afterwards. An
                            // empty password keeps the temporary one, and mustchangepass stays as
                            // the package set it.
                            if (admin.PasswordFormat == PasswordFormat.DMZPreMD5 || admin.PasswordFormat == PasswordFormat.ValvoVexV1 || password == null || password == string.Empty)
                            {
                                password = m_tmppwd;
                            }
                            if (m_DMZLib.API.userEngine.UserAdd(username, ref newusername, password, password,
                                mustchangepass, orgid, realname, email, licplus, permission,
                                notes, userDir, homeFolder, ref r2, ref tFolder,
                                ref quickname, ref n, ref n2, ref preventpassreuse, ref preventloginone,
                                LoginFailureLock, disablereset, ref certs, ref certs2, "", false) == false)
                            {
                                // A failed sysadmin add is logged and skipped, and the loop moves
                                // on to the next sysadmin.
                                m_msg.Log("REJECTED: unable to add sysadmin {0} - {1}.", username, realname);
                                m_DMZLib.API.ClearError();
                            }
                            else
                            {
                                // test old password
                                if (admin.PasswordFormat == PasswordFormat.ValvoVexV1)
                                {
                                    // A ValvoVexV1 hash has its two-character prefix replaced by
                                    // "!3", and 78 characters are kept. A shorter stored value
                                    // makes Substring throw, which aborts the import.
                                    m_DMZConn.ExecuteNonQuery("UPDATE users SET Password={0},PassHistory='' WHERE Username={1}",
                                        "!3" + admin.Password.Substring(2, 78), newusername);
                                }
                                else if (admin.PasswordFormat == PasswordFormat.DMZPreMD5)
                                {
                                    // A DMZPreMD5 hash is stored whole after the "!3" prefix, and
                                    // the password history is emptied as in the V1 case.
                                    m_DMZConn.ExecuteNonQuery("UPDATE users SET Password={0},PassHistory='' WHERE Username={1}",
                                        "!3" + admin.Password, newusername);
                                }
                            }
                        }
                    }

                    // In with the hosts...
                    this.IncrementActionProgress(4); // 15
                    // Splits about 90 progress actions over the hosts. Examples: 1 host gives
                    // cycles 90, importupdate 1 and finalupdate 89; 3 hosts give 30, 1 and 29; no
                    // hosts give 2, 1 and 1. With 50 hosts, cycles is 1, so importupdate 0 and
                    // finalupdate 1, and a host adds no tick of its own.
                    int cycles = (m_summpack.Summary.Hosts.Count > 0 ? (90 / m_summpack.Summary.Hosts.Count) : 2);
                    int importupdate = 0;
                    int finalupdate = 1;
                    if (cycles > 1)
                    {
                        importupdate = 1;
                        finalupdate = cycles - 1;
                    }
                    foreach (Host h in m_summpack.Summary.Hosts)
                    {
                        if (!h.Rejected)
                        {
                            // Select our org with all the context...
                            m_DMZLib.ActInOrg(0);
                            // Each host starts from org 0, because InstAdd runs there and the
                            // previous host left the API pointed at its own org.
                            m_DMZLib.API.ClearError();
                            string orgname = m_DMZLib.DMZStyleXMLEncode2(h.Name);
                            // The passphrase is escaped for the database instead of XML-encoded
                            // like the org name. When it is empty, a random one is made and
                            // written to the message log in plain text.
                            string hostpassphrase = m_DMZLib.EscapeDatabaseValue(h.Passphrase);
                            this.OnStatusChange("Adding Host: {0}", orgname);
                            // InstAdd
                            int minpwchar = h.PasswordMinChar;
                            int passhistory = 0;
                            int pwstrength = h.DMZPasswordStrength;
                            int orgdefault = 0;
                            string instdefault = string.Empty;
                            if (hostpassphrase == null || hostpassphrase == string.Empty)
                            {
                                hostpassphrase = m_DMZLib.Util.MakeRandomPassphrase();
                                m_msg.Log("INFO: Generated passphrase: {0}", hostpassphrase);
                            }
                            string homefolder = string.Empty;
                            string customcss = string.Empty;
                            string loginpagetext = string.Empty;
                            string logonanouncement = string.Empty;
                            // InstAdd returns the new org ID, or -1 on failure. A failed host is
                            // logged and skipped, so its groups, users and folders are never
                            // created and it adds no progress.
                            orgdefault = m_DMZLib.API.orgEngine.InstAdd(orgname, hostpassphrase, hostpassphrase, homefolder, customcss,
                                    loginpagetext, logonanouncement, "");
                            if (orgdefault == -1)
                            {
                                m_msg.Log("REJECTED: Unable to add org '{0}', error: {1}", orgname, m_DMZLib.API.ErrorDescription);
                                m_DMZLib.API.ClearError();
                                continue;
                            }
                            m_DMZLib.API.ClearError();
                            instdefault = orgdefault.ToString();
                            // The new ID is stored on the Host both as an int and as a string.
                            // Later org selection, queries and password-history hashing use these
                            // values.
                            h.IDLookUpInt = orgdefault;
                            h.IDLookUpStr = instdefault;

                            // Hosts found with duplicate full names get unique full names turned
                            // off before any users are added. A failure here only logs a warning.
                            if (septhosts.Contains(h.Name))
                            {
                                if (!m_DMZLib.API.orgEngine.InstChangeRequireUniqueFullNames(orgdefault, "0"))
                                {
                                    m_msg.Log("Failed to change unique full names setting for org {0}. Users with duplicate full names within this org may fail to import.",
                                        orgname);
                                }
                                m_DMZLib.API.ClearError();
                            }

                            // The token and the org ID string are passed by reference. The call's
                            // result is not checked; its error is cleared.
                            string clicktoken = "15728645";
                            m_DMZLib.API.orgEngine.InstChangeHomeFolderRelationship(ref instdefault, ref clicktoken, 0);
                            m_DMZLib.API.ClearError();
                            // update passwords and locks
                            m_DMZConn.ExecuteNonQuery(@"UPDATE Institutions SET PassHistory={1},
                            PassLength={2},PassStrength={3} WHERE ID={0}", instdefault, passhistory, 4, 4);

                            // Now work in the host...
                            m_DMZLib.ActInOrg(h.IDLookUpInt);
                            // All group, user, folder and access-rule calls that follow act within
                            // this org.
                            m_DMZLib.API.ClearError();

                            // Read in LDAP auth if present
                            this.OnStatusChange("Loading External Authentication.");
                            // External authentication is optional, and a present but rejected
                            // entry is skipped without a message. Each API call below throws on
                            // failure, and the outer catch then stops all remaining hosts.
                            if (h.ExternalAuthentication != null)
                            {
                                LDAPAuthentication ldap = h.ExternalAuthentication;
                                if (!ldap.Rejected)
                                {
                                    m_msg.Log("INFO: Importing LDAP or AD settings.  Please review and test these settings in Transfer after the import completes.");
                                    string authname = "Imported LDAP Server";
                                    string authtype = "0";
                                    string authmethod = "ldap_lookupauth";
                                    string serverpath = m_DMZLib.DMZStyleXMLEncode(ldap.PrimaryServerPath);
                                    string authaccount = "top";
                                    string authprop = "1";
                                    string authid = string.Empty;
                                    string usertemp = m_DMZLib.DMZStyleXMLEncode(ldap.UserLoginTemplate);
                                    // Active Directory changes only the source name and type
                                    // string. The method, account and other settings are the same
                                    // as for plain LDAP.
                                    if (ldap.ServerType == LDAPServerType.ActiveDirectory)
                                    {
                                        authname = "Imported Active Directory";
                                        authtype = "1";
                                    }

                                    // InstAddAuthSource fills authid, which identifies the new
                                    // source in the configuration calls after it.
                                    if (!m_DMZLib.API.orgEngine.InstAddAuthSource(authname, authmethod, authtype, string.Empty, authaccount, instdefault, ref authid)) // Add an AD source
                                    {
                                        throw new SimpleException("Unabled to add external authentication to {0}", serverpath);
                                    }

                                    if (!m_DMZLib.API.orgEngine.AuthSourceChangeGenericSettings(authid, authname, authprop)) // Set generic AD source settings
                                    {
                                        throw new SimpleException("Unable to enable external authentication to {0}", serverpath);
                                    }
                                    m_DMZLib.API.ClearError();
                                    string p1l = m_DMZLib.DMZStyleXMLEncode(ldap.PrimaryServerLogin);
                                    string p1p = m_DMZLib.DMZStyleXMLEncode(ldap.PrimaryServerPassword);
                                    string p2 = m_DMZLib.DMZStyleXMLEncode(ldap.SecondaryServerPath);
                                    string p2l = m_DMZLib.DMZStyleXMLEncode(ldap.SecondaryServerLogin);
                                    string p2p = m_DMZLib.DMZStyleXMLEncode(ldap.SecondaryServerPassword);
                                    // The same user login template is passed for both the primary
                                    // and the secondary server.
                                    if (!m_DMZLib.API.orgEngine.AuthSourceChangeLDAPSettings(authid, "1", serverpath, usertemp, p1l, p1p, p2, usertemp, p2l, p2p, "1"))
                                    {
                                        throw new SimpleException("Unabled to configure external authentication to {0}", serverpath);
                                    }
                                    m_DMZLib.API.ClearError();

                                    string usertree = m_DMZLib.DMZStyleXMLEncode(ldap.UserSearchString);
                                    string userlogin = m_DMZLib.DMZStyleXMLEncode(ldap.UserLoginField);
                                    string userfull = m_DMZLib.DMZStyleXMLEncode(ldap.UserFullNameField);
                                    string useremail = m_DMZLib.DMZStyleXMLEncode(ldap.UserEmailField);
                                    // The home folder is built from the full-name field before
                                    // brackets are added. Example: field "cn" gives "/Home/cn",
                                    // while userfull becomes "[cn]".
                                    string userhomefolder = "/Home/" + userfull;
                                    // User attributes need to be surrounded in brackets
                                    if (!userfull.StartsWith("["))
                                    {
                                        // A field that already starts with "[" is left alone, so
                                        // "[mail]" is not wrapped twice.
                                        userfull = "[" + userfull + "]";
                                    }
                                    if (!useremail.StartsWith("["))
                                    {
                                        useremail = "[" + useremail + "]";
                                    }
                                    if (!m_DMZLib.API.orgEngine.AuthSourceChangeLDAPUserSettings(authid, "1", "1", "0", "1", usertree, userlogin, userfull, useremail, userhomefolder, "", "", "", "", "10",
                                        "", "", "0", "0", "1"))
                                    {
                                        throw new SimpleException("Unabled to configure users for external authentication to {0}", serverpath);
                                    }
                                    m_DMZLib.API.ClearError();

                                    // The org is switched to the new source only after all of its
                                    // settings were accepted.
                                    if (!m_DMZLib.API.orgEngine.InstChangeAuthMethod(h.IDLookUpInt, "10", "1")) // Turn on, Primary
                                    {
                                        throw new SimpleException("Unabled to change to use external authentication for {0}", serverpath);
                                    }
                                    m_DMZLib.API.ClearError();
                                }
                            }

                            // Create the groups..
                            foreach (Group grp in h.Groups)
                            {
                                // UserGroupAdd takes the name by reference, so the ID lookup below
                                // uses whatever name the call leaves in grpname.
                                if (!grp.Rejected)
                                {
                                    string grpname = m_DMZLib.DMZStyleXMLEncode2(grp.Name);
                                    string poloff = m_DMZLib.DMZStyleXMLEncode2(grp.Description);
                                    this.OnStatusChange("Processing group {0} ({1})", grpname, grp.ID);
                                    string required = string.Empty;
                                    homefolder = string.Empty;
                                    if (m_DMZLib.API.userGroupEngine.UserGroupAdd(ref grpname, ref poloff, ref required, ref homefolder) == false)
                                    {
                                        throw new SimpleException("Error adding group {0}", grpname);
                                    }
                                    m_DMZLib.API.ClearError();
                                    // The new group's numeric ID is read back by name and org,
                                    // with the table name escaped, and stored on the group.
                                    int t = (int)m_DMZConn.ExecuteScalarAsLong("SELECT ID FROM " + m_DMZLib.DB.EscapeName("groups") + " WHERE Name={0} AND InstID={1}", grpname, h.IDLookUpInt);
                                    grp.IDLookUpInt = t;
                                }
                            }

                            // Create any accounts that are specific to this org...
                            foreach (User user in h.Users)
                            {
                                if (!user.Rejected)
                                {
                                    string userlogin = m_DMZLib.DMZStyleXMLEncode2(user.Login);
                                    this.OnStatusChange("Processing user {0} - {1}", userlogin, user.FullName );
                                    string realname = m_DMZLib.DMZStyleXMLEncode2(user.FullName);
                                    string email = m_DMZLib.DMZStyleXMLEncode2(user.Email);
                                    string userhome = "/Home/" + userlogin;
                                    string memberof = string.Empty;
                                    // Membership is sent as a comma-separated list of group lookup
                                    // strings, for example "12,15". The trailing comma is cut
                                    // below, and a user with no groups sends an empty string.
                                    foreach (string gid in user.Groups)
                                    {
                                        memberof += h.QueryGroupByID(gid).IDLookUpStr + ",";
                                    }
                                    if (memberof.Length > 0) { memberof = memberof.Substring(0, memberof.Length - 1); }

                                    string clicklicense = string.Empty;
                                    string template = string.Empty;
                                    string quickname = string.Empty;
                                    string jsconfigfile = string.Empty;
                                    string licplus = "1";
                                    string userDir = string.Empty;
                                    string newusername = string.Empty;
                                    homefolder = string.Empty;
                                    string notes = (user.Notes != null ? m_DMZLib.DMZStyleXMLEncode2(user.Notes) : string.Empty);
                                    bool n = true;
                                    bool preventpassreuse = false;
                                    bool preventloginone = false;
                                    int LoginFailureLock = 3;
                                    int disablereset = 3;
                                    string fingerprint;

                                    // The fingerprint argument is "0" for orgs with external
                                    // authentication and empty otherwise. It is passed by
                                    // reference.
                                    if (h.ExternalAuthentication != null)
                                    {
                                        fingerprint = "0" ;
                                    }
                                    else
                                    {
                                        fingerprint = string.Empty;
                                    }

                                    string mustchangepass = (user.PasswordMustChange ? "1" : "0");
                                    // Permission comes from the role: SysAdmin gives 30, Anonymous
                                    // gives 6, anything else gives 10. UserValidate rejects
                                    // Anonymous users, and rejected users are skipped above, so
                                    // the middle case is not reached here.
                                    int permission = (user.UserRole==UserRole.SysAdmin?30:(user.UserRole==UserRole.Anonymous?6:10));
                                    int orgid = h.IDLookUpInt;
                                    string password = user.Password;
                                    // Unlike a sysadmin, an org user with no password also gets
                                    // mustchangepass forced to "1" before the temporary password
                                    // is used.
                                    if ( user.PasswordFormat == PasswordFormat.DMZPreMD5 || user.PasswordFormat == PasswordFormat.ValvoVexV1 || password == null || password == string.Empty)
                                    {
                                        if (string.IsNullOrEmpty(password) )
                                        {
                                            mustchangepass = "1";
                                        }
                                        password = m_tmppwd;
                                    }
                                    if (m_DMZLib.API.userEngine.UserAdd(userlogin, ref newusername, password, password,
                                        mustchangepass, orgid, realname, email, licplus, permission, notes,
                                        userDir, userhome, ref memberof, ref jsconfigfile, ref fingerprint, ref n, 
                                        ref clicklicense, ref preventpassreuse, ref preventloginone, 
                                        LoginFailureLock, disablereset, ref template, ref quickname, "", false) == false)
                                    {
                                        // A failed add is logged with the API's error text and
                                        // skips the rest of this user's setup, leaving IDLookUpStr
                                        // unset.
                                        m_msg.Log("REJECTED: Unable to add user: {0} because {1}", userlogin, m_DMZLib.API.ErrorDescription);
                                        m_DMZLib.API.ClearError();
                                        continue;
                                    }
                                    // The username returned by UserAdd is what later updates,
                                    // home-folder lookups and permissions use to find this
                                    // account.
                                    user.IDLookUpStr = newusername;

                                    // Test if some old passwords exist
                                    if (user.PasswordFormat == PasswordFormat.ValvoVexV1)
                                    {
                                        // This is the same hash swap as for sysadmins, but the
                                        // password history is left for the step below to set.
                                        m_DMZConn.ExecuteNonQuery("UPDATE users SET Password={0} WHERE Username={1}",
                                            "!3" + user.Password.Substring(2,78), newusername);
                                    }
                                    else if (user.PasswordFormat == PasswordFormat.DMZPreMD5)
                                    {
                                        m_DMZConn.ExecuteNonQuery("UPDATE users SET Password={0} WHERE Username={1}",
                                            "!3" + user.Password, newusername);
                                    }

                                    // Create password history
                                    string userhist = string.Empty;
                                    // History is built newest-first by prepending. Old passwords
                                    // [a, b] give hash(b)+hash(a). For any format other than
                                    // DMZPreMD5, the hash of the password given to UserAdd is then
                                    // put in front; for V1 users that is the temporary password.
                                    // Empty old passwords are skipped.
                                    foreach (string oldpass in user.OldPasswords)
                                    {
                                        if (oldpass.Length > 0)
                                        {
                                            userhist = m_DMZLib.Crypto.CreatePWHashWithInst(oldpass, h.IDLookUpStr) + userhist;
                                        }
                                    }
                                    if (user.PasswordFormat != PasswordFormat.DMZPreMD5)
                                    {
                                        userhist = m_DMZLib.Crypto.CreatePWHashWithInst(password, h.IDLookUpStr) + userhist;
                                    }
                                    m_DMZConn.ExecuteNonQuery("UPDATE users SET PassHistory={0} WHERE Username={1}",
                                            userhist, newusername);
                                    // Add expire policy
                                    if ( user.ExpireOn.HasValue )
                                    {
                                        // The policy values and the expiry date moved one day
                                        // later are passed to ExpirationPolicyAdd unchanged.
                                        string pol = "256,64";
                                        string polname = "Expiration Policy for " + userlogin;
                                        // Make sure name is not in use, add a numeric on the end until it isn't
                                        long count = m_DMZConn.ExecuteScalarAsLong("SELECT COUNT(*) FROM expirationpolicies WHERE Name = {0}", polname);
                                        // The name gets an increasing number added until it is
                                        // unique: if "…bob" already exists, the next name tried is
                                        // "…bob1".
                                        long suffix = 0;
                                        // Each pass asks the database again, so names taken by
                                        // earlier users in this run are also seen.
                                        while( count > 0 )
                                        {
                                            suffix++;
                                            polname = "Expiration Policy for " + userlogin + suffix.ToString();
                                            count = m_DMZConn.ExecuteScalarAsLong("SELECT COUNT(*) FROM expirationpolicies WHERE Name = {0}", polname);
                                        }
                                        // Names longer than 250 characters are cut to 250 after
                                        // the uniqueness search.
                                        if( polname.Length > 250 )
                                        {
                                            polname = polname.Substring( 0, 250);
                                        }
                                        if ( m_DMZLib.API.orgEngine.ExpirationPolicyAdd(polname,"",pol,((DateTime)user.ExpireOn).AddDays(1),
                                            30, 7, 1, 2, h.IDLookUpInt, false) == 0 )
                                        {
                                            throw new SimpleException("Unable to create expiration policy for user '{0}'.", userlogin);
                                        }

                                        // The new policy's ID is read back by org and name and
                                        // then attached to the user.
                                        string polid = m_DMZConn.ExecuteScalarAsString("SELECT ID FROM ExpirationPolicies WHERE InstID={0} AND Name={1}",
                                            h.IDLookUpInt, polname);
                                        if (m_DMZLib.API.userEngine.UserChangeExpiration(newusername, polid) == false)
                                        {
                                            throw new SimpleException("Unable to add expiration policy for user '{0}'.", userlogin);
                                        }
                                    }
                                    // Set user suspended
                                    if (user.Inactive)
                                    {
                                        // Add Action
                                        string action = "suspended";
                                        // An inactive user is created first and then suspended
                                        // with this note. A failure throws.
                                        string note = "Imported into Transfer as inactive.";
                                        if( m_DMZLib.API.userEngine.UserChangeSecurity(newusername, action, note, false) == false )
                                        {
                                            throw new SimpleException("Unable to suspend user '{0}'.", userlogin);
                                        }
                                    }
                                    if (String.IsNullOrEmpty(user.SSHFingerPrint) == false)
                                    {
                                        string authtype = "4"; // set the fingerprint, ssh here for our ssh finger print addition
                                        string authcode = user.SSHFingerPrint ;
                                        // The SSH fingerprint is added as a certificate entry of
                                        // the type set above. A failure throws and stops the
                                        // import.
                                        if (m_DMZLib.API.userEngine.UserCertAdd(ref newusername, ref authtype, ref authcode, false) == false)
                                        {
                                            throw new SimpleException("Unable to add ssh finger print for user '{0}'.", userlogin);
                                        }
                                    }

                                }
                            }

                            // Process the files/folders
                            if (h.TopFolders.Count > 0)
                            {
                                // Folders are handled after users, because a home folder is found
                                // through its owner's username.
                                this.OnStatusChange("Importing files and folders.");

                                // Folder progress is spread over finalupdate ticks. Example: 178
                                // folders with finalupdate 89 tick every second folder. 10 folders
                                // give 0, which is raised to 1, so every folder ticks.
                                int ifoldup = h.TopFolders.Count / finalupdate;
                                if (ifoldup < 1) { ifoldup = 1; }
                                int foldcnt = 0;
                                foreach (TopFolder folder in h.TopFolders)
                                {
                                    if (!folder.Rejected)
                                    {
                                        string fpath = folder.Name;
                                        int foldid = 0;
                                        if (folder.Type == TopFolderType.Distribution)
                                        {
                                            // A distribution folder with no name goes to
                                            // "/Distribution/root/". Otherwise "Sales", for
                                            // example, gives "/Distribution/Sales/".
                                            if (fpath == null) { fpath = "root"; }
                                            fpath = "/Distribution/" + fpath + "/";
                                            List<string> acookie = new List<string>();
                                            List<string> tcookie = new List<string>();
                                            // The FolderAddByPath result is converted to an int. 0
                                            // counts as failure and stops the import.
                                            foldid = Convert.ToInt32(m_DMZLib.API.folderEngine.FolderAddByPath(fpath, false, 2, ref acookie, ref tcookie, false, false));
                                            if (foldid == 0)
                                            {
                                                throw new SimpleException("Could not add folder: {0}", fpath);
                                            }
                                            this.OnStatusChange("Added folder: {0}", fpath);
                                        }
                                        else if (folder.Type == TopFolderType.Home)
                                        {
                                            // A home folder is not created here. The owner's
                                            // existing top-level folder of type 7 is looked up,
                                            // and its name and ID are taken from the returned row.
                                            IpsDictionary<string, string> dict = m_DMZConn.GetDict("SELECT ID,Name FROM folders WHERE Owner = {0} AND FolderType = 7 AND ParentID = 0", folder.Owner.IDLookUpStr);
                                            fpath = "/Home/" + dict["Name"] + "/";
                                            foldid = Convert.ToInt32(dict["ID"]);
                                        }
                                        // The path passed on ends in "/", so ProcessFolder can
                                        // append subfolder names directly.
                                        this.ProcessFolder(h, foldid, fpath, folder);
                                        foldcnt++;
                                        if (foldcnt % ifoldup == 0) { this.IncrementActionProgress(); }
                                    }
                                }
                            }

                            // Set access rules
                            if (h.AccessRules.Count > 0)
                            {
                                this.OnStatusChange("Settings Access Rules.");

                                // Each rule is sent twice, once with each of these two values. All
                                // imported rules are added disabled under one shared name.
                                int wcard = 4;
                                int rall = 3;
                                string aName = "Imported into Transfer"; // Setting are stored in packages as separate entries, no identifier that they are connected
                                string aEn = "0"; // Disable by default
                                int aType = 1; // Setting are stored in packages as separate entries, no identifier as to their operation
                                string ip = "*.*.*.*";

                                // If there is no allow rule remove the default allow...
                                bool gotallow = false;
                                // Looks for any non-rejected allow rule.
                                foreach (AccessRule acc in h.AccessRules)
                                {
                                    if (!acc.Rejected )
                                    {
                                        if (acc.Kind == AccessKind.Allow)
                                        {
                                            gotallow = true;
                                            break;
                                        }
                                    }
                                }
                                // When no accepted rule allows access, a pair of type-1 entries
                                // for every address is added first, also disabled.
                                if (h.AccessRules.Count == 0 || gotallow == false)
                                {
                                    m_DMZLib.API.orgEngine.InstAddHostAccess(orgdefault, aType.ToString(), ip, wcard, aEn, aName);
                                    m_DMZLib.API.orgEngine.InstAddHostAccess(orgdefault, aType.ToString(), ip, rall, aEn, aName);
                                    m_DMZLib.API.ClearError();
                                }
                                foreach (AccessRule acc in h.AccessRules)
                                {
                                    if (!acc.Rejected )
                                    {
                                        // Allow maps to type 1 and any other kind maps to 0. The
                                        // InstAddHostAccess results are not checked.
                                        if( acc.Kind != AccessKind.Allow )
                                        {
                                            aType = 0;
                                        }
                                        else
                                        {
                                            aType = 1;
                                        }
                                        // For simplicity we always use these rule templates
                                        ip = acc.IP;
                                        m_DMZLib.API.orgEngine.InstAddHostAccess(orgdefault, aType.ToString(), ip, wcard, aEn, aName);
                                        m_DMZLib.API.orgEngine.InstAddHostAccess(orgdefault, aType.ToString(), ip, rall, aEn, aName);
                                    }
                                }

                                // Errors from all of the rule calls are cleared once here.
                                m_DMZLib.API.ClearError();
                            }// end if accessrules

                            // Set password length and strength
                                m_DMZConn.ExecuteNonQuery(@"UPDATE Institutions SET PassLength={1},PassStrength={2}
                                WHERE ID={0}", instdefault, minpwchar, pwstrength);
                            // Setup user restrictions
                            foreach (User user in h.Users)
                            {
                                // Runs after this org's groups, users and folders exist. A user
                                // with a default folder has it set, and a chrooted user has
                                // default-folder settings changed with "1". Each failure stops the
                                // import.
                                if (!user.Rejected)
                                {
                                    // IDLookUpStr holds the username returned by UserAdd.
                                    string username = user.IDLookUpStr;
                                    if (user.DefaultFolder != null)
                                    {
                                        string userfolder = user.DefaultFolder.IDLookUpStr;
                                        bool setName = false;
                                        bool setSubFolders = false;
                                        if (m_DMZLib.API.userEngine.UserChangeDefaultFolder(ref username, ref userfolder, ref setName, ref setSubFolders) == false)
                                        {
                                            throw new SimpleException("Unable to set default folder for user '{0}'.", user.Login);
                                        }
                                    }
                                    if (user.Chroot)
                                    {
                                        if (m_DMZLib.API.userEngine.UserChangeDefaultFolderSettings(username, "1") == false)
                                        {
                                            throw new SimpleException("Unable to chroot user '{0}'.", user.Login);
                                        }
                                    }
                                }
                            }

                            // Adds one tick per accepted host when cycles is above 1, and adds 0
                            // otherwise.
                            this.IncrementActionProgress(importupdate);
                        }
                    }
                    #region SSL Certs
                    // Certificates are imported once, after all hosts, into the LocalMachine
                    // personal store, which needs rights to write that store.
                    if (m_summpack.Summary.ServerCertificates.Count > 0)
                    {
                        this.OnStatusChange("Loading Server SSL Certificates.");
                        // Need to Import it into the local machine store
                        X509Store store = new X509Store(StoreName.My, StoreLocation.LocalMachine); // My -> personal
                        store.Open(OpenFlags.ReadWrite);
                        foreach( ServerX509Certificate cert in m_summpack.Summary.ServerCertificates )
                        {
                            if (!cert.Rejected)
                            {
                                // The key flags place the private key in the machine key set and
                                // keep it after this object is released.
                                X509Certificate2 tmpk = new X509Certificate2(cert.DataFile.FullName,cert.Password,
                                        X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.PersistKeySet);
                                store.Add(tmpk);
                            }
                        }
                        store.Close();
                    }
                    #endregion

                    // Any exception from sysadmins, hosts or certificates lands in the catch below
                    // and stops further hosts. Work already written stays in the database.
                    this.IncrementActionProgress(5); // Hopefully near 99
                }
                catch (Exception bad)
                {
                    m_msg.Log("ERROR: " + bad.Message);
                    this.OnStatusChange("Failed to import data, unable to continue.");
                    done = true;
                }
            }// end import

            // The final-settings stage only advances the progress count.
            this.SetStage(ImportStage.FinalSettings, 2);
            if (!done)
            {
                try
                {
                    this.IncrementActionProgress();
                }
                catch (Exception woops)
                {
                    m_msg.Log("ERROR: " + woops.Message);
                    this.OnStatusChange("Failed to write final settings, unable to continue.");
                    done = true;
                }
            } // end final

            // Services are started even when an earlier stage set done, so a failed import does
            // not leave them stopped. A failure to start them marks the run as failed.
            this.SetStage(ImportStage.StartServices, 3);
            // Start services
            try
            {
                if (!this.m_cfg.IsSkipServices)
                {
                    this.OnStatusChange("Starting ValvoVex Transfer services");
                    DMZManagementUtility.StartDMZ(false);
                }
                else
                {
                    this.OnStatusChange("Skipped ValvoVex Transfer service start");
                }
                this.IncrementActionProgress(2); 
            }
            catch (Exception woops)
            {
                m_msg.Log("ERROR: " + woops.Message);
                this.OnStatusChange("Failed to start services, unable to continue.");
                done = true;
            }//end services
            }
            // Both modes rejoin here, and the list of hosts needing duplicate full names is
            // released.
            septhosts = null;

            // Both modes end in the Complete stage. ReallyDone and the completion text are set
            // only when no stage failed.
            this.SetStage(ImportStage.Complete, 2);
            if (!done)
            {
                m_reallydone = true;
                if (!m_cfg.IsCheckOnly)
                {
                    this.OnStatusChange("Import complete");
                }
                else
                {
                    this.OnStatusChange("Check complete");
                }
            }
            this.IncrementActionProgress(1); // 99 actually :-1 to prevent the UI from closing quickly
        } // DoImport

        /// <summary>
        /// Recursive subroutine to import file data from recovery data
        /// </summary>
        private void ProcessFolder(Host host, int folderid, string path, SubFolder folder)
        {
            // Stores the DMZ folder ID on the package folder before its permissions, files and
            // subfolders are written.
            folder.IDLookUpInt = folderid ;
            foreach (Perm p in folder.Perms)
            {
                if (!p.Rejected)
                {
                    // Each permission's option is applied to every listed group and user. It is
                    // passed by reference, so a call may change it for the calls after it.
                    int option = p.OptionAsDMZ;
                    foreach (string gid in p.Groups)
                    {
                        // A group is resolved from its package ID to its lookup string on the
                        // host.
                        string grpname = host.QueryGroupByID(gid).IDLookUpStr;
                        bool recurse = false;
                        bool TrueNow = true;
                        if (m_DMZLib.API.folderEngine.FolderUserGroupAdd(Convert.ToString(folderid), grpname,
                            ref option, recurse, TrueNow) == false)
                        {
                            throw new SimpleException("Unable to set perms '{0}' for group '{1}' on path '{2}'.", p.Option, grpname, path);
                        }
                    }
                    foreach (string uid in p.Users)
                    {
                        // A user is resolved to the username stored after UserAdd.
                        string userid = host.QueryUserByID(uid).IDLookUpStr;
                        bool isdownload = false;
                        bool TrueNow = true;
                        bool isremove = false;
                        string clicktoken = "0";
                        string adduserid = userid;
                        if (m_DMZLib.API.folderEngine.FolderUserAdd(Convert.ToString(folderid), ref adduserid,
                            ref option, clicktoken, isremove, isdownload, TrueNow) == false)
                        {
                            throw new SimpleException("Unable to set perms '{0}' for user '{1}' on path '{2}'.", p.Option, userid, path);
                        }
                    }
                }
            }

            foreach (Priveren.ServerPackage.File file in folder.Files)
            {
                if (!file.Rejected)
                {
                    // Files are added with their data file and date. The result is not checked;
                    // only the API error is cleared.
                    this.m_DMZLib.AddFile(host.IDLookUpStr, folderid, file.DataFile, file.FileDate);
                    m_DMZLib.API.ClearError();
                }
            }

            foreach (SubFolder subf in folder.Folders)
            {
                if (!subf.Rejected)
                {
                    // Example: path "/Distribution/Sales/" with subfolder "Q1" gives
                    // "/Distribution/Sales/Q1/".
                    string subp = path + subf.Name + "/";
                    List<string> acookie = new List<string>();
                    List<string>  tcookie = new List<string>();
                    int subfoldid = Convert.ToInt32(m_DMZLib.API.folderEngine.FolderAddByPath(subp, false, 2, ref acookie, ref tcookie, false, false));
                    if (subfoldid == 0)
                    {
                        throw new SimpleException("Could not add folder: {0}", subp);
                    }
                    m_DMZLib.API.ClearError() ;
                    this.OnStatusChange("Added folder: {0}", subp);
                    // Recursion depth follows the package's folder nesting. Any exception below
                    // propagates out through DoImport's import catch.
                    this.ProcessFolder(host, subfoldid, subp, subf);
                }
            }
        } // ProcessFolder

        /// <summary>
        /// Inits the progress UI for the import
        /// </summary>
        /// <returns></returns>
        private void InitImportProgress(int actions)
        {
            // m_stages is set to the number of ImportStage names.
            m_stages = Enum.GetNames(typeof(ImportStage)).Length;
            this.m_stage = ImportStage.Start;
            m_actions = actions;
            m_action = 1;
            m_status = String.Empty;
            if (this.StageChangeEvent != null) this.StageChangeEvent(this, new StageChangeEventArgs(m_stage,
                m_actions, m_action, m_status));
        } // InitImportProgress

        /// <summary>
        /// Raises an event to update the progress UI for the import
        /// </summary>
        /// <returns></returns>
        private void SetStage(ImportStage Stage, int actions)
        {
            // Every stage change resets the action count to 1 and the status to empty, then
            // reports both together with the new budget.
            this.m_stage = Stage;
            m_actions = actions;
            this.m_action = 1;
            m_status = String.Empty;
            if (this.StageChangeEvent != null) this.StageChangeEvent(this, new StageChangeEventArgs(m_stage,
                m_actions, m_action, m_status));
        } // SetStage

        /// <summary>
        /// Raises an event to update the progress UI for the import
        /// </summary>
        /// <returns></returns>
        private void IncrementActionProgress()
        {
            IncrementActionProgress(1);
        } // IncrementActionProgress

        /// <summary>
        /// Raises an event to update the progress UI for the import
        /// </summary>
        /// <returns></returns>
        private void IncrementActionProgress(int amt)
        {
            // The amount is added without any bound. Hosts add 0 when importupdate is 0.
            m_action += amt;
            if (this.ActionProgressChangeEvent != null) this.ActionProgressChangeEvent(this, new ActionChangeEventArgs(m_action));
        } // IncrementActionProgress

        /// <summary>
        /// Raises an event to update the status portion of the progress UI for the import
        /// </summary>
        /// <returns></returns>
        private void OnStatusChange(string Status, params object[] values)
        {
            // Placeholders such as {0} in Status are filled from values. This overload is used for
            // messages that name an org, user or path.
            this.OnStatusChange(string.Format(Status, values));
        } // OnStatusChange

        /// <summary>
        /// Raises an event to update the status portion of the progress UI for the import
        /// </summary>
        /// <returns></returns>
        private void OnStatusChange(string Status)
        {
            m_status = Status;
            // The status is logged before handlers run, so the log keeps it even if a handler
            // throws.
            m_msg.Log("UPDATE STATUS: " + m_status);
            if (this.StatusChangeEvent != null) this.StatusChangeEvent(this, new StatusChangeEventArgs(Status));
        } // OnStatusChange

        #region IDisposable Members
        public void Dispose()
        {
            // Disconnect releases the connections, the API wrapper and the package. The loggers
            // are closed afterwards, the message logger first.
            Disconnect();
            if (m_msg != null)
            {
                m_msg.Close();
                m_msg = null;
            }
            if (m_log != null)
            {
                m_log.Close();
                m_log = null;
            }
        }
        #endregion
    } // End of class DMZImportRunner
} // End of namespace Priveren.DMZ.Import.API

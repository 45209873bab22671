using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Text;

using Priveren.Common.Database;
using Priveren.Common.Util;
using Priveren.ServerPackage;

using Priveren.WSFTP.Export.WrapperAPI;

namespace Priveren.WSFTP.Export.API
{
    public class WSFTPExportRunner : IDisposable
    {
        private string m_msgpath = string.Empty;
        private string m_status = string.Empty;
        private ExportConfig m_cfg;
        private IMiniLogger m_msg;
        private byte[] m_buffer = new Byte[4 * 1024];

        private IpsConnection m_RdrConn;
        private IpsConnection m_Conn;

        private bool m_reallydone = false;

        //Used to keep track of the progress of the export operations
        private ExportStage m_stage;
        private Int64 m_actions, m_action, m_stages;

        //Package Manager
        private PackageManager m_summpack;

        public event ProgressChangeEventHandler ActionProgressChangeEvent;
        public event StatusChangeEventHandler StatusChangeEvent;
        public event StageChangeEventHandler StageChangeEvent;

        public ExportConfig Config
        {
            get { return m_cfg; }   
        }

        public ExportStage Stage
        {
            get { return m_stage; }
        }

        /// <summary>
        /// Access to the log for external users
        /// </summary>
        public IMiniLogger MsgLogger
        {
            get { return m_msg; }
        }

        public String MsgLogPath 
        {
            get { return m_msgpath; }
        }

        /// <summary>
        /// External indicator of progress
        /// </summary>
        public String Status
        {
            get { return m_status; }
        }

        public bool ReallyDone
        {
            get { return m_reallydone; }
        }

        public WSFTPExportRunner()
        {
            m_cfg = new ExportConfig();
            // The log always goes to a fixed file name in the user's temp folder, so runs share
            // one path.
            m_msgpath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WS_FTP_Export.log");
            m_msg = new MiniLogger(m_msgpath);
            m_msg.Silent = false;
        }

        /// <summary>
        /// Opens the reader connection and the general connection to the server database
        /// </summary>
        public void Connect()
        {
            //from the internals
            m_RdrConn = new WSFTPConnection();
            m_RdrConn.Connect();
            m_Conn = new WSFTPConnection();
            m_Conn.Connect();
       }
 
        public void Disconnect()
        {
            // Disconnect is also called from Dispose, so errors while closing are swallowed and
            // never escape.
            try
            {
                if (m_RdrConn != null)
                {
                    m_RdrConn.Dispose();
                    m_RdrConn = null;
                }

                if (m_Conn != null)
                {
                    m_Conn.Dispose();
                    m_Conn = null;
                }
            }
            catch { }
        }

        public void DoExport()
        {
            // m_action starts at 1, so adding 2 after connecting brings it to the stage total of
            // 3.
            InitExportProgress(3);
            try
            {
                Connect();
                IncrementActionProgress(2);
            }
            catch (Exception e)
            {
                m_msg.Log("ERROR: " + e.Message);
                OnStatusChange("Failed to connect to one the database, unable to continue.");
                return;
            }
        
            //Ensure WS_FTP Server Services are shut down
            if (m_cfg.IsReviewOnly == false)
            {
                SetStage(ExportStage.StopServices, 3);
                try
                {
                    if (m_cfg.IsSkipServices == false)
                    {
                        OnStatusChange("Stopping WS_FTP services");
                        // The services are stopped before the database is read and started again
                        // in the same order afterwards. A failure in any later stage returns
                        // before the start step.
                        WinServices.StopService("Priveren WS_FTP Server");
                        WinServices.StopService("Priveren SSH Server");
                        WinServices.StopService("inotifysvr");
                        WinServices.StopService("Priveren WS_FTP Web Server$FTPServer");
                    }
                    else
                    {
                        OnStatusChange("Skipped WS_FTP service stop");
                    }
                    IncrementActionProgress(2);
                }
                catch (Exception e)
                {
                    m_msg.Log("ERROR: " + e.Message);
                    OnStatusChange("Failed to stop services, unable to continue.");
                    return;
                }
            }        

			//Creating the Summary package
            try
            {
				// The package is built in memory from here on. Nothing is written until Package()
				// is called, and that only happens outside review-only mode.
				m_summpack = new PackageManager(m_cfg.Package, m_cfg.PackagePassword);


				//server type determines how we do the export bits
				if (WSFTPVersionAssistant.IsAtLeastVer60)
				{
					// The review stage total is the sum of row counts computed before any rows are
					// exported.
					SetStage(ExportStage.ReviewData, CalcVersion6UpLoad());
					DoVersion6UpExport();
				}
				else if (WSFTPVersionAssistant.IsAtLeastVer50)
				{
					SetStage(ExportStage.ReviewData, CalcVersion5Load());
					DoVersion5Export();
				}

                //lets make sure it actually validates so we catch the right errors
                if (m_summpack.ValidateSettings(m_msg, ValidateMode.Accounts, null, null, null, null, null, null, null) == false)
                {
                    throw new SimpleException("Unable to validate package because of invalid data.");
                }
                
                IncrementActionProgress(5);
            }
            catch (Exception e)
            {
                m_msg.Log("ERROR: " + e.Message);
                OnStatusChange("Failed to review the server data, unable to continue.");
                return;
            }

            //create the package
            //Only if it is not review only
            if (m_cfg.IsReviewOnly == false)
            {
                SetStage(ExportStage.PackageData, 2);
                try
                {
                    m_summpack.Package();
                    IncrementActionProgress(1);
                }
                catch (Exception e)
                {
                    m_msg.Log("ERROR: " + e.Message);
                    OnStatusChange("Failed to export data, unable to continue.");
                    return;
                }

                //Start the WS_FTP Server Services again
                SetStage(ExportStage.StartServices, 3);
                try
                {
                    if (m_cfg.IsSkipServices == false)
                    {
                        OnStatusChange("Starting WS_FTP services");
                        WinServices.StartService("Priveren WS_FTP Server");
                        WinServices.StartService("Priveren SSH Server");
                        WinServices.StartService("inotifysvr");
                        WinServices.StartService("Priveren WS_FTP Web Server$FTPServer");
                    }
                    else
                    {
                        OnStatusChange("Skipped WS_FTP service start");
                    }
                    IncrementActionProgress(2);
                }
                catch (Exception e)
                {
                    m_msg.Log("ERROR: " + e.Message);
                    OnStatusChange("Failed to start services, unable to continue.");
                    return;
                }
            }
            SetStage(ExportStage.Complete, 2);
            // ReallyDone becomes true only when every stage has passed; each failure path returns
            // before this line.
            m_reallydone = true;
            if (m_cfg.IsReviewOnly == false)
                OnStatusChange("Export complete");
            else
                OnStatusChange("Review complete");

            IncrementActionProgress(1);
        }

        #region Summary package constructors

        #region Version 5.X
        /// <summary>
        /// Determines the number of actions we have to take to export the version 5.X server
        /// </summary>
        private Int64 CalcVersion5Load()
        {
            throw new SimpleException("Invalid server version");
        }

        /// <summary>
        /// Do the export using data in Version 5.X format to the Summary package
        /// </summary>
        private void DoVersion5Export()
        {
            throw new SimpleException("Invalid server version");
        }

        #endregion

        #region Version 6.X
        /// <summary>
        /// Determines the number of actions we have to take to export the version 6.X server
        /// </summary>
        private Int64 CalcVersion6UpLoad()
        {
            /*
             * Stages we need to keep track of...
             * ----------------------------------
             * Export accounts from Hosts
             * Export accounts from Users
             */
            Int64 hostcount = Convert.ToInt32(
                m_Conn.ExecuteScalar("SELECT COUNT(*) FROM Hosts"));

            // This count uses the same filter as the sysadmin query below: enabled accounts with
            // no expiry option.
            Int64 sysadmicount = Convert.ToInt32(
                m_Conn.ExecuteScalar(@"SELECT COUNT(*) FROM host_users 
                        WHERE sys_admin = 1 AND account_disabled = 0 AND acct_expire_option = 0"));

            Int64 grpcount = Convert.ToInt32(
                m_Conn.ExecuteScalar("SELECT COUNT(*) FROM user_groups"));

            Int64 hostusercount = Convert.ToInt32(
                m_Conn.ExecuteScalar("SELECT COUNT(*) FROM host_users WHERE sys_admin = 0"));

            // For example, 2 hosts, 1 active sysadmin, 4 groups and 10 non-admin users give a load
            // of 17.
            return hostcount + sysadmicount + grpcount + hostusercount;
        }

        /// <summary>
        /// Do the export using data in WS_FTP 6.X format to the Summary package.
        /// </summary>
        private void DoVersion6UpExport()
        {
            //keep track of the names of host authentication types, will come in handy when exporting users
            //start with the enum
            IpsDictionary<Int32, ExternalAuthType> externalAuths
                = new IpsDictionary<int, ExternalAuthType>(ExternalAuthType.ExtAuth_IMail);
            //load up the database rows
            String auth6Sql = "SELECT hostid, user_database_mechanism FROM hosts";
            // The reader connection keeps a result set open while the general connection runs the
            // per-row lookups, such as the hosts row, group members and old passwords. The two
            // cannot share one connection while a reader is active.
            using (DbReaderAssistant hostrdr = m_RdrConn.GetAssistedReader(auth6Sql))
            {
                while (hostrdr.Read() == true)
                {
                    Int32 hostid = hostrdr.GetInt("hostid", -1);
                    if (hostid == -1) continue;
                    externalAuths[hostid] = ExternalAuth.GetAuthDBType(hostrdr.GetString("user_database_mechanism"));
                }
            }


            #region system administrator exports
            /*
             * Export system administrators
             */
            {
                String query = @"SELECT hostid, userid, user_loginid, user_password, user_fullname
                            FROM host_users 
                            WHERE sys_admin = 1 AND account_disabled = 0 AND acct_expire_option = 0";
                if (WSFTPVersionAssistant.IsAtLeastVer70)
                {
                    query = @"SELECT hostid, userid, user_loginid, user_password,
                            user_fullname, user_email_addr, force_change_password
                            FROM host_users 
                            WHERE sys_admin = 1 AND account_disabled = 0 AND acct_expire_option = 0";
                }
                else if (WSFTPVersionAssistant.IsAtLeastVer61)
                {
                    query = @"SELECT hostid, userid, user_loginid, user_password, user_fullname, force_change_password
                            FROM host_users 
                            WHERE sys_admin = 1 AND account_disabled = 0 AND acct_expire_option = 0";
                }

                using (DbReaderAssistant user = m_RdrConn.GetAssistedReader(query))
                {
                    while (user.Read() == true)
                    {
                        Int32 hostid = user.GetInt("hostid", -1);
                        if (hostid == -1)
                        {
                            m_msg.Log("REJECTED: Cannot export a sysadmin because the host id was invalid.");
                            continue;
                        }
                        Int32 userid = user.GetInt("userid", -1);
                        if (userid == -1)
                        {
                            m_msg.Log("REJECTED: Cannot export a sysadmin because the user id was invalid.");
                            continue;
                        }
                        String login = user.GetString("user_loginid");
                        if (String.IsNullOrEmpty(login) == true)
                        {
                            m_msg.Log("REJECTED: Cannot export a sysadmin because the user login was invalid ({0}).", userid);
                            continue;
                        }
                        // A sysadmin is only exported when its host uses the server's own user
                        // database. Hosts with any external auth mechanism are rejected for
                        // sysadmins.
                        if (externalAuths[hostid] != ExternalAuthType.ExtAuth_None)
                        {
                            m_msg.Log("REJECTED: Cannot export a sysadmin because the host it belongs to uses external auth ({0}).", login);
                            continue;
                        }

                        this.OnStatusChange("Exporting sysadmin {0} ({1})", login, userid);

                        //create a sysadmin
                        SysAdmin sysadmin = m_summpack.Summary.AddSysAdmin();

                        String encryptPasswordsSQL = "SELECT encrypt_passwords FROM hosts WHERE hostid = {0}";                                
                        IpsDictionary<String, String> hostRow = m_Conn.GetDict(encryptPasswordsSQL, hostid);
                        String encryptPasswords = hostRow["encrypt_passwords"];

                        //set a password, if applicable
                        String password = user.GetString("user_password");
                        if (WSFTPVersionAssistant.IsAtLeastVer70)
                        {
                            //if the database we're exporting from is encrypting the passwords of certain host
                            //we need to know the format the passwords are stored in
                            if ((encryptPasswords == "1") || (encryptPasswords == "True"))
                            {
                                // On 7.x hosts with encryption on, the stored value is kept as is,
                                // and only its format is recorded. A "####" prefix marks the SHA1
                                // format; anything else is treated as the MD5 format.
                                if (password.StartsWith("####"))
                                {
                                    sysadmin.PasswordFormat = PasswordFormat.Format_SHA1encr;
                                }
                                else
                                {
                                    sysadmin.PasswordFormat = PasswordFormat.Format_MD5encr;
                                }
                            }
                            else
                            {
                                //encrypt the plain password with key 3 (SCK3)
                                String encpassword = CryptoUtils.EncryptString(password, CryptoType.Crypto_WSFTP7X_SCK3);
                                if (string.IsNullOrEmpty(encpassword) == false)
                                {
                                    password = encpassword;
                                    sysadmin.PasswordFormat = PasswordFormat.Format_MD5encr;
                                }
                            }
                        }
                        else if (WSFTPVersionAssistant.IsAtLeastVer60)
                        {
                            //if the database we're exporting from is encrypting the passwords of certain host
                            //we need to decrypt them before encrypting them again with key 3
                            String password7x = password;
                            if ((encryptPasswords == "1") || (encryptPasswords == "True"))
                            {
                                // On 6.x, encrypted passwords are first decrypted with Key2 and
                                // then re-encrypted with SCK3. If decryption yields empty, the
                                // stored value is passed through and the format is not set.
                                password7x = CryptoUtils.DecryptString(password, CryptoType.Crypto_WSFTP6X_Key2);
                            }

                            if (string.IsNullOrEmpty(password7x) == false)
                            {
                                String encpassword = CryptoUtils.EncryptString(password7x, CryptoType.Crypto_WSFTP7X_SCK3);
                                if (string.IsNullOrEmpty(encpassword) == false)
                                {
                                    password = encpassword;
                                    sysadmin.PasswordFormat = PasswordFormat.Format_MD5encr;
                                }
                            }

                        }

                        sysadmin.Login = login;
                        sysadmin.Password = password;
                        sysadmin.FullName = user.GetString("user_fullname");

                        if (WSFTPVersionAssistant.IsAtLeastVer70)
                        {
                            sysadmin.Email = user.GetString("user_email_addr");
                        }

                        if (WSFTPVersionAssistant.IsAtLeastVer61)
                            sysadmin.PasswordMustChange = user.GetInt("force_change_password", 0) == 1;
                    }
                    this.IncrementActionProgress();
                }
                //Done exporting the sysadmins
            }
            #endregion
         
            #region host admins (delegated administrators) and hosts exports)
            //Add every host found in the database to the package
            {
                String query = "SELECT hostid, host_name FROM hosts";
                using (DbReaderAssistant hostrdr = m_RdrConn.GetAssistedReader(query))
                {
                    while (hostrdr.Read() == true)
                    {
                        Int32 hostid = hostrdr.GetInt("hostid", -1);
                        if (hostid == -1)
                        {
                            m_msg.Log("REJECTED: Cannot export a host because the id was invalid.");
                            continue;
                        }

                        String hname = hostrdr.GetString("host_name");
                        if (String.IsNullOrEmpty(hname) == true)
                        {
                            m_msg.Log("REJECTED: Cannot export a host because the name was invalid.");
                            continue;
                        }

                        // Hosts using ODBC, IMail or Windows auth are never added to the summary,
                        // so the per-host loop below only sees hosts whose data can be exported.
                        if (externalAuths[hostid] == ExternalAuthType.ExtAuth_ODBC)
                        {
                            m_msg.Log("WARNING: The host '{0}' is using an the ODBC external authentication module, ODBC databases can be configured manually in Transfer by utilizing the RADIUS for ODBC option.  No data will be exported.", hname);
                            continue;
                        }

                        if (externalAuths[hostid] == ExternalAuthType.ExtAuth_IMail  ||
                            externalAuths[hostid] == ExternalAuthType.ExtAuth_Windows ||
                            externalAuths[hostid] == ExternalAuthType.ExtAuth_IMail)
                        {
                            m_msg.Log("WARNING: The host '{0}' is using an unsupported external authentication module, no data for this host will be exported.", hname);
                            continue;
                        }
                        this.OnStatusChange("Collecting initial data for host '{0}' ({1})", hname, hostid);

                        Host host = m_summpack.Summary.AddHost();
                        host.Name = hname;

                        //allows us to use the IDs we retrieved
                        host.IDLookUpInt = hostid;
                    }
                }
            }

            //collect additional host, group, and user data
            foreach (Host host in this.m_summpack.Summary.Hosts)
            {
                //alert user
                this.OnStatusChange("Exporting additional data for host '{0}'.", host.Name);

                //we still need some information from the host dict
                String hostQuery = @"SELECT user_database_mechanism, top_dir, 
                            users_top_dir, full_home_access, encrypt_passwords, pass_history_count, 
                            pass_required_special, pass_required_numeric, pass_minimum_chars,
                            impersonation_domain, impersonation_username, impersonation_password,
                            default_client_ip_access_flag  
                            FROM hosts WHERE hostid = {0}";

                IpsDictionary<String, String> hostdata = m_Conn.GetDict(hostQuery, host.IDLookUpStr);

                String myAuth = hostdata["user_database_mechanism"];
                String rootdir = hostdata["top_dir"];
                String userdir = hostdata["users_top_dir"];

                String fullaccess = hostdata["full_home_access"];
                String encryptPasswords = hostdata["encrypt_passwords"];

                Int32 pass_history_count = Convert.ToInt32(hostdata["pass_history_count"]);
                Int32 pass_required_special = Convert.ToInt32(hostdata["pass_required_special"]);
                Int32 pass_required_numeric = Convert.ToInt32(hostdata["pass_required_numeric"]);

                Int32 pass_minimum_chars = Convert.ToInt32(hostdata["pass_minimum_chars"]);

                Boolean hasExportIssue = false;

                //external authentication
                ExternalAuthType etype = ExternalAuth.GetAuthDBType(myAuth);
                // A continue inside this switch moves on to the next host. It skips that host's
                // settings, groups and users.
                switch (etype)
                {
                    case ExternalAuthType.ExtAuth_ODBC:
                        m_msg.Log("WARNING: The host is using an the ODBC external authentication module, ODBC databases can be configured manually in Transfer by utilizing the RADIUS for ODBC option.  No data will be exported.");
                        hasExportIssue = true;
                        continue;
                    case ExternalAuthType.ExtAuth_Windows:
                    case ExternalAuthType.ExtAuth_IMail:
                        m_msg.Log("WARNING: The host is using an unsupported external authentication module, no data for this host will be exported.");
                        hasExportIssue = true;
                        continue;
                    case ExternalAuthType.ExtAuth_AD:

                        String info_impersonation_domain = "";
                        String info_impersonation_username = "";
                        String info_impersonation_password = "";

                        if (WSFTPVersionAssistant.IsAtLeastVer70)
                        {
                            // The impersonation fields are encrypted with SCK1 on 7.x and with
                            // Key2 on 6.x. The decrypted domain feeds both the LDAP path and the
                            // login.
                            info_impersonation_domain = CryptoUtils.DecryptString(hostdata["impersonation_domain"], CryptoType.Crypto_WSFTP7X_SCK1);
                            info_impersonation_username = CryptoUtils.DecryptString(hostdata["impersonation_username"], CryptoType.Crypto_WSFTP7X_SCK1);
                            info_impersonation_password = CryptoUtils.DecryptString(hostdata["impersonation_password"], CryptoType.Crypto_WSFTP7X_SCK1);
                        }
                        else
                        {
                            info_impersonation_domain = CryptoUtils.DecryptString(hostdata["impersonation_domain"], CryptoType.Crypto_WSFTP6X_Key2);
                            info_impersonation_username = CryptoUtils.DecryptString(hostdata["impersonation_username"], CryptoType.Crypto_WSFTP6X_Key2);
                            info_impersonation_password = CryptoUtils.DecryptString(hostdata["impersonation_password"], CryptoType.Crypto_WSFTP6X_Key2);
                        }

                        ADExternalAuth adinfo = new ADExternalAuth(myAuth);
                        if (adinfo != null)
                        {
                            LDAPAuthentication auth = host.AddExternalAuthentation();
                            if (auth != null)
                            {
                                auth.ServerType = LDAPServerType.Microsoft_ActiveDirectory;
                                auth.PrimaryServerPath = String.Format("ldap://{0}/{1}", info_impersonation_domain, adinfo.BaseDN);
                                auth.PrimaryServerLogin = String.Format("{0}@{1}", info_impersonation_username, info_impersonation_domain);
                                auth.PrimaryServerPassword = info_impersonation_password;
                                auth.UserSearchString = adinfo.UserFilter;
                                auth.UserLoginTemplate = "[distinguishedName]";
                                auth.UserLoginField = "sAMAccountName";
                                auth.UserEmailField = "[mail]";
                                auth.UserFullNameField = "[name]";
                            }
                        }
                        break;
                    case ExternalAuthType.ExtAuth_LDAP:
                        LDAPExternalAuth lauthinfo = new LDAPExternalAuth(myAuth);
                        if (lauthinfo != null)
                        {
                            LDAPAuthentication auth = host.AddExternalAuthentation();
                            if (auth != null)
                            {
                                if (lauthinfo.IsActiveDirectory)
                                {
                                    auth.ServerType = LDAPServerType.Microsoft_ActiveDirectory;
                                    auth.UserLoginTemplate = "[distinguishedName]";
                                }
                                else
                                {
                                    auth.ServerType = LDAPServerType.Novell_eDirectory;
                                    auth.UserLoginTemplate = "[mi:dn]";
                                }

                                auth.PrimaryServerPath = String.Format("{0}://{1}:{2}/{3}",
                                    (lauthinfo.UseSSL == true ? "ldaps" : "ldap"),
                                    lauthinfo.PrimaryHost, lauthinfo.PrimaryHostPort,
                                    lauthinfo.BaseDN);

                                auth.PrimaryServerLogin = lauthinfo.AdminUserName;
                                auth.PrimaryServerPassword = lauthinfo.AdminPassword;

                                // A secondary server is written only when it has both a host name
                                // and a non-zero port. It reuses the primary admin credentials and
                                // the SSL choice.
                                if (String.IsNullOrEmpty(lauthinfo.SecondaryHost) == false && lauthinfo.SecondaryHostPort != 0)
                                {
                                    auth.SecondaryServerPath = String.Format("{0}://{1}:{2}/{3}",
                                        (lauthinfo.UseSSL == true ? "ldaps" : "ldap"),
                                        lauthinfo.SecondaryHost, lauthinfo.SecondaryHostPort,
                                        lauthinfo.BaseDN);

                                    auth.SecondaryServerLogin = lauthinfo.AdminUserName;
                                    auth.SecondaryServerPassword = lauthinfo.AdminPassword;
                                }

                                auth.UserSearchString = lauthinfo.UserFilter;
                                auth.UserLoginField = lauthinfo.LoginAttribute;
                                auth.UserFullNameField = lauthinfo.FullNameAttribute;
                                auth.UserEmailField = lauthinfo.MailAttribute;
                            }
                        }
                        break;
                }

                Boolean defaultClientIPAccess = hostdata["default_client_ip_access_flag"] == "1" || hostdata["default_client_ip_access_flag"] == "True";

                if (WSFTPVersionAssistant.IsAtLeastVer70)
                {
                    // Only hosts that store passwords in the built-in database (None or ODBC) get
                    // the encrypted host password format.
                    if ((encryptPasswords == "1") || (encryptPasswords == "True"))
                    {
                        if (etype == ExternalAuthType.ExtAuth_None || etype == ExternalAuthType.ExtAuth_ODBC)
                        {
                            host.PasswordFormat = PasswordFormat.Format_MD5encr;
                        }
                    }
                }

                // Full home access maps to "RWDLSNA"; otherwise the default home folder
                // permissions are the narrower "RWDLN".
                host.DefaultHomeFolderPerms = (fullaccess == "1" || fullaccess == "True") ? "RWDLSNA" : "RWDLN";
                // Both numeric and special requirements give High, one of them gives Medium, and
                // neither gives Low. For example, numeric 2 and special 0 give Medium.
                host.PasswordStrength = (pass_required_numeric > 0 && pass_required_special > 0) ? PasswordStrength.Strength_High :
                    ((pass_required_numeric > 0 || pass_required_special > 0) ? PasswordStrength.Strength_Medium : PasswordStrength.Strength_Low);
                host.PasswordMinChar = pass_minimum_chars;
                host.PasswordHistory = pass_history_count;
                this.IncrementActionProgress();

                //start on groups and users
                //groups first, as those are involved with maintaining the members

                Int32 everyoneGroupID = -1;
                {
                    //stuff the groups!
                    String groupQuery = @"SELECT groupid, group_name, group_description
                            FROM user_groups WHERE hostid = {0}";

                    using (DbReaderAssistant group = m_RdrConn.GetAssistedReader(groupQuery, host.IDLookUpStr))
                    {
                        while (group.Read() == true)
                        {
                            Int32 groupid = group.GetInt("groupid", -1);
                            // An unreadable group id aborts the whole review through the catch in
                            // DoExport. A group with an empty name is only skipped.
                            if (groupid == -1) throw new SimpleException("Error reading group id.");

                            String groupname = group.GetString("group_name");
                            if (String.IsNullOrEmpty(groupname) == true)
                            {
                                m_msg.Log("REJECTED: Cannot export a group because the name was invalid.");
                                continue;
                            }

                            this.OnStatusChange("Exporting group {0} ({1})", groupname, groupid);

                            String groupdesc = group.GetString("group_description");

                            // The group key is the database groupid as text. The membership ids
                            // added to users below come from the same groupid column, so they
                            // refer to these keys.
                            Group ipsgroup = host.AddGroup(groupid.ToString());
                            ipsgroup.Name = groupname;
                            ipsgroup.Description = groupdesc;

                            //Keeping track of the Everyone group id, every user of the host is added to it
                            if (groupname == "Everyone") everyoneGroupID = groupid;

                            this.IncrementActionProgress();
                        }
                    }
                }

                //Start the export process for users
                {
                    //stuff the users!
                    String noSysAdminWhereClause = etype == ExternalAuthType.ExtAuth_None ? " AND sys_admin = 0 " : String.Empty;
                    String userQuery = @"SELECT userid, user_loginid, user_password,
                            user_fullname, user_home_folder, lock_to_home_folder,
                            account_disabled,
                            sys_admin, host_admin, anon_user, ssl_cert_id,
                            acct_expire_option, acct_expire_date
                            FROM host_users WHERE hostid = {0}" + noSysAdminWhereClause;

                    if (WSFTPVersionAssistant.IsAtLeastVer70)
                    {
                        userQuery = @"SELECT userid, user_loginid, user_password,
                            user_fullname, user_home_folder, lock_to_home_folder,
                            show_home_folder_as_root, user_email_addr, account_disabled,
                            force_change_password, sys_admin, host_admin, anon_user, ssl_cert_id,
                            acct_expire_option, acct_expire_date
                            FROM host_users WHERE hostid = {0}" + noSysAdminWhereClause;
                    }
                    else if (WSFTPVersionAssistant.IsAtLeastVer61)
                    {
                        userQuery = @"SELECT userid, user_loginid, user_password,
                            user_fullname, user_home_folder, lock_to_home_folder,
                            account_disabled,
                            force_change_password, sys_admin, host_admin, anon_user, ssl_cert_id,
                            acct_expire_option, acct_expire_date
                            FROM host_users WHERE hostid = {0}" + noSysAdminWhereClause;
                    }

                    Boolean didpassloginfo = false;
                    using (DbReaderAssistant user = m_RdrConn.GetAssistedReader(userQuery, host.IDLookUpStr))
                    {
                        while (user.Read() == true)
                        {
                            Int32 userid = user.GetInt("userid", -1);
                            // An unreadable user id aborts the whole review, unlike an empty
                            // login, which is only skipped.
                            if (userid == -1) throw new SimpleException("Error reading user id.");

                            String login = user.GetString("user_loginid");
                            if (String.IsNullOrEmpty(login) == true)
                            {
                                m_msg.Log("REJECTED: Cannot export a user because the login was invalid.");
                                continue;
                            }

                            this.OnStatusChange("Exporting user {0} ({1})", login, userid);

                            //create the user
                            String password = user.GetString("user_password");

                            User ipsuser = host.AddUser(userid.ToString());

                            // Users checked against an external directory carry no password in the
                            // package.
                            if (etype == ExternalAuthType.ExtAuth_AD || etype == ExternalAuthType.ExtAuth_LDAP || etype == ExternalAuthType.ExtAuth_Windows)
                            {
                                password = "";
                            }
                            else
                            {
                                if (WSFTPVersionAssistant.IsAtLeastVer70)
                                {
                                    //if the database we're exporting from is encrypting the passwords of certain host
                                    //we need to know the format the passwords are stored in
                                    if ((encryptPasswords == "1") || (encryptPasswords == "True"))
                                    {
                                        // On 7.x with encryption on, only None and ODBC hosts
                                        // record a password format. For the other auth types, the
                                        // stored value goes through with the format unset.
                                        if (etype == ExternalAuthType.ExtAuth_ODBC || etype == ExternalAuthType.ExtAuth_None)
                                        {
                                            if (password.StartsWith("####"))
                                            {
                                                ipsuser.PasswordFormat = PasswordFormat.Format_SHA1encr;
                                            }
                                            else
                                            {
                                                ipsuser.PasswordFormat = PasswordFormat.Format_MD5encr;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        //encrypt the plain password with key 3 (SCK3)
                                        String encpassword = CryptoUtils.EncryptString(password, CryptoType.Crypto_WSFTP7X_SCK3);
                                        if (string.IsNullOrEmpty(encpassword) == false)
                                        {
                                            password = encpassword;
                                            ipsuser.PasswordFormat = PasswordFormat.Format_MD5encr;
                                        }
                                    }
                                }
                                else if (WSFTPVersionAssistant.IsAtLeastVer60)
                                {
                                    //if the database we're exporting from is encrypting the passwords of certain host
                                    //we need to decrypt them before encrypting them again with key 3
                                    String password7x = password;
                                    if ((encryptPasswords == "1") || (encryptPasswords == "True"))
                                    {
                                        password7x = CryptoUtils.DecryptString(password, CryptoType.Crypto_WSFTP6X_Key2);
                                    }

                                    if (string.IsNullOrEmpty(password7x) == false)
                                    {
                                        String encpassword = CryptoUtils.EncryptString(password7x, CryptoType.Crypto_WSFTP7X_SCK3);
                                        if (string.IsNullOrEmpty(encpassword) == false)
                                        {
                                            password = encpassword;
                                            ipsuser.PasswordFormat = PasswordFormat.Format_MD5encr;
                                        }
                                    }
                                }
                            }

                            ipsuser.Login = login;
                            ipsuser.Password = password;
                            ipsuser.FullName = user.GetString("user_fullname");

                            String home = user.GetString("user_home_folder");

                            if (WSFTPVersionAssistant.IsAtLeastVer70)
                            {
                                // On 7.x, either locking to the home folder or showing it as root
                                // makes the user chrooted.
                                ipsuser.Chroot = (user.GetInt("lock_to_home_folder", 0) == 1 || user.GetInt("show_home_folder_as_root", 0) == 1);
                            }
                            else
                            {
                                ipsuser.Chroot = user.GetInt("lock_to_home_folder", 0) == 1;
                            }

                            if (WSFTPVersionAssistant.IsAtLeastVer70)
                            {
                                ipsuser.Email = user.GetString("user_email_addr");
                            }


                            ipsuser.Inactive = (user.GetInt("account_disabled", 0) == 1);

                            if (WSFTPVersionAssistant.IsAtLeastVer61)
                                ipsuser.PasswordMustChange = user.GetInt("force_change_password", 0) == 1;

                            if (hasExportIssue)
                                ipsuser.PasswordMustChange = true;

                            // host_admin is only consulted when sys_admin is 0. Either flag makes
                            // the user an Administrator, which takes precedence over the anonymous
                            // Guest role.
                            Int32 type = user.GetInt("sys_admin", 0);
                            if (type == 0) type = user.GetInt("host_admin", 0);
                            Int32 anon = user.GetInt("anon_user", 0);
                            ipsuser.UserRole = type == 1 ? UserRole.Role_Administrator : (anon == 1 ? UserRole.Role_Guest : UserRole.Role_User);

                            Int32 sslcertificateid = user.GetInt("ssl_cert_id", 0);

                            Int32 expires = user.GetInt("acct_expire_option", 0);
                            DateTime date = user.GetDate("acct_expire_date", DateTime.MinValue);
                            // The expiry date applies only when acct_expire_option is 1. Otherwise
                            // it is ignored, even if it was read as DateTime.MinValue.
                            if (expires == 1)
                                ipsuser.ExpireOn = date;

                            //add the user to every group it is a member of
                            foreach (String groupid in m_Conn.GetListOfString("SELECT groupid FROM group_members WHERE userid = {0}", userid))
                            {
                                ipsuser.Groups.Add(groupid);
                            }

                            // Every user on a host that has an Everyone group gets that group,
                            // whatever group_members says.
                            if (everyoneGroupID > -1) ipsuser.Groups.Add(everyoneGroupID.ToString());

                            List<String> oldpasses = m_Conn.GetListOfString("SELECT old_password FROM user_passwords WHERE userid = {0} ORDER BY old_password_date ASC", userid);
                            // Rows come back oldest first, so removing the last entry drops the
                            // newest stored password. The exported history therefore holds only
                            // the earlier passwords.
                            if (oldpasses.Count > 0) oldpasses.RemoveAt(oldpasses.Count - 1);

                            if (WSFTPVersionAssistant.IsAtLeastVer70)
                            {
                                //password history of hosts with encrypted passwords is not migrated
                                if ((encryptPasswords == "1") || (encryptPasswords == "True"))
                                {
                                    // didpassloginfo is declared per host, so this notice is
                                    // logged at most once for each host.
                                    if (didpassloginfo == false)
                                    {
                                        m_msg.Log("INFO: User password history for WS_FTP v7 hosts with ecnrypted passwords will not be migrated to ValvoVex Transfer.");
                                        didpassloginfo = true;
                                    }
                                }
                                else
                                {
                                    foreach (String row in oldpasses)
                                    {
                                        // Any history entry containing a comma is left out and
                                        // logged instead of being added.
                                        if (row.Contains(","))
                                        {
                                            m_msg.Log("INFO: Had to skip a password from history for user '{0}' because it contained a comma", login);
                                            continue;
                                        }
                                        ipsuser.OldPasswords.Add(row);
                                    }
                                }
                            }
                            else if (WSFTPVersionAssistant.IsAtLeastVer60)
                            {
                                foreach (String row in oldpasses)
                                {
                                    //if the database we're exporting from is encrypting the passwords of certain host
                                    //we need to decrypt the old passwords before placing them into the package
                                    String password7x = row;
                                    if ((encryptPasswords == "1") || (encryptPasswords == "True"))
                                    {
                                        // Old 6.x passwords are decrypted to plain text when the
                                        // host encrypts. If decryption yields empty, the stored
                                        // value is kept.
                                        String plainpassword = CryptoUtils.DecryptString(password7x, CryptoType.Crypto_WSFTP6X_Key2);
                                        if (string.IsNullOrEmpty(plainpassword) == false)
                                        {
                                            password7x = plainpassword;
                                        }
                                    }

                                    if (password7x.Contains(","))
                                    {
                                        m_msg.Log("INFO: Had to skip a password from history for user '{0}' because it contained a comma", login);
                                        continue;
                                    }
                                    ipsuser.OldPasswords.Add(password7x);
                                }
                            }
                            //imported a user
                            IncrementActionProgress();
                        }
                    }
                }
            }
            #endregion
        }
        #endregion
    
        #endregion

        #region progress methods

        /// <summary>
        /// Sets up the member variables for a new export operation.
        /// </summary>
        /// <param name="actions">The number of actions that the export process needs to take (the maximum number)</param>
        private void InitExportProgress(Int64 actions)
        {
            // m_stages counts every name in ExportStage, including Start and Complete.
            this.m_stages = Enum.GetNames(typeof(ExportStage)).Length;
            this.m_stage = ExportStage.Start;
            this.m_actions = actions;
            // Each stage counts from 1, not 0, so a stage with N actions reaches N after N-1
            // increments.
            this.m_action = 1;
            this.m_status = string.Empty;

            if (null != StageChangeEvent)
                StageChangeEvent(this, new StageChangeEventArgs(m_stage, m_actions, m_action, m_status));
        }

        /// <summary>
        /// Moves us onto a new stage of the export operation
        /// </summary>
        /// <param name="Stage">The new stage</param>
        /// <param name="actions">The number of actions needed by the new Stage</param>
        private void SetStage(ExportStage Stage, Int64 actions)
        {
            this.m_stage = Stage;
            this.m_actions = actions;
            this.m_action = 1;
            this.m_status = string.Empty;

            if (null != StageChangeEvent)
                StageChangeEvent(this, new StageChangeEventArgs(m_stage, m_actions, m_action, m_status));
        }

        /// <summary>
        /// Increments the progress value for the current stage
        /// </summary>
        private void IncrementActionProgress()
        {
            IncrementActionProgress(1);
        }

        /// <summary>
        /// Increments the progress value for the current stage by the provided amount
        /// </summary>
        /// <param name="amt">The amount to increment the progress value by</param>
        private void IncrementActionProgress(Int32 amt)
        {
            // No upper bound is enforced, so m_action may go past m_actions if more rows are
            // processed than were counted.
            this.m_action += amt;

            if (null != ActionProgressChangeEvent)
                ActionProgressChangeEvent(this, new ActionChangeEventArgs(m_action));
        }

        /// <summary>
        /// Displays a formatted status update (like String.Format) for the export operation
        /// </summary>
        /// <param name="Status">The new status, using formatting like String.Format</param>
        /// <param name="values">Values for the format, using formatting like String.Format</param>
        private void OnStatusChange(string Status, params object[] values)
        {
            // Status text is passed through string.Format, so braces in the message must be
            // escaped when there are no values.
            OnStatusChange(string.Format(Status, values));
        }

        /// <summary>
        /// Displays a plaintext status update for the export operation
        /// </summary>
        /// <param name="Status">A new status that does not need to be formatted</param>
        private void OnStatusChange(string Status)
        {
            this.m_status = Status;
            m_msg.Log("UPDATE STATUS: " + m_status);

            if (null != StatusChangeEvent)
                StatusChangeEvent(this, new StatusChangeEventArgs(Status));
        }

        #endregion

        /// <summary>
        /// Dispose closes both connections and then the log. After this, MsgLogger returns null.
        /// </summary>
        public void Dispose()
        {
            Disconnect();
            if (m_msg != null)
            {
                m_msg.Close();
                m_msg = null;
            }
        }
    }
}

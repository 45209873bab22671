/*
 * Keeps the database, diagnostics and service-status parts of the configuration window in step
 * with the shared m_Config object. Change handlers copy each control's value into m_Config and
 * call CheckConfigAltered, but only while m_DuringLoad is false, so filling the controls from a
 * loaded configuration is not treated as an edit. Password pairs reach m_Config only when both
 * boxes agree. The Test buttons build a settings dictionary from m_Config and try connections
 * through DbConn. A timer tick polls each service through a ServiceStatusQuery delegate and paints
 * its text box and Start/Stop button through SetServiceStatus; every start/stop handler ends by
 * calling that tick directly so the display catches up at once.
 */
namespace ValvoVex.DMZ.ConfigTool
{
    using ValvoVex.DMZ.Core;
    using ValvoVex.DMZ.Core.Win32;
    using System;
    using System.Diagnostics;
    using System.Drawing;
    using System.Security.Principal;
    using System.ServiceProcess;
    using System.Threading;
    using System.Windows.Forms;
    using System.Windows.Forms.Design;

    /// <summary>
    /// ConfigTool Main Windows Form
    /// </summary>
    public partial class MainWindow : Form
    {
        /// <summary>
        /// txtPathLogs_TextChanged
        /// </summary>
        private void txtPathLogs_TextChanged(object sender, EventArgs e)
        {
            // m_DuringLoad is tested so that setting this box while a configuration is being
            // loaded neither writes back into m_Config nor calls CheckConfigAltered; the same
            // guard is used by most change handlers below.
            if (!m_DuringLoad)
            {
                m_Config.PathLogs = txtPathLogs.Text;
                // CheckConfigAltered is called only after the assignment, so it already sees the
                // new value in m_Config.
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtPathISAPI_TextChanged
        /// </summary>
        private void txtPathISAPI_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.PathISAPI = txtPathISAPI.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtPathMachine_TextChanged
        /// </summary>
        private void txtPathMachine_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.URLMachine = txtPathMachine.Text;
                // Derives the second URL by swapping the page name, so a path ending in
                // /app/machine.aspx becomes /app/machine2.aspx. String.Replace is case-sensitive
                // and replaces every occurrence; text without machine.aspx is copied unchanged.
                // Assigning the second box fires txtPathMachine2_TextChanged, which stores
                // URLMachine2 and calls CheckConfigAltered a second time.
                txtPathMachine2.Text = txtPathMachine.Text.Replace("machine.aspx", "machine2.aspx");
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtPathMachine2_TextChanged
        /// </summary>
        private void txtPathMachine2_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.URLMachine2 = txtPathMachine2.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtPathBaseURL_TextChanged
        /// </summary>
        private void txtPathBaseURL_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.URLBase = txtPathBaseURL.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// btnPathWebApp_Click
        /// </summary>
        private void btnPathWebApp_Click(object sender, EventArgs e)
        {
            // A null result from SelectAFolder leaves the box as it was; any other result is
            // written into the text box rather than into m_Config directly.
            string selectedPath = this.SelectAFolder("Select a directory for Web Applications");
            if (selectedPath != null)
            {
                txtPathWebApp.Text = selectedPath;
            }
        }

        /// <summary>
        /// btnPathNonWeb_Click
        /// </summary>
        private void btnPathNonWeb_Click(object sender, EventArgs e)
        {
            string selectedPath = this.SelectAFolder("Select a directory for Non-Web Applications");
            if (selectedPath != null)
            {
                txtPathNonWeb.Text = selectedPath;
            }
        }

        /// <summary>
        /// btnPathFiles_Click
        /// </summary>
        private void btnPathFiles_Click(object sender, EventArgs e)
        {
            string selectedPath = this.SelectAFolder("Select a directory for Encrypted Files");
            if (selectedPath != null)
            {
                txtPathFiles.Text = selectedPath;
            }
        }

        /// <summary>
        /// btnPathLogs_Click
        /// </summary>
        private void btnPathLogs_Click(object sender, EventArgs e)
        {
            // The config is not touched here: assigning the box's Text fires
            // txtPathLogs_TextChanged, which stores PathLogs and calls CheckConfigAltered.
            string selectedPath = this.SelectAFolder("Select a directory for logs");
            if (selectedPath != null)
            {
                txtPathLogs.Text = selectedPath;
            }
        }

        /// <summary>
        /// btnPathISAPI_Click
        /// </summary>
        private void btnPathISAPI_Click(object sender, EventArgs e)
        {
            // As with the logs folder, txtPathISAPI_TextChanged carries the chosen folder into
            // m_Config.PathISAPI.
            string selectedPath = this.SelectAFolder("Select a directory for ValvoVex ISAPI");
            if (selectedPath != null)
            {
                txtPathISAPI.Text = selectedPath;
            }
        }

        /// <summary>
        /// btnPathDatabase_Click
        /// </summary>
        private void btnPathDatabase_Click(object sender, EventArgs e)
        {
            // The chosen folder reaches m_Config.PathDatabase through txtPathDatabase_TextChanged,
            // not through this handler.
            string selectedPath = this.SelectAFolder("Select a directory for MySQL Database");
            if (selectedPath != null)
            {
                txtPathDatabase.Text = selectedPath;
            }
        }

        /// <summary>
        /// txtPathDatabase_TextChanged
        /// </summary>
        private void txtPathDatabase_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.PathDatabase = txtPathDatabase.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// cbIgnoreCertProblems_CheckedChanged
        /// </summary>
        private void cbIgnoreCertProblems_CheckedChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                // The checkbox state is stored as a plain bool with no confirmation step.
                m_Config.IgnoreMachineCertProblems = cbIgnoreCertProblems.Checked;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtEmailServer_TextChanged
        /// </summary>
        private void txtEmailServer_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.EmailServer = txtEmailServer.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtEmailTimeout_TextChanged
        /// </summary>
        private void txtEmailTimeout_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                // The timeout is stored as the raw text of the box; this handler does no numeric
                // check, so any typed text, including an empty string, reaches EmailTimeout.
                m_Config.EmailTimeout = txtEmailTimeout.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtEmailReturn_TextChanged
        /// </summary>
        private void txtEmailReturn_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.EmailDefaultFrom = txtEmailReturn.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtEmailErrors_TextChanged
        /// </summary>
        private void txtEmailErrors_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.EmailErrorsTo = txtEmailErrors.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtEmailCriticalErrors_TextChanged
        /// </summary>
        private void txtEmailCriticalErrors_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.EmailCriticalErrorsTo = txtEmailCriticalErrors.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// rbDBMSAuthWin_CheckedChanged
        /// </summary>
        private void rbDBMSAuthWin_CheckedChanged(object sender, EventArgs e)
        {
            // Reads rdoMSSQLAuthType_Windows, not the sender, to choose the state. With Windows
            // authentication the user and both password boxes are disabled; otherwise all three
            // are enabled. This handler has no m_DuringLoad guard and writes nothing to m_Config,
            // so it also adjusts the boxes while a configuration is loading.
            if (rdoMSSQLAuthType_Windows.Checked)
            {
                // windows auth
                txtDBMSUser.Enabled = false;
                txtDBMSPass1.Enabled = false;
                txtDBMSPass2.Enabled = false;
            }
            else
            {
                // no windows auth
                txtDBMSUser.Enabled = true;
                txtDBMSPass1.Enabled = true;
                txtDBMSPass2.Enabled = true;
            }
        }

        /// <summary>
        /// txtDBMyServer_TextChanged
        /// </summary>
        private void txtDBMyServer_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                // Server, database and user are stored as typed; the connection is only tried when
                // the Test button is pressed.
                m_Config.DBMyServer = txtDBMyServer.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtDBMyDBName_TextChanged
        /// </summary>
        private void txtDBMyDBName_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.DBMyDatabase = txtDBMyDBName.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtDBMyUser_TextChanged
        /// </summary>
        private void txtDBMyUser_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.DBMyUser = txtDBMyUser.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtDBMyPass1_TextChanged
        /// </summary>
        private void txtDBMyPass1_TextChanged(object sender, EventArgs e)
        {
            // Both password boxes route to the same comparison, so the result is checked again
            // whichever box the user edits.
            this.CompareDBPasswords();
        }

        /// <summary>
        /// txtDBMyPass2_TextChanged
        /// </summary>
        private void txtDBMyPass2_TextChanged(object sender, EventArgs e)
        {
            this.CompareDBPasswords();
        }

        /// <summary>
        /// CompareDBPasswords
        /// </summary>
        private void CompareDBPasswords()
        {
            if (!m_DuringLoad)
            {
                // Only an exact match is stored. Typing abc in the first box and ab in the second
                // stores null and shows the mismatch label; finishing the second box as abc stores
                // abc. Two empty boxes count as a match and store an empty string.
                if (txtDBMyPass1.Text == txtDBMyPass2.Text)
                {
                    m_Config.DBMyPassword = txtDBMyPass2.Text;
                    CheckConfigAltered();
                    lblDBMyPassword.Text = "(passwords match)";
                }
                else
                {
                    // On a mismatch the stored password becomes null and CheckConfigAltered is not
                    // called on this path.
                    m_Config.DBMyPassword = null;
                    lblDBMyPassword.Text = "(passwords do not match)";
                }
            }
        }

        /// <summary>
        /// rootPwdTxt_TextChanged
        /// </summary>
        private void rootPwdTxt_TextChanged(object sender, EventArgs e)
        {
            CompareRootPasswords();
        }

        /// <summary>
        /// rootPwdConfirmTxt_TextChanged_1
        /// </summary>
        private void rootPwdConfirmTxt_TextChanged_1(object sender, EventArgs e)
        {
            CompareRootPasswords();
        }

        /// <summary>
        /// Compares the root password fields and updates the root password label
        /// </summary>
        private void CompareRootPasswords()
        {
            if (!m_DuringLoad)
            {
                // The root password is never written to m_Config here. A match enables btnApply
                // and updates the label; a mismatch changes only the label and leaves btnApply in
                // whatever state it already had.
                if (rootPwdTxt.Text == rootPwdConfirmTxt.Text)
                {
                    btnApply.Enabled = true;
                    lblDBRootPassword.Text = "(passwords match)";
                }
                else
                {
                    lblDBRootPassword.Text = "(passwords do not match)";
                }
            }

        }

        /// <summary>
        /// btnDBMyTest_Click
        /// </summary>
        private void btnDBMyTest_Click(object sender, EventArgs e)
        {
            string msg = string.Empty;
            // Starts from the MySQL settings for the DSN read from the registry, then overrides
            // every connection field with the values currently held in m_Config.
            SILDictionary<string, string> myDBSettings = SystemSettings.DatabaseSettings(RegUtility.GetSILRegValue("DSN"), "MySQL");
            myDBSettings["Server"] = m_Config.DBMyServer;
            myDBSettings["Database"] = m_Config.DBMyDatabase;
            myDBSettings["User"] = m_Config.DBMyUser;
            // DBMyPassword is null when the two password boxes last disagreed, so in that case the
            // test runs with a null password.
            myDBSettings["Password"] = m_Config.DBMyPassword;
            myDBSettings["OptionA"] = m_Config.DBMyPooledConnectionString;
            myDBSettings["OptionN"] = m_Config.DBMyNonPooledConnectionString;

            try
            {
                // The pooled and non-pooled attempts share one DbConn, and the root test opens its
                // own connection before this one is disconnected. An exception from the
                // constructor, Connect, ConnectNonPool or Disconnect goes to the catch below,
                // which shows only the exception message instead of the per-test summary.
                DbConn db = new DbConn(myDBSettings);
                bool pooledSuccess = db.Connect();
                bool directSuccess = db.ConnectNonPool();
                bool rootSuccess = TestRootConnection();
                db.Disconnect();

                // All three flags are already computed, so the non-short-circuit & does not change
                // what runs. Example: pooled true, non-pooled false and root true falls through to
                // the last branch, which lists only the non-pooled failure.
                if (pooledSuccess & directSuccess & rootSuccess)
                {
                    MessageBox.Show("All database connection tests succeeded.", "Test Connection", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
                else if (!pooledSuccess & !directSuccess & !rootSuccess)
                {
                    MessageBox.Show("All database connection tests failed.", "Test Connection", MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation);
                }
                else
                {
                    msg = "Some database connection tests failed:";
                    if (!pooledSuccess)
                    {
                        msg = msg + "\r\n  Pooled connection test failed.";
                    }
                    if (!directSuccess)
                    {
                        msg = msg + "\r\n  Non-pooled connection test failed.";
                    }
                    if (!rootSuccess)
                    {
                        msg = msg + "\r\n  Root password connection test failed.";
                    }
                    MessageBox.Show(msg, "Test Connection", MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation);
                }
            }
            catch (Exception exception)
            {
                MessageBox.Show(this, "Error connecting to database: " + exception.Message);
            }
        }


        /// <summary>
        /// TestRootConnection
        /// </summary>
        private bool TestRootConnection()
        {
            // Always connects as root to localhost, whatever server m_Config names, and uses the
            // configured database and both option strings from m_Config.
            bool success = false;

            // The text is trimmed before use, so leading or trailing spaces in the typed root
            // password are not sent.
            string rootPassword = rootPwdTxt.Text.Trim();
            // When the box holds exactly ten asterisks, the password comes from GetRootPassword
            // instead of the box's text.
            if (rootPassword == "**********")
            {
                rootPassword = this.GetRootPassword();
            }

            SILDictionary<string, string> mydb = SystemSettings.DatabaseSettings(RegUtility.GetSILRegValue("DSN"), "MySQL");
            mydb["Server"] = "localhost";
            mydb["Database"] = m_Config.DBMyDatabase;
            mydb["User"] = "root";
            mydb["Password"] = rootPassword;
            mydb["OptionA"] = m_Config.DBMyPooledConnectionString;
            mydb["OptionN"] = m_Config.DBMyNonPooledConnectionString;

            // Only the pooled Connect is tried for root. Any exception is swallowed, so a thrown
            // error and a refused connection both return false.
            try
            {
                DbConn db = new DbConn(mydb);
                success = db.Connect();
                db.Disconnect();
            }
            catch { }

            return success;
        }

        /// <summary>
        /// btnDBMyAdvanced_Click
        /// </summary>
        private void btnDBMyAdvanced_Click(object sender, EventArgs e)
        {
            // The dialog receives the same m_Config instance and is shown modally.
            // CheckConfigAltered runs once it closes, whichever way it was closed.
            MySQLAdvanced advForm = new MySQLAdvanced();
            advForm.Config = m_Config;
            advForm.ShowDialog(this);
            CheckConfigAltered();
        }

        /// <summary>
        /// txtDBMSServer_TextChanged
        /// </summary>
        private void txtDBMSServer_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                // The SQL Server fields follow the same write-then-check pattern as the MySQL
                // fields above.
                m_Config.DBMSServer = txtDBMSServer.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtDBMSName_TextChanged
        /// </summary>
        private void txtDBMSName_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.DBMSDatabase = txtDBMSName.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtDBMSUser_TextChanged
        /// </summary>
        private void txtDBMSUser_TextChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.DBMSUser = txtDBMSUser.Text;
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// txtDBMSPass1_TextChanged
        /// </summary>
        private void txtDBMSPass1_TextChanged(object sender, EventArgs e)
        {
            this.CompareSqlPasswords();
        }

        /// <summary>
        /// txtDBMSPass2_TextChanged
        /// </summary>
        private void txtDBMSPass2_TextChanged(object sender, EventArgs e)
        {
            this.CompareSqlPasswords();
        }

        /// <summary>
        /// CompareSqlPasswords
        /// </summary>
        private void CompareSqlPasswords()
        {
            if (!m_DuringLoad)
            {
                // Mirrors CompareDBPasswords for the SQL Server pair: a match stores the second
                // box's text and calls CheckConfigAltered; a mismatch stores null and skips that
                // call.
                if (txtDBMSPass1.Text == txtDBMSPass2.Text)
                {
                    m_Config.DBMSPassword = txtDBMSPass2.Text;
                    CheckConfigAltered();
                    lblDBMSPassword.Text = "(passwords match)";
                }
                else
                {
                    m_Config.DBMSPassword = null;
                    lblDBMSPassword.Text = "(passwords do not match)";
                }
            }
        }

        /// <summary>
        /// btnDBMSTest_Click
        /// </summary>
        private void btnDBMSTest_Click(object sender, EventArgs e)
        {
            // The settings start from DatabaseSettings with a null first argument instead of the
            // registry DSN used for MySQL. Every connection field is then taken from m_Config.
            SILDictionary<string, string> dbSettings = SystemSettings.DatabaseSettings(null, "SQLServer");
            dbSettings["Server"] = m_Config.DBMSServer;
            dbSettings["Database"] = m_Config.DBMSDatabase;
            dbSettings["User"] = m_Config.DBMSUser;
            dbSettings["Password"] = m_Config.DBMSPassword;
            dbSettings["OptionA"] = m_Config.DBMSPooledConnectionString;
            dbSettings["OptionN"] = m_Config.DBMSNonPooledConnectionString;

            try
            {
                DbConn db = new DbConn(dbSettings);
                // There is no root test for SQL Server. Both attempts use one DbConn, and an
                // exception from either skips Disconnect and goes to the catch.
                bool success1 = db.Connect();
                bool success2 = db.ConnectNonPool();
                db.Disconnect();

                // Each of the four combinations of the two flags gets its own message. For
                // example, a failed pooled attempt with a successful non-pooled attempt shows the
                // Partial Success box naming the pooled failure.
                if (success1)
                {
                    if (success2)
                    {
                        MessageBox.Show("All database connection tests succeeded", "Success", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                    else
                    {
                        MessageBox.Show("Some database connection tests failed:\r\nPooled connection test succeeded\r\nNon-pooled connection test failed",
                            "Partial Success", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    }
                }
                else
                {
                    if (success2)
                    {
                        MessageBox.Show("Some database connection tests failed:\r\nPooled connection test failed\r\nNon-pooled connection test succeeded",
                            "Partial Success", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    }
                    else
                    {
                        MessageBox.Show("All database connection tests failed", "Failure", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    }
                }
            }
            catch (Exception exception)
            {
                MessageBox.Show(this, "Error connecting to database: " + exception.Message);
            }
        }

        /// <summary>
        /// btnDBMSAdvanced_Click
        /// </summary>
        private void btnDBMSAdvanced_Click(object sender, EventArgs e)
        {
            MSSQLAdvanced advForm = new MSSQLAdvanced();
            advForm.Config = m_Config;
            advForm.ShowDialog(this);
            CheckConfigAltered();
        }

        /// <summary>
        /// cbDiagWebLevel_SelectedIndexChanged
        /// </summary>
        private void cbDiagWebLevel_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                // The list position maps to a level in steps of ten: index 0 stores "0", index 3
                // stores "30" and index 6 stores "60". Any other index, including -1 when nothing
                // is selected, leaves DiagWebLevel unchanged, but CheckConfigAltered still runs.
                switch (this.cbDiagWebLevel.SelectedIndex)
                {
                    case 0:
                        m_Config.DiagWebLevel = "0";
                        break;
                    case 1:
                        m_Config.DiagWebLevel = "10";
                        break;
                    case 2:
                        m_Config.DiagWebLevel = "20";
                        break;
                    case 3:
                        m_Config.DiagWebLevel = "30";
                        break;
                    case 4:
                        m_Config.DiagWebLevel = "40";
                        break;
                    case 5:
                        m_Config.DiagWebLevel = "50";
                        break;
                    case 6:
                        m_Config.DiagWebLevel = "60";
                        break;
                }
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// cbDiagFTPLevel_SelectedIndexChanged
        /// </summary>
        private void cbDiagFTPLevel_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                // Unlike the web and SSH lists, the FTP index maps one to one, so index 4 stores
                // "4". An index outside 0 to 6 leaves DiagFTPLevel as it was.
                switch (this.cbDiagFTPLevel.SelectedIndex)
                {
                    case 0:
                        m_Config.DiagFTPLevel = "0";
                        break;
                    case 1:
                        m_Config.DiagFTPLevel = "1";
                        break;
                    case 2:
                        m_Config.DiagFTPLevel = "2";
                        break;
                    case 3:
                        m_Config.DiagFTPLevel = "3";
                        break;
                    case 4:
                        m_Config.DiagFTPLevel = "4";
                        break;
                    case 5:
                        m_Config.DiagFTPLevel = "5";
                        break;
                    case 6:
                        m_Config.DiagFTPLevel = "6";
                        break;
                }
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// cbDiagSSHLevel_SelectedIndexChanged
        /// </summary>
        private void cbDiagSSHLevel_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                // Uses the same steps of ten as the web list, so index 2 stores "20".
                switch (this.cbDiagSSHLevel.SelectedIndex)
                {
                    case 0:
                        m_Config.DiagSSHLevel = "0";
                        break;
                    case 1:
                        m_Config.DiagSSHLevel = "10";
                        break;
                    case 2:
                        m_Config.DiagSSHLevel = "20";
                        break;
                    case 3:
                        m_Config.DiagSSHLevel = "30";
                        break;
                    case 4:
                        m_Config.DiagSSHLevel = "40";
                        break;
                    case 5:
                        m_Config.DiagSSHLevel = "50";
                        break;
                    case 6:
                        m_Config.DiagSSHLevel = "60";
                        break;
                }
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// Converts from megabytes to bytes
        /// </summary>
        private string ConvertToBytes(decimal megabytes)
        {
            // Multiplies by 1024 twice in decimal, so 5 gives "5242880". If the control allows
            // fractions, the decimal keeps its scale: 1.5 gives "1572864.0". ToString follows the
            // current culture, so a fractional result uses that culture's decimal separator.
            return (megabytes * 1024 * 1024).ToString();
        }

        /// <summary>
        /// nudDiagFTPSize_ValueChanged
        /// </summary>
        private void nudDiagFTPSize_ValueChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                // The size is stored in bytes as a string, while the control shows megabytes.
                m_Config.DiagFTPSize = ConvertToBytes(this.nudDiagFTPSize.Value);
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// nudDiagWebSize_ValueChanged
        /// </summary>
        private void nudDiagWebSize_ValueChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.DiagWebSize = ConvertToBytes(this.nudDiagWebSize.Value);
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// nudDiagSSHSize_ValueChanged
        /// </summary>
        private void nudDiagSSHSize_ValueChanged(object sender, EventArgs e)
        {
            if (!m_DuringLoad)
            {
                m_Config.DiagSSHSize = ConvertToBytes(this.nudDiagSSHSize.Value);
                CheckConfigAltered();
            }
        }

        /// <summary>
        /// MarkServiceRunning
        /// </summary>
        private void MarkServiceRunning(TextBox ServiceTextBox, Button ServiceButton)
        {
            // The two-argument forms only supply the default caption for the three-argument forms.
            this.MarkServiceRunning(ServiceTextBox, ServiceButton, "Running");
        }

        /// <summary>
        /// MarkServiceRunning
        /// </summary>
        private void MarkServiceRunning(TextBox ServiceTextBox, Button ServiceButton, string Msg)
        {
            // A running service is painted green. Its button, when one is given, reads Stop;
            // HandleServiceStartStop relies on this caption to decide whether a click stops or
            // starts.
            ServiceTextBox.Text = Msg;
            ServiceTextBox.BackColor = Color.LightGreen;
            if (ServiceButton != null)
            {
                ServiceButton.Text = "Stop";
                ServiceButton.Enabled = true;
            }
        }

        /// <summary>
        /// MarkServiceStopped
        /// </summary>
        private void MarkServiceStopped(TextBox ServiceTextBox, Button ServiceButton)
        {
            this.MarkServiceStopped(ServiceTextBox, ServiceButton, "Stopped");
        }

        /// <summary>
        /// MarkServiceStopped
        /// </summary>
        private void MarkServiceStopped(TextBox ServiceTextBox, Button ServiceButton, string Msg)
        {
            ServiceTextBox.Text = Msg;
            // A stopped service is painted pink, with an enabled Start button, so the next click
            // starts it.
            ServiceTextBox.BackColor = Color.LightPink;
            if (ServiceButton != null)
            {
                ServiceButton.Text = "Start";
                ServiceButton.Enabled = true;
            }
        }

        /// <summary>
        /// MarkServicePending
        /// </summary>
        private void MarkServicePending(TextBox ServiceTextBox, Button ServiceButton)
        {
            this.MarkServicePending(ServiceTextBox, ServiceButton, "Pending");
        }

        /// <summary>
        /// MarkServicePending
        /// </summary>
        private void MarkServicePending(TextBox ServiceTextBox, Button ServiceButton, string Msg)
        {
            ServiceTextBox.Text = Msg;
            // A pending service is painted yellow and shows Start on a disabled button, so it
            // cannot be clicked until a later paint changes the button.
            ServiceTextBox.BackColor = Color.LightYellow;
            if (ServiceButton != null)
            {
                ServiceButton.Text = "Start";
                ServiceButton.Enabled = false;
            }
        }

        /// <summary>
        /// Queries the specified service for status.
        /// The serviceTextBox and serviceButton are updated
        /// to show the running or stopped state
        /// </summary>
        private void SetServiceStatus(ServiceStatusQuery query, TextBox serviceTextBox, Button serviceButton)
        {
            // The query returns running or stopped and may supply its own label. A null label
            // falls back to the default Running or Stopped text.
            bool isRunning = query(out var strMsg, out var enableButton);

            if (isRunning)
            {
                if (strMsg == null) { this.MarkServiceRunning(serviceTextBox, serviceButton); }
                else { this.MarkServiceRunning(serviceTextBox, serviceButton, strMsg); }
            }
            else
            {
                if (strMsg == null) { this.MarkServiceStopped(serviceTextBox, serviceButton); }
                else { this.MarkServiceStopped(serviceTextBox, serviceButton, strMsg); }
            }
            // Set after the Mark call because that call re-enables the button; this lets a query
            // keep the button disabled, as DatabaseServiceQuery does for a database that is not
            // local. serviceButton must not be null here, even though the Mark methods accept
            // null.
            serviceButton.Enabled = enableButton;
        }

        /// <summary>
        /// Queries whether the Web Service is running
        /// </summary>
        private static bool WebServiceQuery(out string statusMessage, out bool enableButton)
        {
            // Checks IIS worker processes through the Process performance counters named w3wp,
            // w3wp#1, w3wp#2 and so on. It reads each instance's process id and scans that
            // process's loaded modules for midmz.dll.
            statusMessage = null;
            enableButton = true;

            string suffix = string.Empty;
            bool isisapi = false;
            bool iisProcess = false;
            int iNumChecks = 0;
            // The only ways out are finding the module or the catch's break. Running past the last
            // w3wp instance therefore ends the loop through the exception raised by the counter
            // lookup for a missing instance.
            while (!isisapi)
            {
                try
                {
                    using (PerformanceCounter perfCounter = new PerformanceCounter(
                                               "Process", "ID Process", "w3wp" + suffix, true))
                    {
                        // The counter's value is the worker's process id. iisProcess becomes true
                        // as soon as that process lists any module, so a worker without midmz.dll
                        // still counts as IIS running.
                        int iProc = (int)perfCounter.NextValue();
                        using (Process iProcess = Process.GetProcessById(iProc))
                        {
                            foreach (ProcessModule m in iProcess.Modules)
                            {
                                iisProcess = true;
                                if (m.ModuleName.ToLower() == "midmz.dll")
                                {
                                    isisapi = true;
                                }
                            }
                        }
                        // Suffix for the next counter instance: "#1" after the first pass, then
                        // "#2", and so on.
                        iNumChecks = iNumChecks + 1;
                        suffix = "#" + iNumChecks.ToString();
                    }
                }

                // no iis process available (or some other error)
                // check if windows service is running instead.
                // sets iisProcess to "true" if W3SVC service running & breaks out of loop
                catch
                {
                    // On any failure, including one on the very first w3wp lookup, the W3SVC
                    // service state is used instead. A running IIS with no worker process yet
                    // still counts as running, but not as the module being loaded.
                    if (ServiceUtility.IsServiceRunning("W3SVC"))
                    {
                        iisProcess = true;
                    }
                    break;

                }
            }

            // Example: one worker without midmz.dll, then an exception at w3wp#1 while W3SVC is
            // running, gives iisProcess true and isisapi false, so the label is "Running (IIS
            // only)". enableButton stays true on every path.
            if (isisapi | iisProcess)
            {
                statusMessage = isisapi ? "Running" : "Running (IIS only)";
                return true;
            }

            return false;
        }


        /// <summary>
        /// Queries whether the Database Service is running or the database is available
        /// </summary>
        private bool DatabaseServiceQuery(out string statusMessage, out bool enableButton)
        {
            // A local MySQL is checked as the Windows service named MySQL. Any other engine, or a
            // MySQL server that is not a loopback address, is probed with Connect2 on the saved
            // DatabaseSettings; it is labelled Available or Not Available, and its button is
            // disabled.
            if (this.IsMySQLLocal())
            {
                return BasicServiceQuery("MySQL")(out statusMessage, out enableButton);
            }
            else
            {
                var isRunning = false;
                using (var db = new DbConn(SystemSettings.DatabaseSettings()))
                {
                    // A thrown error reads the same as a refused connection: isRunning stays false
                    // and the label becomes Not Available.
                    try { isRunning = db.Connect2(); } catch { };
                }

                statusMessage = isRunning ? "Available" : "Not Available";
                enableButton = false;
                return isRunning;
            }
        }

        /// <summary>
        /// Queries whether the Scheduler subservice is running and enabled
        /// </summary>
        private static bool ScheduleServiceQuery(out string statusMessage, out bool enableButton)
        {
            // There are three outcomes. If the Schedule service is stopped, the label is "Sched
            // Service Stopped". If it runs but GetTasksEnabled is false for the two named tasks,
            // or the RunScheduledTasks registry value is not 1, the label is "Disabled". Otherwise
            // it is "Enabled". Only the last returns true, so only then does the button read Stop.
            enableButton = true;
            if (ServiceUtility.IsServiceRunning("Schedule"))
            {
                if (SchedulerUtility.GetTasksEnabled(new string[] { "ValvoVexDayTimeTask", "ValvoVexNightlyTask" }) &&
                   RegUtility.GetSILRegIntValue("RunScheduledTasks", 1) == 1)
                {
                    statusMessage = "Enabled";
                    return true;
                }

                statusMessage = "Disabled";
                return false;
            }

            statusMessage = "Sched Service Stopped";
            return false;
        }

        /// <summary>
        /// Queries whether the NLB (Windows Load Ballancing Service) is running
        /// </summary>
        private static bool NlbServiceQuery(out string statusMessage, out bool enableButton)
        {
            statusMessage = null;
            enableButton = true;
            // Only the Converged status counts as running; any other status is painted as Stopped
            // with the default label.
            return WLBSUtility.GetWLBSStatus() == WLBSUtility.WLBSStatus.Converged;
        }

        /// <summary>
        /// Builds a ServiceStatusQuery for one named Windows service. Each call of the returned
        /// delegate opens a new ServiceController, so the status is read fresh on every refresh.
        /// For a service that does not exist, reading Status throws, and the exception passes to
        /// the caller of the delegate.
        /// </summary>
        private static ServiceStatusQuery BasicServiceQuery(string serviceName)
        {
            return (out string statusMessage, out bool enableButton) =>
            {
                using (ServiceController sc = new ServiceController(serviceName))
                {
                    statusMessage = null;
                    enableButton = true;
                    return sc.Status == ServiceControllerStatus.Running;
                }
            };
        }


        /// <summary>
        /// tmrSvcStatusRefresh_Tick
        /// </summary>
        private void tmrSvcStatusRefresh_Tick(object sender, EventArgs e)
        {
            // Polling is skipped unless the selected tab is tabDebug, or tabDebug is null, so the
            // service queries only run while their results can be seen. The direct calls from the
            // start/stop handlers pass through this check too.
            if (tabDebug != null && tabControl1.SelectedTab != tabDebug)
            {
                return;
            }

            // TryEnter drops this refresh if another thread holds m_SvcStatusLockObj, instead of
            // waiting for it. The finally below releases the lock even if a query throws.
            if (!Monitor.TryEnter(m_SvcStatusLockObj))
            {
                return;
            }
            try
            {
                // The queries run one after another on this thread. An exception from any of them
                // skips the rest, leaves the loading label visible and propagates once the lock is
                // released.
                SetServiceStatus(WebServiceQuery, txtDiagStatusWeb, btnStatusWebRun);
                SetServiceStatus(BasicServiceQuery("ValvoVexDMZFTP"), txtDiagStatusFTP, btnStatusFTP);
                SetServiceStatus(BasicServiceQuery("ValvoVexDMZSSH"), txtDiagStatusSSH, btnStatusSSH);
                SetServiceStatus(DatabaseServiceQuery, txtDiagStatusDatabase, btnStatusDB);
                SetServiceStatus(BasicServiceQuery("ValvoVexSysStat"), txtDiagStatusSysStat, btnStatusSysStat);
                SetServiceStatus(BasicServiceQuery("ValvoVexDMZHelper"), txtDiagStatusHelper, btnStatusHelper);
                SetServiceStatus(ScheduleServiceQuery, txtDiagStatusScheduler, btnStatusSched);
                SetServiceStatus(BasicServiceQuery("XferStatusService"), txtDiagXferStatusServer, btnStatusXferStatusServer);

                initKeyManagement(); // call before SetServiceStatus
                SetServiceStatus(BasicServiceQuery("ValvoVexKeyManagementService"), txtDiagKeyManagementService, btnStatusKeyManagementService);

                // Optional rows are queried only when their controls are visible, so hidden
                // features never touch their services.
                if (this.AreHaServiceControlsVisible())
                {
                    SetServiceStatus(BasicServiceQuery("ValvoVexDMZHA"), txtDiagStatusHA, btnStatusHA);
                }
                if (this.AreNlbServiceControlsVisible())
                {
                    SetServiceStatus(NlbServiceQuery, txtStatusWLBS, btnStatusWLBS);
                }
                if (this.AreGatewayServiceControlsVisible())
                {
                    SetServiceStatus(BasicServiceQuery("GatewayTunnelService"), txtStatusGateway, btnStatusGateway);
                }

                lblSvcStatusLoading.Visible = false;
                // The refresh time uses the 24-hour HH:mm:ss format of the local clock.
                lblLastRefresh.Text = "Last Refresh: " + System.DateTime.Now.ToString("HH:mm:ss");
            }
            finally
            {
                Monitor.Exit(m_SvcStatusLockObj);
            }
        }

        /// <summary>
        /// nudDiagRefresh_ValueChanged
        /// </summary>
        private void nudDiagRefresh_ValueChanged(object sender, EventArgs e)
        {
            // Converts seconds to milliseconds, so 5 gives 5000. The Windows Forms timer rejects
            // an Interval below 1, so a value of 0 makes this assignment throw.
            this.tmrSvcStatusRefresh.Interval = (int)nudDiagRefresh.Value * 1000;
        }

        /// <summary>
        /// Determines whether MySQL is a local db
        /// </summary>
        private bool IsMySQLLocal()
        {
            // The engine comparison is exact and case-sensitive. The server test is left to
            // IPUtility.IsLoopBackIP, and only a loopback result counts as local.
            if (m_Config.DBEngine != "MySQL")
            {
                return false;
            }
            else if (IPUtility.IsLoopBackIP(m_Config.DBMyServer))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Enables or disables the service control buttons
        /// </summary>
        private void SetServiceButtonsEnabled(bool Enabled)
        {
            // Covers every per-service button and both bulk buttons, so nothing can be clicked
            // while a bulk stop or start is running.
            btnStatusXferStatusServer.Enabled = Enabled;
            btnStatusKeyManagementService.Enabled = Enabled;
            btnStatusWLBS.Enabled = Enabled;
            btnStatusHA.Enabled = Enabled;
            btnStatusSched.Enabled = Enabled;
            btnStatusHelper.Enabled = Enabled;
            btnStatusSysStat.Enabled = Enabled;
            btnStatusDB.Enabled = Enabled;
            btnStatusSSH.Enabled = Enabled;
            btnStatusFTP.Enabled = Enabled;
            btnStatusWebRun.Enabled = Enabled;
            btnDiagStop.Enabled = Enabled;
            btnDiagStart.Enabled = Enabled;
        }

        /// <summary>
        /// Stops individual services.
        /// It will also stop web services and MySQL (if local) first
        /// </summary>
        private void btnDiagStop_Click(object sender, EventArgs e)
        {
            this.SetServiceButtonsEnabled(false);
            try
            {
                bool bMySql = this.IsMySQLLocal();

                // The MySQL question is asked only when MySQL is local: && short-circuits, so for
                // any other database StopDMZ gets false without a prompt.
                DMZManagementUtility.StopDMZ(bMySql && MessageBox.Show("Do you want to stop MySQL as well?", "Stop MySQL", MessageBoxButtons.YesNo) == DialogResult.Yes);
                // The load-balancing service is stopped only when m_CtlWLBS is set, after the
                // other services.
                if (m_CtlWLBS) WLBSUtility.StopWLBS();
            }
            catch (Exception exc)
            {
                MessageBox.Show("Unable to stop the services. The most likely cause is lack of elevated privileges.");
                MessageBox.Show("Error: " + exc.Message);
            }
            // Buttons are re-enabled whether or not stopping failed. The following refresh,
            // subject to its tab check, repaints each status and may disable individual buttons
            // again.
            this.SetServiceButtonsEnabled(true);
            tmrSvcStatusRefresh_Tick(null, null);
        }

        /// <summary>
        /// Start individual services.
        /// It will also start web services and MySQL (if local) first
        /// </summary>
        private void btnDiagStart_Click(object sender, EventArgs e)
        {
            this.SetServiceButtonsEnabled(false);
            try
            {
                bool bMySql = this.IsMySQLLocal();

                // Unlike stopping, a local MySQL is started along with the rest without asking.
                DMZManagementUtility.StartDMZ(bMySql);
                if (m_CtlWLBS) WLBSUtility.StartWLBS();
            }
            catch (Exception exc)
            {
                MessageBox.Show("Unable to start the services. The most likely cause is lack of elevated privileges.");
                MessageBox.Show("Error: " + exc.Message);
            }
            this.SetServiceButtonsEnabled(true);
            tmrSvcStatusRefresh_Tick(null, null);
        }

        /// <summary>
        /// Handles the click event on a Service Start/Stop Button
        /// </summary>
        private void HandleServiceStartStop(Button serviceControlButton, Action stopAction, Action startAction,
            string postStartMessage = "")
        {
            try
            {
                // The action follows the button's caption: Stop stops, and any other caption
                // (Start) starts. The caption must therefore match the last refresh for a click to
                // do what the user sees.
                if (serviceControlButton.Text == "Stop")
                {
                    stopAction();
                }
                else
                {
                    startAction();
                    // The message appears only after startAction returns normally; an exception
                    // skips it and goes to the error box.
                    if (!string.IsNullOrEmpty(postStartMessage))
                    {
                        MessageBox.Show(postStartMessage, "Alert", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
            }
            catch (Exception exception)
            {
                MessageBox.Show("Unable to start/stop this service. The most likely cause is lack of elevated privileges." + Environment.NewLine +
                    "Error: " + exception.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
            // The refresh runs after both success and failure, so the caption and colour show the
            // real state rather than the attempted one.
            tmrSvcStatusRefresh_Tick(null, null);
        }

        private void HandleServiceStartStop(DMZServices service, Button serviceControlButton, string postStartMessage = "")
        {
            // Binds the DMZManagementUtility stop and start calls for one service to the
            // caption-driven handler above.
            HandleServiceStartStop(serviceControlButton,
                () => DMZManagementUtility.StopService(service),
                () => DMZManagementUtility.StartService(service),
                postStartMessage);
        }


        /// <summary>
        /// btnStatusWebRun_Click
        /// </summary>
        private void btnStatusWebRun_Click(object sender, EventArgs e)
        {
            string postStartMessage = "IIS has been started, however, Transfer will not run until it is loaded which may not happen until after a request from a web browser.";
            // Only a start shows this message; stopping IIS shows nothing on success.
            HandleServiceStartStop(DMZServices.IIS, btnStatusWebRun, postStartMessage);
        }

        /// <summary>
        /// btnStatusFTP_Click
        /// </summary>
        private void btnStatusFTP_Click(object sender, EventArgs e)
        {
            HandleServiceStartStop(DMZServices.FTP, btnStatusFTP);
        }

        /// <summary>
        /// btnStatusSSH_Click
        /// </summary>
        private void btnStatusSSH_Click(object sender, EventArgs e)
        {
            HandleServiceStartStop(DMZServices.SSH, btnStatusSSH);
        }

        /// <summary>
        /// btnStatusDB_Click
        /// </summary>
        private void btnStatusDB_Click(object sender, EventArgs e)
        {
            HandleServiceStartStop(DMZServices.MySQL, btnStatusDB);
        }

        /// <summary>
        /// btnStatusSysStat_Click
        /// </summary>
        private void btnStatusSysStat_Click(object sender, EventArgs e)
        {
            HandleServiceStartStop(DMZServices.SysStat, btnStatusSysStat);
        }

        /// <summary>
        /// btnStatusHelper_Click
        /// </summary>
        private void btnStatusHelper_Click(object sender, EventArgs e)
        {
            HandleServiceStartStop(DMZServices.Helper, btnStatusHelper);
        }

        /// <summary>
        /// btnStatusSched_Click
        /// </summary>
        private void btnStatusSched_Click(object sender, EventArgs e)
        {
            // This row does not control the Schedule service itself. Stop disables and Start
            // enables the scheduled tasks, and the caption reads Stop only when
            // ScheduleServiceQuery returned Enabled.
            HandleServiceStartStop(btnStatusSched,
                () => DMZManagementUtility.DisableScheduledTasks(),
                () => DMZManagementUtility.EnableScheduledTasks());
        }

        /// <summary>
        /// btnStatusXferStatusServer_Click
        /// </summary>
        private void btnStatusXferStatusServer_Click(object sender, EventArgs e)
        {
            HandleServiceStartStop(DMZServices.XferStatusServer, btnStatusXferStatusServer);
        }

        /// <summary>
        /// btnStatusKeyManagementService_Click
        /// </summary>
        private void btnStatusKeyManagementService_Click(object sender, EventArgs e)
        {
            // initKeyManagement runs on every refresh tick before this row's status is read.
            HandleServiceStartStop(DMZServices.KeyManagement, btnStatusKeyManagementService);
        }

        /// <summary>
        /// btnStatusHA_Click
        /// </summary>
        private void btnStatusHA_Click(object sender, EventArgs e)
        {
            // This button is painted only when the HA controls are visible, but
            // SetServiceButtonsEnabled still enables it after a bulk stop or start.
            HandleServiceStartStop(DMZServices.HA, btnStatusHA);
       }

    }
}

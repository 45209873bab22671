/*
 * Reads two repair lists from the Scheduler folder and, on Start, runs them: SQL lines as database
 * statements and filesystem lines as storage operations. Construction sets up the log and picks an
 * Azure or local file system from configuration. When shown, the form checks write access to the
 * files directory, mounting it as a share if needed, then fills one list view from each input file
 * that exists. Each filesystem line is parsed and stored in its list item as a deferred delegate,
 * so nothing changes until Start. After a list runs its input file is deleted, and closing
 * unmounts any share the form mounted.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.FileSystem.Azure;
using ValvoVex.DMZ.Core.FileSystem.Driver.CrsFile;
using ValvoVex.DMZ.Core.FileSystem.Local;
using ValvoVex.DMZ.Core.Win32;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings; // cultlint:ignore - ok for tools

namespace ConsistencyRepair
{
    public class Form1 : Form
    {
        /// <summary>
        /// Names of the input files in the Scheduler folder under the non-web root; Form1_Shown
        /// loads each one that exists and btnStart_Click deletes it after running its list.
        /// </summary>
        private const string CONSISTENCYCHECKFILE_SQL = "ConsistencyCheck.SQL";
        private const string CONSISTENCYCHECKFILE_FS = "ConsistencyCheck.CRS";
        /// <summary>
        /// Separates path segments inside a filesystem command argument; both Convert methods split
        /// on it.
        /// </summary>
        private const char PATH_SEPARATOR = '|';

        /// <summary>
        /// Set only when TestFileAccess mounted the files directory, so Form1_FormClosing unmounts
        /// only a share this form mounted.
        /// </summary>
        private bool fsdirmounted;
        /// <summary>
        /// Connection settings for btnStart_Click; the password is blanked on load and filled from
        /// the prompt just before connecting.
        /// </summary>
        private SILDictionary<string, string> dbsettings;
        private IFileSystem FileSystem; // cultlint:ignore - ok for tools
        private ILogger logger; // cultlint:ignore - ok for tools
        /// <summary>
        /// Also changes parsing: ParseCommandArgs decodes "%20" and turns backslashes into forward
        /// slashes only when this is true.
        /// </summary>
        private bool IsAzureBlob;

        public Form1()
        {
            InitializeComponent();
            InitArgs();
        }

        #region Delegates

        /// <summary>
        /// Parameterless, so each filesystem item can store in its Tag a closure over its own
        /// parsed arguments and run it later.
        /// </summary>
        private delegate void OpDelegate();

        #endregion

        /// <summary>
        /// Runs from the constructor, before Shown, so IsAzureBlob, logger and FileSystem are ready
        /// when LoadFSFile parses lines and when the delegates run. The log is capped at 10 MiB
        /// with 4 old files kept. It is also assigned to LogUtility.Logger, so
        /// LogUtility.LogException in btnStart_Click writes to the same log file.
        /// </summary>
        private void InitArgs()
        {
            var cfgProvider = new DefaultConfigurationProvider();
            IsAzureBlob = cfgProvider.GetConfiguration<AzureBlobSettings>().IsEnabled;
            var LogFile = Path.Combine(SystemSettings.LogsBaseDir, "ConsistencyRepair.log"); // cultlint:ignore - ok for tools
            var commonLog = new CommonLog // cultlint:ignore - ok for tools
            {
                MaxLogFileSizeMiB = 10,
                MaxOldLogFiles = 4
            };

            commonLog.SetLogFile(LogFile);
            logger = LogUtility.Logger = commonLog; // cultlint:ignore - ok for tools
            // Chosen once here; every delegate built by LoadFSFile goes through this instance.
            FileSystem = IsAzureBlob ?  // cultlint:ignore - ok for tools
                new AzureFileSystemFactory(logger, cfgProvider).Create() : new LocalFileSystemFactory((logger), cfgProvider).Create();
        }

        /// <summary>
        /// If the files directory can't be written, the form warns and closes before reading any
        /// input. Otherwise each input file that exists fills its list. If neither exists, the user
        /// is told there is nothing to repair and the form closes.
        /// </summary>
        private void Form1_Shown(object sender, EventArgs e)
        {
            if (!TestFileAccess())
            {
                // cultlint:ignore - ok for tools -->
                MessageBox.Show(
                    "Unable to access the ValvoVex Transfer files directory.\r\nYou must run this application as a user with permissions to the files directory.\r\nThis application will now close.", // cultlint:ignore - ok for tools
                    "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Close();
                return;
            }

            dbsettings = SystemSettings.DatabaseSettings();
            // Blanked so the stored password is not used; btnStart_Click asks for it before any
            // statement runs.
            dbsettings["Password"] = string.Empty;
            var inputdir = Path.Combine(SystemSettings.NonWebRoot, "Scheduler"); // cultlint:ignore - ok for tools
            var sqlfile = Path.Combine(inputdir, CONSISTENCYCHECKFILE_SQL);
            var fsfile = Path.Combine(inputdir, CONSISTENCYCHECKFILE_FS);
            if (File.Exists(sqlfile) || File.Exists(fsfile))
            {
                if (File.Exists(sqlfile))
                    LoadSQLFile(sqlfile);

                if (File.Exists(fsfile))
                    LoadFSFile(fsfile);
            }
            else
            {
                // cultlint:ignore - ok for tools -->
                MessageBox.Show(
                    "No consistency check errors were found. This application will now close.",
                    "No Errors Found", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Close();
            }
        }

        /// <summary>
        /// Any error from unmounting is swallowed so the form still closes.
        /// </summary>
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (fsdirmounted)
            {
#pragma warning disable 168
                try
                {
                    MountUtility.UnmountShare(SystemSettings.FilesBaseDir);
                }
                catch (Exception ex)
                {

                }
#pragma warning restore 168
            }
        }

        /// <summary>
        /// Proves write access by creating and deleting a temporary file in the files directory. If
        /// that throws and the directory is not local, it mounts the share with the configured
        /// credentials and tries once more. A failure on that retry, or any failure on a local
        /// directory, returns false.
        /// </summary>
        private bool TestFileAccess()
        {
            bool result;
            // cultlint:ignore - ok for tools -->
            // ReSharper disable EmptyGeneralCatchClause
            try
            {
                File.CreateText(Path.Combine(SystemSettings.FilesBaseDir, "ConsistencyRepair.tmp")).Close();
                File.Delete(Path.Combine(SystemSettings.FilesBaseDir, "ConsistencyRepair.tmp"));
                result = true;
            }
            catch
            {
                if (!FileUtility.IsLocal(SystemSettings.FilesBaseDir))
                {
                    try
                    {
                        MountUtility.MountShare(SystemSettings.FilesBaseDir,
                            SystemSettings.FilesBaseDirUsername, SystemSettings.FilesBaseDirPassword);
                        // Set before the retry, so the share is unmounted on close even if the
                        // second write fails.
                        fsdirmounted = true;
                        File.CreateText(Path.Combine(SystemSettings.FilesBaseDir, "ConsistencyRepair.tmp")).Close();
                        File.Delete(Path.Combine(SystemSettings.FilesBaseDir, "ConsistencyRepair.tmp"));
                        result = true;
                    }
                    catch
                    {
                        result = false;
                    }
                }
                else
                    result = false;
            }
            // ReSharper restore EmptyGeneralCatchClause
            return result;
        }

        /// <summary>
        /// Every line, blank ones included, becomes one list item whose text btnStart_Click later
        /// runs as a separate statement, in file order.
        /// </summary>
        private void LoadSQLFile(string FilePath)
        {
            using (var file = File.OpenText(FilePath))
            {
                var curline = string.Empty;
                while ((curline = file.ReadLine()) != null)
                    lvDatabase.Items.Add(new ListViewItem(curline));

                file.Close();
            }
        }

        private void LoadFSFile(string FilePath)
        {
            using (var file = File.OpenText(FilePath))
            {
                var curLine = string.Empty;
                while ((curLine = file.ReadLine()) != null)
                {
                    // Each line must begin with a command word. A blank line yields an empty
                    // array, so it is skipped. commandargs is declared inside the loop,
                    // so each lambda below keeps its own line's arguments rather than the last one
                    // read.
                    var commandargs = ParseCommandArgs(curLine);
                    if (commandargs.Length == 0)
                        continue;
                    var item = new ListViewItem();
                    // Command words are matched without regard to case by lower-casing. mkdir and
                    // rmdir take a folder path, del takes one file path, and move takes a source
                    // then a target. rmdir is shown with the same DELETE text as del.
                    switch (commandargs[0].ToLower())
                    {
                        case "mkdir":
                            item.Text = "MAKE " + commandargs[1]; // cultlint:ignore - ok for tools
                            item.Tag = (OpDelegate)(() =>
                            {
                                var folderPath = ConvertCommandToDataFolderPath(commandargs[1]);
                                var result = FileSystem.CreateDirectoryIfNotExists(folderPath);
                                logger.LogMessage(LogLev.Info, string.Format("Create directory {0}, Error: {1}", commandargs[1], result.Error)); // cultlint:ignore - ok for tools
                                if (!result.IsSuccessful)
                                    throw new IOException(result.Error.Description);
                            });
                            break;
                        case "del":
                            item.Text = "DELETE " + commandargs[1]; // cultlint:ignore - ok for tools
                            item.Tag = (OpDelegate)(() =>
                            {
                                var filePath = ConvertCommandToDataFilePath(commandargs[1]);
                                var result = FileSystem.Delete(filePath);
                                logger.LogMessage(LogLev.Info, string.Format("Delete file {0}, Error: {1}", commandargs[1], result.Error)); // cultlint:ignore - ok for tools
                                if (!result.IsSuccessful)
                                    throw new IOException(result.Error.Description);
                            });
                            break;
                        case "move":
                            item.Text = "MOVE " + commandargs[1] + " TO " + commandargs[2]; // cultlint:ignore - ok for tools
                            item.Tag = (OpDelegate)(() =>
                            {
                                var filePath1 = ConvertCommandToDataFilePath(commandargs[1]);
                                var filePath2 = ConvertCommandToDataFilePath(commandargs[2]);
                                var result = FileSystem.Move(filePath1, filePath2);
                                logger.LogMessage(LogLev.Info, string.Format("Move file {0} to {1}, Error: {2}", commandargs[1], commandargs[2], result.Error)); // cultlint:ignore - ok for tools
                                if (!result.IsSuccessful)
                                    throw new IOException(result.Error.Description);
                            });
                            break;
                        case "rmdir":
                            item.Text = "DELETE " + commandargs[1]; // cultlint:ignore - ok for tools
                            item.Tag = (OpDelegate)(() =>
                            {
                                var folderPath = ConvertCommandToDataFolderPath(commandargs[1]);
                                var result = FileSystem.DeleteFolderWithContents(folderPath);
                                logger.LogMessage(LogLev.Info, string.Format("Delete directory {0}, Error: {1}", commandargs[1], result.Error)); // cultlint:ignore - ok for tools
                                if (!result.IsSuccessful)
                                    throw new IOException(result.Error.Description);
                            });
                            break;
                        // An unknown command is listed with its whole line but gets a null Tag, so
                        // btnStart_Click runs nothing for it.
                        default:
                            item.Text = "UNKNOWN COMMAND " + curLine; // cultlint:ignore - ok for tools
                            item.Tag = null;
                            break;
                    }
                    lvFilesystem.Items.Add(item);
                }
                file.Close();
            }
        }

        /// <summary>
        /// Splits a command on single spaces and drops empty pieces. A piece starting with a quote
        /// is joined with the following pieces until one ends with a quote. Example: move "a b" c
        /// gives [move, a b, c], because the pieces "a and b" are joined with one space and their
        /// quotes removed. Runs of spaces inside quotes collapse to one, and the words of a quote
        /// that never closes are not returned.
        /// </summary>
        private string[] ParseCommandArgs(string Command)
        {
            List<string> result = new List<string>();
            if (IsAzureBlob) // cultlint:ignore - ok for tools
            {
                // Done before splitting, so an encoded space becomes a separator unless it lies
                // inside quotes.
                Command = Command.Replace("%20", " ").Replace("\\", "/");
            }
            var parts = Command.Split(" ".ToCharArray());
            var quotedArg = string.Empty;
            foreach (var part in parts)
            {
                if (part != string.Empty)
                {
                    if (part.StartsWith("\"")) // cultlint:ignore - ok for tools
                    {
                        quotedArg = part.Substring(1);
                        if (quotedArg.EndsWith("\"")) // cultlint:ignore - ok for tools
                        {
                            result.Add(quotedArg.Substring(0, quotedArg.Length - 1));
                            quotedArg = string.Empty;
                        }
                        // A piece that opens a quote is handled entirely here, including one that
                        // opens and closes in a single piece, such as "x", which yields x.
                        continue;
                    }
                    if (quotedArg != string.Empty)
                    {
                        quotedArg = quotedArg + " " + part;
                        if (quotedArg.EndsWith("\"")) // cultlint:ignore - ok for tools
                        {
                            result.Add(quotedArg.Substring(0, quotedArg.Length - 1));
                            quotedArg = string.Empty;
                        }
                    }
                    else
                    {
                        result.Add(part);
                    }
                }
            }
            return result.ToArray();
        }

        private void btnExit_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Runs the database list first, then the filesystem list, each item in list order, marking
        /// it working, ok or error through the image list keys. Application.DoEvents lets the list
        /// repaint between the synchronous steps. A failing item shows a message and the loop goes
        /// on with the next one.
        /// </summary>
        private void btnStart_Click(object sender, EventArgs e)
        {
            var inputdir = Path.Combine(SystemSettings.NonWebRoot, "Scheduler"); // cultlint:ignore - ok for tools
            btnStart.Enabled = false;
            if (lvDatabase.Items.Count > 0)
            {
                DbConn conn;
                // Cancelling the prompt re-enables Start and returns before anything runs.
                using (var passwordPrompt = new PasswordPrompt(dbsettings["User"]))
                {
                    if (passwordPrompt.ShowDialog() == DialogResult.OK)
                        dbsettings["Password"] = passwordPrompt.Password;
                    else
                    {
                        btnStart.Enabled = true;
                        return;
                    }
                }
                conn = new DbConn(dbsettings);
                try
                {
                    string msg;
                    // Connect reports failure through msg; throwing it here sends it to the catch
                    // that shows the error and stops before any statement runs.
                    if (!conn.Connect(out msg))
                        throw new Exception(msg);
                }
#pragma warning disable 168
                catch (Exception ex)
                {
                    // cultlint:ignore - ok for tools -->
                    MessageBox.Show("Error connecting to database: " + ex.Message, "Error",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
#pragma warning restore 168
                
                foreach (ListViewItem item in lvDatabase.Items)
                {
                    item.ImageKey = "working";
                    item.EnsureVisible();
                    Application.DoEvents();
                    string errors = string.Empty;
                    // When DoExec returns false, errors carries the message that is shown to the
                    // user.
                    if (conn.DoExec(item.Text, null, out errors))
                        item.ImageKey = "ok";
                    else
                    {
                        item.ImageKey = "error";
                        MessageBox.Show("Error executing database statement: " + errors);
                    }
                    Application.DoEvents();
                }
                conn.Disconnect();
                // Deleted after the loop whether or not any statement failed, so the next launch
                // does not load it again.
                File.Delete(Path.Combine(inputdir, CONSISTENCYCHECKFILE_SQL));
            }

            if (lvFilesystem.Items.Count > 0)
            {
                foreach (ListViewItem item in lvFilesystem.Items)
                {
                    item.ImageKey = "working";
                    item.EnsureVisible();
                    Application.DoEvents();
                    // Items with a null Tag are unknown commands; they keep the working image and
                    // nothing is run for them.
                    if (item.Tag != null)
                    {
                        OpDelegate del = (OpDelegate)item.Tag;
                        try
                        {
                            // A storage call's Error is written to the log and thrown, so it marks
                            // the item as "error" here as an exception does.
                            del();
                            item.ImageKey = "ok";
                        }
// ReSharper disable once MergeSequentialChecks
#pragma warning disable 168
                        catch (Exception ex)
                        {
                            item.ImageKey = "error";
                            // cultlint:ignore - ok for tools -->
                            MessageBox.Show(
                                "Error executing filesystem command: " + ex.Message);
                            LogUtility.LogException(LogLev.Info, item.Text, ex);
                        }
#pragma warning restore 168

                        Application.DoEvents();
                    }
                }
                // As with the SQL file, deleted after the loop whatever the item results were.
                File.Delete(Path.Combine(inputdir, CONSISTENCYCHECKFILE_FS));
            }

            // cultlint:ignore - ok for tools -->
            MessageBox.Show("Repairs complete", "Complete", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        // when converting the command to file path, the actual file name should be appended to the parent directory path
        // Example: parent path is e:\files\Folder1\Folder2, file is e:\files\Folder1\Folder2\report.csv
        // command in CRS file is "e:\files\Folder1\Folder2\|report.csv" (MOVEdmzCRSFile.PATH_SEPARATOR = '|')
        private static FilePath ConvertCommandToDataFilePath(string command)
        {
            // Every segment but the last becomes a folder and the last becomes the file name. For
            // "e:\files\Folder1\|report.csv" that gives folders [e:\files\Folder1\] and file
            // report.csv. A command with no separator gives an empty folder list and the whole
            // text as the file name.
            var parts = command.Split(PATH_SEPARATOR);

            var folders = parts.Take(parts.Length - 1).ToList();
            var filename = parts.Last();

            return new FilePath(
                new FolderPath(folders), filename);
        }

        // It seems converting command to DataFolderPath added one level to the returned DataFolderPath.
        // When CreateDirectoryIfNotExists was applied to the returned FolderPath, one more directory was created.
        // e.g. having directory "my_folder" in MFT folder, the command is "MAKE E:\Files\my_folder"
        // after method CreateDirectoryIfNotExists got called, there were both "my_folder" and "my_folder\my_folder" in MFT folder
        private static FolderPath ConvertCommandToDataFolderPath(string command)
        {
            // Unlike the file version, every segment, the last one included, becomes a folder
            // level, so "e:\files|A|B" gives the three levels e:\files, A and B.
            return
                new FolderPath(command.Split(PATH_SEPARATOR));
        }
        #region Windows Form Designer generated code
// ReSharper disable UnusedMember.Local
#pragma warning disable 168
        // ReSharper disable EmptyNamespace
#pragma warning restore
        // ReSharper restore EmptyNamespace

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        private System.Windows.Forms.Button btnExit;
        private System.Windows.Forms.Button btnStart;
        /// <summary>
        /// Filled by LoadSQLFile; each item's text is one SQL statement.
        /// </summary>
        private System.Windows.Forms.ListView lvDatabase;
        /// <summary>
        /// Filled by LoadFSFile; each item's Tag holds the OpDelegate that performs its command, or
        /// null.
        /// </summary>
        private System.Windows.Forms.ListView lvFilesystem;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        /// <summary>
        /// Holds the icons under the keys ok, error and working that btnStart_Click assigns to each
        /// item as it runs.
        /// </summary>
        private System.Windows.Forms.ImageList imageList1;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// This method is required for Windows Forms designer support.
        /// Do not change the method contents inside the source code editor. The Forms designer might
        /// not be able to load this method if it was changed manually.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.btnExit = new System.Windows.Forms.Button();
            this.btnStart = new System.Windows.Forms.Button();
            this.lvDatabase = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.lvFilesystem = new System.Windows.Forms.ListView();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // btnExit
            // 
            this.btnExit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnExit.Location = new System.Drawing.Point(410, 391);
            this.btnExit.Name = "btnExit";
            this.btnExit.Size = new System.Drawing.Size(79, 28);
            this.btnExit.TabIndex = 0;
            this.btnExit.Text = "Exit";
            this.btnExit.UseVisualStyleBackColor = true;
            this.btnExit.Click += new System.EventHandler(this.btnExit_Click);
            // 
            // btnStart
            // 
            this.btnStart.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnStart.Location = new System.Drawing.Point(326, 391);
            this.btnStart.Name = "btnStart";
            this.btnStart.Size = new System.Drawing.Size(78, 28);
            this.btnStart.TabIndex = 1;
            this.btnStart.Text = "Start";
            this.btnStart.UseVisualStyleBackColor = true;
            this.btnStart.Click += new System.EventHandler(this.btnStart_Click);
            // 
            // lvDatabase
            // 
            this.lvDatabase.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1});
            this.lvDatabase.FullRowSelect = true;
            this.lvDatabase.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
            this.lvDatabase.Location = new System.Drawing.Point(12, 78);
            this.lvDatabase.MultiSelect = false;
            this.lvDatabase.Name = "lvDatabase";
            this.lvDatabase.Size = new System.Drawing.Size(477, 126);
            this.lvDatabase.SmallImageList = this.imageList1;
            this.lvDatabase.TabIndex = 2;
            this.lvDatabase.UseCompatibleStateImageBehavior = false;
            this.lvDatabase.View = System.Windows.Forms.View.Details;
            // 
            // columnHeader1
            // 
            this.columnHeader1.Width = 450;
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Magenta;
            this.imageList1.Images.SetKeyName(0, "ok");
            this.imageList1.Images.SetKeyName(1, "error");
            this.imageList1.Images.SetKeyName(2, "working");
            // 
            // lvFilesystem
            // 
            this.lvFilesystem.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader2});
            this.lvFilesystem.FullRowSelect = true;
            this.lvFilesystem.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
            this.lvFilesystem.Location = new System.Drawing.Point(12, 236);
            this.lvFilesystem.Name = "lvFilesystem";
            this.lvFilesystem.Size = new System.Drawing.Size(477, 126);
            this.lvFilesystem.SmallImageList = this.imageList1;
            this.lvFilesystem.TabIndex = 3;
            this.lvFilesystem.UseCompatibleStateImageBehavior = false;
            this.lvFilesystem.View = System.Windows.Forms.View.Details;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Width = 450;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 62);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(98, 13);
            this.label1.TabIndex = 4;
            this.label1.Text = "Database Changes";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(9, 220);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(100, 13);
            this.label2.TabIndex = 5;
            this.label2.Text = "Filesystem Changes";
            // 
            // label3
            // 
            this.label3.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.label3.Location = new System.Drawing.Point(12, 9);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(477, 53);
            this.label3.TabIndex = 6;
            this.label3.Text = resources.GetString("label3.Text");
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(501, 431);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.lvFilesystem);
            this.Controls.Add(this.lvDatabase);
            this.Controls.Add(this.btnStart);
            this.Controls.Add(this.btnExit);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Form1";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Consistency Repair";
            this.Shown += new System.EventHandler(this.Form1_Shown);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form1_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
// ReSharper restore UnusedMember.Local
#pragma warning restore 168

        #endregion
    }
}

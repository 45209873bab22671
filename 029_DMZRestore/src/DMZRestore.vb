' Restores an installation from a backup archive. It reads install paths from the registry,
' applies command-line overrides, extracts the archive into a new random temp directory, then runs
' the restore steps in a fixed order while the web service is stopped. Nearly all state lives in
' module-level fields: GetInfoFromRegistry, ParseArgs and CheckPrereqs fill them in, and the
' restore steps in the module's other part read them. A failing step returns False and sets
' ErrorCode to 1, and Main stops at the first False. The database restore either feeds an SQL dump
' or copies native data files, depending on what the archive holds; folder reconciliation works
' only with native files.
Imports ValvoVex.DMZ.Core
Imports System.IO
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports ValvoVex.Crypto
Imports Microsoft.Win32
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
Imports ValvoVex.DMZ.Core.Data

''' <summary>
''' Holds run-wide settings as Public fields. The defaults here last only until GetInfoFromRegistry
''' and then ParseArgs overwrite them, in that order, so a command-line value wins over the registry
''' value.
''' </summary>
Module DMZRestore
    ' Global variables

    ' ErrorCode
    '  This variable represents the ultimate error number to return if errors occur. Success equals zero and cannot be changed.
    Public ErrorCode As Integer = 0

    ' m_logger
    '  This object is the logger for this utility.
    Public m_logger As SimpleLogger

    ' sDBLocation
    '  This variable contains the directory where MySQL code is installed
    Public sDBLocation As String = "C:\mysql\"

    ' sDBDataLocation
    '  This variable contains the directory where MySQL data files are installed
    '  We expect 64-bit MySQL upgrades to install into a 64-bit subdirectory.
    Public sDBDataLocation As String = "C:\mysql\data\"

    ' sDMZBKUPFilePath
    '  This variable contains the filename we will restore from
    Public sDMZBKUPFilePath As String = ""

    ' sDMZNonWebDir
    '  This variable contains the Windows directory where the DMZ non-web application resides.
    '  The default of "C:\ValvoVexDMZ\" is reset in registry by the install. Fall back to default if reg is bad.
    Public sDMZNonWebDir As String = "C:\ValvoVexDMZ\"

    ' sDMZFilesBaseDir
    '  This variable contains the Windows directory where encrypted files are stored. Could be UNC
    Public sDMZFilesBaseDir As String = "C:\ValvoVexDMZ\files\"

    ' sDMZWebDir
    '  This variable contains the Windows directory where the DMZ web-site resides
    '  The default of "C:\inetpub\ValvoVexDMZ\" is reset in registry by the installer. Fall back to default if reg is bad.
    Public sDMZWebDir As String = "C:\InetPub\ValvoVexDMZ\"

    ' sDSN
    '  This variable contains the ODBC DSN name to use for DMZ's database
    Public sDSN As String = "moveitdmz"

    ' sDBPassword
    '  This variable contains the DMZ database password
    Public sDBPassword As String = String.Empty

    ' sDBName
    '  This variable contains our database name
    Public sDBName As String = String.Empty

    ' sDBUsername
    '  This variable contains our database account username
    Public sDBUsername As String = String.Empty

    ' sResilNode
    '  This variable stores the resiliency node number in string format
    Public sResilNode As String = "0"

    ' sPassDictName
    '  The currently hard-coded name of the passdict file to restore
    Public sPassDictName As String = "passdict.txt"

    ' sTempDirRoot
    '  The base temp directory to use when restoring
    Public sTempDirRoot As String = System.IO.Path.GetTempPath()

    ' sTempDir
    '  The temp directory created from int sTempDirRoot.
    Public sTempDir As String = String.Empty

    ' bDebug
    '  This boolean variable forces debug/trace mode
    Public bDebug As Boolean = False

    ' bUse7z
    '  This boolean variable specifies whether or not to use 7z.exe for unarchiving
    Public bUse7z As Boolean = True

    ' bForceDecompressor
    '  This boolean variable specifies whether or not to use of 7z.exe for unarchiving was forced at the command line
    Public bForceDecompressor As Boolean = False

    ' bIncludeFiles
    '  Whether or not to include files in restore
    Public bIncludeFiles As Boolean = True

    ' bReconcileFolders
    '  Whether or not to reconcile the InstID/FolderIDs between the current database, and the database being restored
    Public bReconcileFolders As Boolean = False

    ' bBackupDatabase
    '  Whether or not to backup the MySQL Database to an SQL file instead of its native format
    Public bBackupDatabase As Boolean = True

    'bBackupDatabaseFiles
    ' Whether we should back up the database to SQL or its native format
    Public bBackupDatabaseFiles As Boolean = False

    ' bRestoreDatabaseSettings
    '  Whether to restore the database connection settings (dsn, password, user name) from the backup file
    Public bRestoreDatabaseSettings As Boolean = False

    ' sMobileServiceName
    '  The hard-coded name of the ValvoVex Mobile service
    Public sMobileServiceName As String = "MIMobile"

    ' bRestoreMobile
    '  Whether the ValvoVex Transfer backup file contains a Mobile backup and we are performing a Mobile restore.
    Public bRestoreMobile As Boolean = False

    ' bMobileDirSet
    '  Whether the ValvoVex Mobile path was manually set on the command line
    Public bMobileDirSet As Boolean = False

    ' sMobileDir
    '  The path to the ValvoVex Mobile installation
    Public sMobileDir As String = String.Empty

    ' sMobileTomcatDir
    '  The path to the ValvoVex Mobile Tomcat directory
    Public sMobileTomcatDir As String = String.Empty

    ' sMobileTomcatRestoreDir
    '  The path to the temporary backup Mobile Tomcat directory
    Public sMobileTomcatRestoreDir As String = String.Empty

    ' sMobileAESPassword
    '  The password used to decrypt Mobile's files
    Public sMobileAESPassword As String = String.Empty

    ' Main
    <STAThread()>
    Function Main(ByVal args() As String) As Integer
        ' The logger is built and handed to LogUtility before any WriteOutput, WriteDebug or
        ' WriteError call, since those all pass through LogUtility.Log. If it cannot be built, the
        ' console line is the only output and the exit code is 1.
        Try
            m_logger = New SimpleLogger()
            ' Starting at Output level hides debug lines until --debug raises the level in
            ' ParseArgs.
            m_logger.Level = LogLev.Output
            m_logger.SetStandardPrefixes()
            LogUtility.Logger = m_logger
        Catch ex As Exception
            Console.WriteLine("** This application must be run from the Scheduler subdirectory of your main ValvoVex Transfer directory **")
            Return 1
        End Try

        WriteIntro()

        ' The Do ... Loop While False body runs once. Each Exit Do skips the remaining steps and
        ' falls through to EndProgram, so whatever ErrorCode holds at that point becomes the
        ' return value.
        Do
            ' The registry is read before the arguments so that --dbdatalocation, --dmznonwebdir,
            ' --dmzwebdir and --dbdsn replace the registry values rather than being replaced by
            ' them. GetInfoFromRegistry sets ErrorCode itself when it fails.
            If Not GetInfoFromRegistry() Then Exit Do

            If Not ParseArgs(args) Then
                WriteError("Error parsing arguments")
                ErrorCode = 1
                Exit Do
            End If

            ' ParseArgs fills the backup path only from a last argument that is not a known
            ' option, so a command line made only of options leaves it empty and ends here with
            ' help text.
            If sDMZBKUPFilePath = "" Then
                WriteError("No Transfer backup file specified")
                WriteError(String.Empty)
                WriteHelp()
                ErrorCode = 1
                Exit Do
            End If

            ' Pick the decompressor from the backup file extension unless it was forced on the command line
            If Not bForceDecompressor Then
                ' Only the extension decides. For "backup.ZIP" the extension ".ZIP" is lower-cased
                ' to ".zip", so unzip is used; ".7z", any other extension, or none picks 7z. The
                ' --use-zip and --use-7z options set bForceDecompressor and skip this guess.
                Dim fiBackup As New FileInfo(sDMZBKUPFilePath)
                If LCase(fiBackup.Extension) = ".zip" Then
                    WriteDebug("Using zip.exe for extraction")
                    bUse7z = False
                Else
                    WriteDebug("Using 7z.exe for extraction")
                    bUse7z = True
                End If
            ElseIf bUse7z Then
                WriteDebug("Forcing use of 7z.exe for extraction")
            Else
                WriteDebug("Forcing use of zip.exe for extraction")
            End If

            Try
                ' GenerateTempDirName picks a name not yet present under sTempDirRoot. Creating
                ' the directory right away claims that name, and EndProgram later deletes it
                ' together with everything extracted into it.
                GenerateTempDirName()
                Directory.CreateDirectory(sTempDir)
            Catch ex As Exception
                WriteError("Error creating temporary directory: " & ex.Message)
                ErrorCode = 1
                Exit Do
            End Try

            WriteDebug("Extracting Transfer backup file to temporary directory " & sTempDir)
            Dim sCommand As String
            If bUse7z Then
                ' Even when 7z was chosen, a missing Util\7z.exe under the non-web directory falls
                ' back to unzip. That fallback adds -v only in debug mode.
                If File.Exists(sDMZNonWebDir & "\Util\7z.exe") Then
                    WriteDebug("Using 7z.exe for unarchiving")
                    sCommand = String.Format("""{0}\Util\7z"" x -o""{1}"" ""{2}""", sDMZNonWebDir, sTempDir, sDMZBKUPFilePath)
                Else
                    WriteOutput("Could not locate 7z.exe, reverting to zip.exe.")
                    WriteOutput("NOTE: The zip.exe program does not support creation of files larger than 2GB.")
                    WriteOutput("If you need to backup systems larger than 2GB, please contact Contoso Ltd")
                    WriteOutput("for directions on installing 7z.exe.")
                    sCommand = String.Format("""{0}\Util\unzip"" -q {1} ""{2}"" -d ""{3}""", sDMZNonWebDir, IIf(bDebug, "-v", String.Empty), sDMZBKUPFilePath, sTempDir)
                End If
            Else
                WriteDebug("Using zip.exe for unarchiving")
                sCommand = String.Format("""{0}\Util\unzip"" -q ""{1}"" -d ""{2}""", sDMZNonWebDir, sDMZBKUPFilePath, sTempDir)
            End If

            Try
                ' Shell is called with Wait set to True, so extraction finishes before any step
                ' reads sTempDir. Only an exception from Shell is caught here; an archive that
                ' extracts nothing is caught by the Database directory check below.
                Shell(sCommand, vbHide, True)
            Catch ex As Exception
                WriteError("Error extracting Transfer backup file: " & ex.Message)
                ErrorCode = 1
                Exit Do
            End Try

            ' CheckPrereqs runs after extraction because its Mobile checks look inside the
            ' extracted tree and decrypt a file there. It returns True at once when no Mobile
            ' restore was requested.
            If Not CheckPrereqs() Then Exit Do

            If Not Directory.Exists(sTempDir & "\Database") Then
                WriteError("Error extracting Transfer backup file: no Database directory was found in the archive")
                ErrorCode = 1
                Exit Do
            End If
            ' The archive layout picks the database path. users.MYD present means native data
            ' files, copied by RestoreDatabaseFiles; other files mean an SQL dump, piped by
            ' RestoreDatabase; an empty Database directory turns the database restore off.
            If Directory.GetFiles(sTempDir & "\Database").Length > 0 Then
                If File.Exists(sTempDir & "\Database\users.MYD") Then
                    bBackupDatabaseFiles = True
                ElseIf bReconcileFolders Then
                    ' Reconciliation copies the backup's folders.* data files into the live data
                    ' directory, so it can only run against a native-format archive.
                    WriteError("This backup file format does not support folder reconciling. Please use the --backup-database-files option with the DMZBackup utility to create an old-format backup file.")
                    ErrorCode = 1
                    Exit Do
                End If
            Else
                bBackupDatabase = False
            End If

            ' The web service is stopped before anything on disk or in the registry changes. It is
            ' started again only at the end of a run in which every step succeeded.
            If Not ShutdownWebserver() Then Exit Do

            ' Random name for the alternate folders table used while reconciling
            Dim oRandom As New Random()
            ' Eight digits, each drawn with Random.Next(1, 9) and so ranging from 1 to 8; a
            ' possible name is "altfolders31475826". The same name is used for the copied data
            ' files, the table queried in FolderReconciliationGetMismatches and the files
            ' FinishFolderReconciliation deletes.
            Dim sAltFoldersDB As String = "altfolders" & CStr(oRandom.Next(1, 9)) & CStr(oRandom.Next(1, 9)) & CStr(oRandom.Next(1, 9)) & CStr(oRandom.Next(1, 9)) & CStr(oRandom.Next(1, 9)) & CStr(oRandom.Next(1, 9)) & CStr(oRandom.Next(1, 9)) & CStr(oRandom.Next(1, 9))
            oRandom = Nothing

            WriteOutput("Restoring registry...")
            ' Unless --restore-database-settings was given, RestoreRegistry strips the connection
            ' values from the imported keys before running regedit.
            If Not RestoreRegistry() Then Exit Do

            ' Database name, user and password are read after the registry import. They overwrite
            ' any --dbpassword value, build the dump client's command line, and name the data
            ' subdirectory that the file copy and reconciliation write into.
            m_dbsettings = SystemSettings.DatabaseSettings()
            sDBName = m_dbsettings("Database")
            sDBUsername = m_dbsettings("User")
            sDBPassword = m_dbsettings("Password")

            If bBackupDatabase Then
                WriteOutput("Restoring database...")
                ' Reconciliation runs while the database service is still up, because it needs a
                ' live connection to query and update tables. It must also come before the file
                ' copy, which writes the backup's folders.* files over the live ones.
                If bReconcileFolders AndAlso Not PerformFolderReconciliation(sAltFoldersDB) Then Exit Do
                If bBackupDatabaseFiles Then
                    ' OrElse short-circuits from left to right: the service stops, the
                    ' alternate-folder files are deleted, then the backup's files are copied over.
                    ' Any False skips the rest, including the restart.
                    If Not ShutdownDatabase() OrElse (bReconcileFolders AndAlso Not FinishFolderReconciliation(sAltFoldersDB)) OrElse Not RestoreDatabaseFiles() Then Exit Do
                    ' The database is started only after the copy has finished, so it opens the
                    ' restored files.
                    If Not StartDatabase() Then Exit Do
                ElseIf Not RestoreDatabase() Then
                    Exit Do
                End If
            End If

            WriteOutput("Restoring Transfer filesystem...")
            ' RestoreFilesystem recreates the folder tree. With --without-files it copies only
            ' files named SH or LH or ending in .efx.
            If Not RestoreFilesystem() Then Exit Do

            WriteOutput("Restoring logo images...")
            If Not RestoreImages() Then Exit Do

            ' An archive with a Templates directory gets the template restore, subdirectories
            ' included. Otherwise only the flat Stylesheets directory is copied. Both land in the
            ' web templates directory.
            If Directory.Exists(sTempDir & "\Templates") Then
                WriteOutput("Restoring custom stylesheets and templates...")
                If Not RestoreTemplates() Then Exit Do
            Else
                WriteOutput("Restoring custom stylesheets...")
                If Not RestoreStylesheets() Then Exit Do
            End If

            ' This step is skipped when the archive has no Certs directory. RestoreCerts drops the
            ' files into a per-node folder, then polls once a second to see whether they have been
            ' picked up.
            If Directory.Exists(sTempDir & "\Certs") Then
                WriteOutput("Restoring SSL certificates...")
                If Not RestoreCerts() Then Exit Do
            End If

            ' Relies on CheckPrereqs having located the install and decrypted server.xml.
            ' RestoreMobile stops the service, copies the extracted tree over the installed one,
            ' and starts the service again.
            If bRestoreMobile Then
                WriteOutput("Restoring mobile...")
                If Not RestoreMobile() Then Exit Do
            End If

            WriteOutput("Storing current settings to audit tables...")
            ' Reached only when every earlier step returned True, just before the web service is
            ' restarted.
            DMZAliveAndSync.StoreMySettings()
            StartWebserver()
        Loop While False

        ' Every path through the loop body ends here, on success or failure, so the temp directory
        ' is removed either way.
        EndProgram()
        Return ErrorCode
    End Function


    ''' <summary>
    ''' Prepares a Mobile restore. It confirms the archive holds the Mobile tree and finds the
    ''' install directory from the service's registry entry unless --mobiledir supplied it. It then
    ''' checks that the directory and its server subdirectory exist, decrypts encr_server.xml into
    ''' server.xml inside the extracted tree, and deletes the encrypted copy. The result is set to
    ''' True up front, so falling off the end returns True; each failure returns False with
    ''' ErrorCode 1.
    ''' </summary>
    Function CheckPrereqs() As Boolean
        ' do some important prereq checks before proceeding
        CheckPrereqs = True
        If bRestoreMobile Then
            ' Kept in a module field because RestoreMobile copies from this path later.
            sMobileTomcatRestoreDir = sTempDir & "\Mobile\Tomcat"
            Dim DMZRestoreDirInfo As DirectoryInfo = New DirectoryInfo(sMobileTomcatRestoreDir)
            If Not DMZRestoreDirInfo.Exists Then
                WriteError("The Transfer Backup File you provided does not contain archived Mobile files.  Use option --backup-mobile when executing DMZBackup.exe")
                ErrorCode = 1
                Return False
            End If
            If Not bMobileDirSet Then
                Try
                    ' ImagePath begins with a quote, so Substring starts at index 1 and stops just
                    ' before "Tomcat". For a quoted "D:\Apps\Tomcat\bin\x.exe", IndexOf gives 9
                    ' and Substring(1, 8) gives "D:\Apps\". A missing key, or a path without
                    ' "Tomcat", throws and is reported below.
                    Dim sMobileDirWithTrailingSlash As String = CType(Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\MIMobile").GetValue("ImagePath"), String)
                    sMobileDir = sMobileDirWithTrailingSlash.Substring(1, sMobileDirWithTrailingSlash.IndexOf("Tomcat") - 1)
                Catch MobileDirException As Exception
                    WriteError("Error determining Mobile Directory Path from Windows Registry: " & MobileDirException.Message)
                    WriteError("Mobile must be installed before performing a Mobile restore.")
                    ErrorCode = 1
                    Return False
                End Try
            End If
            Dim MobileDirInfo As DirectoryInfo = New DirectoryInfo(sMobileDir)
            If Not MobileDirInfo.Exists Then
                WriteError("Mobile directory '" & sMobileDir & "' does not exist.")
                ErrorCode = 1
                Return False
            End If
            ' RestoreMobile copies the decrypted tree onto this directory.
            sMobileTomcatDir = sMobileDir & "\Tomcat"
            Dim TomcatDirInfo As DirectoryInfo = New DirectoryInfo(sMobileTomcatDir)
            If Not TomcatDirInfo.Exists Then
                WriteError("Mobile Tomcat directory '" & sMobileTomcatDir & "' does not exist.")
                WriteError("The Mobile path '" & sMobileDir & "' is probably incorrect")
                ErrorCode = 1
                Return False
            End If
            ' Now set up decryption - based on procedure in dmzbackup
            Dim strEncryptedServerXmlPath As String = sMobileTomcatRestoreDir & "\conf\encr_server.xml"
            Dim strServerXmlPath As String = sMobileTomcatRestoreDir & "\conf\server.xml"
            Try
                ' The reader and writer are opened before the inner Try so that its catch can
                ' close both. The writer creates server.xml as soon as it is constructed.
                Dim sourcefilereader As FileStream = New FileStream(strEncryptedServerXmlPath, FileMode.Open, FileAccess.Read)
                Dim destinationserverxmlwriter As StreamWriter = New StreamWriter(strServerXmlPath)
                Dim sha256cipher As Sha256ValvoVexCrypto = New Sha256ValvoVexCrypto("XXXXX-XXXXX-XXXXX") ' Length of 17 used to decrypt V8 and older settings files.
                Dim md5cipher As Md5ValvoVexCrypto = New Md5ValvoVexCrypto("XXXXX-XXXXX-XXXXX") ' Length of 17 used to decrypt V8 and older settings files.
                Dim aescipher As AesValvoVexCrypto = New AesValvoVexCrypto("XXXXX-XXXXX-XXXXX") ' Length of 17 used to decrypt V8 and older settings files.
                ' The key is the Sha256 helper's hash of the ASCII bytes of the --restore-mobile
                ' password, and the IV is the Md5 helper's hash of a fixed seed string. The
                ' backup-time password therefore yields the same key again. A decryption error
                ' raised while reading is reported by the inner catch as a wrong password.
                aescipher.Key = sha256cipher.ComputeHash(System.Text.Encoding.ASCII.GetBytes(sMobileAESPassword))
                aescipher.IV = md5cipher.ComputeHash(System.Text.Encoding.ASCII.GetBytes("<IV-SEED>"))
                ' Explicitly set the salt to be compatible with older versions of Mobile
                Try
                    Dim cstreamserverxml As CryptoStream = New CryptoStream(sourcefilereader, aescipher.CreateDecryptor(), CryptoStreamMode.Read)
                    Dim sReader As StreamReader = New StreamReader(cstreamserverxml)
                    ' ReadToEnd pulls the whole decrypted file through the CryptoStream as text
                    ' and writes it in one go. Closing the writer flushes server.xml before the
                    ' encrypted copy is deleted.
                    destinationserverxmlwriter.Write(sReader.ReadToEnd())
                    destinationserverxmlwriter.Flush()
                    destinationserverxmlwriter.Close()
                    sourcefilereader.Close()
                Catch exks As Exception
                    WriteError("Error decrypting Mobile files: " & exks.Message)
                    WriteError("Please try again with the correct --restore-mobile password.")
                    destinationserverxmlwriter.Close()
                    sourcefilereader.Close()
                    ErrorCode = 1
                    Return False
                End Try
            Catch exsetup As Exception
                WriteError("Error setting up decryption for Mobile files: " & exsetup.Message)
                ErrorCode = 1
                Return False
            End Try
            Try
                ' Deleting encr_server.xml from the extracted tree keeps it out of the directory
                ' that RestoreMobile copies onto the installation.
                My.Computer.FileSystem.DeleteFile(strEncryptedServerXmlPath)
            Catch exdel As Exception
                WriteError("Error deleting encrypted Mobile files: " & exdel.Message)
                ErrorCode = 1
                Return False
            End Try
        End If
    End Function

    ' ShutdownDatabase
    Function ShutdownDatabase() As Boolean
        ' Stops the database service so its data files can be overwritten. The bare Catch takes
        ' its message from the VB Err object.
        Try
            WriteOutput("Stopping MySQL service...")
            DMZManagementUtility.StopService(DMZServices.MySQL)
        Catch
            WriteError("Error stopping database: " & Err.Description)
            ErrorCode = 1
            Return False
        End Try

        ShutdownDatabase = True
    End Function


    ' StartDatabase
    Function StartDatabase() As Boolean
        ' A start failure is logged at output level rather than error level, but it still sets
        ' ErrorCode and returns False, so Main skips the remaining steps.
        Try
            WriteOutput("Starting MySQL service...")
            DMZManagementUtility.StartService(DMZServices.MySQL)
        Catch x As Exception
            WriteOutput("Error starting database: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        StartDatabase = True
    End Function


    ' ShutdownWebserver
    Function ShutdownWebserver() As Boolean
        ' Must succeed before Main changes anything. A failure ends the run before the registry
        ' import.
        Try
            WriteOutput("Stopping webserver...")

            DMZManagementUtility.StopService(DMZServices.WebService)
        Catch x As Exception
            WriteError("Error stopping webserver: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        ShutdownWebserver = True
    End Function


    ' StartWebserver
    Function StartWebserver() As Boolean
        ' Main ignores this Boolean, so a failed start shows only in ErrorCode and the log.
        Try
            WriteOutput("Starting webserver...")
            DMZManagementUtility.StartService(DMZServices.WebService)
        Catch x As Exception
            WriteOutput("Error starting webserver: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        StartWebserver = True
    End Function


    ''' <summary>
    ''' Connection settings read in Main after the registry import. PerformFolderReconciliation
    ''' opens its connection with them, and Main copies their Database, User and Password entries
    ''' into sDBName, sDBUsername and sDBPassword.
    ''' </summary>
    Public m_dbsettings As SILDictionary(Of String, String)


    ' PerformFolderReconciliation
    Function PerformFolderReconciliation(AltFoldersDB As String) As Boolean
        ' First we need to create an alternate database...
        Dim strFilename As String
        Dim FileObj As FileInfo
        Dim BackupFilename As String

        ' A non-pooled connection is opened here, and Using disposes it on every exit, early
        ' returns included.
        Using oDbConn As DbConn = New DbConn(m_dbsettings)
            If Not oDbConn.ConnectNonPool() Then
                WriteError("PerformFolderReconciliation: Error connecting to database")
                ErrorCode = 1
                Return False
            End If

            ' First we'll copy the old database files as "folders.*" to be "<randomid>.*"
            For Each strFilename In Directory.GetFiles(sTempDir & "\Database")
                FileObj = New FileInfo(strFilename)
                ' Seven x's are appended so Substring(0, 7) cannot run past a short name.
                ' "folders.MYD" gives "folders" and is copied; "db.opt" becomes "db.optx" and is
                ' skipped.
                If (FileObj.Name.ToLower() & "xxxxxxx").Substring(0, 7) = "folders" Then
                    ' Replace turns "folders.MYD" into a name such as "altfolders31475826.MYD".
                    ' The backup's folders table then sits in the live data directory under the
                    ' alternate name, where it can be queried next to the current one.
                    BackupFilename = Replace(FileObj.Name, "folders", AltFoldersDB)
                    WriteDebug("PerformFolderReconciliation: Copying database file " & strFilename & " to " & sDBDataLocation & sDBName & "\" & BackupFilename)
                    FileObj.CopyTo(sDBDataLocation & sDBName & "\" & BackupFilename, True)
                End If
            Next

            ' Next, we have to do the dirty work, we have to find all the mismatches
            Dim rsMismatches As IRecordset = FolderReconciliationGetMismatches(oDbConn, AltFoldersDB)
            If rsMismatches Is Nothing Then
                WriteError("PerformFolderReconciliation: Unknown error encountered while looking for folder mismatches.")
                ErrorCode = 1
                Return False
            End If
            Dim sqlUpdate As String
            Dim sBackupID As String, sCurrID As String, sInstID As String, sFolderPath As String
            Dim dirDMZFolder As New DirectoryInfo(sDMZFilesBaseDir)
            Dim dirFromFolder As DirectoryInfo = Nothing
            Dim dirToFolder As DirectoryInfo = Nothing

            ' For each mismatch, rows pointing at the current ID are repointed to the backup's ID
            ' in four tables, then the folder's files on disk follow. Example: InstID 3, CurrID
            ' 12, BackupID 40 changes FolderID 12 to 40 for InstID 3 and moves files from
            ' base\3\12 to base\3\40.
            While Not rsMismatches.EOF
                ' Here, any files, etc., with folderid currID need to be changed to folderID backupID, AND
                ' The corresponding files need to be moved to the right directory
                sBackupID = rsMismatches("BackupID").Value
                sCurrID = rsMismatches("CurrID").Value
                sInstID = rsMismatches("InstID").Value
                sFolderPath = rsMismatches("FolderPath").Value

                ' Update all the tables necessary to update files/files list
                ' We *should* just update folders table, but we won't.
                ' The folderpath actually has to stay the same so the files aren't re-hashed when they get moved
                sqlUpdate = "UPDATE files SET FolderID=" & sBackupID & " WHERE FolderID=" & sCurrID & " AND InstID=" & sInstID & ";"
                ' InstID in each WHERE clause limits the change to the instance that owns the
                ' folder, so a folder with the same ID in another instance is left alone.
                oDbConn.DoExec(sqlUpdate, Nothing)
                sqlUpdate = "UPDATE folderfile SET FolderID=" & sBackupID & " WHERE FolderID=" & sCurrID & " AND InstID=" & sInstID & ";"
                oDbConn.DoExec(sqlUpdate, Nothing)
                sqlUpdate = "UPDATE log SET FolderID=" & sBackupID & " WHERE FolderID=" & sCurrID & " AND InstID=" & sInstID & ";"
                oDbConn.DoExec(sqlUpdate, Nothing)
                sqlUpdate = "UPDATE newfiles SET FolderID=" & sBackupID & " WHERE FolderID=" & sCurrID & " AND InstID=" & sInstID & ";"
                oDbConn.DoExec(sqlUpdate, Nothing)

                ' Now, move the actual directory.
                dirFromFolder = New DirectoryInfo(dirDMZFolder.FullName & "\" & sInstID & "\" & sCurrID)
                ' On disk the layout is FilesBaseDir\InstID\FolderID, which is why the move uses
                ' the same three values as the SQL.
                dirToFolder = New DirectoryInfo(dirDMZFolder.FullName & "\" & sInstID & "\" & sBackupID)
                WriteDebug("Moving from " & dirFromFolder.FullName & " to " & dirToFolder.FullName)

                ' Create the destination folder if necessary
                If Not Directory.Exists(dirToFolder.FullName) Then
                    ' Created before moving, so the backup's folder ID exists on disk even when
                    ' the current folder holds no files.
                    Directory.CreateDirectory(dirToFolder.FullName)
                End If

                ' Move all of these files
                For Each FileObj In If(dirFromFolder.Exists, dirFromFolder.GetFiles, New FileInfo() {})
                    Try
                        ' If MoveTo fails, a copy without overwrite plus a delete is tried. If
                        ' that fails too, the error is logged and the file stays in the old directory.
                        FileObj.MoveTo(dirToFolder.FullName & "\" & FileObj.Name)
                    Catch MoveException As System.Exception
                        WriteDebug("Cannot move " & FileObj.FullName & " to " & dirToFolder.FullName & " - trying COPY instead.")
                        Try
                            ' CopyTo without overwrite throws if the target already has a file of
                            ' that name, which leaves the source file where it is. The failure
                            ' sets ErrorCode, but the loop moves on to the next file.
                            FileObj.CopyTo(dirToFolder.FullName & "\" & FileObj.Name)
                            FileObj.Delete()
                        Catch CopyException As System.Exception
                            WriteError("Cannot move " & FileObj.FullName & " to " & dirToFolder.FullName & ": " & CopyException.Message)
                            ErrorCode = 1
                        End Try
                    End Try
                Next

                ' Now, try to delete the old directory, but it's no big deal if we can't.
                Try
                    If Directory.Exists(dirFromFolder.FullName) Then
                        ' Directory.Delete without recursion removes only an empty directory, so
                        ' any file that failed to move keeps the old directory in place; that
                        ' exception is caught and only logged.
                        Directory.Delete(dirFromFolder.FullName)
                    End If
                Catch e As System.Exception
                    WriteDebug("Cannot delete " & dirFromFolder.FullName & " - will leave for scheduler instead.")
                End Try

                ' Move to next folder mismatch row
                rsMismatches.MoveNext()
            End While
        End Using

        ' Returns True even when single file moves failed; those failures show only through
        ' ErrorCode.
        Return True
    End Function

    ' QUERY: Get list of mismatched folders between DB folders and backup file folders table to be reconciled
    Public Function FolderReconciliationGetMismatches(ByRef conn As DbConn, BackupFolderName As String) As IRecordset
        ' Declared outside the Try so the catch can log the statement that was running when it
        ' failed.
        Dim sql As String = String.Empty
        Dim rs As IRecordset

        Try
            ' Gather up all placeholders from old tables
            conn.DropTemporaryTable("PathLookup")
            conn.DropTemporaryTable("PathLookup2")
            conn.CreateTemporaryTable("PathLookup", "(FolderPath text, InstID int, CurrID int, BackupID int)", String.Empty)
            conn.CreateTemporaryTable("PathLookup2", "(FolderPath text, InstID int, CurrID int, BackupID int)", String.Empty)

            ' Current folders of the listed types go in with -1 as a placeholder BackupID.
            sql = "INSERT INTO PathLookup " &
                  " SELECT FolderPath as FolderPath, " &
                  " InstID as InstID, " &
                  " ID as CurrID, " &
                  " '-1' as BackupID " &
                  " FROM folders " &
                  " WHERE FolderType IN (4,7,104,107);"
            conn.DoExec(sql, Nothing)

            ' Backup folders of the same types go into the same table from the alternate table,
            ' this time with -1 as the CurrID.
            sql = "INSERT INTO PathLookup " &
                  " SELECT FolderPath as FolderPath, " &
                  " InstID as InstID, " &
                  " '-1' as CurrID, " &
                  " ID as BackupID " &
                  " FROM " & BackupFolderName & " " &
                  " WHERE FolderType IN (4,7,104,107); "
            conn.DoExec(sql, Nothing)

            ' Grouping by path and instance folds the two rows into one, and MAX picks the real ID
            ' over -1. Example: ("/a", 3, 12, -1) and ("/a", 3, -1, 40) become ("/a", 3, 12, 40).
            sql = "INSERT INTO PathLookup2 " &
                  " SELECT FolderPath, " &
                  " InstID, " &
                  " MAX(CurrID) as CurrID, " &
                  " MAX(BackupID) as BackupID " &
                  " FROM PathLookup " &
                  " GROUP BY FolderPath, InstID;"
            conn.DoExec(sql, Nothing)

            ' A path found on only one side keeps a -1 and is dropped, and equal IDs need no
            ' change. Only paths present on both sides with different IDs come back.
            sql = "SELECT * FROM PathLookup2 WHERE " &
                  " BackupID > -1 AND CurrID > -1 AND BackupID != CurrID;"
            Dim rf As RecordSetFactory = New RecordSetFactory(conn)
            Dim oError As String = String.Empty
            rs = rf.GetRecordset(sql, Nothing, False, oError, False)

            conn.DropTemporaryTable("PathLookup2")
            conn.DropTemporaryTable("PathLookup")
        Catch ex As Exception
            ' On any failure the caller receives Nothing and logs its own shorter error after this
            ' detailed one.
            WriteError("FolderReconciliationGetMismatches: Error executing query '" & sql & "': " & ex.ToString)
            Return Nothing
        End Try

        Return rs
    End Function


    ' FinishFolderReconciliation
    Function FinishFolderReconciliation(AltFoldersDB As String) As Boolean
        Dim FileObj As FileInfo
        Dim strFilename As String
        Dim DatabaseName As String

        ' NOW we need to drop the appropriate database
        Try
            ' Scans the live data directory rather than the archive, since
            ' PerformFolderReconciliation placed the alternate copies there.
            For Each strFilename In Directory.GetFiles(sDBDataLocation & sDBName)
                FileObj = New FileInfo(strFilename)
                ' Appending ".xxx" guarantees a dot, so IndexOf never returns -1.
                ' "altfolders31475826.myd" yields "altfolders31475826", which must equal
                ' AltFoldersDB exactly; that name is already lowercase letters and digits, so
                ' lower-casing here does not prevent a match.
                DatabaseName = FileObj.Name.ToLower() & ".xxx"
                DatabaseName = DatabaseName.Substring(0, DatabaseName.IndexOf("."))
                If DatabaseName = AltFoldersDB Then
                    WriteDebug("PerformFolderReconciliation: Deleting database file " & sDBDataLocation & "\" & sDBName & "\" & FileObj.Name)
                    File.Delete(sDBDataLocation & "\" & sDBName & "\" & FileObj.Name)
                End If
            Next

        Catch x As Exception
            WriteError("Error finishing folder reconciliation: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True
    End Function


    ' ParseArgs
    Function ParseArgs(ByVal args() As String) As Boolean
        ' Each argument is split at its first "=" into a name and a value: "--tempdir=D:\a=b"
        ' gives name "--tempdir" and value "D:\a=b". Names are matched case-insensitively through
        ' LCase, while values keep their case.
        Dim arg As String = ""
        Dim sArgVal As String = ""
        ' UBound of an empty array is -1, so with no arguments the loop never runs and True is
        ' returned.
        For ArgCount As Integer = 0 To UBound(args)
            If InStr(args(ArgCount), "=") > 0 Then
                arg = Left(args(ArgCount), InStr(args(ArgCount), "=") - 1)
                sArgVal = Mid(args(ArgCount), InStr(args(ArgCount), "=") + 1)
            Else
                arg = args(ArgCount)
                sArgVal = ""
            End If

            Select Case LCase(arg)
                ' All valid options go here
                Case ""
                    ' Empty argument
                Case "--dbdatalocation"
                    If sArgVal <> "" Then
                        If Directory.Exists(sArgVal) Then
                            ' The trailing backslash is enforced because later paths are built as
                            ' sDBDataLocation & sDBName with no separator between them.
                            sDBDataLocation = sArgVal
                            If sDBDataLocation.EndsWith("\") = False Then
                                sDBDataLocation = sDBDataLocation & "\"
                            End If
                        Else
                            WriteError("Invalid database data location '" & sArgVal & "', does not exist")
                            Return False
                        End If
                    Else
                        WriteError("Invalid database data location, cannot be blank")
                        Return False
                    End If

                Case "--dbdsn"
                    If sArgVal <> "" Then
                        sDSN = sArgVal
                    Else
                        WriteError("Invalid database DSN, cannot be blank")
                        Return False
                    End If
                ' A blank --dbpassword is accepted and leaves the current value unchanged.
                Case "--dbpassword"
                    If sArgVal <> "" Then
                        sDBPassword = sArgVal
                    End If
                Case "--debug"
                    bDebug = True
                    ' Don't do this if they explicitly set the LogLevel
                    Select Case m_logger.Level
                        Case LogLev.Output
                            m_logger.Level = LogLev.Debug
                        Case LogLev.Debug
                            m_logger.Level = LogLev.Operation
                        Case LogLev.Operation
                            m_logger.Level = LogLev.Timing
                    End Select
                Case "--dmznonwebdir"
                    If sArgVal <> "" Then
                        sDMZNonWebDir = sArgVal
                    Else
                        WriteError("Invalid Transfer non-web directory, cannot be blank")
                        Return False
                    End If
                Case "--dmzwebdir"
                    If sArgVal <> "" Then
                        sDMZWebDir = sArgVal
                    Else
                        WriteError("Invalid Transfer web directory, cannot be blank")
                        Return False
                    End If
                Case "-h", "--help"
                    ' End terminates the process at once. No temp directory has been created yet
                    ' at this point.
                    WriteHelp()
                    End
                Case "--mobiledir"
                    If sArgVal <> "" Then
                        sMobileDir = sArgVal
                        bMobileDirSet = True
                    Else
                        WriteError("Invalid Mobile directory, cannot be blank")
                        Return False
                    End If
                Case "--restore-database-settings"
                    bRestoreDatabaseSettings = True
                ' The value serves as both the on-switch and the decryption password that
                ' CheckPrereqs uses.
                Case "--restore-mobile"
                    ' Something like "--restore-mobile=password"
                    If sArgVal <> "" Then
                        bRestoreMobile = True
                        sMobileAESPassword = sArgVal
                    Else
                        WriteError("Invalid Mobile password, cannot be blank")
                        Return False
                    End If
                Case "--tempdir"
                    If sArgVal <> "" Then
                        If Directory.Exists(sArgVal) Then
                            ' The trailing backslash is needed because GenerateTempDirName joins
                            ' sTempDirRoot and the random name with no separator.
                            sTempDirRoot = sArgVal
                            If sTempDirRoot.EndsWith("\") = False Then
                                sTempDirRoot = sTempDirRoot & "\"
                            End If
                        Else
                            WriteError("Invalid TempDir '" & sArgVal & "', does not exist")
                            Return False
                        End If
                    Else
                        WriteError("Invalid TempDir, cannot be blank")
                        Return False
                    End If
                Case "--use-zip"
                    ' Use zip.exe instead of 7z.exe
                    bUse7z = False
                    ' Both decompressor options set bForceDecompressor so Main skips the extension
                    ' guess; whichever appears last on the command line wins.
                    bForceDecompressor = True
                Case "--use-7z"
                    ' Use 7z.exe instead of zip.exe
                    bUse7z = True
                    bForceDecompressor = True
                Case "--with-files"
                    ' Restore files
                    bIncludeFiles = True
                ' --with-files and --without-files set the same flag, so the later one wins.
                Case "--without-files"
                    ' Do not restore files
                    bIncludeFiles = False
                ' Valid only with a native-format archive; Main rejects it otherwise after
                ' extraction.
                Case "--reconcilefolders"
                    ' Reconcile  this server's Folders with the backup's version
                    bReconcileFolders = True
                Case Else
                    ' Unrecognized option
                    If ArgCount = UBound(args) Then
                        sDMZBKUPFilePath = arg
                        If (File.Exists(sDMZBKUPFilePath) = False) Then
                            WriteError("Invalid Transfer backup file '" & sDMZBKUPFilePath & "', file does not exist")
                            Return False
                        End If
                    Else
                        WriteError("Unrecognized option '" & args(ArgCount) & "'")
                        WriteError("")
                        WriteHelp()
                        Return False
                    End If
            End Select
        Next

        Return True
    End Function


    ' FixArgList
    '  Joins arguments that were split on spaces inside quotes back together
    Function FixArgList(ByRef arglist() As String) As String()
        ' Rejoins pieces whose quoting was split on spaces. Example: the pieces "--tempdir=D:\Temp
        ' (opening with a double quote) and Dir" (closing with one) come out as the single
        ' argument --tempdir=D:\Temp Dir, with both quotes stripped.
        Dim aNewArgs As New ArrayList()
        Dim bInQuote As Boolean = False
        Dim sQuoteChar As String = String.Empty
        Dim sCurrArg As String = String.Empty

        For ArgCount As Integer = 0 To UBound(arglist)
            ' Inside a quote, pieces are appended with one space until a piece ends with the same
            ' quote character, which is then stripped. Single and double quotes both work, but the
            ' closing quote must match the opening one.
            If bInQuote Then
                If arglist(ArgCount).EndsWith(sQuoteChar) Then
                    bInQuote = False
                    sCurrArg = sCurrArg & " " & Left(arglist(ArgCount), Len(arglist(ArgCount)) - 1)
                    aNewArgs.Add(sCurrArg)
                    sQuoteChar = ""
                    sCurrArg = ""
                ElseIf ArgCount = UBound(arglist) Then
                    sCurrArg = sCurrArg & " " & arglist(ArgCount)
                    aNewArgs.Add(sCurrArg)
                Else
                    sCurrArg = sCurrArg & " " & arglist(ArgCount)
                End If
            ElseIf arglist(ArgCount).StartsWith("""") Or arglist(ArgCount).StartsWith("'") Then
                bInQuote = True
                sQuoteChar = Left(arglist(ArgCount), 1)
                sCurrArg = Mid(arglist(ArgCount), 2)
                ' A piece quoted at both ends, such as 'abc', is emitted as abc in one step.
                If arglist(ArgCount).EndsWith(sQuoteChar) Then
                    bInQuote = False
                    aNewArgs.Add(Left(sCurrArg, Len(sCurrArg) - 1))
                    sQuoteChar = ""
                    sCurrArg = ""
                ElseIf ArgCount = UBound(arglist) Then
                    aNewArgs.Add(sCurrArg)
                End If
            Else
                aNewArgs.Add(arglist(ArgCount))
            End If
        Next

        ' Passing the String type to ToArray produces a typed String array, which DirectCast can
        ' then convert.
        Return DirectCast(aNewArgs.ToArray(" ".GetType()), String())
    End Function


    ' WriteIntro
    Sub WriteIntro()
        WriteOutput("ValvoVex Transfer Restore Utility")
        WriteOutput("Version 13.0.3.41")
        WriteOutput("Copyright © 2001-2021 Contoso Ltd and/or one of its subsidiaries or affiliates. All rights reserved. by Contoso Ltd")
        WriteOutput("")
    End Sub


    ' WriteHelp
    Sub WriteHelp()
        ' The defaults printed come from the current field values, so after GetInfoFromRegistry
        ' they show the registry paths rather than the hard-coded ones.
        Dim indent As String = "  "

        WriteOutput("Usage: dmzrestore [options] <dmzbackupfile>")
        WriteOutput("Options:")
        WriteOutput("  --dbdatalocation=<directory>")
        WriteOutput(indent & indent & "Location of database data files (default " & sDBDataLocation & ")" & vbCrLf)
        WriteOutput("  --dbdsn=<dsn>")
        WriteOutput(indent & indent & "Database connection DSN name (default " & sDSN & ")" & vbCrLf)
        WriteOutput("  --debug")
        WriteOutput(indent & indent & "Turn debug mode on" & vbCrLf)
        WriteOutput("  --dmznonwebdir=<directory>")
        WriteOutput(indent & indent & "Transfer non-web directory path (default " & sDMZNonWebDir & ")" & vbCrLf)
        WriteOutput("  --dmzwebdir=<directory>")
        WriteOutput(indent & indent & "Transfer web directory path (default " & sDMZWebDir & ")" & vbCrLf)
        WriteOutput("  -h, --help")
        WriteOutput(indent & indent & "Display this help screen and exit" & vbCrLf)
        WriteOutput("  --mobiledir=<directory>")
        WriteOutput(indent & indent & "ValvoVex Mobile directory path. If this option is not provided,")
        WriteOutput(indent & indent & "DMZRestore will determine the Mobile directory path through the")
        WriteOutput(indent & indent & "Windows Registry. This option has no effect if")
        WriteOutput(indent & indent & "--restore-mobile is not enabled" & vbCrLf)
        WriteOutput("  --restore-database-settings")
        WriteOutput(indent & indent & "By default the database connection settings that were saved to the backup")
        WriteOutput(indent & indent & "file (if any) are NOT restored. It is assumed that the target system")
        WriteOutput(indent & indent & "already has its desired database connection configured. However, the")
        WriteOutput(indent & indent & "--restore-database-settings option can be used to restore the database")
        WriteOutput(indent & indent & "connection settings from the backup file." & vbCrLf)
        WriteOutput("  --restore-mobile=<password>")
        WriteOutput(indent & indent & "By default ValvoVex Mobile files and settings are NOT restored.")
        WriteOutput(indent & indent & "If the Transfer backup file includes Mobile files and settings, use")
        WriteOutput(indent & indent & "this option to perform a Mobile restore. The restore will include")
        WriteOutput(indent & indent & "Mobile's Tomcat directory. Please provide the password you used")
        WriteOutput(indent & indent & "when backing up the Mobile files. The Mobile Windows Service will")
        WriteOutput(indent & indent & "be stopped and started during the restoration. ValvoVex Mobile of")
        WriteOutput(indent & indent & "the same version and architecture as the backup must be installed")
        WriteOutput(indent & indent & "prior to the restoration" & vbCrLf)
        WriteOutput("  --tempdir=<directory>")
        WriteOutput(indent & indent & "Base temporary directory to use (default " & sTempDirRoot & ")" & vbCrLf)
        WriteOutput("  --use-zip")
        WriteOutput(indent & indent & "Use Zip.exe to extract the backup file instead of 7z.exe. Use if you used")
        WriteOutput(indent & indent & "the --use-zip option when creating the backup file. If neither this, or")
        WriteOutput(indent & indent & "the --use-7z option is selected, the decompresser will be selected")
        WriteOutput(indent & indent & "automatically, based on the backup file extension (.zip will cause zip.exe")
        WriteOutput(indent & indent & "to be used, all other extensions will cause 7z.exe to be used)." & vbCrLf)
        WriteOutput("  --use-7z")
        WriteOutput(indent & indent & "Use 7z.exe to extract the backup file instead of zip.exe. Use if you used")
        WriteOutput(indent & indent & "the --use-7z option when creating the backup file, or allowed the default")
        WriteOutput(indent & indent & "action to occur. If neither this, or the --use-zip option is selected, the")
        WriteOutput(indent & indent & "decompresser will be selected automatically, based on the backup file")
        WriteOutput(indent & indent & "extension (.zip will cause zip.exe to be used, all other extensions will")
        WriteOutput(indent & indent & "cause 7z.exe to be used). (default)" & vbCrLf)
        WriteOutput("  --with-files")
        WriteOutput(indent & indent & "Restore encrypted files along with Transfer filesystem structure if they exist")
        WriteOutput(indent & indent & "in the backup file (default)" & vbCrLf)
        WriteOutput("  --without-files")
        WriteOutput(indent & indent & "Do not restore encrypted files along with Transfer filesystem structure even if")
        WriteOutput(indent & indent & "they exist in the backup file" & vbCrLf)
        WriteOutput("")
        WriteOutput("NOTE: Paths with spaces can be entered by surrounding the entire argument with quotes.")
        WriteOutput("For Example:")
        WriteOutput(indent & """--tempdir=D:\Temp Dir\Sub Folder""")
        WriteOutput("")
    End Sub

    ' GenerateTempDirName
    Sub GenerateTempDirName()
        ' Builds a name of lowercase letters and digits at least 20 characters long, choosing
        ' letter or digit for each character by a coin flip from Rnd. It repeats with a fresh name
        ' while a directory of that name exists under sTempDirRoot. Chr(CInt(25 * Rnd() + 97))
        ' gives codes 97 to 122, that is "a" to "z".
        Do
            sTempDir = ""

            Do While Len(sTempDir) < 20
                ' Randomize reseeds Rnd from the system timer before each draw.
                Randomize()
                If CInt(1000 * Rnd()) Mod 2 = 0 Then
                    Randomize()
                    sTempDir = sTempDir & CStr(CInt(10 * Rnd()))
                Else
                    sTempDir = sTempDir & Chr(CInt(25 * Rnd() + 97))
                End If
            Loop
        Loop While Directory.Exists(sTempDirRoot & sTempDir)

        ' The stored value is the full path, root and name joined directly, which is why --tempdir
        ' adds a trailing backslash.
        sTempDir = sTempDirRoot & sTempDir
    End Sub

    ' WriteDebug
    Sub WriteDebug(ByRef Message As String)
        ' Debug lines appear only when the logger level lets them through, which --debug arranges.
        WriteOutput(LogLev.Debug, Message)
    End Sub

    ' WriteError
    Sub WriteError(Message As String)
        WriteOutput(LogLev.Error, Message)
    End Sub


    ' WriteOutput
    Sub WriteOutput(msg As String)
        WriteOutput(LogLev.Output, msg)
    End Sub


    ' WriteOutput
    Sub WriteOutput(loglevel As LogLev, msg As String)
        ' All three wrappers funnel into this call, so the one logger set up in Main receives
        ' every message.
        LogUtility.Log(loglevel, msg)
    End Sub

    ' EndProgram
    Sub EndProgram()
        ' The recursive delete removes everything extracted. A failure here is logged but leaves
        ' ErrorCode unchanged, so it cannot turn a successful run into a failed one.
        WriteDebug("Deleting temp directory")
        Try
            If Directory.Exists(sTempDir) Then
                Directory.Delete(sTempDir, True)
            End If
        Catch x As Exception
            WriteError("Error deleting temporary directory '" & sTempDir & "': " & x.Message)
        End Try
    End Sub

    ' GetInfoFromRegistry
    Function GetInfoFromRegistry() As Boolean
        Dim regValue As String

        '*****************************************
        '* Set location of DMZ/database resources from registry
        '*****************************************
        Try
            ' Database location is set in the Values of key "\HKEY_LOCAL_MACHINE\SOFTWARE\Standard Networks\siLock@MySQLDir"
            regValue = RegUtility.GetSILRegValue("MySQLDir")
            ' Example: "D:\db" becomes sDBLocation "D:\db\" and sDBDataLocation "D:\db\data\";
            ' RestoreDatabase runs the client from the bin folder under sDBLocation.
            If Right(regValue, 1) <> "\" Then regValue = regValue & "\"
            sDBLocation = regValue
            regValue = regValue & "data\"
            sDBDataLocation = regValue

            regValue = RegUtility.GetSILRegValue("DSN")
            sDSN = regValue

            ' Paths from SystemSettings replace the defaults. Any exception in this block fails
            ' the whole run with ErrorCode 1.
            regValue = SystemSettings.NonWebRoot
            sDMZNonWebDir = regValue

            regValue = SystemSettings.FilesBaseDir
            sDMZFilesBaseDir = regValue

            regValue = SystemSettings.WebRoot
            sDMZWebDir = regValue

        Catch x As Exception
            WriteError("Error reading registry: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        ' ResilNode from "HKEY_LOCAL_MACHINE\SOFTWARE\Standard Networks\siLock\Resil DMZNode"
        regValue = RegUtility.GetSILRegValueDef("Resil", "DMZNode", String.Empty)
        ' The node number is read with an empty-string default outside the Try, so an exception
        ' from these reads is not turned into a False result.
        sResilNode = regValue
        '******** Override until reliability v3
        regValue = RegUtility.GetSILRegValueDef("Farm", "AppNode", String.Empty)
        ' A non-empty Farm AppNode forces node "0". RestoreCerts pads the node to three digits for
        ' its folder name, so "0" gives C000 and "2" gives C002.
        If regValue <> String.Empty Then sResilNode = "0"

        GetInfoFromRegistry = True
    End Function

    Function GetFileSystemType() As FilesystemTypes
        ' The registry value is read as text, with the name Unknown as its default, and parsed by
        ' Enum.Parse, which throws for a name that is not a member of FilesystemTypes.
        ' RestoreFilesystem skips the disk copy when the result is AzureBlobs.
        Dim fs As String = RegUtility.GetSILRegValueDef("FilesystemType", FilesystemTypes.Unknown.ToString())
        Return [Enum].Parse(GetType(FilesystemTypes), fs)
    End Function

End Module

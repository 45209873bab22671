' Backs up a file-transfer server installation into one 7z or zip archive. Main reads paths and
' database settings from the registry, applies command-line overrides through ParseArgs, checks
' folders and the database engine, then creates a randomly named temp folder with fixed
' subfolders. Each Backup* step fills one subfolder: the registry export, an SQL dump or raw table
' files, the storage folder tree, the password dictionary, images, templates, certificates and the
' mobile Tomcat tree. The archiver then packs the temp folder from inside it. The steps share
' module-level fields and the ErrorCode exit value, and a failed step jumps to EndProgram, which
' deletes the temp folder.
Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO
Imports System.Text.RegularExpressions
Imports ValvoVex.DMZ.Core
Imports System.Text
Imports System.Security.Cryptography
Imports ValvoVex.Crypto

Friend Module DMZBackup

    ''' <summary>
    ''' Connection settings from SystemSettings. Main copies the Database, User and Password entries
    ''' into sDBName, sDBUsername and sDBPassword, but the DbConn objects in the database steps are
    ''' built from this dictionary rather than from those fields, so --dbpassword reaches mysqldump
    ''' and not these connections.
    ''' </summary>
    Public m_dbsettings As SILDictionary(Of String, String)
    ''' <summary>
    ''' Created first in Main and installed as LogUtility.Logger; ParseArgs raises its Level for
    ''' --debug.
    ''' </summary>
    Public m_logger As SimpleLogger

    ' Establish a semi-global error code, initialized to zero and set
    ' to 1 if an error is detected anywhere. The program's exit code
    ' is the value of this variable
    Public ErrorCode As Integer = 0

    ''' <summary>
    ''' Install root of the database server, kept ending in a backslash because BackupDatabase
    ''' appends bin\mysqldump directly; GetInfoFromRegistry overwrites it.
    ''' </summary>
    Public sDBLocation As String = "C:\mysql\"
    ''' <summary>
    ''' BackupDatabaseFiles appends the database name and a backslash to this, so both the registry
    ''' path and --dbdatalocation are normalized to end in a backslash.
    ''' </summary>
    Public sDBDataLocation As String = "C:\mysql\data\"
    Public sDMZNonWebDir As String = "C:\ValvoVexDMZ\"
    ''' <summary>
    ''' Root of the storage folder tree, taken only from the registry; BackupFilesystem mirrors it
    ''' and BackupCerts scans its numeric subfolders.
    ''' </summary>
    Public sDMZFilesBaseDir As String = "C:\ValvoVexDMZ\files\"
    Public sDMZWebDir As String = "C:\InetPub\ValvoVexDMZ\"
    ''' <summary>
    ''' Folder expected to hold ExportCerts.exe; GetInfoFromRegistry sets it to the folder of the
    ''' FTP service executable.
    ''' </summary>
    Public sDMZProgramFilesDir As String = "C:\Program Files\ValvoVex\"
    Public sDSN As String = "moveitdmz"
    Public sDBName As String = String.Empty
    Public sDBUsername As String = String.Empty
    Public sDBPassword As String = String.Empty
    ''' <summary>
    ''' Empty means the dated default name in the current directory; otherwise the --output value,
    ''' which may hold bracket macros.
    ''' </summary>
    Public sOutputFilename As String = ""
    ''' <summary>
    ''' Joined to sDMZNonWebDir for the source path and to the PassDict subfolder for the copy.
    ''' </summary>
    Public sPassDictName As String = "passdict.txt"

    ' The prefix of the temporary directory
    Public sTempDirRoot As String = System.IO.Path.GetTempPath
    ' Set a semi-global char to generate the name of the temp dir
    Public sTempDir As String = String.Empty

    Public bDebug As Boolean = False
    ''' <summary>
    ''' True asks for 7z but falls back to zip when Util\7z.exe is missing; False always uses zip.
    ''' </summary>
    Public bUse7z As Boolean = True
    ''' <summary>
    ''' Only affects 7z: True passes -mx=1, False passes -mx=0.
    ''' </summary>
    Public b7zCompression As Boolean = True
    ''' <summary>
    ''' bIncludeFiles copies stored file contents and also selects every database table;
    ''' bIncludeFileSystem only decides whether the folder tree is walked at all; bIncludeFileTables
    ''' adds the file-related tables and the SH and LH files without the other contents.
    ''' </summary>
    Public bIncludeFiles As Boolean = False
    Public bIncludeFileSystem As Boolean = True
    Public bIncludeFileTables As Boolean = False
    Public bIncludeFTPNatMappings As Boolean = True
    Public bIncludeIPBindings As Boolean = True
    Public bIncludeCerts As Boolean = True
    ''' <summary>
    ''' Only turns ExportCerts exit code -3 into a warning; every other non-zero exit code fails the
    ''' certificate step either way.
    ''' </summary>
    Public bIgnoreCertBackupErrs As Boolean = True
    Public bBackupDatabase As Boolean = True
    ''' <summary>
    ''' Replaces the mysqldump step with a copy of the raw table files taken under read locks.
    ''' </summary>
    Public bBackupDatabaseFiles As Boolean = False
    ''' <summary>
    ''' When False, ParseRegKey leaves out the engine, DSN and password values and the MySQL and
    ''' SQLServer subkeys.
    ''' </summary>
    Public bBackupDatabaseSettings As Boolean = False
    Public bBackupMobile As Boolean = False
    ''' <summary>
    ''' Set by --mobiledir; when False, CheckFolders derives sMobileDir from the mobile service's
    ''' registry image path.
    ''' </summary>
    Public bMobileDirSet As Boolean = False
    ' Mobile directory, should be top dir containing Tomcat directory
    Public sMobileDir As String = String.Empty
    Public sMobileTomcatDir As String = String.Empty
    ''' <summary>
    ''' Password from --backup-mobile; BackupMobile hashes it into the key used to encrypt the
    ''' copied server.xml.
    ''' </summary>
    Public sMobileAESPassword As String = String.Empty

    ''' <summary>
    ''' Runs the whole backup and returns the process exit code: 0 when no step set ErrorCode,
    ''' otherwise 1. Every failure path after the logger exists jumps to Finish so the temp folder
    ''' is removed; a failed archive step reaches Finish normally with ErrorCode already set.
    ''' </summary>
    Public Function Main(ByVal args As String()) As Integer

        ' The logger must exist before any Write* helper runs, since they all route through
        ' LogUtility; if it cannot be built the program returns 1 at once without reaching Finish.
        Try
            m_logger = New SimpleLogger
            m_logger.Level = LogLev.Output
            m_logger.SetStandardPrefixes()
            LogUtility.Logger = m_logger
        Catch ex As Exception
            Console.WriteLine("** This application must be run from the Scheduler subdirectory of your main ValvoVex Transfer directory **")
            Return 1
        End Try


        ' Display Intro Info
        WriteIntro()

        ' Gather info from registry
        If Not GetInfoFromRegistry() Then
            ' sTempDir is still empty here, so EndProgram finds no folder to delete.
            GoTo Finish
        End If

        ' Registry-derived values are set before ParseArgs runs, so options given on the command
        ' line override them.
        m_dbsettings = SystemSettings.DatabaseSettings()
        sDBName = m_dbsettings.Item("Database")
        sDBUsername = m_dbsettings.Item("User")
        sDBPassword = m_dbsettings.Item("Password")

        ' Parse command line arguments
        If Not ParseArgs(args) Then
            ' ParseArgs also returns False after printing help for an unknown option, so that case
            ' ends here too, with exit code 1.
            WriteError("Error parsing arguments")
            ErrorCode = 1
            GoTo Finish
        End If


        ' Check to make sure that important folders/db exist
        If Not CheckFolders() Then
            ' CheckFolders and CheckDatabase set ErrorCode themselves before returning False.
            GoTo Finish
        End If
        If Not CheckDatabase() Then
            GoTo Finish
        End If

        ' Attempt to create temporary directories
        Try
            ' All subfolders are created up front because BackupPassDict, BackupImages,
            ' BackupTemplates and BackupDatabaseFiles write into them by path, and File.Copy and
            ' CopyTo do not create missing folders.
            GenerateTempDirName()
            System.IO.Directory.CreateDirectory(sTempDir)
            System.IO.Directory.CreateDirectory(sTempDir & "\Registry")
            System.IO.Directory.CreateDirectory(sTempDir & "\Database")
            System.IO.Directory.CreateDirectory(sTempDir & "\FileSystem")
            System.IO.Directory.CreateDirectory(sTempDir & "\PassDict")
            System.IO.Directory.CreateDirectory(sTempDir & "\Images")
            System.IO.Directory.CreateDirectory(sTempDir & "\Templates")
            System.IO.Directory.CreateDirectory(sTempDir & "\Certs")
            System.IO.Directory.CreateDirectory(sTempDir & "\Mobile")
        Catch ex As Exception
            WriteError("Error creating temporary directories: " & ex.Message)
            ErrorCode = 1
            GoTo Finish
        End Try


        ' BACKUP THE REGISTRY
        WriteOutput("Backing up registry...")
        ' If the registry export fails, every later step and the archive are skipped and control
        ' falls through to Finish with ErrorCode already 1.
        If BackupRegistry() Then

            ' ******** BACKUP THE DATABASE *******

            If bBackupDatabase Then
                WriteOutput("Backing up database...")
                ' The raw table-file copy takes precedence over mysqldump when
                ' --backup-database-files is given; only one of the two runs.
                If bBackupDatabaseFiles Then
                    If Not BackupDatabaseFiles() Then
                        GoTo Finish
                    End If
                ElseIf Not BackupDatabase() Then
                    GoTo Finish
                End If
            End If

            ' BACKUP THE FILESYSTEM
            If bIncludeFileSystem Then
                WriteOutput("Backing up Transfer filesystem...")
                If Not BackupFilesystem() Then
                    GoTo Finish
                End If
            End If


            ' Backup Password dictionary file
            WriteOutput("Backing up password dictionary file...")
            ' The password dictionary, images and templates steps have no switch and run on every
            ' backup; each one ends the run when it fails.
            If Not BackupPassDict() Then
                GoTo Finish
            End If

            ' Backup image directory
            WriteOutput("Backing up images directory...")
            If Not BackupImages() Then
                GoTo Finish
            End If

            ' Backup templates directory
            WriteOutput("Backing up custom stylesheets and templates...")
            If Not BackupTemplates() Then
                GoTo Finish
            End If

            ' Backup the certs
            If bIncludeCerts Then
                WriteOutput("Backing up SSL certificates...")
                ' With the default ignore setting, only an ExportCerts exit code of -3 lets the
                ' backup continue past a failed export.
                If Not BackupCerts() Then
                    GoTo Finish
                End If
            End If

            ' Append the Mobile Directory/Files/Config
            If bBackupMobile Then
                WriteOutput("Backing up mobile...")
                If Not BackupMobile() Then
                    GoTo Finish
                End If
            End If

            ' Zip it!
            Try
                Dim sZipCmd As String
                Dim b7zUsed As Boolean

                ' Each command string starts with the quoted executable path, which the launch
                ' code below relies on to split off FileName. 7z gets -mx=1 (fastest compression)
                ' or -mx=0 (store only); zip gets -v only in debug mode.
                If bUse7z Then
                    If File.Exists(sDMZNonWebDir & "\Util\7z.exe") Then
                        ' Use 7zip
                        WriteDebug("Using 7z.exe for archiving")
                        If Not b7zCompression Then
                            WriteDebug("Using no compression with 7z.exe")
                        End If
                        sZipCmd = String.Format("""{0}\Util\7z"" a -r {1} ", sDMZNonWebDir, IIf(b7zCompression, "-mx=1", "-mx=0"))
                        b7zUsed = True
                    Else
                        ' Fall back to Zip.exe
                        WriteOutput("Could not locate 7z.exe, reverting to zip.exe.")
                        WriteOutput("NOTE: The zip.exe program does not support creation of files larger than 2GB.")
                        WriteOutput("If you need to backup systems larger than 2GB, please contact ValvoVex support")
                        WriteOutput("for directions on installing 7z.exe.")
                        sZipCmd = String.Format("""{0}\Util\zip"" -r -q {1} ", sDMZNonWebDir, IIf(bDebug, "-v", String.Empty))
                        b7zUsed = False
                    End If
                Else
                    ' Use Pkzip
                    WriteDebug("Using zip.exe for archiving")
                    sZipCmd = String.Format("""{0}\Util\zip"" -r -q {1} ", sDMZNonWebDir, IIf(bDebug, "-v", String.Empty))
                    b7zUsed = False
                End If

                Dim sZipFile As String = String.Empty
                Dim dt As DateTime = Now
                ' CurDir is captured before ChDir into the temp folder, both for the default
                ' output path and to restore the working directory afterwards.
                Dim sCurDir As String = CurDir()

                ' The default name is built from CurDir captured before ChDir. It is
                ' ValvoVexDMZ_Backup_ plus eight digits (year, month, day), ending in .7z or .zip.
                If sOutputFilename = "" Then
                    sZipFile = sCurDir & "\" & ProcessMacros("ValvoVexDMZ_Backup_[yyyy][mm][dd]")
                    If b7zUsed Then
                        sZipFile = sZipFile & ".7z"
                    Else
                        sZipFile = sZipFile & ".zip"
                    End If
                Else
                    ' FullName resolves a relative --output against the current directory now,
                    ' before ChDir, so the archive does not land inside the temp folder that
                    ' EndProgram deletes. Example: --output=bk_[yyyy].zip becomes an absolute path
                    ' in the directory the tool was started from.
                    sZipFile = (New FileInfo(ProcessMacros(sOutputFilename))).FullName()
                End If

                ' An older archive with the same name is removed first, because the add commands
                ' of both archivers would otherwise update that archive instead of creating a new
                ' one.
                If System.IO.File.Exists(sZipFile) Then
                    System.IO.File.Delete(sZipFile)
                End If

                WriteOutput("Zipping backup files to " & sZipFile)

                ' The archiver runs from inside the temp folder with "*", so entries are stored as
                ' Registry\..., Database\... and so on, with no temp-path prefix. The archiver is
                ' waited for and its exit code checked; the folder is left again even if it fails.
                ChDir(sTempDir)
                Try
                    ' IndexOf starts at 1 to skip the opening quote, so iExeEnd is the closing
                    ' quote of the executable path. Example: for a quoted C:\X\Util\7z followed by
                    ' a -r -mx=1, FileName becomes C:\X\Util\7z and Arguments becomes a -r -mx=1
                    ' followed by the quoted archive path and *.
                    Dim iExeEnd As Integer = sZipCmd.IndexOf("""", 1)
                    Dim prcZip As New Process
                    prcZip.StartInfo.FileName = sZipCmd.Substring(1, iExeEnd - 1)
                    prcZip.StartInfo.Arguments = sZipCmd.Substring(iExeEnd + 1) & """" & sZipFile & """ *"
                    prcZip.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    prcZip.StartInfo.UseShellExecute = False
                    prcZip.Start()
                    ' Output is not redirected, so the archiver writes to the console and the
                    ' blocking wait cannot stall on a full pipe.
                    prcZip.WaitForExit()
                    ' A non-zero exit only sets ErrorCode; whatever archive file was written is
                    ' left in place.
                    If prcZip.ExitCode <> 0 Then
                        WriteError("Archiver returned non-zero error code " & prcZip.ExitCode.ToString)
                        ErrorCode = 1
                    End If
                    prcZip.Close()
                Finally
                    ChDir(sCurDir)
                End Try
            Catch ex As Exception
                WriteError("Error creating backup archive: " & ex.Message)
                ErrorCode = 1
            End Try

        End If

Finish:
        ' Reached by every path after the logger is set up; removes the temp folder whether or not
        ' an archive was built.
        EndProgram()

        Return ErrorCode

    End Function

    ''' <summary>
    ''' Applies each argument in order, so a later option overrides an earlier one:
    ''' --without-filesystem then --with-files leaves both bIncludeFiles and bIncludeFileSystem
    ''' True, while the reverse order leaves both False. Returns False on the first invalid value,
    ''' and options applied before it stay in effect.
    ''' </summary>
    Public Function ParseArgs(ByVal args As String()) As Boolean
        Dim sKey As String = ""
        Dim sVal As String = ""

        For i As Integer = 0 To UBound(args)

            ' Splits at the first equals sign only, so --tempdir=D:\a=b gives key --tempdir and
            ' value D:\a=b; without an equals sign the value is empty.
            If InStr(args(i), "=") > 0 Then
                sKey = Left(args(i), InStr(args(i), "=") - 1)
                sVal = Mid(args(i), InStr(args(i), "=") + 1)
            Else
                sKey = args(i)
                sVal = ""
            End If

            ' Only the key is lowercased; values keep their case.
            Select Case LCase(sKey)

                ' An empty argument, or one that begins with an equals sign, yields an empty key
                ' and is skipped.
                Case ""
                    'Ignore, may be left over from quoting behavior?
                Case "--backup-database-files"
                    bBackupDatabaseFiles = True

                Case "--backup-database-settings"
                    bBackupDatabaseSettings = True

                Case "--backup-mobile"
                    ' A value is required because it becomes the encryption password in
                    ' BackupMobile.
                    If sVal <> "" Then
                        bBackupMobile = True
                        sMobileAESPassword = sVal
                    Else
                        WriteError("Invalid Mobile password, cannot be blank")
                        Return False
                    End If

                Case "--dbdatalocation"
                    If sVal <> "" Then
                        ' Checked for existence now, and given a trailing backslash because
                        ' BackupDatabaseFiles appends the database name directly.
                        If Directory.Exists(sVal) Then
                            sDBDataLocation = sVal
                            If Not sDBDataLocation.EndsWith("\") Then
                                sDBDataLocation &= "\"
                            End If
                        Else
                            WriteError("Invalid database data location '" & sVal & "', does not exist")
                            Return False
                        End If
                    Else
                        WriteError("Invalid database data location, cannot be blank")
                        Return False
                    End If

                Case "--dbdsn"
                    If sVal <> "" Then
                        sDSN = sVal
                    Else
                        WriteError("Invalid database DSN, cannot be blank")
                        Return False
                    End If

                ' An empty value is ignored, leaving the password read from the database settings.
                Case "--dbpassword"
                    If sVal <> "" Then
                        sDBPassword = sVal
                    End If

                Case "--debug"
                    ' Each repeated --debug raises the level one step: one gives Debug, two give
                    ' Detail, three or more give Dump.
                    bDebug = True
                    ' Escalate log level.
                    ' Note that this is very specific. It relies on setting the backup logger to log at a more restrictive level than display level
                    Select Case m_logger.Level
                        Case LogLev.Output
                            m_logger.Level = LogLev.Debug
                        Case LogLev.Debug
                            m_logger.Level = LogLev.Detail
                        Case LogLev.Detail
                            m_logger.Level = LogLev.Dump
                    End Select

                ' Existence is not checked here; CheckFolders checks it after all options are
                ' applied.
                Case "--dmznonwebdir"
                    If sVal <> "" Then
                        sDMZNonWebDir = sVal
                    Else
                        WriteError("Invalid Transfer non-web directory, cannot be blank")
                        Return False
                    End If

                Case "--dmzprogramfilesdir"
                    If sVal <> "" Then
                        sDMZProgramFilesDir = sVal
                    Else
                        WriteError("Invalid Transfer Program Files directory, cannot be blank")
                        Return False
                    End If

                Case "--dmzwebdir"
                    If sVal <> "" Then
                        sDMZWebDir = sVal
                    Else
                        WriteError("Invalid Transfer web directory, cannot be blank")
                        Return False
                    End If

                Case "--exit-on-cert-export-errors"
                    bIgnoreCertBackupErrs = False

                ' End stops the process at once; no temp folder exists yet, so nothing is left
                ' behind.
                Case "-h", "--help"
                    WriteHelp()
                    End

                Case "--ignore-cert-export-errors"
                    bIgnoreCertBackupErrs = True

                ' Without --backup-mobile this path is never checked or used.
                Case "--mobiledir"
                    If sVal <> "" Then
                        sMobileDir = sVal
                        bMobileDirSet = True
                    Else
                        WriteError("Invalid Mobile directory, cannot be blank")
                        Return False
                    End If

                Case "--output"
                    If sVal <> "" Then
                        sOutputFilename = sVal
                    Else
                        WriteError("Invalid output filename, cannot be blank")
                        Return False
                    End If


                Case "--tempdir"
                    If sVal <> "" Then
                        If Directory.Exists(sVal) Then
                            ' Needs a trailing backslash because GenerateTempDirName appends the
                            ' random name directly.
                            sTempDirRoot = sVal
                            If Not sTempDirRoot.EndsWith("\") Then
                                sTempDirRoot = sTempDirRoot + "\"
                            End If
                        Else
                            WriteError("Invalid TempDir '" & sVal & "', does not exist")
                            Return False
                        End If
                    Else
                        WriteError("Invalid TempDir, cannot be blank")
                        Return False
                    End If

                Case "--use-zip"
                    bUse7z = False
                Case "--use-7z"
                    bUse7z = True

                Case "--with-certs"
                    bIncludeCerts = True

                Case "--without-certs"
                    bIncludeCerts = False

                ' Copying file contents needs the folder walk, so this also switches
                ' bIncludeFileSystem on.
                Case "--with-files"
                    bIncludeFiles = True
                    bIncludeFileSystem = True

                Case "--without-files"
                    bIncludeFiles = False

                Case "--with-filesystem"
                    bIncludeFileSystem = True

                Case "--without-filesystem"
                    ' Turning the walk off also turns file contents off; only a later --with-files
                    ' turns both back on.
                    bIncludeFileSystem = False
                    bIncludeFiles = False

                Case "--with-file-tables"
                    bIncludeFileTables = True

                Case "--without-ftpnatmap"
                    bIncludeFTPNatMappings = False

                Case "--without-ipbindings"
                    bIncludeIPBindings = False

                Case "--without-database"
                    bBackupDatabase = False

                Case "--7z-no-compression"
                    b7zCompression = False

                ' An unknown option prints the help text and fails the parse; Main then reports
                ' the parse error.
                Case Else
                    WriteError("Unrecognized option '" & args(i) & "'")
                    WriteError(String.Empty)
                    WriteHelp()
                    Return False


            End Select

        Next

        Return True
    End Function

    ''' <summary>
    ''' Rejoins arguments that were split at spaces inside single or double quotes, putting one
    ''' space between the pieces and dropping the outer quotes. Example: the tokens
    ''' "--tempdir=D:\Temp and Dir" become --tempdir=D:\Temp Dir. A piece closes the quote only if
    ''' it ends with the same quote character that opened it, and a quote still open at the last
    ''' token is kept without a closing quote.
    ''' </summary>
    Public Function FixArgList(ByRef arglist As String()) As String()
        Dim alTempArgList As New ArrayList
        Dim bInQuote As Boolean = False
        Dim sQuoteChar As String = String.Empty
        Dim sArg As String = String.Empty

        For j As Integer = 0 To UBound(arglist)
            If bInQuote Then
                ' A quote is currently open
                If arglist(j).EndsWith(sQuoteChar) Then

                    bInQuote = False
                    sArg = sArg + " " & Left(arglist(j), Len(arglist(j)) - 1)
                    alTempArgList.Add(sArg)
                    sQuoteChar = ""
                    sArg = ""

                ElseIf j = UBound(arglist) Then
                    ' Last argument, add it without trailing quote
                    sArg = sArg + " " & arglist(j)
                    alTempArgList.Add(sArg)
                Else
                    ' In the middle of a quote
                    sArg = sArg + " " & arglist(j)
                End If
            ElseIf arglist(j).StartsWith("""") Or arglist(j).StartsWith("'") Then
                ' A new quoted section, start collecting it
                bInQuote = True
                sQuoteChar = Left(arglist(j), 1)
                sArg = Mid(arglist(j), 2)

                ' A token that both starts and ends with the quote character, such as 'abc', is
                ' complete on its own and yields abc.
                If arglist(j).EndsWith(sQuoteChar) Then
                    ' Quote ended at the same index
                    bInQuote = False
                    ' Remove trailing quote, and finish collecting it.
                    alTempArgList.Add(Left(sArg, Len(sArg) - 1))
                    sQuoteChar = ""
                    sArg = ""
                ElseIf j = UBound(arglist) Then
                    ' Last argument, add it without trailing quote
                    alTempArgList.Add(sArg)
                End If
            Else
                alTempArgList.Add(arglist(j))
            End If

        Next

        ' ToArray with the String type builds a typed array, which DirectCast can return as
        ' String().
        Return DirectCast(alTempArgList.ToArray(" ".GetType), String())

    End Function

    ''' <summary>
    ''' Checks paths in a fixed order and stops at the first failure, setting ErrorCode. The data
    ''' folder is required only when the database is backed up. For mobile backups it also fills
    ''' sMobileDir from the registry when --mobiledir was not given, and sets sMobileTomcatDir,
    ''' which BackupMobile copies.
    ''' </summary>
    Public Function CheckFolders() As Boolean
        ' Check to make sure that the database directory exists
        If Not (New DirectoryInfo(sDBDataLocation)).Exists Then
            If Not bBackupDatabase Then
                ' Intentionally do nothing
            Else
                ' Database directory does not exist
                WriteError("Database directory '" & sDBDataLocation & "' does not exist.")
                ErrorCode = 1
                Return False
            End If
        End If

        ' Check to make sure that the non-web files directory exists
        If Not (New DirectoryInfo(sDMZNonWebDir)).Exists Then
            ' non-web directory does not exist
            WriteError("Transfer Non-web directory '" & sDMZNonWebDir & "' does not exist.")
            ErrorCode = 1
            Return False
        End If

        ' Check to make sure that the web files directory exists
        If Not (New DirectoryInfo(sDMZWebDir)).Exists Then
            ' web directory does not exist
            WriteError("Transfer Web directory '" & sDMZWebDir & "' does not exist.")
            ErrorCode = 1
            Return False
        End If

        ' Check to make sure the Mobile directory exists
        If bBackupMobile Then
            If Not bMobileDirSet Then
                'Mobile Directory not set, gather from registry
                Try
                    Dim strKey2 As String
                    ' Substring(1, ...) drops the leading quote of the image path and cuts just
                    ' before the first Tomcat. Example: a quoted D:\Mobile\Tomcat\bin\svc.exe
                    ' gives D:\Mobile\. A missing service key or a path without Tomcat throws, and
                    ' the catch reports that mobile must be installed.
                    strKey2 = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\MIMobile").GetValue("ImagePath")
                    sMobileDir = strKey2.Substring(1, strKey2.IndexOf("Tomcat") - 1)
                Catch ex As Exception
                    WriteError("Error determining Mobile Directory Path from Windows Registry: " & ex.Message)
                    WriteError("Mobile must be installed before performing a Mobile backup.")
                    ErrorCode = 1
                    Return False
                End Try
            End If
            If Not (New DirectoryInfo(sMobileDir)).Exists Then
                WriteError("Mobile directory '" & sMobileDir & "' does not exist.")
                ErrorCode = 1
                Return False
            End If
            sMobileTomcatDir = sMobileDir + "\Tomcat"
            If Not (New DirectoryInfo(sMobileTomcatDir)).Exists Then
                WriteError("Mobile Tomcat directory '" & sMobileTomcatDir & "' does not exist.")
                WriteError("The Mobile path '" & sMobileDir & "' is probably incorrect")
                ErrorCode = 1
                Return False
            End If
        End If

        ' Check to make sure the temporary directory exists
        If Not (New DirectoryInfo(sTempDirRoot)).Exists Then
            ' Directory doesn't exist
            WriteError("Temporary directory '" & sTempDirRoot & "' does not exist.")
            ErrorCode = 1
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' An absent DBEngine value counts as MySQL. Any other engine is accepted only together with
    ''' --without-database, since both database steps use MySQL tools or MySQL data folders.
    ''' </summary>
    Public Function CheckDatabase() As Boolean
        'Check that database is MySQL
        Dim sDBEngine As String = Registry.LocalMachine.OpenSubKey("SOFTWARE\Standard Networks\siLock").GetValue("DBEngine", "MySQL").ToString
        WriteDebug("Found database engine '" & sDBEngine & "'")
        If sDBEngine <> "MySQL" AndAlso bBackupDatabase Then
            WriteError("The --without-database option must be used if MySQL is not the current database engine.")
            ErrorCode = 1
            Return False
        Else
            Return True
        End If
    End Function


    ' **********************************************
    ' *            BACKUPREGISTRY SUB
    ' *
    ' * Parses through the registry keys and writes
    ' * them to a file, skipping certain keys
    ' *
    ' **********************************************
    Public Function BackupRegistry() As Boolean
        ' Writes a .reg file that starts with the version header the registry editor expects, then
        ' the whole settings subtree via ParseRegKey. The writer is closed in Finally, so the file
        ' handle is released even when reading fails.
        Dim fsReg As TextWriter
        ' Create a registry file for output
        Try
            fsReg = File.CreateText(sTempDir & "\Registry\ValvoVexDMZ_Registry.reg")
        Catch ex As Exception
            WriteError("Error opening registry backup file: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try


        ' Spit it out
        fsReg.WriteLine("Windows Registry Editor Version 5.00")

        Try
            Dim MyKey As RegistryKey

            ' If this key is absent, OpenSubKey returns Nothing and ParseRegKey throws, which the
            ' catch reports as a registry error.
            MyKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Standard Networks\siLock")

            ParseRegKey(MyKey, fsReg)

        Catch ex As Exception
            WriteError("Error reading registry: " & ex.Message)
            ErrorCode = 1
            Return False
        Finally
            fsReg.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes one section header with that key's values, then recurses depth-first into its
    ''' subkeys, so each section comes before its children as .reg layout requires. The skip lists
    ''' are rebuilt on every call and matched by exact, case-sensitive name at every depth, so a
    ''' value named Update is dropped in any subkey. Install paths, log and e-mail values are always
    ''' skipped; database connection values only without --backup-database-settings.
    ''' </summary>
    Public Sub ParseRegKey(ByRef RegEntry As RegistryKey, ByRef fsReg As TextWriter)
        Dim strKeys() As String
        Dim strSubKeys() As String
        Dim aByte As Object
        Dim strLine As String

        fsReg.WriteLine()
        fsReg.WriteLine("[" & RegEntry.Name & "]")
        WriteDebug("Backing up " & RegEntry.Name)

        Dim skipKeys As New ArrayList
        Dim skipSubKeys As New ArrayList
        skipSubKeys.Add("I18N")
        skipSubKeys.Add("Resil")

        If Not bBackupDatabaseSettings Then
            skipSubKeys.Add("MySQL")
            skipSubKeys.Add("SQLServer")
            skipKeys.Add("DBEngine")
            skipKeys.Add("DSN")
            skipKeys.Add("MySQLValvovexPW")
            skipKeys.Add("MySQLRootPW")
        End If
        If Not bIncludeFTPNatMappings Then
            skipKeys.Add("NATMappings")
        End If
        If Not bIncludeIPBindings Then
            skipKeys.Add("RestrictedBindIP")
        End If
        skipKeys.Add("ISAPIDir")
        skipKeys.Add("MySQLDir")
        skipKeys.Add("NonWebBaseDir")
        skipKeys.Add("FilesBaseDir")
        skipKeys.Add("WebBaseDir")
        skipKeys.Add("MsgLogFilename")
        skipKeys.Add("LogFile")
        skipKeys.Add("EmailAddrAutomation")
        skipKeys.Add("EmailAddrForErrors")
        skipKeys.Add("EmailServer")
        skipKeys.Add("Update")

        ' Get the values with this key
        strKeys = RegEntry.GetValueNames

        For I As Integer = 0 To strKeys.GetUpperBound(0)
            If Not skipKeys.Contains(strKeys(I)) Then
                aByte = RegEntry.GetValue(strKeys(I))
                WriteDebug("Backing up " & strKeys(I))
                ' TypeName gives the runtime type of the value: String for REG_SZ and
                ' REG_EXPAND_SZ, Byte() for REG_BINARY, Integer for REG_DWORD. Values of any other
                ' type, such as multi-string or 64-bit values, produce no line.
                Select Case TypeName(aByte)
                    Case "String"
                        ' Backslashes are doubled before quotes are escaped, so C:\x is written as
                        ' "C:\\x"; reversing the order would also double the backslash added in
                        ' front of each quote.
                        fsReg.WriteLine("""" & Replace(Replace(strKeys(I), "\", "\\"), """", "\""") & """=""" & _
                            Replace(Replace(RegEntry.GetValue(strKeys(I)), "\", "\\"), """", "\""") & """")
                    Case "Byte()"
                        strLine = """" & Replace(Replace(strKeys(I), "\", "\\"), """", "\""") & """=hex:"
                        For J As Integer = 0 To UBound(aByte)
                            ' Each byte becomes two uppercase hex digits plus a comma, and the
                            ' last comma is cut off. Example: bytes 1 and 171 give hex:01,AB.
                            strLine = strLine & Right("00" & Hex(aByte(J)), 2) & ","
                        Next
                        fsReg.WriteLine(Left(strLine, Len(strLine) - 1))
                    Case "Integer"
                        ' Example: 255 gives Hex FF, which is lowercased to ff and left-padded to
                        ' eight digits as dword:000000ff.
                        fsReg.WriteLine("""" & Replace(Replace(strKeys(I), "\", "\\"), """", "\""") & """=dword:" & Right("00000000" & LCase(Hex(aByte)), 8))
                        ' Add "case " statements here to handle any other data types you may encounter in the registry
                End Select
            Else
                WriteDebug("Skipping " & strKeys(I))
            End If
        Next

        ' now search the registry for subkeys via recursive calls to this function
        strSubKeys = RegEntry.GetSubKeyNames

        For I As Integer = 0 To strSubKeys.GetUpperBound(0)
            If Not skipSubKeys.Contains(strSubKeys(I)) Then
                ' Each opened subkey is closed in Finally so handles are released even when a
                ' deeper level throws; the exception still reaches BackupRegistry.
                Dim subKey As RegistryKey = RegEntry.OpenSubKey(strSubKeys(I))
                Try
                    ParseRegKey(subKey, fsReg)
                Finally
                    If subKey IsNot Nothing Then subKey.Close()
                End Try
            Else
                WriteDebug("Skipping " & RegEntry.Name & "\" & strSubKeys(I))
            End If
        Next
    End Sub

    ' Quotes a value so that it is passed as a single command-line argument
    Private Function QuoteArgument(ByVal value As String) As String
        ' Nothing becomes an empty argument, written as two quote characters.
        If value Is Nothing Then value = ""
        ' Follows the Windows command-line rules: backslashes directly before a quote are doubled
        ' and the quote gets its own backslash. Example: a"b becomes a\"b, and x\"y becomes
        ' x\\\"y.
        Dim escaped As String = Regex.Replace(value, "(\\*)""", "$1$1\""")
        ' Trailing backslashes are doubled because the closing quote follows them. Example:
        ' C:\dir\ becomes "C:\dir\\", so the final quote is not read as escaped.
        escaped = Regex.Replace(escaped, "(\\+)$", "$1$1")
        Return """" & escaped & """"
    End Function

    ''' <summary>
    ''' Dumps the chosen tables with mysqldump into Database\ValvoVexDMZ_Database.sql. The table list
    ''' comes from SHOW TABLES over a non-pooled connection.
    ''' </summary>
    Public Function BackupDatabase() As Boolean
        ' bStatus stays True unless mysqldump exits with a positive code; earlier failures return
        ' False directly.
        Dim bStatus As Boolean = True
        Dim arTables As New List(Of String)()

        Using odbc As DbConn = New DbConn(m_dbsettings)
            Dim rf As ValvoVex.DMZ.Core.Data.RecordSetFactory = New ValvoVex.DMZ.Core.Data.RecordSetFactory(odbc)
            ' A failed connection sets ErrorCode and returns before the dump file is created.
            If Not odbc.ConnectNonPool Then
                WriteError("Error connecting to database")
                ErrorCode = 1
                Return False
            End If

            Dim errortext As String = String.Empty

            Using rs As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset = rf.GetRecordset("SHOW TABLES", Nothing, False, errortext, False)
                Do While Not rs.EOF()
                    ' With --with-files or --with-file-tables every table is listed; otherwise the
                    ' files, newfiles, folderfile and log tables are left out. The first column of
                    ' SHOW TABLES holds the table name.
                    If bIncludeFiles Or bIncludeFileTables Then
                        WriteDebug("Backing up table '" & rs.Fields.Item(0).Value & "'")
                        arTables.Add(rs.Fields.Item(0).Value)
                    ElseIf Not ListUtility.InList(Of String)(rs.Fields.Item(0).Value.ToString, {"files", "newfiles", "folderfile", "log"}) Then
                        WriteDebug("Backing up table '" & rs.Fields.Item(0).Value & "'")
                        arTables.Add(rs.Fields.Item(0).Value)
                    Else
                        WriteDebug("Skipping table '" & rs.Fields.Item(0).Value & "'")
                    End If
                    rs.MoveNext()
                Loop
            End Using
        End Using

        ' The dump file is opened only once the table list is read, so a failed connection or
        ' query leaves no open writer behind.
        Dim fsDBDump As TextWriter
        Try
            ' Create a database dumpfile for output
            fsDBDump = File.CreateText(sTempDir & "\Database\ValvoVexDMZ_Database.sql")
        Catch ex As Exception
            WriteError("Error opening database backup file: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try


        Dim cmd As String = "--user=" & QuoteArgument(sDBUsername)
        If sDBPassword <> "" Then
            cmd = cmd & " --password=" & QuoteArgument(sDBPassword)
        End If

        ' Tables listed after the database name limit mysqldump to those tables, and --opt turns
        ' on its standard set of dump options. Example: user u, password p, database d and tables
        ' t1 and t2 give --user="u" --password="p" --opt "d" t1 t2.
        cmd = cmd & " --opt " & QuoteArgument(sDBName) & " " & String.Join(" ", arTables.ToArray)


        ' Run the mysqldump on the database
        Dim prcMySQLDump As New Process

        prcMySQLDump.StartInfo.FileName = sDBLocation & "bin\mysqldump"

        prcMySQLDump.StartInfo.Arguments = cmd
        prcMySQLDump.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        prcMySQLDump.StartInfo.UseShellExecute = False
        prcMySQLDump.StartInfo.RedirectStandardOutput = True
        prcMySQLDump.StartInfo.RedirectStandardError = True

        ' The password is masked by replacing exactly the quoted text built above, so this must
        ' use the same QuoteArgument call as the command line.
        WriteDebug("MySQLDump command: " & prcMySQLDump.StartInfo.FileName & " " & prcMySQLDump.StartInfo.Arguments.Replace("--password=" & QuoteArgument(sDBPassword), "--password=(suppressed)"))

        prcMySQLDump.Start()
        ' Standard error is drained asynchronously while standard output is read here; reading
        ' only one of two redirected pipes can leave mysqldump blocked on a full error pipe while
        ' this loop waits for output.
        Dim errTask As System.Threading.Tasks.Task(Of String) = prcMySQLDump.StandardError.ReadToEndAsync()


        ' ReadBlock fills up to 65536 characters and returns 0 only at end of stream, so the loop
        ' ends when mysqldump closes its output. The array has 65537 elements, and only the first
        ' 65536 are used.
        Dim buffer As Char() = New Char(65536) {}

        Dim lineSize As Integer
        Do
            lineSize = prcMySQLDump.StandardOutput.ReadBlock(buffer, 0, 65536)
            If lineSize > 0 Then
                fsDBDump.Write(buffer, 0, lineSize)
            End If
        Loop While (lineSize > 0)

        ' The dump file is closed only after the process has exited and all of its output has been
        ' written.
        prcMySQLDump.WaitForExit()
        fsDBDump.Close()

        WriteDebug("MySQLDump command exited with code " & prcMySQLDump.ExitCode.ToString)
        ' Only a positive exit code counts as failure; the text collected by errTask is shown in
        ' that case.
        If Not prcMySQLDump.ExitCode > 0 Then
            ' Everything is cool, do nothing
        Else
            ' MySQLDump returned an error
            WriteError("MySQLDump returned non-zero error code " & prcMySQLDump.ExitCode.ToString)
            WriteError("MySQLDump error output:" & vbCrLf & errTask.Result)
            ErrorCode = 1
            bStatus = False
        End If


        prcMySQLDump.Close()

        Return bStatus
    End Function

    ''' <summary>
    ''' Copies the raw table files from the database's folder under sDBDataLocation while every
    ''' table is read-locked, so no writes change them mid-copy. The lock belongs to this
    ''' connection, so UNLOCK TABLES must run on it before End Using closes it. A copy error is
    ''' logged, the unlock still runs, and the method returns False.
    ''' </summary>
    Public Function BackupDatabaseFiles() As Boolean
        Dim arTables As New List(Of String)(), locktables As String = "", sFile As String = "", bStatus As Boolean = True

        ' Get a list of tables
        Using mydb As DbConn = New DbConn(m_dbsettings)
            If Not mydb.ConnectNonPool Then
                WriteError("Error connecting to database")
                ErrorCode = 1
                Return False
            End If
            Dim rf As ValvoVex.DMZ.Core.Data.RecordSetFactory = New ValvoVex.DMZ.Core.Data.RecordSetFactory(mydb)

            Dim errortext As String = String.Empty

            Using rsTable As ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IRecordset = rf.GetRecordset("SHOW TABLES", Nothing, False, errortext, False)
                Do While Not rsTable.EOF()
                    ' Each entry is an escaped table name plus READ, and the entries are joined
                    ' with commas so one LOCK TABLES statement covers all tables at once. Example:
                    ' tables a and b give LOCK TABLES followed by escaped a READ, escaped b READ.
                    arTables.Add(mydb.EscapeName(CStr(rsTable.Fields.Item(0).Value)) & " READ")
                    rsTable.MoveNext()
                Loop
            End Using

            ' Lock down the tables
            locktables = "LOCK TABLES " + String.Join(",", arTables.ToArray())
            mydb.DoExec(locktables, Nothing)

            ' Start copying tables to backup
            Try
                ' Iterate through files in folder and copy them to the backup
                For Each sFile In Directory.GetFiles(sDBDataLocation & sDBName & "\")
                    ' Mirrors the table filter in BackupDatabase: any file whose name is files,
                    ' newfiles, folderfile or log followed by a dot and an extension is skipped,
                    ' compared case-insensitively. Copied files land flat in Database under their
                    ' own names.
                    If Not (bIncludeFiles Or bIncludeFileTables) Then
                        Dim fiFile As New FileInfo(sFile)
                        If Left(LCase(fiFile.Name()), 6) = "files." Or _
                            Left(LCase(fiFile.Name()), 9) = "newfiles." Or _
                            Left(LCase(fiFile.Name()), 11) = "folderfile." Or _
                            Left(LCase(fiFile.Name()), 4) = "log." Then

                            WriteDebug("Skipping database file " & sFile)

                        Else
                            WriteDebug("Backing up " & sFile)
                            File.Copy(sFile, sTempDir & "\Database\" & Path.GetFileName(sFile))
                        End If
                    Else
                        WriteDebug("Backing up " & sFile)
                        File.Copy(sFile, sTempDir & "\Database\" & Path.GetFileName(sFile))
                    End If
                Next
            Catch ex As Exception
                WriteError("Error backing up database: " & ex.Message)
                ErrorCode = 1
                bStatus = False
            End Try

            ' Unlock the tables
            mydb.DoExec("UNLOCK TABLES", Nothing)
        End Using

        Return bStatus
    End Function

    ''' <summary>
    ''' For the blob-storage filesystem type there is no local tree, so it only prints where to find
    ''' separate instructions and reports success. Otherwise it mirrors the subfolders of
    ''' sDMZFilesBaseDir into FileSystem, and any exception from the walk fails the step.
    ''' </summary>
    Public Function BackupFilesystem() As Boolean
        Dim dirBaseDMZDir As DirectoryInfo
        Dim dirBaseBkupDir As DirectoryInfo

        If GetFileSystemType() = FilesystemTypes.AzureBlobStorage Then
            WriteOutput("Follow the instructions to back up your Azure Blobs storage: http://www.vendor.example/Transfer2019/BlobBackupAzCopy")
            Return True
        End If

        ' Setup the baseline directory
        dirBaseDMZDir = New DirectoryInfo(sDMZFilesBaseDir)
        dirBaseBkupDir = New DirectoryInfo(sTempDir & "\FileSystem\")

        ' Start parsing subdirectories
        Try
            BackupSubdirs(dirBaseDMZDir, dirBaseBkupDir)
        Catch ex As Exception
            WriteError("Error backing up filesystem: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Recreates every subfolder below dmzDir inside bkupDir, depth-first. Files are copied only
    ''' with --with-files, or with --with-file-tables when the name is exactly SH or LH
    ''' (case-sensitive); otherwise only empty folders result. Files directly in the root given by
    ''' BackupFilesystem are never copied, because only files inside subfolders are visited.
    ''' Vanished folders and files are logged and skipped without setting ErrorCode, so a missing
    ''' root still lets BackupFilesystem return True.
    ''' </summary>
    Sub BackupSubdirs(ByRef dmzDir As DirectoryInfo, ByRef bkupDir As DirectoryInfo)
        Dim dirCurSubDir As DirectoryInfo
        Dim dirCurBkupSubDir As DirectoryInfo
        Dim fiCurFile As FileInfo

        WriteDebug("Backing up " & dmzDir.FullName)

        If dmzDir.Exists Then
            ' Loop through subdirs of dir
            For Each dirCurSubDir In dmzDir.GetDirectories
                ' Check that the folder still exists
                If dirCurSubDir.Exists Then
                    ' Create backup folder if necessary
                    dirCurBkupSubDir = bkupDir.CreateSubdirectory(dirCurSubDir.Name)

                    ' Loop through files in folder and copy to backup
                    For Each fiCurFile In dirCurSubDir.GetFiles
                        If bIncludeFiles Or (bIncludeFileTables And (fiCurFile.Name = "SH" Or fiCurFile.Name = "LH")) Then
                            If fiCurFile.Exists Then
                                fiCurFile.CopyTo(dirCurBkupSubDir.FullName & "\" & fiCurFile.Name)
                            Else
                                ' File no longer exists, notify, but don't stop backup operation
                                WriteError("File '" & fiCurFile.FullName & "' no longer exists, skipping...")
                            End If
                        End If
                    Next

                    ' call BackupSubdirs on folder, passing baseline backup
                    BackupSubdirs(dirCurSubDir, dirCurBkupSubDir)
                Else
                    ' Directory no longer exists, notify, but don't stop backup operation
                    WriteError("Folder '" & dirCurSubDir.FullName & "' no longer exists, skipping...")
                End If
            Next
        Else
            ' Our starting folder no longer exists, notify, but don't stop operation
            WriteError("Unable to locate folder '" & dmzDir.FullName & "', skipping...")
        End If

    End Sub

    ''' <summary>
    ''' The dictionary file is optional: if it is absent nothing is copied and the step still
    ''' succeeds, while a copy error fails it.
    ''' </summary>
    Public Function BackupPassDict() As Boolean

        ' copy the passdict file
        Try
            If File.Exists(sDMZNonWebDir & "\" & sPassDictName) Then
                File.Copy(sDMZNonWebDir & "\" & sPassDictName, sTempDir & "\PassDict\" & sPassDictName)
            End If
        Catch ex As Exception
            WriteError("Error backing up password dictionary file: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Copies the whole images folder tree. A missing images folder makes GetFiles throw inside
    ''' BackupAllInDir, which fails the step.
    ''' </summary>
    Public Function BackupImages() As Boolean
        Dim oBaseDMZDir As DirectoryInfo
        Dim oBaseBKUPDir As DirectoryInfo
        ' Setup the baseline directory
        oBaseDMZDir = New DirectoryInfo(sDMZWebDir & "\images")
        oBaseBKUPDir = New DirectoryInfo(sTempDir & "\Images")

        ' Start the backup
        Try
            BackupAllInDir(oBaseDMZDir, oBaseBKUPDir)
        Catch ex As Exception
            WriteError("Error backing up images: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Copies the files of the folder first, then creates each subfolder's counterpart and recurses
    ''' into it, so the whole tree is reproduced. CopyTo does not overwrite, so the target tree must
    ''' start empty, and any exception goes to the caller.
    ''' </summary>
    Sub BackupAllInDir(ByRef oDMZDir As DirectoryInfo, ByRef oBKUPDir As DirectoryInfo)
        Dim oCurFolder As DirectoryInfo
        Dim oCurBKUPFolder As DirectoryInfo
        Dim oCurFile As FileInfo

        WriteDebug("Backing up " & oDMZDir.FullName)


        ' Backup files in current folder
        For Each oCurFile In oDMZDir.GetFiles
            oCurFile.CopyTo(oBKUPDir.FullName & "\" & oCurFile.Name)
        Next
        ' now traverse through subdirectories
        For Each oCurFolder In oDMZDir.GetDirectories
            oCurBKUPFolder = oBKUPDir.CreateSubdirectory(oCurFolder.Name)
            BackupAllInDir(oCurFolder, oCurBKUPFolder)
        Next
    End Sub

    ''' <summary>
    ''' Copies stylesheet_Custom* files from the templates folder into the Stylesheets subfolder,
    ''' which must already exist because CopyTo does not create it. A failure is logged and returns
    ''' False without changing ErrorCode.
    ''' </summary>
    Public Function BackupStylesheets() As Boolean
        Dim dirDMZTemplatesDir As New DirectoryInfo(sDMZWebDir & "\templates")
        Dim curFile As FileInfo

        ' Copy any "stylesheet_custom*" files in templates dir
        Try
            For Each curFile In dirDMZTemplatesDir.GetFiles("stylesheet_Custom*")
                WriteDebug("Backing up " & curFile.FullName)
                curFile.CopyTo(sTempDir & "\Stylesheets\" & curFile.Name)
            Next
        Catch ex As Exception
            WriteError("Error backing up custom stylesheets: " & ex.Message)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Works in two passes. First, stylesheet_Custom* files at the top of the templates folder are
    ''' copied flat into Templates. Then each theme folder that has a custom subfolder gets that
    ''' subtree copied to Templates\&lt;theme&gt;\custom, and theme folders without one are skipped.
    ''' A missing templates folder fails the first pass.
    ''' </summary>
    Public Function BackupTemplates() As Boolean
        Dim dirBKUPTemplatesDir As New DirectoryInfo(sTempDir & "\Templates")
        Dim dirBKUPTheme As DirectoryInfo
        Dim dirDMZTemplatesDir As New DirectoryInfo(sDMZWebDir & "\templates")
        Dim dirDMZTheme As DirectoryInfo
        Dim dirDMZThemeCustom As DirectoryInfo
        Dim dirBKUPThemeCustom As DirectoryInfo
        Dim curFile As FileInfo

        ' Copy any "stylesheet_custom*" files in templates dir
        Try
            For Each curFile In dirDMZTemplatesDir.GetFiles("stylesheet_Custom*")
                WriteDebug("Backing up " & curFile.FullName)
                curFile.CopyTo(dirBKUPTemplatesDir.FullName & "\" & curFile.Name)
            Next
        Catch ex As Exception
            WriteError("Error backing up custom stylesheets: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try

        ' Iterate through directory in Templates folder, locating custom directories
        Try
            For Each dirDMZTheme In dirDMZTemplatesDir.GetDirectories()
                If Directory.Exists(dirDMZTheme.FullName & "\custom") Then
                    WriteDebug("Found custom templates directory in templates\" & dirDMZTheme.Name)
                    dirBKUPTheme = dirBKUPTemplatesDir.CreateSubdirectory(dirDMZTheme.Name)
                    dirDMZThemeCustom = New DirectoryInfo(dirDMZTheme.FullName & "\custom")
                    dirBKUPThemeCustom = dirBKUPTheme.CreateSubdirectory("custom")
                    BackupAllInDir(dirDMZThemeCustom, dirBKUPThemeCustom)
                End If
            Next

        Catch ex As Exception
            WriteError("Error backing up custom templates: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Runs ExportCerts.exe with the Certs folder as its only argument and echoes its output in
    ''' debug mode. Exit code 0 is success, -3 is a warning when bIgnoreCertBackupErrs is set, and
    ''' any other code fails the step. The .EFX copy below runs whatever the export result was, even
    ''' when the executable is missing.
    ''' </summary>
    Public Function BackupCerts() As Boolean
        Dim bStatus As Boolean = True
        ' Run the ExportCerts application, with output directory
        ' to $sTempDir\certs
        Dim sExportCertsExe As String = sDMZProgramFilesDir & "\ExportCerts.exe"
        Dim oCertDir As DirectoryInfo
        Dim prcExportCerts As Process
        Dim sMessage As String

        ' External call
        If File.Exists(sExportCertsExe) Then

            oCertDir = New DirectoryInfo(sTempDir & "\Certs")

            prcExportCerts = New Process
            prcExportCerts.StartInfo.FileName = sExportCertsExe
            ' The folder path is wrapped in quotes so that spaces in the temp path keep it a
            ' single argument.
            prcExportCerts.StartInfo.Arguments = """" & sTempDir & "\Certs"""
            prcExportCerts.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            prcExportCerts.StartInfo.UseShellExecute = False
            prcExportCerts.StartInfo.RedirectStandardOutput = True
            prcExportCerts.StartInfo.RedirectStandardError = True

            WriteDebug("ExportCerts command: " & prcExportCerts.StartInfo.FileName & " " & prcExportCerts.StartInfo.Arguments)

            prcExportCerts.Start()


            ' Standard output is read to its end before WaitForExit so the process can keep
            ' writing; standard error is read only after exit, and only when reporting a non-zero
            ' code.
            sMessage = prcExportCerts.StandardOutput.ReadLine

            Do While Not sMessage Is Nothing
                If bDebug Then WriteDebug(sMessage)
                sMessage = prcExportCerts.StandardOutput.ReadLine
            Loop
            prcExportCerts.WaitForExit()
            WriteDebug("ExportCerts command exited with code " & prcExportCerts.ExitCode.ToString)
            If prcExportCerts.ExitCode <> 0 Then
                ' ExportCerts failed
                If bIgnoreCertBackupErrs And prcExportCerts.ExitCode = -3 Then
                    ' Non-fatal error, backup continues.
                    WriteOutput("ExportCerts returned non-zero error code " & prcExportCerts.ExitCode.ToString)
                    WriteOutput("ExportCerts error output:" & vbCrLf & prcExportCerts.StandardError.ReadToEnd)
                Else
                    ' Bad juju
                    WriteError("ExportCerts returned non-zero error code " & prcExportCerts.ExitCode.ToString)
                    WriteError("ExportCerts error output:" & vbCrLf & prcExportCerts.StandardError.ReadToEnd)
                    ErrorCode = 1
                    bStatus = False
                End If
            End If

            prcExportCerts.Close()

        Else
            WriteError("Unable to locate ExportCerts.exe. Please use --without-certs option to skip SSL certificate backup.")
            ErrorCode = 1
            bStatus = False
        End If


        ' Skipped with --with-files because BackupSubdirs then copies every file in the numeric
        ' folders, these key files included.
        If Not bIncludeFiles Then
            ' The filesystem module will back up certain certificates
            ' We need to back up keys that won't be found in the database
            ' When full files (including database files) have not been backed up
            Dim srcDir As New DirectoryInfo(sDMZFilesBaseDir)
            Dim exportDir As New DirectoryInfo(Path.Combine(sTempDir, "FileSystem"))
            Dim entryDir As DirectoryInfo
            Dim backupDir As String

            For Each entryDir In srcDir.GetDirectories()
                ' Example: Files\123\a.EFX is copied to FileSystem\123\a.EFX. The target folder is
                ' created only when at least one .EFX file exists, and it may already exist from
                ' BackupSubdirs. Folders whose names are not numeric are ignored.
                If IsNumeric(entryDir.Name()) Then
                    ' This is a filesystem branch. Back up any pending personal certificates
                    ' The private keys to personal certificates are installed under
                    ' Files\NNN\cert only at the time of server approval. Any keys pending
                    ' approval must be stored in the certificate store, encrypted with the
                    ' .NET Membership API. Any personal certificates approved by an earlier
                    ' server will not have an exported key file.
                    backupDir = Path.Combine(exportDir.FullName(), entryDir.Name())
                    For Each exportFile As FileInfo In entryDir.GetFiles("*.EFX")
                        WriteDebug("Backing up private cert key file " & exportFile.Name)
                        If Not Directory.Exists(backupDir) Then
                            Directory.CreateDirectory(backupDir)
                        End If
                        exportFile.CopyTo(Path.Combine(backupDir, exportFile.Name()))
                    Next
                End If
            Next
        End If

        Return bStatus

    End Function

    ''' <summary>
    ''' Copies the Tomcat tree into Mobile\Tomcat, removes the copied Logs folder, replaces the
    ''' copied conf\server.xml with an encrypted encr_server.xml, and deletes the plain copy. Only
    ''' the copy in the temp folder is changed; the live Tomcat folder is only read. Each stage that
    ''' fails sets ErrorCode and returns False, and the copied tree must contain Logs, since
    ''' DeleteDirectory throws when it is missing.
    ''' </summary>
    Public Function BackupMobile() As Boolean
        Dim strMobileTomcatBackupDir As String = sTempDir & "\Mobile\Tomcat"
        Try
            ' True allows overwriting, and CopyDirectory creates the target folders itself, so
            ' Mobile\Tomcat need not exist beforehand.
            My.Computer.FileSystem.CopyDirectory(sMobileTomcatDir, strMobileTomcatBackupDir, True)
        Catch ex As Exception
            WriteError("Error backing up Mobile Tomcat directory: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try
        ' Remove the Logs directory
        ' The Logs directory is a regex match on: ".*\Tomcat\Logs"
        Dim strMobileBackupLogsDirectory As String = strMobileTomcatBackupDir & "\Logs"
        Try
            My.Computer.FileSystem.DeleteDirectory(strMobileBackupLogsDirectory, DeleteDirectoryOption.DeleteAllContents)
        Catch ex As Exception
            WriteError("Error removing Mobile Tomcat Backup Log directory: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try
        ' Cannot be restored elsewhere. Since server.xml has basic configuration information and
        ' AES password encrypted, it cannot be backed up verbatim.
        ' Temporary Solution - Decrypt/Encrypt Files
        Dim strOriginalServerXml As String = strMobileTomcatBackupDir & "\conf\server.xml"
        Dim strEncryptedServerXml As String = strMobileTomcatBackupDir & "\conf\encr_server.xml"
        Dim fis As FileStream = Nothing
        Dim fos As FileStream = Nothing
        Try
            fis = New FileStream(strOriginalServerXml, FileMode.Open, FileAccess.Read)
            fos = New FileStream(strEncryptedServerXml, FileMode.Create, FileAccess.Write)

            ' File length does not exceed the value of a 32 bit Integer Type:
            Dim sha As Sha256ValvoVexCrypto = New Sha256ValvoVexCrypto("<crypto-license-key>")
            Dim md5 As Md5ValvoVexCrypto = New Md5ValvoVexCrypto("<crypto-license-key>")
            Dim aes As AesValvoVexCrypto = New AesValvoVexCrypto("<crypto-license-key>")

            ' The key is the sha object's hash of the password's ASCII bytes, and the IV is the
            ' md5 object's hash of a fixed passphrase, so the same password always yields the same
            ' key and IV. Encoding.ASCII turns characters outside ASCII into question marks before
            ' hashing.
            aes.Key = sha.ComputeHash(Encoding.ASCII.GetBytes(sMobileAESPassword))
            aes.IV = md5.ComputeHash(Encoding.ASCII.GetBytes("<iv-passphrase>"))

            ' The whole file is read into one array sized from the stream length, so server.xml is
            ' held in memory in full.
            Dim fileBytes(CType(fis.Length - 1, Int32)) As Byte
            fis.Read(fileBytes, 0, fileBytes.Length)
            fis.Flush()
            fis.Close()

            Dim cs As New CryptoStream(fos, aes.CreateEncryptor(), CryptoStreamMode.Write)
            cs.Write(fileBytes, 0, fileBytes.Length)
            cs.Flush()
            ' Closing the CryptoStream writes the final padded block; without it the last partial
            ' block would be missing from encr_server.xml.
            cs.Close()

            fos.Close()
        Catch ex As Exception
            WriteError("Error encrypting Mobile files: " & ex.Message)
            ErrorCode = 1
            Return False
        Finally
            ' Closing an already closed stream does nothing, so these lines only matter when an
            ' exception interrupted the steps above.
            If fis IsNot Nothing Then fis.Close()
            If fos IsNot Nothing Then fos.Close()
        End Try
        Try
            ' Deleting the plain copy leaves only the encrypted file in the archive.
            My.Computer.FileSystem.DeleteFile(strOriginalServerXml)
        Catch ex As Exception
            WriteError("Error removing non-secure Mobile files: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try
        Return True
    End Function

    Public Sub WriteIntro()
        WriteOutput("ValvoVex Transfer Backup Utility")
        WriteOutput("Version 13.0.3.41")
        WriteOutput("Copyright © 2001-2021 Contoso Ltd. and/or one of its subsidiaries or affiliates. All rights reserved.")
        WriteOutput(String.Empty)
    End Sub

    ''' <summary>
    ''' The defaults shown are the current field values. When ParseArgs calls this, they already
    ''' hold the registry-derived paths, so the help reflects this machine rather than the initial
    ''' literals.
    ''' </summary>
    Public Sub WriteHelp()
        Dim lmargin As String = "  "

        WriteOutput("Usage: dmzbackup [options]")
        WriteOutput("Options:")
        WriteOutput(lmargin & "--backup-database-files")
        WriteOutput(lmargin & lmargin & "Backup the database by copying the table files instead of")
        WriteOutput(lmargin & lmargin & "using the mysqldump utility. This option should not be used")
        WriteOutput(lmargin & lmargin & "unless specifically required by the circumstances." & vbCrLf)
        WriteOutput(lmargin & "--backup-database-settings")
        WriteOutput(lmargin & lmargin & "By default the database connection settings are NOT backed up.")
        WriteOutput(lmargin & lmargin & "It is assumed that the system being restored to already has")
        WriteOutput(lmargin & lmargin & "its desired database connection configured. However, the")
        WriteOutput(lmargin & lmargin & "--backup-database-settings option can be used to include the")
        WriteOutput(lmargin & lmargin & "database connection settings in the backup file." & vbCrLf)
        WriteOutput(lmargin & "--backup-mobile=<password>")
        WriteOutput(lmargin & lmargin & "By default ValvoVex Mobile files and settings are NOT backed up.")
        WriteOutput(lmargin & lmargin & "Use this option to include the Mobile Tomcat directory in the")
        WriteOutput(lmargin & lmargin & "backup file. Please provide a password to encrypt insecure")
        WriteOutput(lmargin & lmargin & "files." & vbCrLf)
        WriteOutput(lmargin & "--dbdatalocation=<directory>")
        WriteOutput(lmargin & lmargin & "Location of database data files (default " & sDBDataLocation & ")" & vbCrLf)
        WriteOutput(lmargin & "--dbdsn=<dsn>")
        WriteOutput(lmargin & lmargin & "Database connection DSN name (default " & sDSN & ")" & vbCrLf)
        WriteOutput(lmargin & "--debug")
        WriteOutput(lmargin & lmargin & "Turn debug mode on" & vbCrLf)
        WriteOutput(lmargin & "--dmznonwebdir=<directory>")
        WriteOutput(lmargin & lmargin & "Transfer non-web directory path (default " & sDMZNonWebDir & ")" & vbCrLf)
        WriteOutput(lmargin & "--dmzprogramfilesdir=<directory>")
        WriteOutput(lmargin & lmargin & "Transfer Program Files path (default '" & sDMZProgramFilesDir & "')" & vbCrLf)
        WriteOutput(lmargin & "--dmzwebdir=<directory>")
        WriteOutput(lmargin & lmargin & "Transfer web directory path (default " & sDMZWebDir & ")" & vbCrLf)
        WriteOutput(lmargin & "--exit-on-cert-export-errors")
        WriteOutput(lmargin & lmargin & "Exit immediately if an error is detected while backing up SSL")
        WriteOutput(lmargin & lmargin & "client and server certificates. This option has no effect if")
        WriteOutput(lmargin & lmargin & "--without-certs is enabled." & vbCrLf)
        WriteOutput(lmargin & "-h, --help")
        WriteOutput(lmargin & lmargin & "Display this help screen and exit" & vbCrLf)
        WriteOutput(lmargin & "--ignore-cert-export-errors")
        WriteOutput(lmargin & lmargin & "Do not exit immediately if an error is detected while backing")
        WriteOutput(lmargin & lmargin & "up SSL client and server certificates. This option has no effect")
        WriteOutput(lmargin & lmargin & "if --without-certs is enabled. (default)" & vbCrLf)
        WriteOutput(lmargin & "--mobiledir=<directory>")
        WriteOutput(lmargin & lmargin & "ValvoVex Mobile directory path. If this option is not provided,")
        WriteOutput(lmargin & lmargin & "DMZBackup will determine the Mobile directory path through the")
        WriteOutput(lmargin & lmargin & "Windows Registry. This option has no effect if")
        WriteOutput(lmargin & lmargin & "--backup-mobile is not enabled" & vbCrLf)
        WriteOutput(lmargin & "--output=<output_filename>")
        WriteOutput(lmargin & lmargin & "Relative or absolute output filepath")
        WriteOutput(lmargin & lmargin & "(default ValvoVexDMZ_Backup_YYYYMMDD.[zip|7z])")
        WriteOutput(lmargin & lmargin & "The date macros [YYYY], [MM], and [DD] may be used and will")
        WriteOutput(lmargin & lmargin & "be replaced by the current year, month, and day, respectively.")
        WriteOutput(lmargin & lmargin & "The time macros [HH], [TT], and [SS] may also be used and will")
        WriteOutput(lmargin & lmargin & "be replaced by the current hour, minute, and second respectively." & vbCrLf)
        WriteOutput(lmargin & "--tempdir=<directory>")
        WriteOutput(lmargin & lmargin & "Base temporary directory to use ")
        WriteOutput(lmargin & lmargin & "(default " & sTempDirRoot & ")" & vbCrLf)
        WriteOutput(lmargin & "--use-zip")
        WriteOutput(lmargin & lmargin & "Use Zip.exe to create the backup file instead of 7z.exe. This will ")
        WriteOutput(lmargin & lmargin & "generally result in a slightly larger backup file, and will fail if ")
        WriteOutput(lmargin & lmargin & "the size of the backup file exceeds roughly 2GB, but is faster than ")
        WriteOutput(lmargin & lmargin & "7z. Use if your file collection is small (<2GB)." & vbCrLf)
        WriteOutput(lmargin & "--use-7z")
        WriteOutput(lmargin & lmargin & "Use 7z.exe to create the backup file instead of zip.exe. This will ")
        WriteOutput(lmargin & lmargin & "generally result in a slightly smaller backup file, and supports ")
        WriteOutput(lmargin & lmargin & "backup files larger than 2GB, but is slower than zip. Use if your ")
        WriteOutput(lmargin & lmargin & "file collection is large (>2GB). (default)" & vbCrLf)
        WriteOutput(lmargin & "--with-certs")
        WriteOutput(lmargin & lmargin & "Back up SSL client and server certificates from the Microsoft")
        WriteOutput(lmargin & lmargin & "Certificate Store. Certificate backup files will be encrypted. (default)" & vbCrLf)
        WriteOutput(lmargin & "--without-certs")
        WriteOutput(lmargin & lmargin & "Do not back up SSL server and client certificates" & vbCrLf)
        WriteOutput(lmargin & "--with-files")
        WriteOutput(lmargin & lmargin & "Back up encrypted files along with Transfer filesystem structure" & vbCrLf)
        WriteOutput(lmargin & "--without-files")
        WriteOutput(lmargin & lmargin & "Do not back up encrypted files along with Transfer filesystem structure (default)" & vbCrLf)
        WriteOutput(lmargin & "--with-filesystem")
        WriteOutput(lmargin & lmargin & "Back up encrypted Transfer filesystem structure (default)" & vbCrLf)
        WriteOutput(lmargin & "--without-filesystem")
        WriteOutput(lmargin & lmargin & "Do not back up encrypted Transfer filesystem structure" & vbCrLf)
        WriteOutput(lmargin & "--with-file-tables")
        WriteOutput(lmargin & lmargin & "Back up the file tables from the database. This is implied when using")
        WriteOutput(lmargin & lmargin & "--with-files, but is not on by default when --without-files is in effect.")
        WriteOutput(lmargin & lmargin & "Since --without-files is on by default, file tables are not backed up by")
        WriteOutput(lmargin & lmargin & "default." & vbCrLf)
        WriteOutput(lmargin & "--without-database")
        WriteOutput(lmargin & lmargin & "Do not back up database (use if managing database backup by a")
        WriteOutput(lmargin & lmargin & "different method)" & vbCrLf)
        WriteOutput(lmargin & "--without-ftpnatmap")
        WriteOutput(lmargin & lmargin & "Do not back up FTP NAT mappings (use if backup Transfer has different")
        WriteOutput(lmargin & lmargin & "IP address)" & vbCrLf)
        WriteOutput(lmargin & "--without-ipbindings")
        WriteOutput(lmargin & lmargin & "Do not back up IP bindings for FTP and SSH services (use if backup")
        WriteOutput(lmargin & lmargin & "Transfer has different IP address)" & vbCrLf)
        WriteOutput(lmargin & "--7z-no-compression")
        WriteOutput(lmargin & lmargin & "Force 7z.exe to use no compression when creating the backup file. Will ")
        WriteOutput(lmargin & lmargin & "generally result in a larger backup file, but is much faster. Use if ")
        WriteOutput(lmargin & lmargin & "your file collection has many large, incompressible files (compressed ")
        WriteOutput(lmargin & lmargin & "video files, disk images, etc). This option has no effect if ")
        WriteOutput(lmargin & lmargin & "--use-zip is enabled." & vbCrLf)
        WriteOutput("")
        WriteOutput("NOTE: Paths with spaces can be entered by surrounding the entire argument ")
        WriteOutput("with quotes. For example:")
        WriteOutput(lmargin & lmargin & """--tempdir=D:\Temp Dir\Sub Folder""")
        WriteOutput("")

    End Sub

    ' *****************************************
    ' *      GENERATETEMPDIRNAME SUB
    ' *
    ' * Generates a random 20 value letter/num string
    ' *****************************************
    Public Sub GenerateTempDirName()
        ' For each character, the parity of a random number picks a digit or a lowercase letter;
        ' Rnd()*25+97 rounds to character codes 97 to 122, a to z. Characters are added until the
        ' name is at least 20 long, and the whole name is generated again if that folder already
        ' exists under sTempDirRoot. Randomize reseeds from the system timer before each draw.
        Dim iChoice As Integer
        Dim sTemp As String

        Do
            sTemp = ""
            Do While Len(sTemp) < 20
                Randomize()
                iChoice = Rnd() * 1000
                If iChoice Mod 2 = 0 Then
                    Randomize()
                    sTemp = sTemp & CType(Rnd() * 10, Integer)
                Else
                    sTemp = sTemp & Chr(Rnd() * 25 + 97)
                End If
            Loop
        Loop Until Not Directory.Exists(sTempDirRoot & sTemp)
        ' sTempDirRoot ends with a backslash, so this is a child folder path without a trailing
        ' separator, to which Main appends \Registry and the other subfolder names.
        sTempDir = sTempDirRoot & sTemp
    End Sub

    ' *****************************************
    ' *             WRITEDEBUG
    ' *
    ' * Write a debug message if DEBUG on
    ' *****************************************
    Public Sub WriteDebug(ByVal Message As String)
        ' Logged at Debug level; whether it appears depends on the logger level that --debug
        ' raises.
        WriteOutput(LogLev.Debug, Message)
    End Sub

    ' *****************************************
    ' *             WRITEERROR
    ' *
    ' * Write an error message to the error log
    ' *****************************************
    Public Sub WriteError(ByVal Message As String)
        ' Only logs the message; callers set ErrorCode themselves.
        WriteOutput(LogLev.Err, Message)
    End Sub

    Public Sub WriteOutput(ByVal msg As String)
        WriteOutput(LogLev.Output, msg)
    End Sub

    ''' <summary>
    ''' Every output helper ends here, so the level passed in alone decides how LogUtility handles
    ''' the message.
    ''' </summary>
    Public Sub WriteOutput(ByVal loglevel As LogLev, ByVal msg As String)
        LogUtility.Log(loglevel, msg)
    End Sub

    ' *****************************************
    ' *             ENDPROGRAM SUB
    ' *
    ' * Performs necessary cleanup functions 
    ' *****************************************
    Public Sub EndProgram()
        ' A failed delete is only logged and leaves ErrorCode unchanged, so the exit code reflects
        ' the backup itself.
        WriteDebug("Deleting temp directory")
        Try
            ' If sTempDir is still empty, Exists returns False and nothing is deleted.
            If System.IO.Directory.Exists(sTempDir) Then
                System.IO.Directory.Delete(sTempDir, True)
            End If
        Catch ex As Exception
            WriteError("Error deleting temporary directory '" & sTempDir & "': " & ex.Message)
        End Try
    End Sub

    ' *****************************************
    ' *    GETINFOFROMREGISTRY FUNCTION       *
    ' *****************************************
    Public Function GetInfoFromRegistry() As Boolean

        ' Overwrites the built-in defaults with this machine's values; any exception, such as a
        ' missing service key, fails the whole call and Main stops. Example: MySQLDir C:\db gives
        ' sDBLocation C:\db\ and sDBDataLocation C:\db\data\.
        Try
            Dim Key As String

            ' Get the mysql directory location
            Key = RegUtility.GetSILRegValue("MySQLDir")
            If Right(Key, 1) <> "\" Then
                Key = Key + "\"
            End If
            sDBLocation = Key
            Key = Key & "data\"
            sDBDataLocation = Key

            ' Get the DSN
            Key = RegUtility.GetSILRegValue("DSN")
            sDSN = Key

            ' Get the dmznonwebdir
            Key = SystemSettings.NonWebRoot
            sDMZNonWebDir = Key

            ' Get the dmzfilesdir
            Key = SystemSettings.FilesBaseDir
            sDMZFilesBaseDir = Key

            ' Get the dmzwebdir
            Key = SystemSettings.WebRoot()


            sDMZWebDir = Key

            'Get the path from the services list
            Dim ImagePath As String
            ImagePath = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\ValvoVexDMZFTP").GetValue("ImagePath")
            ' Quotes are stripped only when the image path both starts and ends with one.
            ' sDMZProgramFilesDir then becomes the folder holding the service executable, for
            ' example C:\P for C:\P\svc.exe.
            If ImagePath.StartsWith("""") AndAlso ImagePath.EndsWith("""") Then
                ImagePath = ImagePath.Substring(1, ImagePath.Length - 2)
            End If
            sDMZProgramFilesDir = (New FileInfo(ImagePath)).Directory.FullName
        Catch ex As Exception
            WriteError("Error reading registry: " & ex.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True
    End Function

    ' ********************************************
    ' *           PROCESSMACROS FUNCTION
    ' *
    ' * str - Input string
    ' *
    ' * Parses through str for macro names in 
    ' * square brackets and replaces them with
    ' * current data
    ' * Currently works for names:
    ' *   YYYY  - Four-character year
    ' *   MM    - Two-character month (leading zero)
    ' *   DD    - Two-character day of month (leading zero)
    ' *   HH    - Two-character hour (leading zero)
    ' * 
    ' *******************************************
    Public Function ProcessMacros(ByVal str As String) As String
        ' Check if we have any macros
        If InStr(str, "[") > 0 Then
            ' Each bracketed token is matched lazily, lowercased and replaced wherever it occurs,
            ' using one shared timestamp so all tokens agree. Besides the names in the header, tt
            ' gives minutes and ss seconds, while mm is always the month, and an unrecognized
            ' token such as [foo] becomes an empty string. Example: with month 3, day 7, hour 9
            ' and minute 5, [MM][DD]_[HH][TT] becomes 0307_0905; the year is not padded.
            Dim rx As New Regex("\[(.*?)\]", RegexOptions.IgnoreCase)
            Dim mc As MatchCollection
            Dim m As Match
            Dim repstr As String
            Dim matchstr As String

            ' Current time (and zero padder) used for replacements
            Dim targetTime As DateTime = DateTime.Now
            Dim zeroPad As Char = Char.Parse("0")

            If rx.IsMatch(str) Then
                mc = rx.Matches(str)
                For Each m In mc
                    matchstr = LCase(m.Groups(1).Value)

                    repstr = String.Empty

                    ' Now do a case statement
                    Select Case matchstr
                        Case "yyyy"
                            repstr = targetTime.Year.ToString
                        Case "mm"
                            repstr = targetTime.Month.ToString.PadLeft(2, zeroPad)
                        Case "dd"
                            repstr = targetTime.Day.ToString.PadLeft(2, zeroPad)
                        Case "hh"
                            repstr = targetTime.Hour.ToString.PadLeft(2, zeroPad)
                        Case "tt"
                            repstr = targetTime.Minute.ToString.PadLeft(2, zeroPad)
                        Case "ss"
                            repstr = targetTime.Second.ToString.PadLeft(2, zeroPad)
                    End Select

                    ' The pattern is built from the lowercased token and matched
                    ' case-insensitively, so [MM] and [mm] are both replaced in one pass, and
                    ' later matches of the same token find nothing left to replace.
                    str = New Regex("\[" & matchstr & "\]", RegexOptions.IgnoreCase).Replace(str, repstr)
                Next
            End If
        End If
        Return str
    End Function

    Public Function GetFileSystemType() As FilesystemTypes
        ' The registry value must be an exact FilesystemTypes member name, since this Enum.Parse
        ' overload is case-sensitive; when the value is absent, the LocalDirectories default is
        ' used.
        Return [Enum].Parse(GetType(FilesystemTypes), RegUtility.GetSILRegValueDef("FilesystemType", FilesystemTypes.LocalDirectories.ToString))
    End Function

End Module

Imports System.IO
Imports Microsoft.Win32
Imports ValvoVex.DMZ.Core
Imports System.Security.Cryptography
Imports ValvoVex.DMZ.Core.Data
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data

Partial Module DMZRestore
    ' RestoreRegistry
    Function RestoreRegistry() As Boolean
        Dim strKey As String
        Dim reader As StreamReader
        Dim writer As StreamWriter
        Dim regCounter As Integer
        Dim LicensingRestoreBuffer As String = String.Empty

        Try
            '********************************
            '* Restore registry properties
            '********************************
            For Each strKey In Directory.GetFiles(sTempDir & "\Registry")
                '***************************
                '* Modify properties
                '***************************
                If Not bRestoreDatabaseSettings Then
                    ' Open key file for reading and new key file for writing
                    reader = New StreamReader(strKey)
                    ' Example: "siLock.reg" is rewritten as "siLock-new.reg". GetFiles already
                    ' returned its array, so these new files are not visited by this loop.
                    strKey = strKey.Substring(0, strKey.LastIndexOf(".")) & "-new.reg"
                    writer = New StreamWriter(strKey)

                    ' only write the lines we want out.
                    While Not reader.EndOfStream
                        LicensingRestoreBuffer = reader.ReadLine

                        ' get rid of certain entries.
                        If String.Equals(LicensingRestoreBuffer, "[HKEY_LOCAL_MACHINE\SOFTWARE\Standard Networks\siLock]", StringComparison.OrdinalIgnoreCase) Then
                            ' Get rid of "DBEngine", "DSN", "MySQLValvovexPW", and "MySQLRootPW" values
                            writer.WriteLine(LicensingRestoreBuffer)
                            ' The main siLock section ends at its first blank line. That line is
                            ' written out, and then the outer loop takes over again. The
                            ' connection values are dropped so the target keeps its own database
                            ' connection.
                            While (Not reader.EndOfStream) AndAlso LicensingRestoreBuffer <> String.Empty
                                LicensingRestoreBuffer = reader.ReadLine
                                If (LicensingRestoreBuffer.StartsWith("""DBEngine""=")) _
                                        OrElse (LicensingRestoreBuffer.StartsWith("""DSN""=")) _
                                        OrElse (LicensingRestoreBuffer.StartsWith("""MySQLValvovexPW""=")) _
                                        OrElse (LicensingRestoreBuffer.StartsWith("""MySQLRootPW""=")) Then

                                    'get rid of it
                                Else
                                    writer.WriteLine(LicensingRestoreBuffer)
                                End If
                            End While
                        ElseIf String.Equals(LicensingRestoreBuffer, "[HKEY_LOCAL_MACHINE\SOFTWARE\Standard Networks\siLock\MySQL]", StringComparison.OrdinalIgnoreCase) _
                                OrElse String.Equals(LicensingRestoreBuffer, "[HKEY_LOCAL_MACHINE\SOFTWARE\Standard Networks\siLock\SQLServer]", StringComparison.OrdinalIgnoreCase) Then
                            ' get rid of entire section
                            Do
                                If reader.EndOfStream Then
                                    Exit Do
                                End If
                                LicensingRestoreBuffer = reader.ReadLine
                            Loop Until LicensingRestoreBuffer = String.Empty
                        Else
                            ' If it is not in the MySQL or MSDE tree for the siLock HKLM tree 
                            ' Then write it
                            writer.WriteLine(LicensingRestoreBuffer)
                        End If
                    End While

                    ' Close our Reader and Writer to flush the contents to disk
                    ' disabling the buffered stream causes an error, so we'll have to make do.
                    reader.Close()
                    writer.Close()
                End If

                WriteDebug("Calling regedit with registry file '" & strKey & "'")

                ' Run registry file, the /S means silent
                Shell("regedit /S """ & strKey & """", vbHide, True)
            Next

            Try
                ' Increment the update count
                Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Standard Networks\siLock", True)
                ' A missing value converts to 0, so the counter becomes 1. Any failure, such as a
                ' missing key, is ignored and does not fail the restore.
                regCounter = CType(regKey.GetValue("Update"), Integer)
                regKey.SetValue("Update", regCounter + 1)
            Catch ex2 As Exception
            End Try

        Catch regErr As Exception
            WriteError("Error restoring registry keys: " & regErr.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True
    End Function


    ' RestoreDatabase
    Function RestoreDatabase() As Boolean
        ' Runs ODBC restore process to restore database
        Dim retval As Boolean = True
        If (File.Exists(sTempDir & "\Database\ValvoVexDMZ_Database.sql")) Then
            WriteDebug("Restoring database from dump file 'ValvoVexDMZ_Database.sql")
            ' perform backup. Opening with "OpenText" will generate a FileOpen exception if the file can't be opened
            Dim reader As TextReader
            Try
                reader = File.OpenText(sTempDir & "\Database\ValvoVexDMZ_Database.sql")
            Catch x As Exception
                WriteError("Error opening database dump file: " & x.Message)
                ErrorCode = 1
                Return False
            End Try

            ' Now read file in from TempDir and attempt to restore to the database.
            ' mysql --user=<user> --password=<password> <database> < backupfile (--password is not set when no password is set)
            Dim strCmd As String = "--user=" & sDBUsername
            ' --password is left out when empty; the client would otherwise wait for a password to
            ' be entered.
            If sDBPassword <> String.Empty Then
                strCmd = strCmd & " --password=" & sDBPassword
            End If
            strCmd = strCmd & " " & sDBName

            Using p As New Process()
                ' Configure the process using the StartInfo properties.
                With p.StartInfo
                    'The filename for the Process's start info is the path of the mysql command
                    .FileName = Path.Combine(Path.Combine(sDBLocation, "bin"), "mysql")
                    .Arguments = strCmd
                    .WindowStyle = ProcessWindowStyle.Hidden
                    .UseShellExecute = False
                    .RedirectStandardInput = True
                    .RedirectStandardError = True

                    WriteDebug("MySQL command: " & .FileName & " " & .Arguments.Replace("--password=" & sDBPassword, "--password=(suppressed)"))
                End With
                p.Start()
                Dim errTask As System.Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
                WriteDebug("Writing database dump file to MySQL client process")

                ' write lines to standard input
                Dim strLine As String
                ' The dump is streamed line by line to the client's stdin. The final WriteLine of
                ' Nothing only adds an empty line.
                Do
                    strLine = reader.ReadLine()
                    p.StandardInput.WriteLine(strLine)
                Loop Until strLine Is Nothing
                ' Closing stdin signals end of input; the client does not exit until it is closed.
                p.StandardInput.Close()

                p.WaitForExit()
                WriteDebug("MySQL command exited with code " & CStr(p.ExitCode))
                ' Only exit codes above zero count as failure; stderr, drained from the start, is shown
                ' only in that case.
                If (p.ExitCode > 0) Then
                    WriteError("MySQL returned non-zero error code " & p.ExitCode())
                    WriteError("MySQL error output:" & Environment.NewLine & errTask.Result)
                    ErrorCode = 1
                    retval = False
                End If
            End Using

            reader.Close()
        Else
            WriteError("Error restoring database: Unable to find database dump file")
            ErrorCode = 1
            Return False
        End If
        Return retval
    End Function

    ' RestoreDatabaseFiles
    ' Restores Folders.* and sqlite.ddb, taking care of different file extensions
    Function RestoreDatabaseFiles() As Boolean
        Try
            Dim strFilename As String
            Dim FileObj As FileInfo
            For Each strFilename In Directory.GetFiles(sTempDir & "\Database")
                FileObj = New FileInfo(strFilename)
                WriteDebug("Restoring database file " & strFilename & " to " & sDBDataLocation & "\" & sDBName & "\" & FileObj.Name)
                ' Every file in the backup Database directory overwrites its namesake. Main only
                ' calls this while MySQL is stopped.
                FileObj.CopyTo(sDBDataLocation & "\" & sDBName & "\" & FileObj.Name, True)
            Next
        Catch x As Exception
            WriteError("Error restoring database: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True
    End Function

    ' RestoreFilesystem
    Function RestoreFilesystem() As Boolean
        Dim destDir As DirectoryInfo
        Dim sourceDir As DirectoryInfo

        ' For Azure Blobs storage, nothing is copied locally and the step counts as successful.
        If GetFileSystemType() = FilesystemTypes.AzureBlobs Then
            WriteOutput("Follow the instructions to restore your Azure Blobs storage: http://www.contoso.example/Transfer2019/BlobBackupAzCopy")
            Return True
        End If

        destDir = New DirectoryInfo(sDMZFilesBaseDir)
        sourceDir = New DirectoryInfo(sTempDir & "\FileSystem")

        ' Recursively restore all files
        Try
            RestoreSubdirs(destDir, sourceDir)
        Catch x As Exception
            WriteError("Error restoring filesystem: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True
    End Function

    ' RestoreSubdirs
    Sub RestoreSubdirs(ByRef oDMZDir As DirectoryInfo, ByRef oBKUPDir As DirectoryInfo)
        Dim bkupDirInfo As DirectoryInfo
        Dim fileInfo As FileInfo
        Dim dmzDirInfo As DirectoryInfo

        WriteDebug("Restoring " & oBKUPDir.FullName & " to " & oDMZDir.FullName)

        ' Process all directories recursively
        For Each bkupDirInfo In oBKUPDir.GetDirectories()
            ' get new directory path (if it exists already, don't attempt to recreate it)
            If Directory.Exists(oDMZDir.FullName & "\" & bkupDirInfo.Name) = False Then
                dmzDirInfo = oDMZDir.CreateSubdirectory(bkupDirInfo.Name)
            Else
                dmzDirInfo = New DirectoryInfo(oDMZDir.FullName & "\" & bkupDirInfo.Name)
            End If

            ' restore all files
            For Each fileInfo In bkupDirInfo.GetFiles()
                ' With --without-files, the directory tree is still rebuilt, but only SH, LH and
                ' .efx files are copied.
                If bIncludeFiles Or fileInfo.Name = "SH" Or fileInfo.Name = "LH" Or fileInfo.Extension.ToLower = ".efx" Then
                    fileInfo.CopyTo(dmzDirInfo.FullName & "\" & fileInfo.Name, True)
                End If
            Next

            'process all subdirectories
            RestoreSubdirs(dmzDirInfo, bkupDirInfo)
        Next
    End Sub

    ' RestorePassDict
    Function RestorePassDict() As Boolean
        ' Restore passdict.txt from PassDict archive directory to filesystem. Straight copy
        Try
            If (File.Exists(sTempDir & "\PassDict\" & sPassDictName)) Then
                File.Copy(sTempDir & "\PassDict\" & sPassDictName, sDMZNonWebDir & "\" & sPassDictName, True)
            End If
        Catch x As Exception
            WriteError("Error restoring password dictionary file: " & x.Message)
            Return False
        End Try

        Return True
    End Function


    ' RestoreImages
    Function RestoreImages() As Boolean
        ' Restore logo images from Images archive directory to the web images directory
        Dim oDMZImagesDir As DirectoryInfo = New DirectoryInfo(sDMZWebDir & "\images")
        Dim oRestoreImagesDir As DirectoryInfo = New DirectoryInfo(sTempDir & "\Images")
        Try
            RestoreAllInDir(oDMZImagesDir, oRestoreImagesDir)
        Catch x As Exception
            WriteError("Error restoring images: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True
    End Function


    ' RestoreAllInDir
    Sub RestoreAllInDir(ByRef oDMZDir As DirectoryInfo, ByRef oBKUPDir As DirectoryInfo)
        Dim strPath As String
        Dim bkupFileInfo As FileInfo
        Dim bkupDirInfo As DirectoryInfo
        Dim dmzDirInfo As DirectoryInfo

        strPath = oDMZDir.FullName
        If Right(strPath, 1) <> "\" Then strPath = strPath & "\"

        WriteDebug("Restoring " & oBKUPDir.FullName & " to " & oDMZDir.FullName)

        ' Files are overwritten, and missing subdirectories are created on the way down.
        For Each bkupFileInfo In oBKUPDir.GetFiles()
            bkupFileInfo.CopyTo(strPath & bkupFileInfo.Name, True)
        Next

        ' Recursively process all subdirectories
        For Each bkupDirInfo In oBKUPDir.GetDirectories()
            If Directory.Exists(strPath & bkupDirInfo.Name) = True Then
                ' move to next subdirectory
                dmzDirInfo = New DirectoryInfo(strPath & bkupDirInfo.Name)
                RestoreAllInDir(dmzDirInfo, bkupDirInfo)
            Else
                ' MissingDir: create it using .CreateSubDir()
                dmzDirInfo = oDMZDir.CreateSubdirectory(bkupDirInfo.Name)
                RestoreAllInDir(dmzDirInfo, bkupDirInfo)
            End If
        Next

    End Sub

    ' RestoreStylesheets
    Function RestoreStylesheets() As Boolean
        ' Restore custom stylesheets from Stylesheets archive directory to filesystem
        Dim oRestoreDirInfo As DirectoryInfo
        Dim oStylesheetFileInfo As FileInfo

        ' Get the files using the temp directory...
        oRestoreDirInfo = New DirectoryInfo(sTempDir & "\Stylesheets")

        Try
            ' Copy all files to the templates directory, no need to check if files belong to each customer.
            For Each oStylesheetFileInfo In oRestoreDirInfo.GetFiles
                WriteDebug("Restoring " & oStylesheetFileInfo.FullName & " to " & sDMZWebDir & "\templates\" & oStylesheetFileInfo.Name)
                oStylesheetFileInfo.CopyTo(sDMZWebDir & "\templates\" & oStylesheetFileInfo.Name, True)
            Next

        Catch x As Exception
            WriteError("Error restoring custom stylesheets: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True
    End Function


    ' RestoreTemplates
    Function RestoreTemplates() As Boolean
        ' Restore custom templates from Templates archive directory to filesystem
        Dim oRestoreDirInfo As DirectoryInfo
        Dim oRestoreSubDirInfo As DirectoryInfo
        Dim oStylesheetFileInfo As FileInfo
        Dim oDMZTemplateDirInfo As DirectoryInfo

        ' Get the templates files using the temp directory...
        oRestoreDirInfo = New DirectoryInfo(sTempDir & "\Templates")
        oDMZTemplateDirInfo = New DirectoryInfo(sDMZWebDir & "\templates")

        Try
            ' First, root-level files: Don't veer into subdirs to be consistent with upgrade
            For Each oStylesheetFileInfo In oRestoreDirInfo.GetFiles
                WriteDebug("Restoring " & oStylesheetFileInfo.FullName & " to " & oDMZTemplateDirInfo.FullName & "\" & oStylesheetFileInfo.Name)
                oStylesheetFileInfo.CopyTo(oDMZTemplateDirInfo.FullName & "\" & oStylesheetFileInfo.Name, True)
            Next
        Catch x As Exception
            WriteError("Error restoring custom stylesheets: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        ' Subdirectories are handled in a second pass so that their failures are reported under
        ' their own message.
        Try
            For Each oRestoreSubDirInfo In oRestoreDirInfo.GetDirectories
                RestoreAllInDir(oDMZTemplateDirInfo.CreateSubdirectory(oRestoreSubDirInfo.Name), oRestoreSubDirInfo)
            Next
        Catch x As Exception
            WriteError("Error restoring custom templates: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True
    End Function


    ' RestoreCerts
    Function RestoreCerts() As Boolean
        Dim DMZCertificateDirectory As String

        ' Restore SSL certificates from Certs archive directory to filesystem
        Dim oRestoreDirInfo As DirectoryInfo
        Dim oCertFileInfo As FileInfo

        ' Get the files using the temp directory...
        oRestoreDirInfo = New DirectoryInfo(sTempDir & "\Certs")

        ' Determine DMZ processing dir
        DMZCertificateDirectory = sDMZNonWebDir & "\Certs\C" & Right("000" & sResilNode, 3)

        ' If the directory isn't there, create it as we are the one moving the files!
        If Directory.Exists(DMZCertificateDirectory) = False Then
            Try
                Directory.CreateDirectory(DMZCertificateDirectory)
            Catch x As Exception
                ' A failure to create the folder is only logged; the check below then skips the
                ' certificates.
                WriteError("Error adding missing SSL cert processing folder: " & x.Message)
            End Try
        End If

        ' Now copy the cert files...
        If (Directory.Exists(DMZCertificateDirectory) = True) Then
            Dim CertsRemaining, Loop2 As Integer
            Try
                ' First copy all the new files over
                For Each oCertFileInfo In oRestoreDirInfo.GetFiles
                    WriteDebug("Restoring " & oCertFileInfo.Name)
                    oCertFileInfo.CopyTo(DMZCertificateDirectory & "\" & oCertFileInfo.Name, True)
                Next

                ' Now wait for the filenames to clear out
                CertsRemaining = 0
                Loop2 = 0
                ' Another process is expected to take the files out of the folder. There are at
                ' most 11 checks, sleeping one second after each check that still finds files.
                Do
                    CertsRemaining = Directory.GetFiles(DMZCertificateDirectory).Length()
                    Loop2 = Loop2 + 1
                    If CertsRemaining > 0 Then
                        WriteDebug(String.Format("Waiting for certs to be processed; {0} cert(s) remaining, loop {1} of {2}", CertsRemaining, Loop2, 10))
                        System.Threading.Thread.Sleep(1000)
                    End If
                Loop While (CertsRemaining > 0) And (Loop2 <= 10)

                ' A timeout is logged but does not set ErrorCode, and the step still returns True.
                If CertsRemaining > 0 Then
                    WriteError("Certs did not appear to be processed. Is the ValvoVex Transfer Helper service running?")
                End If

            Catch x As Exception
                WriteError("Error restoring SSL certificates: " & x.Message)
                ErrorCode = 1
                Return False
            End Try
        Else
            WriteOutput("SSL certificate processing folder '" & DMZCertificateDirectory & "' does not exist - skipping SSL certificate restore")
        End If

        Return True
    End Function


    ' RestoreMobile
    Function RestoreMobile() As Boolean
        ' Restore Mobile from Mobile archive directory to filesystem
        Dim mobileService As ServiceProcess.ServiceController
        mobileService = New ServiceProcess.ServiceController(sMobileServiceName)

        ' Stop the Mobile service if it's running, failure to delete the tomcat directory will be reported
        If mobileService.Status = ServiceProcess.ServiceControllerStatus.Running Then
            Try
                mobileService.Stop()
                mobileService.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 30))
            Catch x As Exception
                WriteError("Error stopping Mobile service: " & x.Message)
                ErrorCode = 1
                Return False
            End Try
        End If

        ' Restore the mobile Tomcat directory
        Try
            ' With overwrite set to True, the backup is merged into the live Tomcat directory, and
            ' files that exist only on the target are kept.
            My.Computer.FileSystem.CopyDirectory(sMobileTomcatRestoreDir, sMobileTomcatDir, True)
        Catch x As Exception
            WriteError("Error restoring Mobile Tomcat directory: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        ' Start the Mobile service
        Try
            mobileService.Start()
            mobileService.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, New TimeSpan(0, 0, 30))
        Catch x As Exception
            WriteError("Error starting Mobile service: " & x.Message)
            ErrorCode = 1
            Return False
        End Try

        Return True
    End Function

End Module

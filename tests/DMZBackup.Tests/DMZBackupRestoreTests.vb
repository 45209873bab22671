Imports MySql.Data.MySqlClient

' Needs the database vvdmz_bkp that setup.sh prepares (the server's tables, user vvdmz). The programs
' run as a set-up server would: their settings in a private Mono registry store (MONO_REGISTRY_PATH),
' the archivers in <NonWeb>/Util (Debian's 7z), mysqldump/mysql from MySQLDir, and regedit (the
' stubs/Regedit stand-in) on the PATH.
Public Class DMZBackupRestoreTests

    Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Shared ReadOnly Root As String = Path.Combine(Bin, "server-038")

    Private Shared Function Run(file As String, args As String) As String
        Dim psi As New ProcessStartInfo(file, args)
        psi.WorkingDirectory = Root
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Root, "registry")
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("PATH") = Path.Combine(Root, "bin") & ":" & Environment.GetEnvironmentVariable("PATH")
        Dim exitCode As Integer
        Dim output = TestProgram.Run(psi, exitCode)
        Return "exit " & exitCode & vbLf & output
    End Function

    Private Shared Sub WriteKey(key As String, ParamArray nameValues As String())
        TestProgram.WriteRegistryKey(Path.Combine(Root, "registry"), key, nameValues)
    End Sub

    <Fact>
    Public Sub Backup_ThenWipe_ThenRestore_BringsBackOrganizationsRowsFilesAndSettings_ButKeepsTheDatabaseSettings()
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
        Dim nonWeb = Path.Combine(Root, "nonweb"), web = Path.Combine(Root, "web"), files = Path.Combine(nonWeb, "Files")
        For Each d In {Path.Combine(nonWeb, "Util"), Path.Combine(web, "images"), Path.Combine(web, "templates"), Path.Combine(Root, "bin")}
            Directory.CreateDirectory(d)
        Next
        For Each link In {"7z", "7z.exe"}
            Run("ln", "-s /usr/bin/7z " & Path.Combine(nonWeb, "Util", link))
        Next
        File.Copy(Path.Combine(Bin, "regedit.exe"), Path.Combine(Root, "bin", "regedit"))
        Run("chmod", "+x " & Path.Combine(Root, "bin", "regedit"))
        WriteKey("SOFTWARE\Standard Networks\siLock", "DSN", "vvdmzbkp", "DBEngine", "MySQL", "MySQLDir", "/usr",
                 "NonWebBaseDir", nonWeb, "WebBaseDir", web, "SessionTimeout", "30")
        WriteKey("SOFTWARE\Standard Networks\siLock\Options", "Banner", "Say ""hi"" \o/")
        WriteKey("SOFTWARE\Standard Networks\siLock\SQLServer", "Server", "backed-up-sql")
        WriteKey("SOFTWARE\ODBC\ODBC.INI\vvdmzbkp", "Server", "localhost", "Database", "vvdmz_bkp", "UID", "vvdmz")
        WriteKey("SYSTEM\CurrentControlSet\Services\ValvoVexDMZFTP", "ImagePath", """" & Path.Combine(Root, "prog", "ftpsvc.exe") & """")

        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz_bkp;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"institutions", "folders", "files"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name) VALUES (3801,'Org One'),(3802,'Org Two')")
            Exec(conn, "INSERT INTO folders (ID,InstID,FolderPath,FolderType) VALUES (11,3801,'/Home',4),(12,3802,'/Home',4)")
            Exec(conn, "INSERT INTO files (ID,InstID,FolderID,OriginalFilename) VALUES (21,3801,11,'a.txt'),(22,3801,11,'b.txt'),(23,3802,12,'c.txt')")
            For Each f In {"3801/11/21", "3801/11/22", "3802/12/23"}
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(files, f)))
                File.WriteAllText(Path.Combine(files, f), "content " & f)
            Next
            File.WriteAllText(Path.Combine(web, "images", "logo3801.gif"), "GIF")
            Dim dataDir = CStr(Exec(conn, "SELECT @@datadir"))
            Dim archive = Path.Combine(Root, "backup.7z")

            Dim output = Run("mono", Path.Combine(Bin, "DMZBackup.exe") & " --without-certs --with-files --backup-database-settings --dbdatalocation=" & dataDir & " --output=" & archive)
            Assert.True(output.StartsWith("exit 0") AndAlso File.Exists(archive), output)

            ' Wipe the server: rows, stored files, logo and a setting.
            For Each t In {"institutions", "folders", "files"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Directory.Delete(files, True)
            Directory.CreateDirectory(files)
            File.Delete(Path.Combine(web, "images", "logo3801.gif"))
            WriteKey("SOFTWARE\Standard Networks\siLock", "DSN", "vvdmzbkp", "DBEngine", "MySQL", "MySQLDir", "/usr",
                     "NonWebBaseDir", nonWeb, "WebBaseDir", web)
            Directory.Delete(Path.Combine(Root, "registry", "LocalMachine", "software", "standard networks", "silock", "options"), True)
            WriteKey("SOFTWARE\Standard Networks\siLock\SQLServer", "Server", "this-servers-sql")

            output = Run("mono", Path.Combine(Bin, "DMZRestore.exe") & " " & archive)
            Assert.True(output.StartsWith("exit 0"), output)
            Assert.Equal("3801:Org One,3802:Org Two", CStr(Exec(conn, "SELECT GROUP_CONCAT(ID,':',Name ORDER BY ID) FROM institutions")))
            Assert.Equal("21,22,23", CStr(Exec(conn, "SELECT GROUP_CONCAT(ID ORDER BY ID) FROM files")))
            For Each f In {"3801/11/21", "3801/11/22", "3802/12/23"}
                Assert.Equal("content " & f, File.ReadAllText(Path.Combine(files, f)))
            Next
            Assert.True(File.Exists(Path.Combine(web, "images", "logo3801.gif")))
            Dim silValues = File.ReadAllText(Path.Combine(Root, "registry", "LocalMachine", "software", "standard networks", "silock", "values.xml"))
            Assert.Contains("SessionTimeout", silValues)
            Dim optionValues = File.ReadAllText(Path.Combine(Root, "registry", "LocalMachine", "software", "standard networks", "silock", "options", "values.xml"))
            Assert.Contains("Say &quot;hi&quot; \o/", optionValues)
            ' The backup holds the database settings, but without --restore-database-settings the
            ' server keeps its own.
            Dim sqlServerValues = File.ReadAllText(Path.Combine(Root, "registry", "LocalMachine", "software", "standard networks", "silock", "sqlserver", "values.xml"))
            Assert.Contains(">this-servers-sql<", sqlServerValues)
        End Using
    End Sub

End Class

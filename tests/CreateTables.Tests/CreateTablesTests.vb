Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (MariaDB, database
' vvdmz_test with user vvdmz, DSN vvdmz_test in the registry).
Public Class CreateTablesTests

    Private Shared ReadOnly NonWebDir As String = Path.Combine(Path.GetTempPath(), "vvdmz-createtables")
    Private Shared ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Function Open() As MySqlConnection
        Dim conn As New MySqlConnection("Server=localhost;Database=vvdmz_test;Uid=vvdmz;Pwd=;SslMode=None;")
        conn.Open()
        Return conn
    End Function

    Private Shared Function Scalar(conn As MySqlConnection, sql As String) As Object
        Using cmd As New MySqlCommand(sql, conn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Empties the test database and the program's folder.</summary>
    Private Shared Sub FreshServer()
        Using conn = Open()
            Scalar(conn, "DROP DATABASE vvdmz_test")
            Scalar(conn, "CREATE DATABASE vvdmz_test")
        End Using
        If Directory.Exists(NonWebDir) Then Directory.Delete(NonWebDir, True)
        Directory.CreateDirectory(Path.Combine(NonWebDir, "InstallScripts"))
        Directory.CreateDirectory(Path.Combine(NonWebDir, "Scheduler"))
    End Sub

    ''' <summary>
    ''' Runs CreateTables.exe under Mono from its own folder and returns its output. inittables
    ''' records its NonWebDir in the registry; the server's value is put back afterwards.
    ''' </summary>
    Private Shared Function RunCreateTables(mode As String) As String
        Dim silKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Standard Networks\siLock")
        Dim serverNonWeb = silKey.GetValue("NonWebBaseDir")
        Try
            Return RunCreateTablesProcess(mode)
        Finally
            If serverNonWeb IsNot Nothing Then silKey.SetValue("NonWebBaseDir", serverNonWeb)
        End Try
    End Function

    Private Shared Function RunCreateTablesProcess(mode As String) As String
        Return TestProgram.RunMono(BinDir, "CreateTables.exe", String.Join(" ", {NonWebDir, "vvdmz_test", "MySQL", "Adm1nPass!", """""", Path.Combine(NonWebDir, "wwwroot"), mode, "admin"}))
    End Function

    <Fact>
    Public Sub InitTables_CreatesTheDatabaseWithOrgZero_AndStopsAtTheUnlicensedSysAdminPassword()
        FreshServer()
        Dim output = RunCreateTables("inittables")
        Using conn = Open()
            Assert.True(CLng(Scalar(conn, "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_SCHEMA='vvdmz_test'")) > 30, output)
            Assert.Equal("(System)", CStr(Scalar(conn, "SELECT Name FROM institutions WHERE ID=0")))
            Assert.Equal(9L, CLng(Scalar(conn, "SELECT COUNT(*) FROM filetypes")))
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT COUNT(*) FROM hostpermits WHERE InstID=10 AND PermitID=16")))
            Assert.True(CLng(Scalar(conn, "SELECT COUNT(*) FROM schemes")) > 0, output)
            ' Password hashes need the organization key, which the crypto layer makes only with a licence.
            Assert.Equal(0L, CLng(Scalar(conn, "SELECT COUNT(*) FROM users")))
        End Using
        Assert.Contains("Unable to hash the password of admin", File.ReadAllText(Path.Combine(NonWebDir, "InstallScripts", "Errors")))
    End Sub

    <Fact>
    Public Sub NoInitTables_UpgradesACreatedDatabase()
        FreshServer()
        RunCreateTables("inittables")
        File.Delete(Path.Combine(NonWebDir, "InstallScripts", "Errors"))
        Dim output = RunCreateTables("noinittables")
        Assert.True(File.Exists(Path.Combine(NonWebDir, "InstallScripts", "Success")), output)
        Assert.False(File.Exists(Path.Combine(NonWebDir, "InstallScripts", "Errors")), output)
        Using conn = Open()
            Assert.Equal(9L, CLng(Scalar(conn, "SELECT COUNT(*) FROM filetypes")))
            Assert.Equal(1L, CLng(Scalar(conn, "SELECT COUNT(*) FROM hostpermits WHERE InstID=10 AND PermitID=16")))
            Assert.NotEqual("", CStr(Scalar(conn, "SELECT ConversionScriptsRun FROM systemsettings")))
        End Using
    End Sub

End Class

Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (its MySQLDir holds
' bin/ and data/, the server's data folder).
Public Class DBSpaceUsedTests

    <Fact>
    Public Sub Service_CountsTheDataFolderOfMySQLDir_AsTheDatabasesSpace()
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            Dim lastId = CLng(Exec(conn, "SELECT IFNULL(MAX(ID),0) FROM sysstats"))
            ' The server's settings, with the folder sizes counted on every pass.
            Dim registry = Path.Combine(Path.GetTempPath(), "vvdmz-dbspace-" & Guid.NewGuid().ToString("N"))
            FileIO.FileSystem.CopyDirectory("/etc/mono/registry", registry)
            Dim silValues = Path.Combine(registry, "LocalMachine", "software", "standard networks", "silock", "values.xml")
            File.WriteAllText(silValues, File.ReadAllText(silValues).Replace("</values>", "<value name=""SysStatsSkipByteCountEvery"" type=""string"">1</value></values>"))
            Dim psi As New ProcessStartInfo("mono-service", "--no-daemon -l:" & registry & ".lock SysStat.exe")
            psi.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
            psi.UseShellExecute = False
            psi.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
            Dim used As Object = Nothing
            Using p = Process.Start(psi)
                Dim deadline = Date.Now.AddSeconds(90)
                While used Is Nothing AndAlso Date.Now < deadline AndAlso Not p.HasExited
                    Threading.Thread.Sleep(1000)
                    used = Exec(conn, "SELECT DBSpaceUsed FROM sysstats WHERE ID > " & lastId & " ORDER BY ID LIMIT 1")
                End While
                If Not p.HasExited Then Process.Start("kill", p.Id.ToString()).WaitForExit()
                If Not p.WaitForExit(20000) Then p.Kill()
            End Using
            Directory.Delete(registry, True)

            Dim dataDir = CStr(Exec(conn, "SELECT @@datadir"))
            Dim dataBytes = New DirectoryInfo(dataDir).EnumerateFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length)
            Assert.NotNull(used)
            Assert.InRange(CLng(used), dataBytes \ 2, dataBytes * 2)
        End Using
    End Sub

End Class

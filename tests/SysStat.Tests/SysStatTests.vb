Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz with the
' tables from 043, its registry settings).
Public Class SysStatTests

    <Fact>
    Public Sub Service_WritesAStatsRowEachPass_AndDropsRowsPastTheRetention()
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            Exec(conn, "INSERT INTO sysstats (StatTime,ResilNode) VALUES (TIMESTAMPADD(DAY,-40,NOW()),9009)")
            Dim lastId = CLng(Exec(conn, "SELECT MAX(ID) FROM sysstats"))
            ' A session last touched half an hour ago is no longer active.
            Exec(conn, "DELETE FROM activesessions WHERE SessionID='sysstat009'")
            Exec(conn, "INSERT INTO activesessions (SessionID,InstID,Username,LastTouch) VALUES ('sysstat009',0,'sysstat009',TIMESTAMPADD(MINUTE,-30,NOW()))")

            Dim lockFile = Path.Combine(Path.GetTempPath(), "vvdmz-sysstat-" & Guid.NewGuid().ToString("N") & ".lock")
            ' The server's settings, with the folder sizes (files, MySQLDir, logs) counted on every pass.
            Dim registry = Path.Combine(Path.GetTempPath(), "vvdmz-sysstat-registry")
            If Directory.Exists(registry) Then Directory.Delete(registry, True)
            FileIO.FileSystem.CopyDirectory("/etc/mono/registry", registry)
            Dim silValues = Path.Combine(registry, "LocalMachine", "software", "standard networks", "silock", "values.xml")
            File.WriteAllText(silValues, File.ReadAllText(silValues).Replace("</values>", "<value name=""SysStatsSkipByteCountEvery"" type=""string"">1</value></values>"))
            Dim psi As New ProcessStartInfo("mono-service", "--no-daemon -l:" & lockFile & " SysStat.exe")
            psi.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
            psi.UseShellExecute = False
            psi.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            Dim rows As Long = 0
            Using p = Process.Start(psi)
                Dim outText = p.StandardOutput.ReadToEndAsync()
                Dim errText = p.StandardError.ReadToEndAsync()
                Dim deadline = Date.Now.AddSeconds(90)
                While rows = 0 AndAlso Date.Now < deadline AndAlso Not p.HasExited
                    Threading.Thread.Sleep(1000)
                    rows = CLng(Exec(conn, "SELECT COUNT(*) FROM sysstats WHERE ID > " & lastId))
                End While
                ' The service stops on SIGTERM, as mono-service documents.
                If Not p.HasExited Then Process.Start("kill", p.Id.ToString()).WaitForExit()
                Dim stopped = p.WaitForExit(20000)
                If Not stopped Then p.Kill()
                Assert.True(rows > 0, outText.Result & errText.Result)
                Assert.True(stopped, "service did not stop")
            End Using

            Assert.True(CLng(Exec(conn, "SELECT FilesTotalDB FROM sysstats WHERE ID > " & lastId & " ORDER BY ID LIMIT 1")) >= 0)
            Assert.NotEqual("", CStr(Exec(conn, "SELECT FilesDriveRootPath FROM sysstats WHERE ID > " & lastId & " ORDER BY ID LIMIT 1")))
            ' The database's space is the size of MySQLDir's data folder (the set-up links it to the server's).
            Dim dataBytes = New DirectoryInfo(CStr(Exec(conn, "SELECT @@datadir"))).EnumerateFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length)
            Assert.InRange(CLng(Exec(conn, "SELECT DBSpaceUsed FROM sysstats WHERE ID > " & lastId & " ORDER BY ID LIMIT 1")), dataBytes \ 2, dataBytes * 2)
            Assert.Equal(0L, CLng(Exec(conn, "SELECT COUNT(*) FROM sysstats WHERE ResilNode=9009")))
            Assert.True(CLng(Exec(conn, "SELECT SessionsActive FROM sysstats WHERE ID > " & lastId & " ORDER BY ID LIMIT 1")) <= CLng(Exec(conn, "SELECT COUNT(*) FROM activesessions WHERE SessionID<>'sysstat009'")))
            Exec(conn, "DELETE FROM activesessions WHERE SessionID='sysstat009'")
        End Using
    End Sub

End Class

Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz, DSN in the registry).
Public Class TamperCheckTests

    Private Shared Function Run(args As String, ByRef exitCode As Integer) As String
        Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-tampercheck")
        If Directory.Exists(workDir) Then Directory.Delete(workDir, True)
        Directory.CreateDirectory(workDir)
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TamperCheck.exe") & """ " & args)
        psi.WorkingDirectory = workDir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Dim output As String
        Using p = Process.Start(psi)
            Dim errText = p.StandardError.ReadToEndAsync()
            output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            output &= errText.Result
            exitCode = p.ExitCode
        End Using
        If File.Exists(Path.Combine(workDir, "TamperCheck.ok")) Then output &= "[TamperCheck.ok written]"
        Return output
    End Function

    ' The check of each organization's hash chain needs the log hash key, which the code keeps hidden
    ' (SNIHashBuilder.Ghk) and this build does not decode: the run stops there, before any record is
    ' hashed or any chain reset, and reports no success.
    <Fact>
    Public Sub TamperCheck_StopsAtTheHiddenHashKey_WithoutPassingOrResetting()
        Dim exitCode As Integer
        Dim output = Run("-nofix", exitCode)
        Assert.Contains("orgs will be checked", output)
        Assert.Contains("SNIHashBuilder.Ghk", output)
        Assert.DoesNotContain("[TamperCheck.ok written]", output)
        Assert.DoesNotContain("Overall result", output)
        Assert.NotEqual(0, exitCode)
    End Sub

    <Fact>
    Public Sub TamperCheck_GetLock_ReportsALockHeldElsewhere()
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            Using cmd As New MySqlCommand("SELECT GET_LOCK('DMZLogLock', 5)", conn)
                Assert.Equal(1L, Convert.ToInt64(cmd.ExecuteScalar()))
            End Using
            Dim exitCode As Integer
            Dim output = Run("-getlock", exitCode)
            Assert.Contains("Failed to get DB lock!", output)
            Assert.DoesNotContain("Got DB lock OK", output)
        End Using
    End Sub

End Class

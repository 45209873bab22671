Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz, DSN in the registry).
Public Class TamperCheckTests

    Private Shared Function Run(args As String, ByRef exitCode As Integer) As String
        Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-tampercheck")
        Dim output = TestProgram.RunInFreshFolder(workDir, "TamperCheck.exe", args, exitCode)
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

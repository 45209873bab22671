' Runs InstEvent.exe as the installer does, against Mono's local event-log store in a temporary folder
' (MONO_EVENTLOG_TYPE=local:<dir>); on Windows the variable is ignored and the real event log is used.
Public Class InstEventTests

    <Fact>
    Public Sub MovesTheAuditSourceOutOfApplicationAndRegistersTheNewSources()
        Dim store As String = Path.Combine(Path.GetTempPath(), "instevent-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & store)
        Try
            EventLog.CreateEventSource("ValvoVex_DMZ_Audit", "Application")

            Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstEvent.exe")
            Dim psi As New ProcessStartInfo("mono", """" & exe & """ -log:ValvoVexTest -source:ValvoVex_DMZ_Audit -source:ValvoVex_DMZ_Helper")
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            Using p As Process = Process.Start(psi)
                Dim output As String = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Assert.Equal(0, p.ExitCode)
                Assert.Contains("End InstEvent", output)
            End Using

            Assert.Equal("ValvoVexTest", EventLog.LogNameFromSourceName("ValvoVex_DMZ_Audit", "."))
            Assert.Equal("ValvoVexTest", EventLog.LogNameFromSourceName("ValvoVex_DMZ_Helper", "."))
        Finally
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            If Directory.Exists(store) Then Directory.Delete(store, True)
        End Try
    End Sub

End Class

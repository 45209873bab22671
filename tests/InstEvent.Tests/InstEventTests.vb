' Runs InstEvent.exe as the installer does, against Mono's local event-log store in a temporary folder
' (MONO_EVENTLOG_TYPE=local:<dir>); on Windows the variable is ignored and the real event log is used.
Public Class InstEventTests
    Implements IDisposable

    Private ReadOnly store As String = Path.Combine(Path.GetTempPath(), "instevent-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & store)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
        If Directory.Exists(store) Then Directory.Delete(store, True)
    End Sub

    Private Shared Sub RunInstEvent(ByVal args As String)
        Dim exitCode As Integer
        Dim output As String = TestProgram.RunMono(Nothing, "InstEvent.exe", args, exitCode)
        Assert.Equal(0, exitCode)
        Assert.Contains("End InstEvent", output)
    End Sub

    <Fact>
    Public Sub MovesTheAuditSourceOutOfApplicationAndRegistersEachSourceUnderTheLogBeforeIt()
        EventLog.CreateEventSource("ValvoVex_DMZ_Audit", "Application")

        RunInstEvent("-log:DmzAudit -source:ValvoVex_DMZ_Audit -log:DmzHelper -source:ValvoVex_DMZ_Helper")

        Assert.Equal("DmzAudit", EventLog.LogNameFromSourceName("ValvoVex_DMZ_Audit", "."))
        Assert.Equal("DmzHelper", EventLog.LogNameFromSourceName("ValvoVex_DMZ_Helper", "."))
    End Sub

    <Fact>
    Public Sub ASourceAlreadyUnderAnotherLogStaysThere()
        EventLog.CreateEventSource("ValvoVex_DMZ_Helper", "OtherLog")

        RunInstEvent("-log:DmzAudit -source:ValvoVex_DMZ_Helper")

        Assert.Equal("OtherLog", EventLog.LogNameFromSourceName("ValvoVex_DMZ_Helper", "."))
    End Sub

End Class

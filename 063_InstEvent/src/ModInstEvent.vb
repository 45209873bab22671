' Registers event log sources named on the command line, after deleting two fixed sources if they
' are registered under the Application log. Main reads the arguments in order, and each "-log:"
' sets the log for every later "-source:", so argument order decides where a source goes.
Imports System.Diagnostics

Module ModInstEvent

    Private objArgs() As String

    Public Sub AddEventSource(ByVal LogName As String, ByVal SourceName As String)
        ' An existing source is skipped even if it belongs to a different log.
        If Not EventLog.SourceExists(SourceName) Then
            EventLog.CreateEventSource(SourceName, LogName)
        End If
    End Sub

    Public Sub DeleteBadSourcesFromApplicationLog()
        Dim SourceName As String
        Dim list As New ArrayList()
        list.Add("ValvoVex_DMZ_Audit")
        list.Add("ValvoVex_DMZ_Helper")
        For Each SourceName In list
            ' Only the Application log on the local machine counts, so the same source under
            ' another log is kept.
            If EventLog.SourceExists(SourceName) AndAlso "Application" = EventLog.LogNameFromSourceName(SourceName, ".") Then
                EventLog.DeleteEventSource(SourceName)
            End If
        Next
    End Sub

    Sub Main()
        Dim i As Integer
        Console.WriteLine("Begin InstEvent")
        Console.WriteLine("Cmdline=" & Environment.CommandLine)

        DeleteBadSourcesFromApplicationLog()

        Dim SourceName As String
        Dim LogName As String = String.Empty

        objArgs = Environment.GetCommandLineArgs()
        For i = 0 To objArgs.Length - 1
            If objArgs(i).StartsWith("-log:") Then
                LogName = objArgs(i).Substring(5)
            ElseIf objArgs(i).StartsWith("-source:") Then
                SourceName = objArgs(i).Substring(8)
                ' A source given before any "-log:" gets an empty log name.
                AddEventSource(LogName, SourceName)
            End If
        Next
        Console.WriteLine("End InstEvent")
    End Sub

End Module

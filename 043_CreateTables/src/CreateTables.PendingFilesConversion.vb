' Runs a one-time database conversion that marks undeleted files in folder 0 as pending deletion,
' recording its key in the scriptsRun string so later calls skip it. It also declares a plain
' host-permit record and a delegate type matching the conversion's signature.
Option Strict Off
Option Explicit On
Imports ValvoVex.DMZ.ClassLib
Partial Module CreateTables

    Public Function Convert_FolderZeroFilesToPending(ByRef scriptsRun As String, ByVal skipRun As Boolean) As Boolean
        ' With skipRun set, the key is recorded without touching any rows.
        If skipRun Then
            MarkScriptAsRun(scriptsRun, "convert_folderzerofilestopending")
        Else
            If ScriptHasNotBeenRun(scriptsRun, "convert_folderzerofilestopending") Then
                ShowStatusMsg(String.Format("Running {0}...", "Convert_FolderZeroFilesToPending"))

                ' admin folder file fix for pending / processing deletion
                ' will ensure cleanout can handle the files
                Dim upBD As ValvoVex.DMZ.ClassLib.SqlUpdateBuilder
                upBD = New ValvoVex.DMZ.ClassLib.SqlUpdateBuilder(siGlobs.objWrap, SqlTable.Files)
                ' Only rows with FolderID 0 and Deleted 0 get Deleted = 2, so already-flagged
                ' files are left alone.
                upBD.AddColumnValue("Deleted", 2)
                upBD.AddAndColumnEqualsToWhere("FolderID", 0)
                upBD.AddAndColumnEqualsToWhere("Deleted", 0)
                upBD.Execute()

                ' This is reached only after Execute returns, so a throwing update leaves the
                ' script unmarked.
                MarkScriptAsRun(scriptsRun, "convert_folderzerofilestopending")
            End If
        End If

        ' Every path ends here, so the result is True.
        Return True
    End Function

    Public Class HostPermit
        Public InstID As Integer
        Public Rule As Integer
        Public Host As String
        Public PermitID As Integer
        Public Comment As String
        Public Priority As Integer
    End Class

    ''' <summary>
    ''' Convert_FolderZeroFilesToPending has this same signature.
    ''' </summary>
    Private Delegate Function ConversionDelegate(ByRef ScriptsRunString As String, ByVal SkipRuns As Boolean) As Boolean
End Module

''' <summary>
''' Fixed identity strings for the statistics-gathering Windows service: its name, display name,
''' description and two event log source names.
''' </summary>
Module ServiceConstants
    ''' <summary>
    ''' SysStatSvc assigns this to ServiceName, so it must match the name the service is installed
    ''' under.
    ''' </summary>
    Public Const SERVICE_NAME As String = "ValvoVexSysStat"
    Public Const SERVICE_DISPLAYNAME As String = "ValvoVex SysStat"
    Public Const SERVICE_DESCRIPTION As String = "Periodically gathers performance statistics about this server and the ValvoVex products running on it."
    Public Const SERVICE_EVENTLOGSOURCE_APPLICATION As String = "ValvoVexSysStat"
    Public Const SERVICE_EVENTLOGSOURCE_VALVOVEX As String = "ValvoVex_Sys_Stat"
End Module

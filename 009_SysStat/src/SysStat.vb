' Runs a background polling loop that samples disk space, folder sizes and per-process CPU,
' memory, handle and thread counts through Windows performance counters and WMI. It also reads
' file and session counts from the database and inserts one row per run into the sysstats table.
' Run starts a low-priority thread on StatGrabberThread, which initializes once and then calls
' Main repeatedly, sleeping SleepTime seconds between runs until Shutdown sets the stop flag. Each
' Main call rereads settings, connects, prunes old rows and calls GetStats, which fills a
' column-to-value dictionary and builds a single INSERT. Helpers report failures through the
' shared errcode and CurRunErrors fields, and Main emails the error log only when the same nonzero
' code appears in consecutive runs.
Imports System.Management
Imports System.Threading
Imports System.IO
Imports System.Net
Imports ValvoVex.DMZ.ClassLib
Imports System.Net.Mail
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ

''' <summary>
''' Main, GetStats and nearly every helper dereference siGlobs, which is assigned only in
''' Initialize, so they depend on StatGrabberThread having initialized first.
''' </summary>
Public Class SysStat

    Private Const DMZ_BASE_PROCESS_NAME_WIN2000 As String = "aspnet_wp"
    ''' <summary>
    ''' Has the same value as ISAPI_BASE_PROCESS_NAME_WIN2003, so the DMZ and ISAPI searches probe
    ''' the same counter instances and are told apart only by the module each one looks for.
    ''' </summary>
    Private Const DMZ_BASE_PROCESS_NAME_WIN2003 As String = "w3wp"
    Private Const IIS_PROCESS_NAME As String = "inetinfo"
    Private Const DB_PROCESS_NAME As String = "mysqld"
    Private Const DMZFTP_PROCESS_NAME As String = "MIFTPSrv"
    Private Const DMZSSH_PROCESS_NAME As String = "MIDMZSSHSrv"
    ''' <summary>
    ''' The per-process counter functions retry with this name once when a counter for
    ''' DMZSSH_PROCESS_NAME throws InvalidOperationException. A failure under this name then takes
    ''' the ordinary not-running path.
    ''' </summary>
    Private Const DMZSSH_PROCESS_NAME_ALT As String = "MIDMZS~1"
    Private Const ISAPI_BASE_PROCESS_NAME_WIN2000 As String = "DLLHOST"
    Private Const ISAPI_BASE_PROCESS_NAME_WIN2003 As String = "w3wp"
    Private Const CENTRAL_PROCESS_NAME As String = "MICentral"
    ''' <summary>
    ''' These names and the two RESIL names are used as performance-counter instance names, and the
    ''' *List functions sum the counter value over each entry.
    ''' </summary>
    Private Const SCHED_GARBAGECOLLECTION_NAME As String = "GarbageCollecti"
    Private Const SCHED_EMAILNOTIFY_NAME As String = "EmailNotify"
    Private Const SCHED_ARCHIVELOG_NAME As String = "ArchiveLog"
    Private Const SCHED_DELETEPENDINGUSERS_NAME As String = "DeletePendingUs"
    Private Const SCHED_PASSWORDAGEUSERS_NAME As String = "PasswordAgeUser"
    Private Const SCHED_ARCHIVEMSGS_NAME As String = "ArchiveMessages"
    Private Const SCHED_CONSISTENCYCHECK_NAME As String = "ConsistencyChec"
    Private Const SCHED_DELETEPARMFILES_NAME As String = "DeleteParmFiles"
    Private Const SCHED_SYNCLDAP_NAME As String = "SyncLDAP"
    Private Const RESIL_DMZ_NAME As String = "DMZResil"
    Private Const RESIL_SQL_NAME As String = "SQLResil"

    ''' <summary>
    ''' Seconds between runs, because StatGrabberThread sleeps 1000 ms this many times. A registry
    ''' value can override it, with a floor of SLEEP_TIME_MINIMUM.
    ''' </summary>
    Private Const SLEEP_TIME_DEFAULT As Integer = 323
    Private Const SLEEP_TIME_MINIMUM As Integer = 10
    ''' <summary>
    ''' Rows whose StatTime falls before today's date minus this many days are deleted on each run.
    ''' </summary>
    Private Const OLD_TIME_DAYS_DEFAULT As Integer = 30
    ''' <summary>
    ''' Folder byte totals are walked only when (RunNumber - 1) Mod this value is 0. With 72, that
    ''' means RunNumber 1, 73, 145 and so on, and every other run records 0.
    ''' </summary>
    Private Const SKIP_BYTECOUNT_EVERY_DEFAULT As Integer = 72

#Region "Private structures"
    ''' <summary>
    ''' Shadows System.IO.DriveInfo inside this class. Both byte fields hold -1 when the root is not
    ''' local or the WMI query fails.
    ''' </summary>
    Private Structure DriveInfo
        Dim RootPath As String
        Dim FreeBytes As Long
        Dim UsedBytes As Long
    End Structure
    ''' <summary>
    ''' Both fields stay -1 when the files query returns no row.
    ''' </summary>
    Private Structure DMZFileInfo
        Dim TotalCount As Long
        Dim TotalSize As Long
    End Structure
#End Region

#Region "Variables"
    Private siGlobs As SILGlobals
    ''' <summary>
    ''' 0 means the run so far is clean. Any helper that hits a real failure overwrites it, so the
    ''' last failing helper decides the code that Main compares with preverrcode.
    ''' </summary>
    Private errcode As Integer
    Private preverrcode As Integer = 0
    ''' <summary>
    ''' Shared scratch text that each helper overwrites before logging. No caller reads it after a
    ''' call returns.
    ''' </summary>
    Private MyMsg As String
    Private NonWebPath As String
    Private FilesPath As String
    Private DBPath As String
    Private LogsPath As String
    Private OldDays As Integer
    Private SkipByteCountEvery As Integer
    Private ResilNode As Integer
    Private EventLogSource As String
    ''' <summary>
    ''' Recreated in each GetStats call, so free and used bytes are fresh every run while drives
    ''' sharing a root are queried only once per run.
    ''' </summary>
    Private DriveInfoCache As Dictionary(Of String, DriveInfo)
    Private SchedulerProcs As List(Of String)
    Private ResilProcs As List(Of String)
    ''' <summary>
    ''' Incremented only in runs that reach the database, and it drives the folder-walk schedule in
    ''' GetFolderUsedBytes.
    ''' </summary>
    Private RunNumber As Long

    Private CurRunTime As DateTime
    ''' <summary>
    ''' Main replaces this at the start of each run. The lines appended during the run become the
    ''' body of the error email.
    ''' </summary>
    Private CurRunErrors As New System.Text.StringBuilder

    Private emailFrom As String
    Private emailTo As String
    ''' <summary>
    ''' Set by Shutdown from another thread and checked only in the one-second sleep loop. A Main
    ''' call already in progress therefore always runs to completion before the thread exits.
    ''' </summary>
    Private stopflag As Boolean = False

    Public SleepTime As Integer
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Fills the process-name lists and sets defaults. GetRegistrySettings may later override
    ''' OldDays, SleepTime, SkipByteCountEvery, ResilNode and EventLogSource.
    ''' </summary>
    Public Sub New()
        SchedulerProcs = New List(Of String)
        SchedulerProcs.Add(SCHED_GARBAGECOLLECTION_NAME)
        SchedulerProcs.Add(SCHED_EMAILNOTIFY_NAME)
        SchedulerProcs.Add(SCHED_ARCHIVELOG_NAME)
        SchedulerProcs.Add(SCHED_DELETEPENDINGUSERS_NAME)
        SchedulerProcs.Add(SCHED_PASSWORDAGEUSERS_NAME)
        SchedulerProcs.Add(SCHED_ARCHIVEMSGS_NAME)
        SchedulerProcs.Add(SCHED_CONSISTENCYCHECK_NAME)
        SchedulerProcs.Add(SCHED_DELETEPARMFILES_NAME)
        SchedulerProcs.Add(SCHED_SYNCLDAP_NAME)

        ResilProcs = New List(Of String)
        ResilProcs.Add(RESIL_DMZ_NAME)
        ResilProcs.Add(RESIL_SQL_NAME)

        RunNumber = 0
        OldDays = OLD_TIME_DAYS_DEFAULT
        SleepTime = SLEEP_TIME_DEFAULT
        SkipByteCountEvery = SKIP_BYTECOUNT_EVERY_DEFAULT
        ResilNode = 0
        EventLogSource = "ValvoVexSysStat"
        InitArgs()
    End Sub

    ''' <summary>
    ''' Returns immediately. The new thread keeps its default foreground status, so it keeps the
    ''' process alive until it sees the stop flag.
    ''' </summary>
    Public Sub Run()
        ' start collecting and logging stats
        Dim newthread As Thread
        newthread = New Thread(AddressOf StatGrabberThread)
        newthread.Priority = ThreadPriority.Lowest
        newthread.Start()
    End Sub


    ''' <summary>
    ''' Only raises the flag. The worker leaves at its next one-second check, which can be after a
    ''' full Main run plus up to a second of sleep.
    ''' </summary>
    Public Sub Shutdown()
        stopflag = True
    End Sub

    ''' <summary>
    ''' If initialization fails, the thread logs, emails and ends without ever looping. Otherwise it
    ''' loops forever, treating every exception from Main as logged-and-continue.
    ''' </summary>
    Public Sub StatGrabberThread()
        If Not Initialize() Then
            EventLogErrMsg(EventLogSource, "Unable to initialize")
            errcode = 100
            SendErrorEmail(Date.Now, "Unable to initialize")
            Exit Sub
        End If
        ' start at Run Number minus one random byte count ...
        If (SkipByteCountEvery > 3) Then
            ' Gives RunNumber a random starting offset, so the first full folder walk is delayed
            ' instead of happening on the first run. For example, if MakeRandomInt returns 9,
            ' RunNumber becomes 10 and the first Main raises it to 11; (11-1) Mod 72 is 10, so the
            ' first walk waits until RunNumber 73. The log shows RunNumber + 1 because Main
            ' increments before measuring.
            RunNumber = siGlobs.objCrypt.MakeRandomInt((SkipByteCountEvery - 3)) + 1
            siGlobs.objDebug.Log(LogLev.ProgramStatus, $"{NameOf(StatGrabberThread)}: Starting with run number {RunNumber + 1}")
        Else
            ' Here RunNumber stays 0. The first Main makes it 1, and (1-1) Mod n is 0, so the very
            ' first run walks the folders.
            siGlobs.objDebug.Log(LogLev.ProcessFlow, $"{NameOf(StatGrabberThread)}: SkipByteCountEvery ({SkipByteCountEvery}) is too low for random run number start")
        End If
        While True
            Try
                Main()
            Catch exp As Exception
                EventLogErrMsg(EventLogSource, "Caught error running Main: " & exp.Message & vbNewLine & exp.StackTrace)
                siGlobs.objDebug.Exception(NameOf(StatGrabberThread), exp)
            End Try
            ' Sleeping in one-second steps, rather than one long sleep, is what lets Shutdown take
            ' effect within about a second.
            For i As Integer = 1 To SleepTime
                If stopflag Then
                    Exit Sub
                End If
                Thread.Sleep(1000)
            Next
        End While
    End Sub


    ''' <summary>
    ''' GetRegistrySettings is also called at the start of every Main, so this first call only
    ''' proves that the mandatory path settings can be read before looping starts.
    ''' </summary>
    Private Function Initialize() As Boolean
        siGlobs = New SILGlobals("SysStat")
        siGlobs.InitGlobals(Nothing)
        If (Not GetRegistrySettings()) Then
            Return False
        End If
        errcode = 0
        Return True
    End Function

    Public Sub Main()
        errcode = 0
        CurRunErrors = New Text.StringBuilder
        CurRunTime = Date.Now
        MyMsg = "Starting"
        siGlobs.objDebug.Log(LogLev.DevelopmentInfo, $"{NameOf(Main)}: {MyMsg}")

        ' Debug settings and registry values are reread on every run, so changes apply without
        ' restarting the service.
        siGlobs.objDebug.ReadDebugSettings()

        ' When the settings read fails, GetRegistrySettings has already set errcode to 100 and
        ' logged, so the database step is skipped and the error handling below still runs.
        If GetRegistrySettings() Then
            siGlobs.InitVariables(False)

            If Not siGlobs.DBConnected() Then
                MyMsg = "Failed to open database."
                siGlobs.objDebug.Log(LogLev.CriticalError, $"{NameOf(Main)}: {MyMsg}")
                SysStat.EventLogErrMsg(EventLogSource, MyMsg)
                LocalRunErrMsg(MyMsg)
                errcode = 2042
            Else
                ' Incremented before GetStats so that GetFolderUsedBytes sees this run's number.
                RunNumber += 1
                DeleteOldStats()
                GetStats()
                siGlobs.objWrap.CloseConn()
            End If
        End If

        ' The Integer errcode converts implicitly to Boolean here, so any nonzero code counts as a
        ' failure.
        If errcode Then
            siGlobs.objDebug.Log(LogLev.ProcessFlow, $"{NameOf(Main)}: Finished with errcode={errcode}")

            ' An email goes out only from the second consecutive run with the same code onward.
            ' For example, the codes 100, 100, 100 send mail on runs two and three, while 100,
            ' 2040, 2040 first send on run three. A clean run clears the streak.
            If errcode = preverrcode Then
                siGlobs.objDebug.Log(LogLev.ProcessFlow, $"{NameOf(Main)}: This error happened previously. Sending email alert.")
                SendErrorEmail(CurRunTime, CurRunErrors.ToString)
            Else
                siGlobs.objDebug.Log(LogLev.ProcessFlow, $"{NameOf(Main)}: First encounter of this error. Saving error code to check after next run.")
                preverrcode = errcode
            End If
        Else
            preverrcode = 0
        End If
        MyMsg = "Finished"
        siGlobs.objDebug.Log(LogLev.DevelopmentInfo, $"{NameOf(Main)}: {MyMsg}")

    End Sub

    ''' <summary>
    ''' Reads the recipient and sender from the registry on every call. If that read throws, the
    ''' method logs and returns without sending. Nothing here catches a failure from SendEmail
    ''' itself; when called from Main, such a failure would reach the Catch in StatGrabberThread.
    ''' </summary>
    Public Sub SendErrorEmail(ByVal runTime As DateTime, ByVal errlog As String)
        Dim hostName As String
        Dim body As String

        hostName = Dns.GetHostName()
        Try
            emailTo = RegUtility.GetSILRegValue("EmailAddrForErrors")
            emailFrom = RegUtility.GetSILRegValueDef("EmailAddrAutomation", "noreply@vendor.example")
        Catch ex As Exception
            MyMsg = "Error sending error report email: Unable to read email registry settings: " & ex.Message
            EventLogErrMsg(EventLogSource, MyMsg)
            siGlobs.objDebug.Warning($"{NameOf(SendErrorEmail)}: {MyMsg}")
            siGlobs.objDebug.Exception(LogLev.BasicError, NameOf(SendErrorEmail), ex)
            Exit Sub
        End Try

        ' runTime is the start time of the failing run, not the send time.
        body = "At " & runTime.ToString & ", the SysStat service reported errors on host '" & hostName & "'." & vbCrLf & vbCrLf
        body = body & "Some SysStat errors can be cleared up by stopping and starting the ValvoVexSysStat service on the server. If you have tried this and the problem still occurs, please contact ValvoVex support for assistance." & vbCrLf & vbCrLf
        body = body & "The error log follows; more details may be found in the server's Application Event Log:" & vbCrLf
        body = body & errlog

        siGlobs.objUtility.SendEmail(String.Empty, emailTo, New MailAddress(emailFrom), "SysStat Error Report", body)

    End Sub

#End Region

#Region "Private methods"
    Public Sub InitArgs()
    End Sub

    ''' <summary>
    ''' The first five reads are optional: any exception leaves the field at its current value. That
    ''' value is the constructor default, or whatever the previous run loaded, because the fields
    ''' persist between runs. Only the path block at the end can make this return False.
    ''' </summary>
    Public Function GetRegistrySettings() As Boolean
        Try
            OldDays = RegUtility.GetSILRegValue("SysStatsOldDays")
        Catch ex As Exception
            ' if the SysStatsOldDays registry value doesn't exist, that's fine ... 
            ' just use the default
        End Try

        Try
            SleepTime = RegUtility.GetSILRegValue("SysStatsSleepTime")
            ' For example, a registry value of 5 becomes 10 and writes an event-log error on every
            ' run that reads it.
            If (SleepTime < SLEEP_TIME_MINIMUM) Then
                EventLogErrMsg(EventLogSource, $"Sleep time must be at least {SLEEP_TIME_MINIMUM} seconds")
                SleepTime = SLEEP_TIME_MINIMUM
            End If
        Catch ex As Exception
            ' if the SysStatsSleepTime registry value doesn't exist, that's fine ... 
            ' just use the default
        End Try

        Try
            SkipByteCountEvery = RegUtility.GetSILRegValue("SysStatsSkipByteCountEvery")
            ' This guard matters because SkipByteCountEvery is the divisor in GetFolderUsedBytes,
            ' where Integer Mod 0 would throw.
            If (SkipByteCountEvery <= 0) Then
                EventLogErrMsg(EventLogSource, "SkipByteCountEvery value must be greater than zero")
                SkipByteCountEvery = SKIP_BYTECOUNT_EVERY_DEFAULT
            End If
        Catch ex As Exception
            ' if the SysStatsSkipByteCountEvery registry value doesn't exist, that's fine ... 
            ' just use the default
        End Try

        Try
            ResilNode = SystemSettings.NodeID
        Catch ex As Exception
            ' if the NodeID registry value doesn't exist, that's fine ... default to node 0
        End Try

        Try
            ' With this audit source configured, the service writes under "ValvoVex_Sys_Stat"
            ' instead of the source set in the constructor.
            If RegUtility.GetSILRegValue("LogAuditEventSource") = "ValvoVex_DMZ_Audit" Then
                EventLogSource = "ValvoVex_Sys_Stat"
            End If
        Catch ex As Exception
            ' if the registry value doesn't exist, that's fine ... keep the default source
        End Try

        ' These four paths are required. If any of them fails, errcode is set to 100 and the run
        ' skips all database and stats work.
        Try
            NonWebPath = SystemSettings.NonWebRoot
            FilesPath = SystemSettings.FilesBaseDir
            DBPath = RegUtility.GetSILRegValue("MySQLDir")
            ' Log usage is measured under NonWebRoot\Logs.
            LogsPath = FileUtility.ConcatDirs(NonWebPath, "Logs")
        Catch ex As Exception
            MyMsg = "Error gathering registry settings: " & ex.Message
            EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(GetRegistrySettings)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(GetRegistrySettings), ex)
            errcode = 100
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' The three event-log wrappers are Shared and take the source explicitly, so callers always
    ''' pass the current EventLogSource. That value can change between runs.
    ''' </summary>
    Public Shared Sub EventLogInfoMsg(ByVal source As String, ByVal msg As String)
        EventLog.WriteEntry(source, msg, EventLogEntryType.Information)
    End Sub

    Public Shared Sub EventLogWarnMsg(ByVal source As String, ByVal msg As String)
        EventLog.WriteEntry(source, msg, EventLogEntryType.Warning)
    End Sub

    Public Shared Sub EventLogErrMsg(ByVal source As String, ByVal msg As String)
        EventLog.WriteEntry(source, msg, EventLogEntryType.Error)
    End Sub

    ''' <summary>
    ''' Each line appended here becomes part of the error email that Main may send at the end of the
    ''' run.
    ''' </summary>
    Public Sub LocalRunErrMsg(ByVal msg As String)
        CurRunErrors.Append(msg & vbNewLine)
    End Sub

    ''' <summary>
    ''' Returns True only for a MySQL engine whose host is "localhost", the machine's DNS name
    ''' (compared case-insensitively), or an address IsIPLocal accepts. Any other engine gives
    ''' False, which turns every DB-process column in GetStats into -1.
    ''' </summary>
    Public Function IsLocalMySQLDB() As Boolean
        If siGlobs.objWrap.Connection.Engine = SIDBEngine.MySQL Then
            If (siGlobs.objWrap.Connection.Host.ToLower = "localhost") OrElse (siGlobs.objWrap.Connection.Host.ToLower = Dns.GetHostName().ToLower) Then
                Return True
            Else
                If siGlobs.objUser.IsIPLocal(siGlobs.objWrap.Connection.Host) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    Public Sub DeleteOldStats()
        Dim query As String

        ' TIMESTAMPADD on CURDATE counts from midnight. With OldDays 30, a run at 14:00 on day D
        ' deletes rows older than 00:00 of D-30, so rows are kept for between 30 and 31 days.
        query = "DELETE FROM SysStats WHERE StatTime < TIMESTAMPADD(DAY,-" & OldDays & ",CURDATE())"
        ' The result of the delete is not checked, so a failed prune does not set errcode.
        siGlobs.objWrap.DoUpdateQuery(query, Nothing)
    End Sub

    Public Sub GetStats()
        Dim query As String
        Dim filesdriverootpath As String 'root path on drive where files are stored
        Dim dbdriverootpath As String    'root path on drive where db data is stored
        Dim logsdriverootpath As String  'root path on drive where logs exist
        Dim dmzprocess As String         'name of the DMZ process
        Dim isapiprocess As String       'name of the ISAPI process
        Dim values As SILDictionary(Of String, String)

#Region "More setup"
        query = String.Empty
        filesdriverootpath = String.Empty
        ' The process names are resolved again on every run, because counter instance suffixes
        ' such as #1 can point to different processes between runs. An empty result makes every
        ' per-process metric for that name record 0.
        dmzprocess = GetDMZProcessName()
        isapiprocess = GetISAPIProcessName()
        values = New SILDictionary(Of String, String)(String.Empty)
        ' Decides whether the DB drive, folder and process columns are measured or filled with -1.
        Dim DBOnLocalMachine As Boolean = IsLocalMySQLDB()

        DriveInfoCache = New Dictionary(Of String, DriveInfo)
#End Region

        ' Each key must match a sysstats column name, because the keys are joined straight into
        ' the INSERT column list.
        values.Add("StatTime", siGlobs.objWrap.NiceNow(True))
#Region "Filesystem"

        ' get files where user files are stored
        filesdriverootpath = GetRootPath(FilesPath)
        ' UpdateDriveInfoCache reapplies GetRootPath, which returns the same root again. When the
        ' files, DB and logs paths share a drive, only the first call queries WMI.
        UpdateDriveInfoCache(filesdriverootpath)
        values.Add("FilesDriveRootPath", filesdriverootpath)
        values.Add("FilesDriveSpaceFree", DriveInfoCache(filesdriverootpath).FreeBytes.ToString)
        values.Add("FilesDriveSpaceUsed", DriveInfoCache(filesdriverootpath).UsedBytes.ToString)
        ' This is 0 on runs where the folder walk is skipped, so 0 here can mean "not measured
        ' this run".
        values.Add("FilesSpaceUsed", GetFolderUsedBytes(FilesPath))

        ' get files where a MySQL DB is stored
        If DBOnLocalMachine Then
            dbdriverootpath = GetRootPath(DBPath)
            UpdateDriveInfoCache(dbdriverootpath)
            values.Add("DBDriveRootPath", dbdriverootpath)
            values.Add("DBDriveSpaceFree", DriveInfoCache(dbdriverootpath).FreeBytes.ToString)
            values.Add("DBDriveSpaceUsed", DriveInfoCache(dbdriverootpath).UsedBytes.ToString)
            values.Add("DBSpaceUsed", GetFolderUsedBytes(DBPath))
        Else
            ' When the database is remote, -1 marks the DB columns as not applicable and the root
            ' path is stored empty.
            values.Add("DBDriveRootPath", String.Empty)
            values.Add("DBDriveSpaceFree", "-1")
            values.Add("DBDriveSpaceUsed", "-1")
            values.Add("DBSpaceUsed", "-1")
        End If

        ' get files where logs are stored
        logsdriverootpath = GetRootPath(LogsPath)
        ' Same caching as above; a logs folder on the files drive reuses that entry.
        UpdateDriveInfoCache(logsdriverootpath)
        values.Add("LogsDriveRootPath", logsdriverootpath)
        values.Add("LogsDriveSpaceFree", DriveInfoCache(logsdriverootpath).FreeBytes.ToString)
        values.Add("LogsDriveSpaceUsed", DriveInfoCache(logsdriverootpath).UsedBytes.ToString)
        values.Add("LogsSpaceUsed", GetFolderUsedBytes(LogsPath))

        Dim fileInfo As DMZFileInfo
        fileInfo = GetDMZFileInfo()
        values.Add("FilesTotalDB", fileInfo.TotalCount.ToString)
        values.Add("FilesSizeTotalDB", fileInfo.TotalSize.ToString)

#End Region

#Region "Processor"
        ' Each successful CPU sample sleeps one second. Counting the total, seven single
        ' processes, nine scheduler names and two resilience names, this section can take up to
        ' about 19 seconds. Processes that are not running fail before the sleep.
        values.Add("CPUUsagePercentTotal", CPUUsageTotal().ToString)
        values.Add("CPUUsagePercentDMZ", CPUUsage(dmzprocess).ToString)
        values.Add("CPUUsagePercentISAPI", CPUUsage(isapiprocess).ToString)
        values.Add("CPUUsagePercentIIS", CPUUsage(IIS_PROCESS_NAME).ToString)
        ' IIf is an ordinary function that evaluates both arguments, so the DB process counter is
        ' sampled, sleep included, even when the -1 branch is the one stored.
        values.Add("CPUUsagePercentDB", CStr(IIf(DBOnLocalMachine, CPUUsage(DB_PROCESS_NAME).ToString, "-1")))
        values.Add("CPUUsagePercentDMZFTP", CPUUsage(DMZFTP_PROCESS_NAME).ToString)
        values.Add("CPUUsagePercentDMZSSH", CPUUsage(DMZSSH_PROCESS_NAME).ToString)
        values.Add("CPUUsagePercentSched", CPUUsageList(SchedulerProcs).ToString)
        values.Add("CPUUsagePercentCentral", CPUUsage(CENTRAL_PROCESS_NAME).ToString)
        values.Add("CPUUsagePercentResil", CPUUsageList(ResilProcs).ToString)

#End Region

#Region "Memory"
        ' The totals are system-wide committed bytes and available physical bytes, while the
        ' per-process values below are working sets.
        values.Add("MemUsedTotal", MemUsageTotal().ToString)
        values.Add("MemFreeTotal", MemFreeTotal().ToString)
        values.Add("MemUsedDMZ", MemUsage(dmzprocess).ToString)
        values.Add("MemUsedISAPI", MemUsage(isapiprocess).ToString)
        values.Add("MemUsedIIS", MemUsage(IIS_PROCESS_NAME).ToString)
        values.Add("MemUsedDB", CStr(IIf(DBOnLocalMachine, MemUsage(DB_PROCESS_NAME).ToString, "-1")))
        values.Add("MemUsedDMZFTP", MemUsage(DMZFTP_PROCESS_NAME).ToString)
        values.Add("MemUsedDMZSSH", MemUsage(DMZSSH_PROCESS_NAME).ToString)
        values.Add("MemUsedSched", MemUsageList(SchedulerProcs).ToString)
        values.Add("MemUsedCentral", MemUsage(CENTRAL_PROCESS_NAME).ToString)
        values.Add("MemUsedResil", MemUsageList(ResilProcs).ToString)
#End Region

#Region "VMSize"

        ' Uses each process's Private Bytes counter.
        values.Add("VMSizeDMZ", VMSize(dmzprocess).ToString)
        values.Add("VMSizeISAPI", VMSize(isapiprocess).ToString)
        values.Add("VMSizeIIS", VMSize(IIS_PROCESS_NAME).ToString)
        values.Add("VMSizeDB", CStr(IIf(DBOnLocalMachine, VMSize(DB_PROCESS_NAME).ToString, "-1")))
        values.Add("VMSizeDMZFTP", VMSize(DMZFTP_PROCESS_NAME).ToString)
        values.Add("VMSizeDMZSSH", VMSize(DMZSSH_PROCESS_NAME).ToString)
        values.Add("VMSizeSched", VMSizeList(SchedulerProcs).ToString)
        values.Add("VMSizeCentral", VMSize(CENTRAL_PROCESS_NAME).ToString)
        values.Add("VMSizeResil", VMSizeList(ResilProcs).ToString)
#End Region

#Region "HandleCount"
        ' Uses the Process category's _Total instance, which sums handles over every process.
        values.Add("HandlesTotal", HandleCountTotal().ToString)
        values.Add("HandlesDMZ", HandleCount(dmzprocess).ToString)
        values.Add("HandlesISAPI", HandleCount(isapiprocess).ToString)
        values.Add("HandlesIIS", HandleCount(IIS_PROCESS_NAME).ToString)
        values.Add("HandlesDB", CStr(IIf(DBOnLocalMachine, HandleCount(DB_PROCESS_NAME).ToString, "-1")))
        values.Add("HandlesDMZFTP", HandleCount(DMZFTP_PROCESS_NAME).ToString)
        values.Add("HandlesDMZSSH", HandleCount(DMZSSH_PROCESS_NAME).ToString)
        values.Add("HandlesSched", HandleCountList(SchedulerProcs).ToString)
        values.Add("HandlesCentral", HandleCount(CENTRAL_PROCESS_NAME).ToString)
        values.Add("HandlesResil", HandleCountList(ResilProcs).ToString)
#End Region

#Region "ProcessCount"
        values.Add("ProcessesTotal", ProcessCountTotal().ToString)
#End Region

#Region "Threads"
        values.Add("ThreadsTotal", ThreadCountTotal().ToString)
        values.Add("ThreadsDMZ", ThreadCount(dmzprocess).ToString)
        values.Add("ThreadsISAPI", ThreadCount(isapiprocess).ToString)
        values.Add("ThreadsIIS", ThreadCount(IIS_PROCESS_NAME).ToString)
        values.Add("ThreadsDB", CStr(IIf(DBOnLocalMachine, ThreadCount(DB_PROCESS_NAME).ToString, "-1")))
        values.Add("ThreadsDMZFTP", ThreadCount(DMZFTP_PROCESS_NAME).ToString)
        values.Add("ThreadsDMZSSH", ThreadCount(DMZSSH_PROCESS_NAME).ToString)
        values.Add("ThreadsSched", ThreadCountList(SchedulerProcs).ToString)
        values.Add("ThreadsCentral", ThreadCount(CENTRAL_PROCESS_NAME).ToString)
        values.Add("ThreadsResil", ThreadCountList(ResilProcs).ToString)
#End Region

#Region "Sessions"
        ' Both session values come back from the database as strings, with -1 when the query
        ' yields nothing.
        values.Add("SessionsTotal", GetDMZTotalSessions())
        values.Add("SessionsActive", GetDMZTotalActiveSessions())
        ' Read directly from SystemSettings instead of from the ResilNode field. An exception here
        ' leaves GetStats before the insert and reaches the Catch in StatGrabberThread.
        values.Add("ResilNode", SystemSettings.NodeID.ToString)
#End Region

#Region "Updating DB"
        ' Every value, numbers included, goes through ConvertSQLValue and becomes a quoted,
        ' escaped literal; for example ProcessesTotal "87" becomes '87'. The column names are
        ' joined unquoted.
        query = "INSERT INTO sysstats (" & String.Join(",", values.KeysToList().ToArray()) & ") VALUES (" & String.Join(",", values.ValuesToList().ConvertAll(Of String)(AddressOf ConvertSQLValue).ToArray()) & ")"

        If Not siGlobs.objWrap.DoUpdateQuery(query, Nothing) Then
            MyMsg = "Failed to update database."
            siGlobs.objDebug.Log(LogLev.BasicError, $"{NameOf(GetStats)}: {MyMsg}")
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            ' Sets errcode to 2040 only when the insert fails. Errors logged earlier in the run
            ' may already have set a different code.
            errcode = 2040
        End If
#End Region

    End Sub

    ''' <summary>
    ''' Used as the ConvertAll delegate, so each value is escaped by the database wrapper before the
    ''' single quotes are added.
    ''' </summary>
    Private Function ConvertSQLValue(value As String) As String
        Return $"'{siGlobs.objWrap.EscapeValue(value)}'"
    End Function

    ''' <summary>
    ''' Normalizes the path to its root first, so "D:\Files" and "D:\Logs" share the key "D:\". It
    ''' also creates the dictionary if GetStats has not.
    ''' </summary>
    Private Sub UpdateDriveInfoCache(ByVal path As String)
        Dim rootPath As String
        rootPath = GetRootPath(path)
        If (DriveInfoCache Is Nothing) Then
            DriveInfoCache = New Dictionary(Of String, DriveInfo)
        End If
        If Not DriveInfoCache.ContainsKey(rootPath) Then
            Dim localDriveInfo As DriveInfo
            localDriveInfo.RootPath = rootPath
            localDriveInfo.FreeBytes = GetRootFreeBytes(rootPath)
            localDriveInfo.UsedBytes = GetRootUsedBytes(rootPath)
            DriveInfoCache.Add(rootPath, localDriveInfo)
        End If
    End Sub

    ''' <summary>
    ''' Falls back to -1 for both fields when no row comes back. A row whose TotalFileSize is empty
    ''' is recorded as 0 bytes, which covers SUM over an empty table yielding NULL, while COUNT
    ''' still gives 0.
    ''' </summary>
    Private Function GetDMZFileInfo() As DMZFileInfo
        Dim query As String
        Dim row As SILDictionary(Of String, String)
        Dim result As DMZFileInfo

        query = "SELECT COUNT(*) AS TotalFileCount,SUM(FileSize) AS TotalFileSize FROM files"
        result.TotalCount = -1
        result.TotalSize = -1

        row = siGlobs.objWrap.DoReadQueryRow(query, True)
        If row IsNot Nothing Then
            result.TotalCount = Convert.ToInt64(row.Item("TotalFileCount"))
            If row.Item("TotalFileSize") = String.Empty Then
                result.TotalSize = 0
            Else
                result.TotalSize = Convert.ToInt64(row.Item("TotalFileSize"))
            End If
        End If

        Return result
    End Function

    Private Function GetDMZTotalSessions() As String
        Dim result As String
        Dim query As String

        ' COUNT(*) always yields one row, so an empty result here points to a failed query rather
        ' than to zero sessions.
        query = "SELECT COUNT(*) AS TotalSessions FROM activesessions"
        result = siGlobs.objWrap.GetValue(query, "TotalSessions", False)
        If result = String.Empty Then
            Return "-1"
        End If
        Return result
    End Function

    Private Function GetDMZTotalActiveSessions() As String
        Dim result As String
        Dim query As String

        ' "Active" means LastTouch falls within the last five minutes by the database server's
        ' clock.
        query = "SELECT COUNT(*) AS TotalActiveSessions FROM activesessions WHERE LastTouch > TIMESTAMPADD(MINUTE,-5,NOW())"
        result = siGlobs.objWrap.GetValue(query, "TotalActiveSessions", False)
        If result = String.Empty Then
            Return "-1"
        End If
        Return result
    End Function

    ''' <summary>
    ''' True for OS version 6.0 or 6.1 on the NT platform.
    ''' </summary>
    Private Function IsWin2008() As Boolean
        If (Environment.OSVersion.Platform = PlatformID.Win32NT And Environment.OSVersion.Version.Major = 6) Then
            If (Environment.OSVersion.Version.Minor = 0) Then
                Return True
            End If
            If (Environment.OSVersion.Version.Minor = 1) Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Function IsWin2003() As Boolean
        If (Environment.OSVersion.Platform = PlatformID.Win32NT And Environment.OSVersion.Version.Major = 5 AndAlso Environment.OSVersion.Version.Minor = 2) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function IsWin2000() As Boolean
        If (Environment.OSVersion.Platform = PlatformID.Win32NT And Environment.OSVersion.Version.Major = 5 AndAlso Environment.OSVersion.Version.Minor = 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Probes counter instances in order (basename, basename#1, basename#2 and so on), reads each
    ''' instance's PID and returns the first whose loaded modules include the DMZ library. For
    ''' example, if w3wp lacks the library and w3wp#1 has it, the result is "w3wp#1". The search
    ''' ends with "" at the first instance that throws or reports PID 0.
    ''' </summary>
    Private Function GetDMZProcessName() As String
        Dim proc As Process
        Dim instancenumber As Integer = 0
        Dim instancenumberstr As String = ""
        Dim procid As Integer

        Dim basename As String = ""

        basename = DMZ_BASE_PROCESS_NAME_WIN2003

        If basename = "" Then
            Return String.Empty
        End If

        While True
            Try
                ' Determine a PID that matches one of our process name & number guesses ...
                Dim pc As New PerformanceCounter("Process", "ID Process", basename & instancenumberstr, True)
                procid = pc.NextValue()
                ' A PID of 0 is treated the same as a missing instance and ends the search.
                If procid = 0 Then Throw New InvalidOperationException("No process instance " & basename & instancenumberstr)
            Catch ex As Exception
                MyMsg = "Exception caught while trying to determine Transfer process name: " & ex.Message
                siGlobs.objDebug.Log(LogLev.DevelopmentInfo, $"{NameOf(GetDMZProcessName)}: {MyMsg}")
                siGlobs.objDebug.Exception(LogLev.ProgramStatus, NameOf(GetDMZProcessName), ex)
                Exit While
            End Try

            Try
                ' If we find a process with a matching pid, check it's modules, ...
                proc = Process.GetProcessById(procid)
                If ProcessContainsModule(proc, "midmz.dll") Then
                    ' ... and if it contains the DMZ, it's our process.
                    siGlobs.objDebug.Log(LogLev.ProgramStatus, $"{NameOf(GetDMZProcessName)}: Found midmz.dll in process '{basename}{instancenumberstr}'")
                    Return basename & instancenumberstr
                Else
                    ' otherwise try another instance number.
                    siGlobs.objDebug.Log(LogLev.ProgramStatus, $"{NameOf(GetDMZProcessName)}: '{basename}{instancenumberstr}' does not contain midmz.dll")
                End If
            Catch ex As Exception
                MyMsg = "Exception caught while trying to get process by ID: " & ex.Message
                siGlobs.objDebug.Log(LogLev.DevelopmentInfo, $"{NameOf(GetDMZProcessName)}: {MyMsg}")
                siGlobs.objDebug.Exception(LogLev.ProgramStatus, NameOf(GetDMZProcessName), ex)
            End Try
            instancenumber += 1
            instancenumberstr = "#" & instancenumber.ToString
        End While

        Return ""
    End Function

    ''' <summary>
    ''' Same probing as GetDMZProcessName, except that it matches the ISAPI module name and logs
    ''' nothing when an instance lacks it.
    ''' </summary>
    Private Function GetISAPIProcessName() As String
        Dim proc As Process
        Dim instancenumber As Integer = 0
        Dim instancenumberstr As String = ""
        Dim procid As Integer

        Dim basename As String = String.Empty
        basename = ISAPI_BASE_PROCESS_NAME_WIN2003

        If basename = "" Then
            Return String.Empty
        End If

        While True
            Try
                ' Determine a PID that matches one of our process name & number guesses ...
                Dim pc As New PerformanceCounter("Process", "ID Process", basename & instancenumberstr, True)
                procid = pc.NextValue()
                If procid = 0 Then Throw New InvalidOperationException("No process instance " & basename & instancenumberstr)
            Catch ex As Exception
                MyMsg = "Exception caught while trying to determine ISAPI process name: " & ex.Message
                siGlobs.objDebug.Log(LogLev.DevelopmentInfo, $"{NameOf(GetISAPIProcessName)}: {MyMsg}")
                siGlobs.objDebug.Exception(LogLev.ProgramStatus, NameOf(GetISAPIProcessName), ex)
                Exit While
            End Try

            Try
                ' If we find a process with a matching pid, check it's modules, ...
                proc = Process.GetProcessById(procid)
                If ProcessContainsModule(proc, "moveitisapi.dll") Then
                    ' ... and if it contains the ISAPI DLL, it's our process.
                    siGlobs.objDebug.Log(LogLev.ProgramStatus, $"{NameOf(GetISAPIProcessName)}: Found moveitisapi.dll in process '{basename}{instancenumberstr}'")
                    Return basename & instancenumberstr
                End If
            Catch ex As Exception
                MyMsg = "Exception caught while trying to get process by ID: " & ex.Message
                siGlobs.objDebug.Log(LogLev.DevelopmentInfo, $"{NameOf(GetISAPIProcessName)}: {MyMsg}")
                siGlobs.objDebug.Exception(LogLev.ProgramStatus, NameOf(GetISAPIProcessName), ex)
            End Try
            instancenumber += 1
            instancenumberstr = "#" & instancenumber.ToString
        End While

        Return ""
    End Function

    ''' <summary>
    ''' Compares module file names case-insensitively. Reading Modules can throw, for example when
    ''' access is denied, and that exception propagates to the caller's Catch.
    ''' </summary>
    Private Shared Function ProcessContainsModule(ByRef proc As Process, ByVal libName As String) As Boolean
        Dim mods As ProcessModuleCollection
        mods = proc.Modules
        For Each procMod As ProcessModule In mods
            If LCase(procMod.ModuleName) = LCase(libName) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the root of the path as DirectoryInfo sees it, such as "D:\" for "D:\data\files".
    ''' The path does not have to exist.
    ''' </summary>
    Private Shared Function GetRootPath(ByVal path As String) As String
        Dim dir As New DirectoryInfo(path)
        Return dir.Root.FullName
    End Function

    ''' <summary>
    ''' Recursively sums file lengths, but only on runs selected by RunNumber; on all other runs it
    ''' returns 0. Every recursive call repeats the same test, which does not change within a run.
    ''' Unreadable files or folders are logged as warnings and left out of the total. They do not
    ''' set errcode, so they never trigger the error email.
    ''' </summary>
    Private Function GetFolderUsedBytes(ByVal path As String) As Long
        Dim di As New DirectoryInfo(path)
        Dim fi As FileInfo
        Dim sdi As DirectoryInfo
        Dim localused As Long = 0

        If ((RunNumber - 1) Mod SkipByteCountEvery) = 0 Then
            Try
                For Each fi In di.GetFiles
                    Try
                        localused += fi.Length
                    Catch ex As Exception
                        MyMsg = "Caught error trying to access file '" & fi.FullName & "': " & ex.Message
                        siGlobs.objDebug.Warning($"{NameOf(GetFolderUsedBytes)}: {MyMsg}")
                        siGlobs.objDebug.Exception(LogLev.BasicError, NameOf(GetFolderUsedBytes), ex)
                        SysStat.EventLogWarnMsg(EventLogSource, MyMsg)
                    End Try
                Next
                For Each sdi In di.GetDirectories
                    localused += GetFolderUsedBytes(sdi.FullName)
                Next
            Catch ex As Exception
                MyMsg = "Caught error trying to access folder '" & path & "': " & ex.Message
                siGlobs.objDebug.Warning($"{NameOf(GetFolderUsedBytes)}: {MyMsg}")
                siGlobs.objDebug.Exception(LogLev.BasicError, NameOf(GetFolderUsedBytes), ex)
                SysStat.EventLogWarnMsg(EventLogSource, MyMsg)
            End Try
        End If
        Return localused
    End Function

    ''' <summary>
    ''' Asks WMI for the Win32_LogicalDisk whose DeviceID is the first character of the root
    ''' followed by a colon. Returns -1 for non-local roots, and for query failures, which also set
    ''' errcode to 100.
    ''' </summary>
    Private Function GetRootTotalBytes(ByVal rootpath As String) As Long
        If FileUtility.IsLocal(rootpath) Then
            Try
                Dim driveletter As String
                driveletter = Left(rootpath, 1)
                Dim mo As New ManagementObject("Win32_LogicalDisk.DeviceID=""" & driveletter & ":""")
                mo.Get()
                ' WMI reports Size as an unsigned 64-bit value, which is converted to ULong before
                ' Int64.
                Return Convert.ToInt64(CULng(mo.Item("Size")))
            Catch ex As Exception
                MyMsg = String.Format("Caught exception while trying to query size for rootpath '{0}': {1}", rootpath, ex.Message)
                SysStat.EventLogErrMsg(EventLogSource, MyMsg)
                LocalRunErrMsg(MyMsg)
                siGlobs.objDebug.Error($"{NameOf(GetRootTotalBytes)}: {MyMsg}")
                siGlobs.objDebug.Exception(NameOf(GetRootTotalBytes), ex)
                errcode = 100
            End Try
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Mirrors GetRootTotalBytes, but reads the FreeSpace property.
    ''' </summary>
    Private Function GetRootFreeBytes(ByVal rootpath As String) As Long
        If FileUtility.IsLocal(rootpath) Then
            Try
                Dim driveletter As String
                driveletter = Left(rootpath, 1)
                Dim mo As New ManagementObject("Win32_LogicalDisk.DeviceID=""" & driveletter & ":""")
                mo.Get()
                Return Convert.ToInt64(CULng(mo.Item("FreeSpace")))
            Catch ex As Exception
                MyMsg = String.Format("Caught exception while trying to query freespace for rootpath '{0}': {1}", rootpath, ex.Message)
                SysStat.EventLogErrMsg(EventLogSource, MyMsg)
                LocalRunErrMsg(MyMsg)
                siGlobs.objDebug.Error($"{NameOf(GetRootFreeBytes)}: {MyMsg}")
                siGlobs.objDebug.Exception(NameOf(GetRootFreeBytes), ex)
                errcode = 100
            End Try
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Makes two separate WMI queries and subtracts; for example a 500 GB Size with 120 GB free
    ''' gives 380 GB used. Either lookup returning -1 makes the result -1.
    ''' </summary>
    Private Function GetRootUsedBytes(ByVal rootpath As String) As Long
        Dim total As Long
        Dim free As Long

        If FileUtility.IsLocal(rootpath) Then
            total = GetRootTotalBytes(rootpath)
            free = GetRootFreeBytes(rootpath)
            If total = -1 OrElse free = -1 Then
                Return -1
            End If
            Return total - free
        End If
        Return -1
    End Function

    'this will work even on 2000, unlike previously-tried methods.
    'CPUUsage had to change to deal with multi-proc machines
    Private Function CPUUsage(ByVal procname As String) As Integer
        ' An empty name means the name search found no process, and it is recorded as 0 usage.
        If procname = "" Then
            Return 0
        End If
        Try
            Dim cpu As New PerformanceCounter("Process", "% Processor Time", procname, True)

            Dim cs1 As CounterSample
            Dim cs2 As CounterSample

            ' % Processor Time is a rate counter, so it needs two samples; the one-second gap sets
            ' the interval the value is computed over. The Single result is rounded to Integer on
            ' return.
            cs1 = cpu.NextSample
            Thread.Sleep(1000)
            cs2 = cpu.NextSample
            Return CounterSampleCalculator.ComputeCounterValue(cs1, cs2)
        Catch ex As System.InvalidOperationException
            If procname = DMZSSH_PROCESS_NAME Then 'try non-truncated name
                Return CPUUsage(DMZSSH_PROCESS_NAME_ALT)
            Else
                MyMsg = $"{NameOf(CPUUsage)}: Process '{procname}' is apparently not running."
                siGlobs.objDebug.Log(LogLev.ProgramStatus, MyMsg)
                Return 0
            End If
        Catch ex As Exception
            MyMsg = String.Format("Caught exception while trying to query percent processor time for process '{0}': {1}", procname, ex.Message)
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(CPUUsage)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(CPUUsage), ex)
            errcode = 100
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Samples each name in turn, one second apiece when the process is running. A -1 from a failed
    ''' entry is added in like any other value.
    ''' </summary>
    Private Function CPUUsageList(ByRef proclist As List(Of String)) As Integer
        Dim total As Integer

        For Each procname In proclist
            total += CPUUsage(procname)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Reads the Processor category's _Total instance rather than a process instance, with the same
    ''' two-sample method as CPUUsage.
    ''' </summary>
    Private Function CPUUsageTotal() As Integer
        Try
            Dim cpu As New PerformanceCounter("Processor", "% Processor Time", "_Total", True)
            Dim cs1 As CounterSample
            Dim cs2 As CounterSample

            cs1 = cpu.NextSample
            Thread.Sleep(1000)
            cs2 = cpu.NextSample
            Return CounterSampleCalculator.ComputeCounterValue(cs1, cs2)
        Catch ex As Exception
            MyMsg = "Caught exception while trying to query total percent processor time: " & ex.Message
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(CPUUsageTotal)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(CPUUsageTotal), ex)
            errcode = 100
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Returns the process's Working Set in bytes, with the same not-running, SSH retry and failure
    ''' rules as CPUUsage.
    ''' </summary>
    Private Function MemUsage(ByVal procname As String) As Double
        If procname = "" Then
            Return 0
        End If
        Try
            Dim mem As New PerformanceCounter("Process", "Working Set", procname, True)
            Return mem.NextValue()
        Catch ex As System.InvalidOperationException
            If procname = DMZSSH_PROCESS_NAME Then 'try non-truncated name
                Return MemUsage(DMZSSH_PROCESS_NAME_ALT)
            Else
                MyMsg = $"{NameOf(MemUsage)}: Process '{procname}' is apparently not running."
                siGlobs.objDebug.Log(LogLev.ProgramStatus, MyMsg)
                Return 0
            End If
        Catch ex As Exception
            MyMsg = String.Format("Caught exception while trying to query memory usage for process '{0}': {1}", procname, ex.Message)
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(MemUsage)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(MemUsage), ex)
            errcode = 100
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Sums each name's working set, with 0 for processes that are not running and -1 for failures.
    ''' </summary>
    Private Function MemUsageList(ByRef proclist As List(Of String)) As Double
        Dim total As Double

        For Each procname In proclist
            total += MemUsage(procname)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Committed Bytes measures commit charge, not physical memory in use.
    ''' </summary>
    Private Function MemUsageTotal() As Double
        Try
            Dim mem As New PerformanceCounter("Memory", "Committed Bytes", True)
            Return mem.NextValue()
        Catch ex As Exception
            MyMsg = "Caught exception while trying to query total memory usage: " & ex.Message
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(MemUsageTotal)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(MemUsageTotal), ex)
            errcode = 100
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Available Bytes is the physical memory currently available.
    ''' </summary>
    Private Function MemFreeTotal() As Double
        Try
            Dim mem As New PerformanceCounter("Memory", "Available Bytes", True)
            Return mem.NextValue()
        Catch ex As Exception
            MyMsg = "Caught exception while trying to query total memory free: " & ex.Message
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(MemFreeTotal)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(MemFreeTotal), ex)
            errcode = 100
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Follows the same rules as MemUsage, but reads Private Bytes.
    ''' </summary>
    Private Function VMSize(ByVal procname As String) As Double
        If procname = "" Then
            Return 0
        End If
        Try
            Dim mem As New PerformanceCounter("Process", "Private Bytes", procname, True)
            Return mem.NextValue()
        Catch ex As System.InvalidOperationException
            If procname = DMZSSH_PROCESS_NAME Then 'try non-truncated name
                Return VMSize(DMZSSH_PROCESS_NAME_ALT)
            Else
                MyMsg = $"{NameOf(VMSize)}: Process '{procname}' is apparently not running."
                siGlobs.objDebug.Log(LogLev.ProgramStatus, MyMsg)
                Return 0
            End If
        Catch ex As Exception
            MyMsg = String.Format("Caught exception while trying to query virtual memory usage for process '{0}': {1}", procname, ex.Message)
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(VMSize)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(VMSize), ex)
            errcode = 100
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Sums each name's Private Bytes value under the same rules as MemUsageList.
    ''' </summary>
    Private Function VMSizeList(ByRef proclist As List(Of String)) As Double
        Dim total As Double

        For Each procname In proclist
            total += VMSize(procname)
        Next
        Return total
    End Function

    ''' <summary>
    ''' A single NextValue is enough here because Handle Count is an instantaneous counter.
    ''' </summary>
    Private Function HandleCount(ByVal procname As String) As Integer
        If procname = "" Then
            Return 0
        End If
        Try
            Dim handle As New PerformanceCounter("Process", "Handle Count", procname, True)
            Return handle.NextValue()
        Catch ex As System.InvalidOperationException
            If procname = DMZSSH_PROCESS_NAME Then 'try non-truncated name
                Return HandleCount(DMZSSH_PROCESS_NAME_ALT)
            Else
                MyMsg = $"{NameOf(HandleCount)}: Process '{procname}' is apparently not running."
                siGlobs.objDebug.Log(LogLev.ProgramStatus, MyMsg)
                Return 0
            End If
        Catch ex As Exception
            MyMsg = String.Format("Caught exception while trying to query handle count for process '{0}': {1}", procname, ex.Message)
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(HandleCount)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(HandleCount), ex)
            errcode = 100
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Adds each name's handle count, including 0 or -1 results.
    ''' </summary>
    Private Function HandleCountList(ByRef proclist As List(Of String)) As Integer
        Dim total As Integer

        For Each procname In proclist
            total += HandleCount(procname)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Goes through HandleCount, so a missing _Total instance would be reported as 0 rather than
    ''' -1.
    ''' </summary>
    Private Function HandleCountTotal() As Integer
        Return HandleCount("_Total")
    End Function

    ''' <summary>
    ''' Reads the System category's Processes counter with one NextValue; failures return -1 and set
    ''' errcode to 100.
    ''' </summary>
    Private Function ProcessCountTotal() As Integer
        Try
            Dim proc As New PerformanceCounter("System", "Processes", True)
            Return proc.NextValue()
        Catch ex As Exception
            MyMsg = "Caught exception while trying to query total process count: " & ex.Message
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(ProcessCountTotal)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(ProcessCountTotal), ex)
            errcode = 100
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Thread Count is also an instantaneous counter, and it follows the same not-running, SSH
    ''' retry and failure rules as the other per-process functions.
    ''' </summary>
    Private Function ThreadCount(ByVal procname As String) As Integer
        If procname = "" Then
            Return 0
        End If
        Try
            Dim threadc As New PerformanceCounter("Process", "Thread Count", procname, True)
            Return threadc.NextValue()
        Catch ex As System.InvalidOperationException
            If procname = DMZSSH_PROCESS_NAME Then 'try non-truncated name
                Return ThreadCount(DMZSSH_PROCESS_NAME_ALT)
            Else
                MyMsg = $"{NameOf(ThreadCount)}: Process '{procname}' is apparently not running."
                siGlobs.objDebug.Log(LogLev.ProgramStatus, MyMsg)
                Return 0
            End If
        Catch ex As Exception
            MyMsg = String.Format("Caught exception while trying to query thread count for process '{0}': {1}", procname, ex.Message)
            SysStat.EventLogErrMsg(EventLogSource, MyMsg)
            LocalRunErrMsg(MyMsg)
            siGlobs.objDebug.Error($"{NameOf(ThreadCount)}: {MyMsg}")
            siGlobs.objDebug.Exception(NameOf(ThreadCount), ex)
            errcode = 100
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Adds each name's thread count, including 0 or -1 results.
    ''' </summary>
    Private Function ThreadCountList(ByRef proclist As List(Of String)) As Integer
        Dim total As Integer

        For Each procname In proclist
            total += ThreadCount(procname)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Like HandleCountTotal, it relies on the Process category's _Total instance summing over all
    ''' processes.
    ''' </summary>
    Private Function ThreadCountTotal() As Integer
        Return ThreadCount("_Total")
    End Function
#End Region

End Class

Imports System.Threading
Imports ValvoVex.DMZ.Crosscutting.Contracts.Settings
Imports ValvoVex.DMZ.Crosscutting.Contracts
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.ClassLib

Module ArchiveLog
    Private _logger As IApplicationLogger
    Private siGlobs As SILGlobals
    Private DBWrapLog As SILDBWrap
    Private DBConnLog As DbConn
    Private ModName As String
    Private SQL As String
    Private errcode As Integer
    Private MyMsg As String

    ''' <summary>
    ''' Set per organization by the callers before ArchiveLogsForASingleOrg reads it.
    ''' </summary>
    Private bArchiveCurLog As Boolean
    Private TotalArchived As Long = 0
    Private TotalDeleted As Long = 0
    Private TotalFiles As Integer = 0

    ''' <summary>
    ''' Default batch size, overridden by the ArchiveLogBatchSize registry value.
    ''' </summary>
    Private DoomBreak As Long = 10000
    Private BatchPauseMS As Integer = 1000

    Private LogTableName As String = "log"

    Private ExplicitRemoteServer As String = Nothing
    Private ExplicitRemoteEngine As String = Nothing
    Private ExplicitRemoteDatabase As String = Nothing
    Private ExplicitRemoteUser As String = Nothing
    Private ExplicitRemotePassword As String = Nothing

    Sub ShowMsg(message As String, Optional logLevel As LogLev = LogLev.Warnings)
        _logger.LogMessage(logLevel, message)
    End Sub

    ''' <summary>
    ''' Returns 40 when every organization succeeded and 20 if the list query fails. Each
    ''' organization's failures are merged into SuccessCount.
    ''' </summary>
    Function ListInstitutions(ByRef SQL As String) As Integer
        '2008-11-04 Create file for each transaction, as in -> ProcessOldLogs
        Dim RS As ADORecordset, i As Integer, j As Integer, func As String
        Dim SuccessCount As Integer
        Dim InstID As String, InstName As String, DaysOld As String

        func = ModName & ".ListInstitutions: "
        SuccessCount = 40

        j = siGlobs.objWrap.DoReadQuery(SQL, RS, True, True)
        If j <> -1 Then
            Return 20
        End If

        siGlobs.objDebug.Log(50, func & "Batch size is " & CStr(DoomBreak))

        'Looping through Insts doing log archive as necessary
        Do Until RS.EOF
            'Pull out individual elements
            bArchiveCurLog = True '2008-12-02 Since we process instnum by instnum.
            InstID = RS("ID").Value
            InstName = RS("Name").Value
            DaysOld = RS("HistoryTime").Value
            ShowMsg("Inst " & InstID & " (" & InstName & ") HistoryTime: " & DaysOld)

            ' A HistoryTime of 0 turns off both archiving and deletion for the organization.
            If DaysOld = 0.0 Then
                'This institution does not need any log cleanup
                ShowMsg("Organization '" & InstName & "' does not archive or delete old logs")
            Else
                'Check whether we archive first
                If RS("ArchiveLogsBeforeDeleting").Value = "0" Then
                    bArchiveCurLog = False
                    ShowMsg("Organization '" & InstName & "' deletes old logs but does not archive them")
                Else
                    bArchiveCurLog = True
                    ShowMsg("Organization '" & InstName & "' archives old logs before deleting them")
                End If

                'ListInstitutions == ArchiveLogsForAllInst (individually, but via this caller)
                '1. SELECT total qty of logs from log WHERE InstID = InstID AND LogTime < [Today - DaysOld].
                '2. Archive (if requested) and delete them in batches.
                Dim LogFolderID As String = ""
                If bArchiveCurLog Then
                    Dim FolderSQL As String = "SELECT ID from Folders WHERE InstID='" & InstID & "' AND FolderType=" & 10 & " AND SystemType=" & 1 & " AND Name='Logs';"
                    LogFolderID = siGlobs.objWrap.GetValue(FolderSQL, "", False)
                    ' "*ERROR*" is GetValue's failure marker. It aborts the whole scan, not just
                    ' this organization.
                    If LogFolderID = "*ERROR*" Then
                        RS.CleanUp()
                        Return siGlobs.objUtility.WorseOf(j, 20)
                    End If
                End If
                ' An empty ID means no Logs folder was found. The organization is then skipped
                ' entirely, so nothing is deleted without somewhere to archive it.
                If bArchiveCurLog = True AndAlso LogFolderID = "" Then
                    ShowMsg("Organization '" & InstName & "' has no /Archive/Log folder. Skipping this org.")
                Else
                    ' The cutoff counts back from the current date and time. Example: HistoryTime
                    ' 30 run at 14:00 keeps records newer than 14:00 thirty days earlier.
                    Dim cutoffDate As String = siGlobs.objWrap.FormatDate(DateAdd("d", -DaysOld, Now), False)
                    Dim WhereSQL As String
                    ShowMsg(IIf(bArchiveCurLog, "Archiving", "Deleting") & " '" & InstName & "' log entries older than: " & cutoffDate)

                    'Back = SQL for count of events in log file. Procure nfiles to split into.
                    Dim Back As String
                    'For Institution = 0, we restrict ourselves to the local institution's logs.
                    If InstID = "0" Then
                        ' Inst 0 also takes records with negative InstIDs.
                        WhereSQL = "FROM " & LogTableName & " WHERE InstID <= 0 AND LogTime < " & cutoffDate & ";"
                    Else
                        WhereSQL = "FROM " & LogTableName & " WHERE InstID='" & InstID & "' AND LogTime < " & cutoffDate & ";"
                    End If
                    Back = "SELECT Count(*) as Tally " & WhereSQL
                    ' Counts and log reads go through DBWrapLog, which may be the remote database.
                    ' Folder and institution lookups always use the local connection.
                    Dim NumDoomed As String = DBWrapLog.GetValue(Back, "", False)
                    If NumDoomed = "*ERROR*" Then
                        'Note: *ERROR* could denote an SQL error, like a missing table.
                        'In any case I will not process old logs when unexpacted *ERROR* occurs
                        RS.CleanUp()
                        Return siGlobs.objUtility.WorseOf(j, 20)
                    End If
                    ShowMsg(NumDoomed & " log records from Organization '" & InstName & "' to be " & IIf(bArchiveCurLog, "archived to folder " & LogFolderID, "deleted"))

                    ArchiveLogsForASingleOrg(True, CLng(NumDoomed), InstName, func, InstID, WhereSQL, cutoffDate, LogFolderID, SuccessCount)
                End If
            End If
            RS.MoveNext()
            i += 1
        Loop
        RS.CleanUp()
        RS = Nothing
        Return SuccessCount
    End Function

    ''' <summary>
    ''' For each InstID in the log table with no matching Institutions row, archives all of its
    ''' records with no date cutoff to Inst 0's Logs folder, then deletes them.
    ''' </summary>
    Function ListLogInst(ByRef SQL As String) As Integer
        'Go through Log table InstID list, and archive logs per inst ID, using zero 
        '          as our archived-info inbox.
        Dim RS As ADORecordset
        Dim WhereSQL As String = ""

        Dim ModFunc As String = ModName & ".ListLogInst: "
        Dim SuccessCount As Integer = 40
        'All Log records with InstID should be archived to Inst0's new Logs folder.
        Dim FolderSQL As String = "SELECT ID from Folders WHERE InstID=0 AND FolderType=" & 10 & " AND SystemType=" & 1 & " AND Name='Logs';"
        Dim LogFolderID As String = siGlobs.objWrap.GetValue(FolderSQL, "", False)
        ' Only the error marker aborts this pass.
        If LogFolderID = "*ERROR*" Then
            Dim tmp As String = "Institution 0 has no /Archive/Log folder"
            ShowMsg(tmp)
            Return 20
        End If

        If DBWrapLog.DoReadQuery(SQL, RS, True, True) <> -1 Then
            Return 20
        End If
        Dim CntLogInst As Integer = 0
        Dim InstID As String
        Do Until RS.EOF
            'Pull out individual elements
            bArchiveCurLog = True '2008-12-02 Since we process instnum by instnum.
            InstID = RS("InstID").Value
            ' Empty, 0 and negative IDs are skipped because ListInstitutions already handled those
            ' records under Inst 0.
            If InstID = "" OrElse InstID = "0" OrElse InstID.StartsWith("-") Then 'Do nothing for these, as the logs are already in the current org.
            Else
                Dim tmp As String = "Logrec of institution " & InstID
                siGlobs.objDebug.Log(60, ModFunc & tmp)
                If (Not siGlobs.objWrap.Exists("SELECT ID FROM Institutions WHERE ID='" & InstID & "';", False)) Then
                    If LogFolderID = "" Then
                        ShowMsg("Institution 0 has no /Archive/Log folder. Skipping logs of Organization #" & InstID)
                    Else
                        ShowMsg("Organization #" & InstID & " does not exist - proceeding with archive and deletion of old logs")

                        Dim CountSQL As String = "SELECT Count(*) as Tally FROM " & LogTableName & " WHERE InstID='" & InstID & "';"
                        Dim NumDoomed As String = DBWrapLog.GetValue(CountSQL, "", False)
                        If NumDoomed = "*ERROR*" Then
                            '*ERROR* could imply we have an issue with our tables.
                            RS.CleanUp()
                            Return 20
                        End If
                        ShowMsg(NumDoomed & " log records to be archived to Inst 0")
                        WhereSQL = "FROM " & LogTableName & " WHERE InstID = '" & InstID & "';"
                        ArchiveLogsForASingleOrg(False, CLng(NumDoomed), "Deleted Org #" & InstID, ModFunc, InstID, WhereSQL, "TODAY", LogFolderID, SuccessCount)
                    End If
                End If
            End If
            RS.MoveNext()
            CntLogInst = CntLogInst + 1
        Loop
        RS.CleanUp()
        RS = Nothing
        Return SuccessCount
    End Function

    ''' <summary>
    ''' Archives (when bArchiveCurLog is set) and deletes NumDoomed records matching WhereSQL, in
    ''' batches of DoomBreak, pausing between batches. SQLTargDate appears in the file title only
    ''' when SaveToOwnOrg is True.
    ''' </summary>
    Function ArchiveLogsForASingleOrg(SaveToOwnOrg As Boolean, NumDoomed As Long, InstName As String, FuncName As String, InstID As String, WhereSQL As String, SQLTargDate As String, LogFolderID As String, ByRef FuncError As Integer) As Integer
        Dim bBigFile As Boolean = False
        Dim RecordsDone As Long = 0, ChunkSize As Long = 0
        Dim xmlOut As String, Chunk As Integer = 0
        Dim BigFileNo As String = Nothing
        Dim FileComment As String = "", FileTitle As String = ""

        Dim SQL As String = ""
        If NumDoomed = 0 Then
            MyMsg = "Organization '" & InstName & "' has no logs to " & IIf(bArchiveCurLog, "archive", "delete")
            ShowMsg(MyMsg)
        Else
            ' Titles get a "(set #n)" suffix only when more than one batch is needed. Exactly
            ' DoomBreak records still make one file with no suffix.
            If NumDoomed > DoomBreak Then bBigFile = True

            ' Acts as the organization that owns the target Logs folder. Logs of deleted
            ' organizations are saved under Inst 0.
            If SaveToOwnOrg Then
                'All logs have InstID.
                siGlobs.objUser.ActAsAutomation(CInt(InstID))
            Else 'Everybody gets saved to Inst 0
                siGlobs.objUser.ActAsAutomation(0)
            End If

            ' Each pass re-runs the same WHERE clause with ORDER BY ID and a LIMIT but no offset,
            ' so it relies on the previous pass's DELETE having removed the rows it just archived.
            ' Example: 25000 records with a batch size of 10000 give three chunks of 10000, 10000
            ' and 5000.
            For RecordsDone = 0 To NumDoomed - 1 Step DoomBreak
                Chunk += 1
                ' The last chunk takes only the remainder. The ORDER BY and LIMIT are added by
                ' replacing every ';' in WhereSQL, so WhereSQL must end in one ';' and contain no
                ' other.
                ChunkSize = CLng(siGlobs.objUtility.LesserOf(NumDoomed - RecordsDone, DoomBreak))

                'Get array from :log: of archive and delete qty LIMIT DoomBreak.SQL
                SQL = Replace("SELECT * " & WhereSQL, ";", " ORDER BY ID LIMIT " & CStr(ChunkSize) & ";")

                If bArchiveCurLog Then
                    'Get XML from SQL
                    xmlOut = DBWrapLog.DoXMLQuery(SQL, "Log")
                    ShowMsg(CStr(Len(xmlOut)) & " bytes in log XML extract #" & Chunk.ToString)
                    'Archive creation
                    If SaveToOwnOrg Then
                        FileTitle = "Archived Logs before " & SQLTargDate
                    Else
                        FileTitle = "Archived Logs from deleted Org #" & InstID
                    End If
                    If bBigFile Then FileTitle = FileTitle & " (set #" & Chunk.ToString & ")"
                    FileComment = "Log_" & Date.Now.ToString("MMddyyyyhhmmss") 'File Comment VARCHAR(255)'
                    errcode = siGlobs.objEngine.fileEngine.FileSaveBuffer(CInt(LogFolderID), "", "", "6", "6", FileTitle, Len(xmlOut), FileComment, "", xmlOut, BigFileNo, True, False)
                    FuncError = siGlobs.objUtility.WorseOf(FuncError, errcode)
                    ' 40 is the success code here, as in SuccessCount and the final check in Main.
                    If errcode = 40 Then
                        TotalFiles += 1
                        MyMsg = "Saved " & CStr(ChunkSize) & " log records as FileID #" & BigFileNo
                        ShowMsg(MyMsg)
                    Else
                        MyMsg = "Could Not Save File: " & siGlobs.objEngine.ErrorDescription
                        ShowMsg(MyMsg, LogLev.Errors)
                        FuncError = siGlobs.objUtility.WorseOf(FuncError, 20)
                        Return FuncError
                    End If
                End If

                'Delete all but DoomBreak from :log: this instance. SQL
                SQL = Replace(SQL, "SELECT *", "DELETE")
                ' The DELETE reuses the SELECT's WHERE and LIMIT. When archiving, a failed save
                ' has already returned, so records are deleted only after FileSaveBuffer reported
                ' 40.
                If DBWrapLog.DoUpdateQuery(SQL, Nothing) Then
                    MyMsg = "Deleted " & CStr(ChunkSize) & " log records"
                    ShowMsg(MyMsg)
                Else
                    MyMsg = "Failed to delete " & CStr(ChunkSize) & " log records from Organization '" & InstName & "'"
                    ShowMsg(MyMsg, LogLev.Errors)
                    ' A failed delete worsens FuncError. When archiving it also stops this
                    ' organization; otherwise the loop goes on to the next batch.
                    FuncError = siGlobs.objUtility.WorseOf(FuncError, 20)
                    If bArchiveCurLog Then Return FuncError
                End If

                ' Pauses after every batch, including the last; the pause comes from
                ' ArchiveLogBatchPauseMS.
                Thread.Sleep(BatchPauseMS)
            Next 'End of NumDoomed Batches Loop
            ' These totals add the counted NumDoomed, not the number of rows each statement
            ' actually touched.
            If bArchiveCurLog Then TotalArchived = TotalArchived + NumDoomed
            TotalDeleted = TotalDeleted + NumDoomed

            'Log Hash Maintenance
            If (SaveToOwnOrg And siGlobs.DoLogHashing()) Then
                Dim SQL2 As String
                Dim RS2 As SILDictionary(Of String, String)

                Dim LHB As New SNIHashBuilder(siGlobs)
                Dim ID As String = Nothing
                Dim Hash As String = Nothing
                If LHB.GetSt(InstID, ID, Hash) Then
                    'Looks like we already have an active Log Hash
                    SQL2 = "SELECT ID,Hash FROM " & LogTableName & " WHERE ID=(SELECT MIN(ID) FROM " & LogTableName & " WHERE InstID='" & InstID & "');"
                    RS2 = siGlobs.objWrap.DoReadQueryRow(SQL2, True)
                    ' No remaining rows for the organization means the stored hash start no longer
                    ' exists, so both values are reset.
                    If RS2 Is Nothing Then
                        ShowMsg("Reseting Log Hash")
                        LHB.ResetBoth(InstID, True)
                    Else
                        ' The stored start only moves forward, and only to a row that carries a
                        ' hash.
                        If CLng(RS2("ID")) > CLng(ID) AndAlso Not IsDBNull(RS2("Hash")) Then
                            ShowMsg("Setting Log Hash to record " & RS2("ID"))
                            LHB.PutSt(InstID, RS2("ID"), RS2("Hash"))
                        End If
                    End If
                End If
            End If

            ' Callers discard this return value and read the outcome through the ByRef FuncError.
            If siGlobs.objUtility.IsWorseThan(FuncError, 20) Then
                Return FuncError
            End If
        End If
    End Function

    ''' <summary>
    ''' Echo tool instructions.
    ''' </summary>
    Sub CommandLineError()
        ShowMsg("Usage: ArchiveLog [-remoteserver server -remoteengine {MySQL|SQLServer}")
        ShowMsg("  -remotedb dbname -remoteuser username -remotepw password]")
        ShowMsg("The -remoteXXX arguments are a non-standard usage, for archiving a remote DB")
        ' Exits with code 1 right after reporting, so callers of this never continue.
        SignalError("Command line error")
        Environment.[Exit](1)
    End Sub

    ''' <summary>
    ''' Set up the console logger.
    ''' </summary>
    Sub InitLogger()
        SILUtility.SetConsoleToUTF8()
        Dim settings As DebugLogSettings = New DefaultConfigurationProvider().GetConfiguration(Of DebugLogSettings)()
        Dim logger = New SimpleLogger(Console.Out, Console.Error, New DefaultDateTimeProvider())
        ' The console level is never below 30, even if the configured level is lower.
        logger.Level = CType(If(settings.DebugLevel > 30, settings.DebugLevel, 30), LogLev)
        logger.SetStandardPrefixes()

        _logger = logger
    End Sub

    ''' <summary>
    ''' Read the optional remote database settings from the command line.
    ''' </summary>
    Sub InitArgs()
        Dim cmdLineArr() As String = Environment.GetCommandLineArgs
        Dim idx As Integer

        'usage is ArchiveLog [-remoteserver server -remoteengine engine -remotedb db -remoteuser user -remotepw pw]
        For idx = 1 To cmdLineArr.Length - 1
            If idx = cmdLineArr.Length - 1 Then CommandLineError()
            If cmdLineArr(idx) = "-remoteserver" Then
                idx = idx + 1
                ExplicitRemoteServer = cmdLineArr(idx)
            ElseIf cmdLineArr(idx) = "-remoteengine" Then
                idx = idx + 1
                ExplicitRemoteEngine = cmdLineArr(idx)
                If Not (ExplicitRemoteEngine = "MySQL" OrElse ExplicitRemoteEngine = "SQLServer") Then
                    ShowMsg("Engine names are case-sensitive")
                    CommandLineError()
                End If
            ElseIf cmdLineArr(idx) = "-remotedb" Then
                idx = idx + 1
                ExplicitRemoteDatabase = cmdLineArr(idx)
            ElseIf cmdLineArr(idx) = "-remoteuser" Then
                idx = idx + 1
                ExplicitRemoteUser = cmdLineArr(idx)
            ElseIf cmdLineArr(idx) = "-remotepw" Then
                idx = idx + 1
                ExplicitRemotePassword = cmdLineArr(idx)
            Else
                CommandLineError()
            End If
        Next idx

        ' If we've passed 1 or more keys, we must have all 5.
        If cmdLineArr.Length > 1 Then
            ' In VB, comparing a String to Nothing with = is also True for an empty string, so
            ' empty values count as missing.
            If ExplicitRemoteDatabase = Nothing OrElse
               ExplicitRemoteEngine = Nothing OrElse
               ExplicitRemoteServer = Nothing OrElse
               ExplicitRemoteUser = Nothing OrElse
               ExplicitRemotePassword = Nothing Then
                CommandLineError()
                Return
            Else
                'We have all 5 values. These define a remote server to archive on.
                ShowMsg("Archiving remote log table on server " & ExplicitRemoteServer & " database " & ExplicitRemoteDatabase & " of type " & ExplicitRemoteEngine)
            End If
        End If
    End Sub

    ' Public Interface routine to be called if we persuade ourselves that we succeeded.
    Sub SignalSuccess(message As String)
        'Tell anyone listening (via a file) that we succeeded.
        TechBase.AppendStringToFile(ModName & ".ok", message)
    End Sub

    ' Public Interface routine to be called if we conclude the scan failed in some unrecoverable way.
    Sub SignalError(message As String)
        ' Report failure by our usual means.
        _logger.Warning(message)
        ' The message is written at both warning and error level.
        _logger.Error(message)
    End Sub

    Function GetRegistrysettings() As Boolean
        Dim bCheck As Boolean = True

        Dim t As String
        'There are defaults, so short circuit these instructions; do not abort for blank registry values.
        On Error Resume Next

        t = CStr(RegUtility.GetSILRegValueDef("ArchiveLogBatchSize"))
        If t <> "" Then DoomBreak = CLng(t)

        t = CStr(RegUtility.GetSILRegValueDef("ArchiveLogBatchPauseMS"))
        If t <> "" Then BatchPauseMS = CInt(t)

        t = CStr(RegUtility.GetSILRegValueDef("ArchiveLogTableName"))
        If t <> "" Then LogTableName = t

        ' The table name is concatenated straight into SQL, so only alphanumeric names are
        ' accepted.
        If (Not SILUtility.IsAlphaNum(LogTableName)) Then
            bCheck = False
            ShowMsg("Invalid log table """ & LogTableName & """; I refuse to do any processing", LogLev.Errors)
        End If

        If bCheck Then
            ShowMsg("ArchiveLog operating on table """ & LogTableName & """")
            ShowMsg("I will pause " & CStr(BatchPauseMS) & " ms between batches of size " & CStr(DoomBreak))
        End If

        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot

        GetRegistrysettings = bCheck
    End Function

    Function CreateForeignDBSettings() As SILDictionary(Of String, String)
        'Build DBConn settings from the remote server given on the command line.
        Dim R As New SILDictionary(Of String, String)(String.Empty)

        'Push some settings into R, to be used for RealDBGen (DbConn).
        R.Add("Server", ExplicitRemoteServer)
        R.Add("Engine", ExplicitRemoteEngine)
        R.Add("Database", ExplicitRemoteDatabase)
        R.Add("Password", ExplicitRemotePassword)
        R.Add("User", ExplicitRemoteUser)
        R.Add("RetryCount", "1")
        R.Add("RetryPause", "750")
        If ExplicitRemoteEngine = "MySQL" Then
            R.Add("OptionA", "Server={0};Database={1};Uid={2};Password={3};Min Pool Size=5;Max Pool Size=100;Connect Timeout=8;")
            R.Add("OptionB", Nothing)
            R.Add("OptionC", Nothing)
            R.Add("OptionN", "Server={0};Database={1};Uid={2};Password={3};Pooling=false;Connect Timeout=2;")
        ElseIf ExplicitRemoteEngine = "SQLServer" Then
            R.Add("OptionA", "Server={0};Database={1};Uid={2};Pwd={3};Pooling=True;Connect Timeout=2;")
            R.Add("OptionB", Nothing)
            R.Add("OptionC", Nothing)
            R.Add("OptionN", "Server={0};Database={1};Uid={2};Pwd={3};Pooling=False;Connect Timeout=2;")
        End If
        Return R
    End Function

    Sub Main()
        InitLogger()
        InitArgs()

        siGlobs = New SILGlobals()
        siGlobs.InitGlobals(_logger)
        siGlobs.InitVariables(False)

        ' The remote connection is used only for the log table. Institutions, folders and the
        ' archive files stay on the local database.
        If ExplicitRemoteServer Is Nothing Then
            'If we do not have remote settings from the command line, use the DMZ DB connection.
            DBWrapLog = siGlobs.objWrap
        Else
            Dim DBConnSett As SILDictionary(Of String, String)
            DBConnSett = CreateForeignDBSettings()
            DBConnLog = New DbConn(DBConnSett)
            If (Not DBConnLog.Connect()) Then
                MyMsg = "Failed to open remote database"
                SignalError(MyMsg)
                Return
            End If
            'We are interested in pulling a lot of log info out of the remote table.
            DBWrapLog = New SILDBWrap(siGlobs)
            DBWrapLog.Connection = DBConnLog
        End If

        ModName = "ArchiveLog"
        TotalArchived = 0
        TotalDeleted = 0
        ' The local database must be connected even when the log table is remote.
        If (Not siGlobs.DBConnected) Then
            MyMsg = ModName & ": Failed to Open Database."
            SignalError(MyMsg)
            Return
        End If

        MyMsg = ModName & " starting. Transfer version 13.0.3.41"
        ShowMsg(MyMsg)
        ' Exit code 2 means invalid settings; 1 means a command-line error.
        If Not GetRegistrysettings() Then
            Environment.[Exit](2)
        End If

        'We first archive, then delete logs per institution.
        SQL = "SELECT * FROM Institutions;"
        ' Existing organizations are processed first, then organizations that no longer exist.
        ' WorseOf keeps the worse of the two results.
        errcode = ListInstitutions(SQL)
        'Then archive and delete the logs of organizations that no longer exist.
        SQL = "SELECT DISTINCT InstID FROM " & LogTableName & ";"
        errcode = siGlobs.objUtility.WorseOf(errcode, ListLogInst(SQL))

        ' Only 40 counts as success. Anything else is reported through SignalError and no .ok file
        ' is written.
        If Not errcode = 40 Then
            MyMsg = ModName & ": Failed."
            SignalError(MyMsg)
        Else
            MyMsg = ModName & ": Complete. " & CStr(TotalArchived) & " log records archived in " & CStr(TotalFiles) & " new files and " & CStr(TotalDeleted) & " log records deleted."
            ShowMsg(MyMsg)
            SignalSuccess(MyMsg)
        End If

        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()
    End Sub
End Module

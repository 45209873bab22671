' Verifies each organization's hash-chained audit log. For every institution it reads a stored
' start record and end hash, then rescans the log rows in ID order, in blocks of 4000 IDs. Each
' row's hash is rebuilt from its fields plus the previous row's stored hash and compared with the
' stored value. Main sets up the logger, the globals and the shared hash builder; InitArgs may run
' a one-off action instead, and otherwise CheckLogTable drives CheckLogTableForOrg and DoCheckOrg
' for each org. Findings go to the console and the per-org results, verified ID ranges collect for
' the report, and the final status code becomes the process exit code.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Crosscutting.Contracts
Imports ValvoVex.DMZ.Crosscutting.Contracts.Settings


''' <summary>
''' Module-level state is shared by every routine and carries across orgs within one run; the
''' per-org fields are reset in CheckLogTableForOrg.
''' </summary>
Module TamperCheck

    ''' <summary>
    ''' Holds the database wrapper, user context, engine and utility objects; Main creates it before
    ''' anything else uses it.
    ''' </summary>
    Private siGlobs As SILGlobals
    Private ModName As String
    Private SQL As String
    Private errcode As String
    Private MyMsg As String
    ''' <summary>
    ''' Last status code: 0 from SignalSuccess, 3960 from SignalError, 3961 when hashing is
    ''' disabled; Main maps it to the exit code.
    ''' </summary>
    Private m_Status As Integer
    Private m_CurOrgName As String

    ''' <summary>
    ''' Accumulates every org's results joined with CRLF; on overall success it becomes the body
    ''' passed to SignalSuccess.
    ''' </summary>
    Private m_Results As String = ""
    ''' <summary>
    ''' Results for the org being checked; cleared at the start of each org, appended to m_Results
    ''' afterwards, and stored in the audit entry.
    ''' </summary>
    Private m_ResultsThisOrg As String = ""

    ' Control whether to display progress on console
    Private m_bShowProgress As Boolean = False
    ''' <summary>
    ''' When True, DoCheckOrg logs the ID and stamp of every row it verifies.
    ''' </summary>
    Private m_bFullDebug As Boolean = False

    ' Control whether detected error can be magically fixed by resetting
    Private m_bProbCanBeFixedViaReset As Boolean = False
    ''' <summary>
    ''' Set when a reset fails or when a failure is not one a reset can address; no code in this
    ''' module sets it back to False, so once set it shapes the report wording for the rest of the
    ''' run.
    ''' </summary>
    Private m_bResetStillNeeded As Boolean = False

    ''' <summary>
    ''' Report lines for SignalError: for each org a heading, one line per verified range (or "
    ''' (None)"), then a blank line.
    ''' </summary>
    Private m_aryCheckedRangesAll As ArrayList = New ArrayList()

    ''' <summary>
    ''' Shared hash builder; its hash string is cleared and rebuilt for each row, so only one row is
    ''' hashed at a time.
    ''' </summary>
    Private objHash As SNIHashBuilder

    Private _logger As ILogger

    ''' <summary>
    ''' Set by -nofix and -checkorg; when True, DoCheckOrg reports the suppression instead of
    ''' calling ResetBoth after a failure.
    ''' </summary>
    Dim m_bSuppressReset As Boolean = False

    ''' <summary>
    ''' Normalizes a DateTime value into a standard format. Used to display to users.
    ''' </summary>
    ''' <param name="value">Date & time value to check.</param>
    ''' <returns></returns>
    Public Function MakeStandardTimeDate(value As DateTime) As String
        ' Zero-padded 24-hour format, so stamps sort correctly as text.
        Return value.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ' Writes a message to the console and to the logfile
    Public Sub ShowMsg(message As String, Optional logLevel As LogLev = LogLev.VERYIMPORTANT)
        ' Prefixes each message with the current local time; InitLogger must run first, because
        ' _logger is Nothing until then.
        _logger.LogMessage(logLevel, $"{MakeStandardTimeDate(Now)}: {message}")
    End Sub

    Public Sub ShowErrorLine(message As String)
        ' Goes through _logger.Error, the same channel that AppendRpt uses for report lines.
        _logger.Error($"{MakeStandardTimeDate(Now)}: {message}")
    End Sub

    ' Shows correct args
    Public Sub Usage()
        ShowErrorLine("Usage: TamperCheck [-nofix] [-manual | -getlock | -checkorg orgid startID]")
        ShowErrorLine("-nofix    prevents fixing the detected errors")
        ShowErrorLine("-manual   shows progress bar")
        ShowErrorLine("-getlock  simply tests our ability to get a DB lock")
        ShowErrorLine("-checkorg checks a single org")
    End Sub

    ' Return True if we ensure we should continue, False otherwise
    Public Function InitArgs(Args() As String) As Boolean
        ' Defaults to True; any option that runs its own action or is unrecognised sets it to
        ' False, which makes Main skip the full check.
        InitArgs = True
        Dim cmd As String
        ' Arguments are handled in order; words without a leading dash are ignored.
        For i As Integer = LBound(Args) To UBound(Args)
            cmd = Args(i)
            If cmd = "-manual" Then
                m_bShowProgress = True
            ElseIf cmd = "-getlock" Then
                ' Takes the named database lock and then sleeps for 10000 ms, so another process
                ' can observe the lock being held.
                If siGlobs.objWrap.GetLock("DMZLogLock") Then
                    ShowMsg("Got DB lock OK; now waiting for a bit.")
                    Threading.Thread.Sleep(10000)
                Else
                    ShowMsg("Failed to get DB lock!")
                End If
                InitArgs = False    ' Don't proceed!
            ElseIf cmd = "-checkorg" Then
                ' Usage: -checkorg orgid startid
                ' Assumption: we saw a res share error on orgid with id startid.
                ' assume an aberrant reset and say the org is OK and fix any
                ' audit log discrepancies
                m_bSuppressReset = True
                ' Two more arguments must follow -checkorg; e.g. Args = {"-checkorg", "7", "1200"}
                ' gives i = 0 and UBound = 2, and 0 + 2 <= 2 passes.
                If i + 2 <= UBound(Args) Then
                    ' Integer.Parse and Long.Parse throw on non-numeric text instead of falling
                    ' back to Usage.
                    Dim orgid As Integer = Integer.Parse(Args(i + 1))
                    Dim startId As Long = Long.Parse(Args(i + 2))
                    ShowMsg("** Note: Expect some bogus errors when using -checkorg")
                    ' Switches the user context to org orgid before scanning, as CheckLogTable
                    ' does for each org.
                    siGlobs.objUser.ActAsAutomation(orgid)
                    ' StartHash and EndHash are passed empty, so the start-record comparison and
                    ' the end-hash search are made against empty strings.
                    DoCheckOrg(orgid.ToString(), "(unknown)", startId, "", "")
                Else
                    Usage()
                End If
                InitArgs = False    ' Don't proceed!
            ElseIf cmd = "-nofix" Then
                m_bSuppressReset = True
            ElseIf cmd.StartsWith("-") Then
                Usage()
                InitArgs = False    ' Don't proceed!
            End If
            If InitArgs = False Then ' exit early if InitArgs = False
                Exit For
            End If
        Next i

    End Function

    ''' <summary>
    ''' Status accessors used by SignalSuccess, SignalError, Main and the exit-code mapping.
    ''' </summary>
    Public Sub SetLastCheckCode(ByVal MyStat As Integer)
        m_Status = MyStat
    End Sub
    Public Function GetLastCheckCode() As Integer
        Return m_Status
    End Function

    Public Sub SetResults(ByVal str As String)
        m_Results = str
    End Sub
    Public Sub AppendResults(ByVal str As String)
        ' A CRLF is added only after the first entry, so there is no leading blank line; e.g. "A"
        ' then "B" gives "A", CRLF, "B".
        If Len(m_Results) > 0 Then m_Results = m_Results & vbCrLf
        m_Results = m_Results & str
    End Sub
    Public Function GetResults() As String
        Return m_Results
    End Function
    Public Sub ClearResultsThisOrg()
        m_ResultsThisOrg = ""
    End Sub
    Public Sub AppendResultsThisOrg(ByVal str As String)
        ' Every per-org finding is also logged at once at the default ShowMsg level.
        ShowMsg(str)
        If Len(m_ResultsThisOrg) > 0 Then m_ResultsThisOrg = m_ResultsThisOrg & vbCrLf
        m_ResultsThisOrg = m_ResultsThisOrg & str
    End Sub
    Public Function GetResultsThisOrg() As String
        Return m_ResultsThisOrg
    End Function

    ''' <summary>
    ''' With On Error Resume Next, a failure while reading XSLPathRoot leaves XSLPath unchanged and
    ''' does not stop startup.
    ''' </summary>
    Public Sub GetRegistrysettings()
        ' get misc settings
        On Error Resume Next

        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot
    End Sub

    Public Sub AppendRpt(ByVal MyLine As String)
        ' Report lines go to the error stream through ShowErrorLine, each with its own timestamp
        ' prefix.
        ShowErrorLine(MyLine)
    End Sub
    Public Sub AppendRptOrNone(ByVal MyLine As String)
        ' In a single-line If, every statement after Else belongs to the Else branch, so an empty
        ' line prints "  (None)" plus a blank line, while a non-empty line prints only itself.
        If Len(MyLine) > 0 Then AppendRpt(MyLine) Else AppendRpt("  (None)") : AppendRpt("")
    End Sub

    Public Sub AppendHowToReset()
        AppendRpt("You can reset tamper detection by signing on to the web interface as a SysAdmin")
        AppendRpt("and choosing Settings and then Tamper Detection - Reset All Orgs.")
    End Sub
    ''' <summary>
    ''' First half of the failure report; SignalError prints the checked ranges between this part
    ''' and AddVerbosePart2.
    ''' </summary>
    Public Sub AddVerbosePart1()
        AppendRpt("One or more breaks were recently detected in your tamper-evident ")
        ' Names the local machine through Windows Forms' SystemInformation.ComputerName.
        AppendRpt("log files on " & System.Windows.Forms.SystemInformation.ComputerName & ".")
        AppendRpt("")
        AppendRpt("WHAT DOES THIS MEAN?")
        AppendRpt("")
        AppendRpt("Breaks in the tamper-evident logs indicate that a chain of verifiably ")
        AppendRpt("authentic log records no longer extends throughout the entire log.  ")
        AppendRpt("However, events recorded before, between and since the breaks are ")
        AppendRpt("still verifiably authentic.")
        AppendRpt("")
        AppendRpt("WHAT CAUSED THESE BREAKS?")
        AppendRpt("")
        AppendRpt("Breaks are typically caused by one of three things:")
        AppendRpt("  - Serious and sudden system interruption such as a power outage ")
        AppendRpt("    or ""hard reboot""")
        AppendRpt("  - Sudden database failures or database conflicts with other ")
        AppendRpt("    software (such as certain non-ValvoVex backup utilities)")
        AppendRpt("  - Actual tampering (adding, removing or changing records)")
        AppendRpt("")
        AppendRpt("WHAT RECORDS HAVE BEEN VERIFIED?")
        AppendRpt("")
    End Sub
    Public Sub AddVerbosePart2()
        AppendRpt("Previous breaks, if any, would have been listed in previous email messages.")
        AppendRpt("If additional breaks are found in the future, they will be listed in ")
        AppendRpt("future email messages.")
        AppendRpt("")

        AppendRpt("WHAT SHOULD I DO NEXT?")
        AppendRpt("")
        AppendRpt("In many cases, nothing.  Your ValvoVex software is still functioning ")
        AppendRpt("and the tamper-evident log will continue to collect and protect new entries. ")
        ' The advice depends on whether any reset failed or was deferred earlier in this run.
        If (m_bResetStillNeeded) Then
            AppendRpt("However, you may need to reset tamper checking, because")
            AppendRpt("the automated attempt to do so failed.")
            AppendHowToReset()
        Else
            AppendRpt("(There is no longer any switch you need to manually ""reset"" to avoid ")
            AppendRpt("receiving repeat copies of this report.)  ")
        End If

        AppendRpt("")
        AppendRpt("If you would like to investigate this situation further, here are ")
        AppendRpt("some hints:")
        AppendRpt("")
        AppendRpt("  - Check the time period(s) listed in the breaks against Windows ")
        AppendRpt("    event logs and other independent sources to see if they correspond")
        AppendRpt("    to system or database interruptions.")
        AppendRpt("")
        AppendRpt("  - If you are also using the ""log to Windows event log"" features (and")
        AppendRpt("    especially if you are using a procedure to offload or centralize ")
        AppendRpt("    these entries using syslog and/or SNMP), check existing ValvoVex ")
        AppendRpt("    log entries around the time period(s) listed in the breaks ")
        AppendRpt("    against entries in the Windows event log or your centralized logs.")
        AppendRpt("")
        AppendRpt("You may also elect to turn off tamper-evident features on your logs")
        AppendRpt("at any time via the ValvoVex Transfer web interface.  Signon as a SysAdmin")
        AppendRpt("and choose Settings and then Tamper Detection - Configure.")
        AppendRpt("Set Enable Tamper Detection to No.")

    End Sub
    ''' <summary>
    ''' Separator printed as the last part of SignalError's report.
    ''' </summary>
    Public Sub AddVerboseTaskLogFollows()
        AppendRpt("")
        AppendRpt("************************************************************************")
        AppendRpt("************************************************************************")
        AppendRpt("************************************************************************")
        AppendRpt("")
    End Sub

    ''' <summary>
    ''' Sets status 0, then passes a header line with the current time, followed by GoodMsg, to
    ''' TechBase.AppendStringToFile for the file named ModName &amp; ".ok".
    ''' </summary>
    Public Sub SignalSuccess(ByRef GoodMsg As String)
        ' In this case, we write a file.
        SetLastCheckCode(0)
        TechBase.AppendStringToFile(ModName & ".ok", "---------- TamperCheck.ok as of " & SILUtility.MakeStandardTimeDate(Now) & System.Environment.NewLine & GoodMsg)
    End Sub

    ''' <summary>
    ''' Sets status 3960, which Main maps to exit code 2, then prints the report: part 1, a reset
    ''' notice if one is still needed, the ranges, part 2 and the separator.
    ''' </summary>
    Public Sub SignalError()
        ' Report an error
        SetLastCheckCode(3960)

        AddVerbosePart1()

        If (m_bResetStillNeeded) Then
            AppendRpt("There were problems automatically resetting the tamper indicator.")
            AppendHowToReset()
            AppendRpt("")
        End If
        ' Append the results of checking each range for this org
        For i = 0 To m_aryCheckedRangesAll.Count - 1
            AppendRpt(m_aryCheckedRangesAll.Item(i))
        Next

        AddVerbosePart2()

        AddVerboseTaskLogFollows()
    End Sub

    Public Function FormatRangeText(StartID As Long, StartStamp As String, _
                                    EndID As Long, EndStamp As String) As String
        ' e.g. FormatRangeText(101, "S1", 110, "S2") gives "  - From S1 (ID 101) to S2 (ID 110)".
        Return ("  - From " & StartStamp & " (ID " & CStr(StartID) _
                & ") to " & EndStamp & " (ID " & CStr(EndID) & ")")
    End Function

    Public Function MakeQueryForInstRecs(StartID As Long, OrgID As String, _
                                         nRecsPerQuery As Integer) As String
        Dim SQL As String
        ' The block covers nRecsPerQuery IDs, not rows; e.g. StartID 1000 with 4000 per query
        ' gives MaxID 4999.
        Dim MaxID As Long = StartID + nRecsPerQuery - 1
        ' Single quotes in OrgID are doubled so the value stays within its quoted literal; ORDER
        ' BY ID is needed because the hash chain must be walked in ID order.
        SQL = "SELECT * FROM log WHERE ID>=" & CStr(StartID) _
            & " AND ID <= " & CStr(MaxID) _
            & " AND InstID='" & Replace(OrgID, "'", "''") _
            & "' ORDER BY ID;"
        Return SQL
    End Function

    '
    '  Checks one org from startidorig through the last record.
    '
    '  Returns TRUE or FALSE for success
    '
    '  StartHash contains the hash of the record with ID StartIDOrig;
    '  checking starts with the record after it.
    '  EndHash contains the hash of the last record to check.
    '
    Public Function DoCheckOrg(ByVal OrgID As String, ByVal OrgName As String, _
                               ByVal StartIDOrig As Long, ByVal StartHash As String, _
                               ByVal EndHash As String) As Boolean
        ' Starts True and is only ever cleared; every path that clears it first appends a reason
        ' to the per-org results.
        Dim bGoodSoFar As Boolean = True

        Dim rs As ADORecordset = Nothing
        Dim SQL As String
        Dim myID As Long

        ' Here we hash the record prior to this one in the DB
        Dim LastHash As String = ""
        Dim LastID As Long = 0


        ' Now let's read through all the records so we can validate the hashes
        ' for each DB row.
        Dim HashString As String
        ' AsOfDateX ends as the time of the last row read, and EndHashDateX as the time of the row
        ' whose stored hash equals EndHash.
        Dim AsOfDateX As DateTime
        Dim EndHashDateX As DateTime
        Dim ThisLogStamp As String
        Dim StampDesc As String = ""

        Dim action As String
        Dim instid As String
        Dim username As String
        Dim folderid As String
        Dim folderpath As String
        Dim fileid As String
        Dim filename As String
        Dim targetid As String
        Dim targetname As String
        Dim ipaddress As String
        Dim errornum As String
        Dim parm1 As String
        Dim parm2 As String
        Dim parm3 As String
        Dim parm4 As String
        Dim message As String
        Dim xfersize As Double
        Dim agentbrand As String
        Dim agentversion As String
        Dim resilnode As String
        Dim duration As String = ""
        Dim duration2 As Double
        Dim certificate As String
        Dim virtualfolderid As String
        Dim virtualfolderpath As String
        Dim cscanname As String
        Dim interfacetype As String
        Dim ComputedHash As String
        Dim AdditionalStuff As String

        Dim FirstID As Long = 0
        ' The org's maximum log ID; the block loop stops once myID goes past it.
        Dim LastIDBlob As Long = 0
        Dim FirstStamp As String = ""
        Dim LastStamp As String = ""
        Dim nReadSoFar As Long = 0
        ' Each query covers 4000 consecutive IDs, so a block can hold fewer rows when IDs belong
        ' to other orgs.
        Dim nRecsPerQuery As Integer = 4000
        Dim nCheckedSoFar As Long = 0
        Dim nSkippedSoFar As Long = 0
        ' Becomes True only if the row at StartIDOrig is read and its stored hash equals
        ' StartHash.
        Dim bGot1st As Boolean = False

        ' We must calculate AdditionalStuff BEFORE we get the hash string from the database.
        ' We have to do this otherwise the GetSt() kills the hash string to GetLa()...
        AdditionalStuff = objHash.Ghk()
        ' Ends as the stamp of the last verified row, which closes the success summary.
        Dim firststamp_checked As String = ""

        Dim bFoundFinalHash As Boolean = False
        Dim nNewRanges As Integer = 0

        ' Start tick count; the difference at the end, divided by 1000, is logged as the scan
        ' time.
        Dim dScanStartTime As Double = siGlobs.objSNIUtil.GetTickCount()

        ' First, let's find the max ID value in the log table for this org.
        Dim MaxID As String = ""
        ' The max ID bounds the block loop, since empty blocks alone cannot show that the end has
        ' been reached.
        SQL = "SELECT Max(ID) FROM log WHERE InstID='" & Replace(OrgID, "'", "''") & "';"
        ShowMsg("Executing: " & SQL)
        MaxID = siGlobs.objWrap.GetValue(SQL, "", False)
        ' "*ERROR*" and an empty string are the failure results checked for; either leaves
        ' LastIDBlob at 0.
        If MaxID = "*ERROR*" Or Len(MaxID) = 0 Then
            AppendResultsThisOrg("Cannot read log table to find max ID. ")
            bGoodSoFar = False
        Else
            LastIDBlob = CLng(MaxID)
            ShowMsg("Max log ID for org " & OrgID & " is " & CStr(LastIDBlob))
        End If

        ' With a start ID of 0, no query runs and rs stays Nothing, so the scan is skipped and the
        ' first-record check below fails.
        If StartIDOrig > 0 Then
            SQL = MakeQueryForInstRecs(StartIDOrig, OrgID, nRecsPerQuery)
            ShowMsg("Executing: " & SQL)
            ' DoReadQuery fills rs; the first block starts exactly at the start row so that row
            ' can be matched against StartHash.
            If Not siGlobs.objWrap.DoReadQuery(SQL, rs, False, True) Then
                AppendResultsThisOrg("Cannot read log table. ")
                bGoodSoFar = False
            End If
        End If

        ' Open the database query object here
        If Not rs Is Nothing Then
            ' A hash mismatch sets bAtEndOfSerieOfLegalRanges; the next row copies it into
            ' bGotEndOfSerieOfLegalRanges and logs that scanning resumes after the break.
            Dim bAtEndOfSerieOfLegalRanges As Boolean = False
            Dim bGotEndOfSerieOfLegalRanges As Boolean = False
            ' True whenever the next checked row should begin a new verified range.
            Dim bFirstTimeInLoop As Boolean = True
            Do

                ' At the end of a block: stop once myID is past the max ID, otherwise fetch the
                ' block that starts just after the last seen ID.
                If rs.EOF Then
                    If myID > LastIDBlob Then
                        ShowMsg("We've passed the max ID (" & CStr(LastIDBlob) & ") for org " & OrgID)
                        Exit Do
                    End If

                    ' e.g. after row 4999 this asks for IDs 5000 through 8999.
                    SQL = MakeQueryForInstRecs(myID + 1, OrgID, nRecsPerQuery)
                    ShowMsg("Executing: " & SQL)
                    ' A failed block read ends the check at once with False, skipping the range,
                    ' reset and audit steps below.
                    If Not siGlobs.objWrap.DoReadQuery(SQL, rs, False, True) Then
                        AppendResultsThisOrg("Cannot read log table. ")
                        If Not IsNothing(rs) Then
                            rs.CleanUp()
                        End If
                        Return False
                    End If

                    ' If we've not read a block with records in it, move to the next block
                    If rs.EOF Then
                        myID = myID + nRecsPerQuery
                        Continue Do
                    End If

                End If

                bGotEndOfSerieOfLegalRanges = bAtEndOfSerieOfLegalRanges
                bAtEndOfSerieOfLegalRanges = False
                nReadSoFar = nReadSoFar + 1
                ' myID drives both the next block query and the final messages.
                myID = rs.DR("ID")
                ComputedHash = ""
                ' A NULL stored hash is treated as an empty string.
                If Not IsDBNull(rs.DR("hash")) Then
                    ComputedHash = rs.DR("hash")
                End If

                ' A NULL LogTime falls back to the fixed default given to MakeNonNull, so a stamp
                ' can still be formatted.
                AsOfDateX = CDate(SILDBWrap.MakeNonNull(rs.DR("LogTime"), "1900-01-01 00:00:00"))
                ' This formatted stamp, not the raw DateTime, is what goes into the rebuilt hash
                ' and the messages.
                ThisLogStamp = SILDBWrap.DateTimeToSNIFormat(AsOfDateX)

                ' The start row is not rehashed; it is the anchor whose stored hash must equal the
                ' StartHash read by GetSt.
                If myID = StartIDOrig Then
                    If ComputedHash = StartHash Then
                        ShowMsg("Found first record ID " & CStr(StartIDOrig) & " OK.  It had stamp " & ThisLogStamp & ".")
                        bGot1st = True
                    Else
                        AppendResultsThisOrg("The hash in record ID " & CStr(StartIDOrig) & " is " & ComputedHash & ";")
                        AppendResultsThisOrg("I expected " & StartHash & ".")
                        AppendResultsThisOrg("This record may have been tampered with.")
                        m_bProbCanBeFixedViaReset = True
                        bGoodSoFar = False
                    End If
                Else
                    ' Only rows after the start row are rebuilt and verified; lower IDs are only
                    ' counted as skipped.
                    If myID > StartIDOrig Then
                        If m_bFullDebug Then ShowMsg("Scanning record ID " & CStr(myID) & ": ThisLogStamp=" & ThisLogStamp)
                        firststamp_checked = ThisLogStamp
                        ' Keeps the first verified row's stamp for the summary.
                        If StampDesc = "" Then
                            StampDesc = ThisLogStamp
                        End If

                        action = SILDBWrap.MakeNonNull(rs.DR("action"), "")
                        instid = rs.DR("instid")
                        username = SILDBWrap.MakeNonNull(rs.DR("username"), "")
                        folderid = rs.DR("folderid")
                        folderpath = SILDBWrap.MakeNonNull(rs.DR("folderpath"), "")
                        fileid = SILDBWrap.MakeNonNull(rs.DR("fileid"), "")
                        filename = SILDBWrap.MakeNonNull(rs.DR("filename"), "")
                        targetid = SILDBWrap.MakeNonNull(rs.DR("targetid"), "")
                        targetname = SILDBWrap.MakeNonNull(rs.DR("targetname"), "")
                        ipaddress = SILDBWrap.MakeNonNull(rs.DR("ipaddress"), "")
                        errornum = SILDBWrap.MakeNonNull(rs.DR("error"), "")
                        parm1 = SILDBWrap.MakeNonNull(rs.DR("parm1"), "")
                        parm2 = SILDBWrap.MakeNonNull(rs.DR("parm2"), "")
                        parm3 = SILDBWrap.MakeNonNull(rs.DR("parm3"), "")
                        parm4 = SILDBWrap.MakeNonNull(rs.DR("parm4"), "")
                        message = SILDBWrap.MakeNonNull(rs.DR("message"), "")
                        xfersize = rs.DR("xfersize")
                        agentbrand = SILDBWrap.MakeNonNull(rs.DR("agentbrand"), "")
                        agentversion = SILDBWrap.MakeNonNull(rs.DR("agentversion"), "")
                        resilnode = SILDBWrap.MakeNonNull(rs.DR("resilnode"), "").ToString()
                        duration2 = rs.DR("duration")
                        certificate = SILDBWrap.MakeNonNull(rs.DR("cert"), "")
                        virtualfolderid = SILDBWrap.MakeNonNull(rs.DR("virtualfolderid"), "")
                        virtualfolderpath = SILDBWrap.MakeNonNull(rs.DR("virtualfolderpath"), "")
                        cscanname = SILDBWrap.MakeNonNull(rs.DR("cscanname"), "")
                        interfacetype = SILDBWrap.MakeNonNull(rs.DR("interfacetype"), "")
                        ' The duration enters the hash as DurationToString's text, not as the raw
                        ' number.
                        duration = SNIHashBuilder.DurationToString(duration2)

                        ' Calculate hash for this record
                        objHash.ClearHashString()
                        ' Field order and value formats here form the hash input; changing either
                        ' would change every rebuilt hash.
                        objHash.AddLogFields(ThisLogStamp, action, instid, _
                                             username, folderid, folderpath, _
                                             fileid, filename, targetid, _
                                             targetname, ipaddress, _
                                             errornum, parm1, parm2, _
                                             parm3, parm4, _
                                             message, CStr(xfersize), _
                                             agentbrand, agentversion, _
                                             resilnode, duration, certificate, _
                                             virtualfolderid, virtualfolderpath, _
                                             cscanname, interfacetype)

                        ' Chains the previous row's stored, not rebuilt, hash; so an edited row
                        ' whose stored hash was left alone mismatches, while the row after it
                        ' still verifies.
                        objHash.AddField("prevhash", LastHash)

                        ' AdditionalStuff, computed by Ghk before any pointer reads, goes into
                        ' every hash calculation in this scan.
                        HashString = objHash.CalcHashHex(AdditionalStuff)


                        ' Opens a new verified range at this row: the first checked row, or the
                        ' first row after a mismatch.
                        If bFirstTimeInLoop Then
                            ' We're scanning a new range.
                            FirstID = myID
                            FirstStamp = ThisLogStamp
                            bFirstTimeInLoop = False
                        End If


                        If bGotEndOfSerieOfLegalRanges Then
                            ShowMsg("Restarting scan of org " & OrgName & " at record ID " & CStr(myID))
                            ShowMsg("with date stamp " & ThisLogStamp & ".  We may find additional tampering.")
                        End If

                        ' The stored and rebuilt hashes differ, so the current range is closed and
                        ' this row is reported.
                        If HashString <> ComputedHash Then

                            ' Emits a range only if it began before this row; e.g. rows 101 to 110
                            ' verify and 111 mismatches, giving the range 101 to 110 through
                            ' LastID, while two mismatches in a row leave FirstID = myID and emit
                            ' nothing.
                            If FirstID <> myID And FirstID > 0 Then

                                Dim RangeTextX As String = FormatRangeText(FirstID, FirstStamp, _
                                                                           LastID, LastStamp)
                                AppendResultsThisOrg("Partial run OK:")
                                AppendResultsThisOrg(RangeTextX)
                                nNewRanges = nNewRanges + 1
                                ' Also queued for the report that SignalError prints.
                                m_aryCheckedRangesAll.Add(RangeTextX)
                            End If

                            Dim MyStr As String = "Apparent audit log tampering at log record ID "
                            MyStr = MyStr & myID.ToString() & " on " & ThisLogStamp
                            MyStr = MyStr & ": calculated " & HashString
                            MyStr = MyStr & "; expected " & ComputedHash

                            AppendResultsThisOrg(MyStr)
                            ' Shows the exact text fed to the hash, so the differing field can be
                            ' found.
                            MyStr = "The record data was """ & objHash.BuiltString() & """"
                            AppendResultsThisOrg(MyStr)
                            AppendResultsThisOrg("")

                            ShowMsg("Mismatched hash at log record ID " & myID.ToString() & " while checking org " & OrgName)
                            ShowMsg("This was record number " & CStr(nReadSoFar) & " of the records read for this org.")

                            m_bProbCanBeFixedViaReset = True
                            bGoodSoFar = False
                            ' Marks the break so the next row logs a restart and opens a new
                            ' range.
                            bAtEndOfSerieOfLegalRanges = True
                            bFirstTimeInLoop = True
                            FirstID = 0
                        End If

                        nCheckedSoFar = nCheckedSoFar + 1

                        ' Record that we found the ending hash value if appropriate.
                        If ComputedHash = EndHash Then
                            ShowMsg("Found correct ending hash at record ID " & CStr(myID))
                            EndHashDateX = AsOfDateX
                            bFoundFinalHash = True
                        End If

                        ' Progress every 1000 checked rows, only with -manual.
                        If m_bShowProgress And nCheckedSoFar Mod 1000 = 0 Then
                            ShowMsg("Checked " & CStr(nCheckedSoFar) & " records so far...")
                        End If
                    Else
                        nSkippedSoFar = nSkippedSoFar + 1

                        If m_bShowProgress And nSkippedSoFar Mod 5000 = 0 Then
                            ShowMsg("Skipped " & CStr(nSkippedSoFar) & " records so far...")
                        End If
                    End If

                End If

                ' Updated for every row, including the start row and skipped rows, so LastID and
                ' LastStamp describe the row before the current one and LastHash chains into the
                ' next.
                LastStamp = ThisLogStamp
                LastID = myID
                LastHash = ComputedHash

                rs.MoveNext()

            Loop

            ShowMsg("Read " & CStr(nReadSoFar) & " records from database")

        End If

        ' Staleness check: compares the time of the end-hash row with the time of the last row
        ' read.
        If bGoodSoFar Then
            Dim dEndTime As DateTime = AsOfDateX  'The last record OF ALL RECORDS that was READ, whether checked or not.
            Dim dDiffSecs As Long
            ' e.g. end hash found at 02:00:00 and the last row at 04:00:00 gives 7200 seconds,
            ' above the 5400-second (90-minute) limit, so the org fails.
            dDiffSecs = DateDiff(DateInterval.Second, EndHashDateX, dEndTime)
            If dDiffSecs > 5400 Then
                AppendResultsThisOrg("We were supposed to check log records through " & EndHashDateX.ToString() & ",")
                AppendResultsThisOrg("but there were additional records at the end of the audit log, through ")
                AppendResultsThisOrg(dEndTime.ToString() & ".  The audit pointer may have been compromised, or ")
                AppendResultsThisOrg("perhaps the tamper checker simply ran slowly.")
                ' (note: our dbcleanup process could interfere to make it look like an overnight scan didn't finish.)

                'if this was the result of an overnight scan, it's likely, however, that one or more DB intensive processes were happening at 
                ' the same time, like a DB defrag... or after hours import/exports are occuring
                m_bProbCanBeFixedViaReset = True
                bGoodSoFar = False
            End If
        End If


        ' Failing to match the start row means the anchor was not found intact; e.g. with start ID
        ' 0, no rows are read and this message names ID 0.
        If bGoodSoFar And Not bGot1st Then
            AppendResultsThisOrg("I did not find the expected first record with ID " & CStr(StartIDOrig) & ".")
            AppendResultsThisOrg("Some records may have been deleted.")
            m_bProbCanBeFixedViaReset = True
            bGoodSoFar = False
        End If

        ' Ensure we write out any legal range we've just found
        If FirstID <> myID And FirstID > 0 Then
            Dim RangeTextX As String = FormatRangeText(FirstID, FirstStamp, _
                                                       LastID, LastStamp)
            AppendResultsThisOrg("Checked OK:")
            AppendResultsThisOrg(RangeTextX)
            nNewRanges = nNewRanges + 1

            m_aryCheckedRangesAll.Add(RangeTextX)
        End If

        ' An org with no verified ranges gets a "  (None)" line in the report.
        If nNewRanges = 0 Then
            m_aryCheckedRangesAll.Add("  (None)")
        End If

        ' No row's stored hash equalled EndHash, so rows appear to be missing from the end of the
        ' log.
        If bGoodSoFar And Not bFoundFinalHash Then
            AppendResultsThisOrg("After scanning through record ID " & CStr(myID) & ",  I did not find the ending hash " & EndHash & ".  ")
            AppendResultsThisOrg("It looks as if records have been deleted from the end of the log.")
            m_bProbCanBeFixedViaReset = True
            bGoodSoFar = False
        End If

        If bGoodSoFar Then
            AppendResultsThisOrg("No tampering detected for organization " & OrgName & ".")
            AppendResultsThisOrg("Checked " & CStr(nCheckedSoFar) & " records from " & StampDesc & " to " & firststamp_checked)
        End If

        ' Releases the recordset of the last block read.
        If Not IsNothing(rs) Then
            rs.CleanUp()
        End If

        ' If we checked this org out, then we need to reset tamper pointer files so we don't check it again...
        If Not bGoodSoFar Then
            ' This flag is module-level. It is cleared at the start of each org's check, so it
            ' reflects only problems found for the current org.
            If m_bProbCanBeFixedViaReset Then
                ' m_bSuppressReset takes precedence over resetting; if ResetBoth returns False,
                ' m_bResetStillNeeded is set so the report tells the reader to reset manually.
                If m_bSuppressReset Then
                    AppendResultsThisOrg("Suppressing reset of org " & OrgName)
                ElseIf objHash.ResetBoth(OrgID, True) Then
                    AppendResultsThisOrg("Successfully reset tamper checking for org " & OrgName & ".")
                Else ' failed to reset
                    AppendResultsThisOrg("Unable to reset tamper checking for org " & OrgName & ".")
                    m_bResetStillNeeded = True
                End If
            Else
                ' Otherwise, we need to reset the next time we find no corruption or gaps (in DB)
                m_bResetStillNeeded = True
            End If
        End If

        ' Elapsed ticks divided by 1000, passed to LogAuditLong with the audit entry.
        Dim ScanElapsedTime As Double = (siGlobs.objSNIUtil.GetTickCount() - dScanStartTime) / 1000
        If siGlobs.DoLogHashing() Then
            ' Log the event in the admin app audit log if logging admin events is enabled...
            Dim dwOutcome As Integer = 0
            ' Outcome is 0 for a clean org, otherwise the same 3960 code that SignalError sets.
            If Not bGoodSoFar Then dwOutcome = 3960

            Dim MyStr As String = GetResultsThisOrg()
            ' The per-org text is cut to its first 64000 characters before it is stored as the
            ' message.
            If Len(MyStr) > 64000 Then MyStr = Left(MyStr, 64000)
            siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.CheckTamperCheck, _
                                           OrgID, "Automation", _
                                           "", "", "", "", "", "", "", dwOutcome, "", "", "", "", MyStr, _
                                           "", "", "", ScanElapsedTime, "", "", "", "")
        End If

        ' A blank line separates this org's ranges from the next org's in the report.
        m_aryCheckedRangesAll.Add("")

        ShowMsg("")

        Return bGoodSoFar

    End Function

    ''' <summary>
    ''' Resets per-org state, reads the start and end pointers while holding the database lock, then
    ''' runs DoCheckOrg even if a pointer read failed.
    ''' </summary>
    Public Function CheckLogTableForOrg(ByVal OrgID As String, ByVal OrgName As String) As Boolean
        CheckLogTableForOrg = True

        ' Starts as "0"; if it is still 0 when DoCheckOrg runs, no rows are read and the first
        ' record is reported missing.
        Dim StartID As String = "0"
        Dim StartHash As String = String.Empty
        Dim EndHash As String = String.Empty

        ' Ensure we know which org we're checking
        m_CurOrgName = OrgName
        ' Cleared for each org so only this org's problems decide whether a reset is attempted.
        m_bProbCanBeFixedViaReset = False
        ClearResultsThisOrg()
        AppendResultsThisOrg("Checking for tampering in " & m_CurOrgName)
        ' Heading for this org's block in the SignalError report.
        m_aryCheckedRangesAll.Add(m_CurOrgName & " Audit Log")

        ' Get a lock to freeze lots of logging...
        Dim bGotLock As Boolean = siGlobs.objWrap.GetLock("DMZLogLock")

        ' Get the ID and hash for the initial record we expect to have tamper-proof.
        ' This will be the value last output from our run on the prior day.
        If Not objHash.GetSt(OrgID, StartID, StartHash) Then
            AppendResultsThisOrg("Cannot read file containing ID of first record. " & objHash.GetLastErrorString())
            m_bProbCanBeFixedViaReset = True
            CheckLogTableForOrg = False
        Else
            ShowMsg("Will start scanning after record ID " & StartID & "; hash " & StartHash)

            ' Get the hash for the last record in the database.  This will be the one we'll output for
            ' use in tomorrow's check.
            If Not objHash.GetLa(OrgID, EndHash) Then
                AppendResultsThisOrg("Cannot read last hash value from database. " & objHash.GetLastErrorString())
                m_bProbCanBeFixedViaReset = True
                CheckLogTableForOrg = False
            Else
                ShowMsg("Will stop scanning on record with hash " & EndHash)
            End If
        End If

        ' The lock is released only if it was obtained, and before the scan starts.
        If bGotLock Then
            siGlobs.objWrap.ReleaseLock("DMZLogLock")
        End If

        ' CLng converts the StartID string filled by GetSt.
        If Not DoCheckOrg(OrgID, OrgName, CLng(StartID), StartHash, EndHash) Then
            CheckLogTableForOrg = False
        End If

    End Function

    ''' <summary>
    ''' Checks every org, aggregates the results, then writes either the failure report or the
    ''' success file.
    ''' </summary>
    Public Function CheckLogTable() As Boolean
        Dim OrgList As New ArrayList()
        Dim NameList As New ArrayList()
        Dim rs As ADORecordset = Nothing
        Dim SQL As String

        CheckLogTable = True

        ' Get a list of all orgs in the system
        SQL = "SELECT ID, Name FROM institutions;"
        ' Org IDs and names are read into two parallel lists, indexed together, before any org is
        ' checked.
        If siGlobs.objWrap.DoReadQuery(SQL, rs, False, True) Then
            Do While Not rs.EOF
                Dim OrgId As String = CStr(rs("ID").Value)
                OrgList.Add(OrgId)
                NameList.Add(rs("Name").Value)
                rs.MoveNext()
            Loop
            rs.Dispose()

            ' Now for each org, do the checking
            ShowMsg(CStr(OrgList.Count) & " orgs will be checked")
            For iCount As Integer = 0 To OrgList.Count - 1
                Dim OrgID As String = OrgList.Item(iCount)
                Dim OrgName = CStr(NameList.Item(iCount))
                ' Switches the user context to each org before its check.
                siGlobs.objUser.ActAsAutomation(Convert.ToInt32(OrgID))

                ' One failing org makes the overall result False, but the remaining orgs are still
                ' checked.
                If Not CheckLogTableForOrg(OrgID, OrgName) Then CheckLogTable = False
                AppendResults(GetResultsThisOrg())
            Next
        Else
            SetResults("Cannot query database for orgs")
            CheckLogTable = False
        End If


        ' SignalError prints the ranges from all orgs; SignalSuccess receives the accumulated
        ' results text.
        If Not CheckLogTable Then
            ShowMsg("Overall result:  Error!", LogLev.VERYIMPORTANT)
            SignalError()
        Else
            ShowMsg("Overall result:  Success!", LogLev.VERYIMPORTANT)
            Dim GoodMsg As String = GetResults()

            SignalSuccess(GoodMsg)
        End If
    End Function

    ''' <summary>
    ''' Startup order matters: the logger first, because every message needs it, then the globals,
    ''' then the hash builder built from them, and only then argument handling, which may already
    ''' scan an org.
    ''' </summary>
    Sub Main(Args() As String)
        Dim rc As Boolean = False
        Dim dScriptStartTime As Double

        InitLogger()

        ' Initialize Startup Variables
        errcode = CStr(40)

        ModName = "TamperCheck"

        ' Initialize Globals before using
        siGlobs = New SILGlobals()
        ' InitGlobals receives the logger so the library writes to the same output.
        siGlobs.InitGlobals(_logger)

        ' Important: initialize boot-strap libraries (don't need a DB connection)
        siGlobs.InitVariables(False)

        ' Built after siGlobs is initialized, since its constructor takes it.
        objHash = New SNIHashBuilder(siGlobs)

        GetRegistrysettings()

        dScriptStartTime = siGlobs.objSNIUtil.GetTickCount()

        ' False means a one-off option ran or usage was shown; the full check is skipped, but
        ' timing, the exit code and cleanup still run.
        If InitArgs(Args) Then

            ' Without a database connection the failure report is printed and Main returns at
            ' once, before the timing and exit-code steps.
            If Not siGlobs.DBConnected Then
                ' if unable to open config properly, abort
                MyMsg = ModName & ": Failed to Open Database."
                ShowMsg(MyMsg)
                SignalError()
                Exit Sub
            End If

            ' Check the Tamper Evident Log tables for each instid
            If siGlobs.DoLogHashing() Then
                If CheckLogTable() Then
                    rc = True
                End If
            Else
                Dim MyMsg As String = "Audit tamper detection is disabled, so the tamper check passed by default."
                SignalSuccess(MyMsg)
                ' Overrides the 0 set by SignalSuccess, so the exit code can tell "not run" apart
                ' from "passed".
                SetLastCheckCode(3961)
                rc = True
            End If

        End If

        ' Same tick arithmetic as the per-org scan time, reported in seconds.
        Dim dScriptElapsedTime As Double = (siGlobs.objSNIUtil.GetTickCount() - dScriptStartTime) / 1000

        Dim dDidSuccessfully As String
        If rc Then
            dDidSuccessfully = "successfully"
        Else
            dDidSuccessfully = "with errors"
        End If

        ShowMsg("Completed " & dDidSuccessfully & " in " & Format(dScriptElapsedTime, "0.000") & " seconds")

        ' With -manual, the console waits for Enter before exiting.
        If m_bShowProgress Then
            Console.Write("Press Enter to exit: ")
            Dim ConsoleInput As String = Console.ReadLine()
        End If

        ' The status starts at 0, so a run that InitArgs stops without calling SignalError or
        ' SignalSuccess, e.g. -getlock, exits with code 0.
        If GetLastCheckCode() = 3961 Then ' log disabled
            ' ExitCode 1: OK for service, but "Not run"
            System.Environment.ExitCode = 1
        ElseIf GetLastCheckCode() = 0 Then ' passed
            ' ExitCode 0: OK for service, "Success"
            System.Environment.ExitCode = 0
        Else  ' Fails
            ' ExitCode 2: NOT OK for service, "Error"
            System.Environment.ExitCode = 2
        End If

        ' Cleanup runs on every path that reaches the end of Main.
        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()

    End Sub

    ''' <summary>
    ''' Initializes the logger to be used.
    ''' </summary>
    Sub InitLogger()
        ' Console output is switched to UTF-8 before the logger wraps Console.Out and
        ' Console.Error.
        SILUtility.SetConsoleToUTF8()

        Dim debugLogSettings = New DefaultConfigurationProvider().GetConfiguration(Of DebugLogSettings)()

        ' The level is the greater of the configured debug level and VERYIMPORTANT, so it is never
        ' set below VERYIMPORTANT, the default level of ShowMsg.
        Dim simpleLogger As New SimpleLogger(Console.Out, Console.Error, Nothing) With
        {
            .Level = If(debugLogSettings.DebugLevel > LogLev.VERYIMPORTANT,
                        debugLogSettings.DebugLevel,
                        LogLev.VERYIMPORTANT)
        }
        simpleLogger.SetStandardPrefixes()

        _logger = simpleLogger
    End Sub
End Module

' Runs one maintenance pass over the database. It deletes expired sessions, session variables,
' used MFA codes, stale folder permissions, old failed-access, pending-request, SAML and
' download-hash rows, and reactivates locked-out users and hosts whose lockout has lapsed. Main
' opens the shared siGlobs connection and calls each step in a fixed order, folding each step's
' numeric result into errcode through objUtility.WorseOf. A final value of 40 is logged as
' complete and written to a .ok file; any other value goes through SignalError. Every step uses
' siGlobs for its queries and audit entries, and all share the module-level MyMsg as scratch text.
Option Explicit On

Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Crosscutting.Contracts.Settings

Module TableCleanup
	' Globals
	Dim siGlobs As SILGlobals
	''' <summary>
	''' Set in Main before the database check; the steps build their log prefixes from it.
	''' </summary>
	Dim ModName As String
    Dim SQL As String
    Dim errcode As String
    Dim MyMsg As String
    ''' <summary>
    ''' Reset to zero in Main, then increased by the affected-row count after DeleteActiveSessions
    ''' and DeleteFilePerms.
    ''' </summary>
    Dim TotalDeletedPerm As Integer

    Private _logger As ILogger
    Private Const DELETE_LIMIT As Integer = 1000 'Don't delete more than this at a time

    ''' <summary>
    ''' The pattern is fixed-width, with a four-digit year and 24-hour time, so timestamped log
    ''' lines sort as text in time order.
    ''' </summary>
    Public Function MakeStandardTimeDate(ByVal value As DateTime) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Informational output goes through here with a local-time prefix; the level defaults to Info.
    ''' </summary>
    Public Sub ShowMsg(ByVal message As String, Optional ByVal logLevel As LogLev = LogLev.Info)
        _logger.LogMessage(logLevel, MakeStandardTimeDate(Now()) & ": " & message)
    End Sub

    Public Function DeleteFilePerms() As String
        Dim UName = ModName & ".DeleteFilePerms: "
        Dim SQL As String
        Dim UpdateAST As String
        Dim SetAST As String
        Dim WhereAST As String
        Dim JoinAST As String
        ' One timestamp string is taken up front and used as the flag value in the UPDATE and as
        ' the reference time in the DELETE, so both statements agree on "now".
        Dim NiceNow = siGlobs.objWrap.NiceNow(False)
        SetAST = "SET folderperminfo.RemoveStamp=" & NiceNow
        ' Only entries not yet flagged are stamped, so an entry's RemoveStamp keeps the time it
        ' was first found with no matching session.
        WhereAST = "WHERE COALESCE(folderperminfo.RemoveStamp,'') = '' AND tsession.Username IS NULL"
        ' An entry matches a session, and so escapes flagging, when a logged-in user has the same
        ' Username. A user-group entry also matches when some session belongs to an Admin, or to a
        ' user at InstAdmin or above with the entry's InstID. Unmatched entries end the LEFT JOIN
        ' with a NULL tsession.Username.
        JoinAST = "LEFT JOIN (SELECT activesessions.Username, activesessions.InstID, users.Permission FROM activesessions LEFT JOIN users ON activesessions.Username=users.Username) AS tsession ON folderperminfo.Username=tsession.Username OR (folderperminfo.EntryType=" & CStr(EntryType.UserGroup) & " AND (tsession.Permission=" & CStr(Permission.Admin) & " OR (tsession.Permission>=" & CStr(Permission.InstAdmin) & " AND folderperminfo.InstID=tsession.InstID)))"
        UpdateAST = siGlobs.objWrap.GetUpdateWithJoinSQL("folderperminfo", SetAST, JoinAST, WhereAST)
        ' A failed flagging step is only logged; the delete below still runs on entries flagged in
        ' earlier runs.
        If Not siGlobs.objWrap.DoUpdateQuery(UpdateAST, Nothing) Then
            MyMsg = "Error flagging old folderperminfo entries"
            ShowMsg(MyMsg, LogLev.Error)
        End If

        ' Only flagged rows are deleted, and only if they are marked ClearFolderPerms, are
        ' non-group entries whose user is missing or Deleted, or have been flagged for
        ' RemoveMinutes. Example: RemoveStamp 10:00 with RemoveMinutes 15 goes once NiceNow
        ' reaches 10:15. With RemoveMinutes 0, an entry flagged in this run goes at once. The
        ' second statement then drops folderperms rows whose Username has no folderperminfo row
        ' left.
        SQL = String.Format("DELETE folderperminfo FROM folderperminfo LEFT JOIN users ON folderperminfo.Username=users.Username WHERE folderperminfo.RemoveStamp IS NOT NULL AND " &
         "(folderperminfo.ClearFolderPerms=1 OR " &
         "(folderperminfo.EntryType<>{0} AND (users.Username IS NULL OR users.Deleted={1})) " &
         "OR COALESCE(folderperminfo.RemoveStamp,{2}) <= TIMESTAMPADD(MINUTE,-folderperminfo.RemoveMinutes,{2}) ); " &
         "DELETE folderperms FROM folderperms LEFT JOIN folderperminfo ON folderperms.Username=folderperminfo.Username WHERE folderperminfo.Username IS NULL",
         CInt(EntryType.UserGroup), 1, NiceNow)

        ' The combined text of both deletes is passed through GetTransactionSQL and sent in the
        ' single DoUpdateQuery call below.
        SQL = siGlobs.objWrap.GetTransactionSQL(SQL)

        If siGlobs.objWrap.DoUpdateQuery(SQL, Nothing) Then
            MyMsg = "Deleted " & siGlobs.objWrap.LastUpdateAffectedRows & " old folderperms entries"
            ShowMsg(MyMsg)
        Else
            MyMsg = "Error deleting from folderperms"
            ShowMsg(MyMsg, LogLev.Error)
        End If


        TotalDeletedPerm += siGlobs.objWrap.LastUpdateAffectedRows

        ' Returns the text 40 whether or not either query succeeded, so problems here appear only
        ' in the log, not in Main's final status.
        Return CStr(40)
    End Function


    Public Function DeleteSessionVars() As String
        Dim UName As String
        UName = ModName & ".DeleteSessionVars: "

        ' Deletes variables whose session is gone from activesessions and that were last touched 5
        ' or more minutes ago, or never. Because Main runs DeleteActiveSessions first, variables
        ' of sessions expired in this run are already orphaned here. Example: a variable touched 3
        ' minutes ago survives even if its session is gone.
        Dim SQL = String.Format("DELETE sessionvars FROM sessionvars LEFT JOIN activesessions ON sessionvars.SessionID=activesessions.SessionID WHERE activesessions.SessionID IS NULL AND (sessionvars.LastTouchedStamp IS NULL OR sessionvars.LastTouchedStamp <= TIMESTAMPADD(MINUTE, -{0}, CURRENT_TIMESTAMP))", 5)
        If siGlobs.objWrap.DoUpdateQuery(SQL, Nothing) Then
            MyMsg = "Deleted " & siGlobs.objWrap.LastUpdateAffectedRows & " old sessionvars entries"
            ShowMsg(MyMsg)
        Else
            MyMsg = "Error deleting from sessionvars"
            ShowMsg(UName & MyMsg, LogLev.Error)
        End If

        Return CStr(40)
    End Function


    Public Function DeleteUsedMFACodes() As String
        Dim UName As String = ModName & ".DeleteUsedMFACodes: "
        ' 630 seconds is 10.5 minutes. Example: a code used 11 minutes ago is deleted and one used
        ' 10 minutes ago is kept; rows with no UsedStamp are always deleted.
        Dim SQL As String = String.Format("DELETE FROM userusedmfacodes WHERE UsedStamp IS NULL OR UsedStamp < TIMESTAMPADD(SECOND, -{0}, CURRENT_TIMESTAMP)", 630)
        If siGlobs.objWrap.DoUpdateQuery(SQL, Nothing) Then
            MyMsg = "Deleted " & siGlobs.objWrap.LastUpdateAffectedRows & " old userusedmfacodes entries"
            ShowMsg(MyMsg)
        Else
            MyMsg = "Error deleting from userusedmfacodes"
            ShowMsg(UName & MyMsg, LogLev.Error)
        End If
        Return CStr(40)
    End Function


    Public Function DeleteActiveSessions() As String
        Dim UName As String
        UName = ModName & ".DeleteActiveSessions: "

        ' Each session's own Timeout column sets its lifetime, plus one minute. Example: Timeout
        ' 20 removes the session once LastTouch is more than 21 minutes old.
        Dim SQL = "DELETE FROM ActiveSessions WHERE LastTouch < TIMESTAMPADD(MINUTE,-(Timeout+1),CURRENT_TIMESTAMP);"

        If siGlobs.objWrap.DoUpdateQuery(SQL, Nothing) Then
            MyMsg = "Deleted " & siGlobs.objWrap.LastUpdateAffectedRows & " old activesessions entries"
            ShowMsg(MyMsg)
        Else
            MyMsg = "Error deleting from activesessions"
            ShowMsg(UName & MyMsg, LogLev.Error)
        End If

        TotalDeletedPerm += siGlobs.objWrap.LastUpdateAffectedRows

        Return CStr(40)
    End Function

    Public Function ListUsers(ByRef SQL As String) As String
        Dim UseDB As ADORecordset = Nothing
        Dim UName As String
        UName = ModName & ".ListUsers: "

        'go through list of users
        If Not siGlobs.objWrap.DoReadQuery(SQL, UseDB, True, True) Then Return CStr(20)

        ' Counts users actually reactivated.
        Dim i As Integer = 0
        ' Counts every row read, including skipped duplicate rows for the same user.
        Dim sRecCount As String = 0
        Dim user As String, realName As String, status As String
        Dim lastUser As String = ""
        Dim limit As Long = 0    ' minutes
        Dim sinceLastLogin As Date

        ' Depends on the query ordering rows by Username, then LogTime descending. The first row
        ' seen for each user therefore carries the newest lockout log entry, and later rows for
        ' that user are only counted.
        While Not UseDB.EOF
            user = CStr(UseDB("Username").Value)
            'info may be listed more than other (because of log history)
            'used the latest for each user
            'so skip the rest of records for this user.
            If user = lastUser Then
                UseDB.MoveNext()
                sRecCount += 1
                Continue While
            End If
            realName = CStr(UseDB("RealName").Value)
            Dim InstID As String = CStr(UseDB("InstID").Value)
            status = CStr(UseDB("Status").Value)
            ' The institution's lockout expiry in minutes; Main's query only returns institutions
            ' where it is above zero.
            limit = CLng(UseDB("UserLockoutExpireTime").Value)

            ' With no matching lockout log row, the LEFT JOIN gives a NULL LogTime and the user is
            ' treated as locked 30 days ago. Such a user is reactivated whenever the limit is
            ' under 43200 minutes.
            If UseDB("LogTime").Value Is DBNull.Value Then
                sinceLastLogin = DateAdd(DateInterval.Day, -30, Now())
            Else
                sinceLastLogin = CDate(UseDB("LogTime").Value)
            End If

            Dim sMsg = String.Format("User {0} ({1}) {2} @ {3}", user, realName, status, sinceLastLogin)
            ShowMsg(UName & sMsg)


            ' Example: a limit of 60 with the last lockout 90 minutes ago gives a DateDiff of 90,
            ' which exceeds 60, so the user is set active; at 45 minutes the user stays locked.
            If DateDiff(DateInterval.Minute, sinceLastLogin, Now()) > limit Then

                ' Single quotes in the username are doubled before it is embedded in the statement
                ' text.
                If Not siGlobs.objWrap.DoUpdateQuery("UPDATE Users SET Status='active', StatusNote='' WHERE Username='" & _
                   user.Replace("'", "''") & "';", Nothing) Then
                    _logger.LogMessage(LogLev.Error, UName & "**User could not be activated.")
                Else
                    _logger.LogMessage(LogLev.Error, UName & " --User Activated.")
                    ' Add Audit Log Entry
                    siGlobs.objEngine.LogAuditLong(AuditLogActions.User.ChangeSecurityStatus, InstID, "Automation", "", "", "", "", user, realName, "", 0, user, "active", "", "", "", "", "", "", 0, "", "", "", "")
                    ' Only successful updates, each of which is also audit-logged, are counted.
                    i += 1
                End If
            End If

            ' Recorded only after a row is fully handled, so the duplicate check compares against
            ' the user just processed.
            lastUser = user
            UseDB.MoveNext()
            sRecCount += 1
        End While
        ShowMsg(CStr(sRecCount) & " User suspends examined; " & i & " Users activated.")
        UseDB = Nothing

        ' Returns 20 only when the read query fails; failed updates are logged and leave the
        ' result at 40.
        Return CStr(40)
    End Function

    ''' <summary>
    ''' Unlock all locked-out IP addresses found in the iplockout audit log section
    ''' Just goes through list, unlocks all that were not locked within the last IPLockoutExpireTime minutes
    ''' </summary>
    Private Function UnlockIPs() As Integer
        Dim UName As String
        UName = ModName & ".UnlockIPs: "

        Dim IPs As ArrayList
        Dim sSQL As String
        Dim limit As Long = 0
        Dim sIP As String
        Dim UseDB As ADORecordset = Nothing

        Try
            ' A missing or unreadable registry value leaves limit at zero, which skips all
            ' unlocking below.
            limit = CLng(RegUtility.GetSILRegValue("IPLockoutExpireTime"))
        Catch ex As Exception
        End Try

        If limit > 0 Then

            ' get list of all "lockedout" entries in HostPermits that are in InstID 10
            IPs = New ArrayList

            sSQL = "SELECT DISTINCT(Host) AS IP FROM HostPermits WHERE InstID='10' " &
                   String.Format("AND {0} = 0", siGlobs.objWrap.EscapeName("Rule"))
            siGlobs.objWrap.DoReadQuery(sSQL, UseDB, False, True)
            ' When no rows come back, IPs stays empty and the method ends by reporting nothing to
            ' unlock.
            If Not UseDB.EOF Then
                Do Until UseDB.EOF
                    IPs.Add(UseDB("IP").Value)
                    UseDB.MoveNext()
                Loop

                MyMsg = UName & "Found " & CStr(IPs.Count) & " locked IP addresses"
                ShowMsg(MyMsg)
            End If

            ' find all entries that were locked less than LockoutExpireTime minutes away from now
            Using IPRecs = (New SQLBasicBuilder(siGlobs.objWrap, SqlTable.AuditLogFailedAccess)) _
                    .AddComputedColumnToSelect("DISTINCT(IPAddress)", "IP") _
                    .AddAndColumnEqualsToWhere(Of String)("Action", "iplockout", False) _
                    .AddAndToWhere(String.Format("Stamp >= TIMESTAMPADD(MINUTE,-{0},CURRENT_TIMESTAMP)", limit)) _
                    .SelectQuery()
                ' Any IP with an iplockout audit row inside the last limit minutes is removed from
                ' the candidate list, so only older lockouts are lifted. Example: with limit 30,
                ' an IP locked 10 minutes ago stays locked; one last locked 40 minutes ago is
                ' unlocked.
                If Not IPRecs.EOF Then
                    MyMsg = String.Format("{0}Found {1} IP addresses locked within the expiration time", UName, IPRecs.RecordCount)
                    ShowMsg(MyMsg)

                    Do Until IPRecs.EOF

                        ' keep entries locked within the expiration time
                        If IPs.Contains(IPRecs("IP").Value) Then
                            IPs.Remove(IPRecs("IP").Value)
                        End If

                        IPRecs.MoveNext()
                    Loop

                    MyMsg = String.Format("{0} {1} remaining IPs to unlock", UName, IPs.Count)
                    ShowMsg(MyMsg)
                End If
            End Using

            ' remove the remaining ones from HostPermits table
            If IPs.Count > 0 Then
                sSQL = "DELETE FROM HostPermits WHERE InstID='10' " & _
                       String.Format("AND {0} = 0 ", siGlobs.objWrap.EscapeName("Rule")) & _
                       "AND Host IN "

                ' Deletes at most DELETE_LIMIT hosts per statement. Example: 2500 IPs gives start
                ' indexes 0, 1000 and 2000, with batch sizes 1000, 1000 and 500.
                For j As Integer = 0 To (IPs.Count - 1) Step DELETE_LIMIT
                    Dim sList As ArrayList = IPs.GetRange(j, CInt(IIf(IPs.Count - j >= DELETE_LIMIT, DELETE_LIMIT, IPs.Count - j)))
                    ' Each host is quoted into the IN list. A batch's hosts are audit-logged as
                    ' reallowed only after that batch's delete succeeds.
                    If siGlobs.objWrap.DoUpdateQuery(sSQL & "(" & SILUtility.ListJoinAndQuote(sList, ",", "'") & ");", Nothing) Then
                        For Each sIP In sList
                            ' Add Audit Log Entry
                            siGlobs.objEngine.LogAuditLong(AuditLogActions.Org.ChangeIPLockout, "0", "Automation", "", "", "", "", "", "", sIP, 0, sIP, "reallowed", "", "", "", "", "", "", 0, "", "", "", "")
                        Next
                        MyMsg = UName & "Unlocked " & sList.Count & " IP addresses OK"
                        ShowMsg(MyMsg)
                    Else
                        MyMsg = UName & "Error updating database!"
                        SignalError(MyMsg)
                        ' A failed batch stops the loop and returns 20; batches already deleted
                        ' stay deleted and logged.
                        Return 20
                    End If
                Next
            Else
                MyMsg = UName & "Found no IP addresses to unlock"
                ShowMsg(MyMsg)
            End If

        Else
            MyMsg = UName & "No IP Lockout Expiration set."
            ShowMsg(MyMsg)
        End If


        Return 40
    End Function

    Private Function DeleteOldFailedAccessRecords() As Integer
        Dim UName As String
        UName = ModName & ".DeleteOldFailedAccessRecords: "
        Dim lockout As Long = 0, lockoutTime As Long = 0, timeOutCutoff As Long = 0
        Dim deleteFilter As String
        Try
            lockout = CLng(RegUtility.GetSILRegValue("IPLockoutExpireTime"))
        Catch ex As Exception
        End Try
        Try
            lockoutTime = CLng(RegUtility.GetSILRegValue("IPLockoutTime"))
        Catch ex As Exception
        End Try
        ' An unreadable registry value stays zero. Example: IPLockoutExpireTime 30 and
        ' IPLockoutTime 15 keep the last 45 minutes of rows; if both reads fail, the cutoff is 0
        ' and every row stamped before now is deleted.
        timeOutCutoff = CLng(lockout + lockoutTime)
        deleteFilter = String.Format("Stamp < TIMESTAMPADD(MINUTE,-{0},CURRENT_TIMESTAMP)", timeOutCutoff)
        ' Built with the delete builder for the failed-access table. The affected count is read
        ' from the wrapper's Connection rather than from the wrapper itself.
        If CType(siGlobs.objWrap.GetDeleteBuilderFactory(SqlTable.AuditLogFailedAccess).Invoke().AddAndToWhere(deleteFilter), SqlExecutableQueryBuilder).Execute() Then
            ShowMsg(String.Format("{0}Deleted {1} records from {2} table", UName,
                               siGlobs.objWrap.Connection.LastUpdateAffectedRows,
                               CType(SqlTable.AuditLogFailedAccess, [Enum]).GetTableNameAttribute()))
        Else
            MyMsg = UName & "Error updating database!"
            SignalError(MyMsg)
            ' The only result other than 40 this method gives.
            Return 20
        End If
        Return 40
    End Function

    ''' <summary>
    ''' Delete all pendingrequests entries that are PassChangeRequestMaxAge min old
    ''' </summary>
    Public Function DeletePendingRequests() As Integer
        Dim UName As String = ModName & ".DeletePendingRequests: "

        Dim SQL As String
        Dim UseDB As ADORecordset = Nothing
        Dim TotalDeleted As Integer = 0
        Dim NiceNow = siGlobs.objWrap.NiceNow(False)

        'go through list of orgs, delete all pendingrequests entries for the given org 
        'that are PassChangeRequestMaxAge min old
        SQL = "SELECT ID,PassChangeRequestMaxAge FROM institutions;"

        ' Each institution row drives one DELETE, using that institution's own
        ' PassChangeRequestMaxAge.
        siGlobs.objWrap.DoReadQuery(SQL, UseDB, True, True)
        While Not UseDB.EOF
            ' Example: PassChangeRequestMaxAge 60 with NiceNow at 12:00 deletes that institution's
            ' requests stamped before 11:00.
            SQL = "DELETE FROM pendingrequests WHERE InstID='" & _
                   UseDB("ID").Value & "' " & _
                  "AND RequestStamp <  TIMESTAMPADD(MINUTE,-" & _
                   UseDB("PassChangeRequestMaxAge").Value & "," & _
                   NiceNow & ")"

            If siGlobs.objWrap.DoUpdateQuery(SQL, Nothing) Then
                If siGlobs.objWrap.LastUpdateAffectedRows > 0 Then
                    TotalDeleted += siGlobs.objWrap.LastUpdateAffectedRows
                    ShowMsg(UName & "Deleted " & siGlobs.objWrap.LastUpdateAffectedRows.ToString & " pendingrequest entries for org " & UseDB("ID").Value)
                End If
            Else
                ' A failed delete for one institution is logged and the loop moves on; the method
                ' returns 40 in all cases.
                ShowMsg(UName & "Error deleting from pendingrequests", LogLev.Error)
            End If
            UseDB.MoveNext()
        End While

        ShowMsg(UName & "Deleted " & TotalDeleted.ToString & " total pendingrequest entries")

        Return 40

    End Function

    Public Function DeleteSAMLMessages() As Integer
        Dim UName As String = ModName & ".DeleteExpiredSAMLMessages: "
        Dim TotalDeleted As Integer = 0

        ' Delete entries that are expired for more than one hour
        Dim SQL = String.Format("DELETE FROM samlmsgs WHERE ExpireTime < {0}", siGlobs.objWrap.FormatDateTime(DateTime.Now.AddHours(-1), False))
        ' The cutoff is local time one hour ago. Example: run at 14:00, a message that expired at
        ' 12:50 is removed and one that expired at 13:30 is kept.
        If siGlobs.objWrap.DoUpdateQuery(SQL, Nothing) Then
            If siGlobs.objWrap.LastUpdateAffectedRows > 0 Then
                TotalDeleted += siGlobs.objWrap.LastUpdateAffectedRows
                ShowMsg(UName & "Deleted " & siGlobs.objWrap.LastUpdateAffectedRows.ToString & " samlmsgs entries")
            End If
        Else
            ShowMsg(UName & "Error deleting from samlmsgs", LogLev.Error)
        End If

        ' The total is this one statement's count, or zero when it failed or removed nothing.
        ShowMsg(UName & "Deleted " & TotalDeleted.ToString & " total samlmsgs entries")

        Return 40
    End Function

    Private Function DeleteDownloadHashRecords() As Integer
        Dim fullMethodName = String.Format("{0}.{1}:", ModName, NameOf(DeleteDownloadHashRecords))
        Dim tableName = CType(SqlTable.DownloadHash, [Enum]).GetTableNameAttribute()

        'DELETE FROM downloadhash WHERE Timestamp < TIMESTAMPADD(DAY,-1,CURRENT_TIMESTAMP)
        Dim deleteQuery = String.Format("DELETE FROM {0} WHERE Timestamp < TIMESTAMPADD(DAY,-1,CURRENT_TIMESTAMP)", tableName)

        ' Removes hashes older than one day. DeleteFileDownloadHashRecords finds its rows by
        ' joining to these same old rows, so it must run before this method.
        If siGlobs.objWrap.DoUpdateQuery(deleteQuery, Nothing) Then
            ShowMsg(String.Format("{0} Deleted {1} {2} entries", fullMethodName, siGlobs.objWrap.LastUpdateAffectedRows.ToString, tableName))
        Else
            ShowMsg(String.Format("{0} Error deleting from {1}", fullMethodName, tableName), LogLev.Error)
        End If

        Return 40
    End Function

    Private Function DeleteFileDownloadHashRecords() As Integer
        Dim fullMethodName = String.Format("{0}.{1}:", ModName, NameOf(DeleteFileDownloadHashRecords))
        Dim fileDownloadHashTableName = CType(SqlTable.FileDownloadHash, [Enum]).GetTableNameAttribute()
        Dim downloadHashTableName = CType(SqlTable.DownloadHash, [Enum]).GetTableNameAttribute()

        'DELETE
        '   f
        'FROM
        '   filedownloadhash AS f
        'INNER JOIN
        '   downloadhash
        'ON downloadhash.DownloadID = f.DownloadID
        'WHERE downloadhash.Timestamp < TIMESTAMPADD(Day, -1, CURRENT_TIMESTAMP)

        Dim deleteQuery As New Text.StringBuilder
        ' Only the aliased filedownloadhash rows are deleted. The join picks those whose
        ' DownloadID belongs to a downloadhash row older than one day, the same age test
        ' DeleteDownloadHashRecords applies.
        deleteQuery.Append(String.Format("DELETE f FROM {0} AS f", fileDownloadHashTableName))
        deleteQuery.Append(String.Format(" INNER JOIN {0} ON {1}.DownloadID = f.DownloadID", downloadHashTableName, downloadHashTableName))
        deleteQuery.Append(String.Format(" WHERE {0}.Timestamp < TIMESTAMPADD(Day, -1, CURRENT_TIMESTAMP)", downloadHashTableName))

        If siGlobs.objWrap.DoUpdateQuery(deleteQuery.ToString, Nothing) Then
            ShowMsg(String.Format("{0} Deleted {1} {2} entries", fullMethodName, siGlobs.objWrap.LastUpdateAffectedRows.ToString, fileDownloadHashTableName))
        Else
            ShowMsg(String.Format("{0} Error deleting from {1}", fullMethodName, fileDownloadHashTableName), LogLev.Error)
        End If

        Return 40
    End Function

    Public Sub InitArgs()
    End Sub

    Public Sub GetRegistrysettings()
        On Error Resume Next
        ' On Error Resume Next makes a failure while reading or setting the path non-fatal; the
        ' run continues with whatever XSLPath already holds.
        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot
    End Sub

    Public Sub SignalSuccess(ByVal GoodMsg As String)
        ' Appends to a file named after ModName with an .ok suffix; Main calls this only when the
        ' run ends at 40.
        TechBase.AppendStringToFile(ModName & ".ok", GoodMsg)
    End Sub

    Public Sub SignalError(ByVal ErrText As String)
        ' The same timestamped text is written at both Warning and Error level.
        Dim message As String = MakeStandardTimeDate(Now) & ": " & ErrText
        _logger.Warning(message)
        _logger.[Error](message)
    End Sub

    Sub Main()

        ' Holds the running result as text and is converted back to an integer before each WorseOf
        ' call; it starts at 40, the value Main treats as success.
        errcode = CStr(40)
        ' Must run first, because InitGlobals receives the logger.
        InitLogger()

        siGlobs = New SILGlobals
        siGlobs.InitGlobals(_logger)
        siGlobs.InitVariables(False)

        InitArgs()

        ModName = "TableCleanup"
        TotalDeletedPerm = 0

        ' Without a connection no step runs, no cleanup call is made and no .ok file is written.
        If Not siGlobs.DBConnected Then
            MyMsg = ModName & ": Failed to Open Database."
            SignalError(MyMsg)
            Return
        End If

        MyMsg = ModName & " starting. Transfer version 13.0.3.41"
        ShowMsg(MyMsg)

        GetRegistrysettings()

        ' Active sessions are removed first because DeleteFilePerms and DeleteSessionVars both
        ' treat rows with no matching active session as stale.
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteActiveSessions())
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteFilePerms())
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteSessionVars())
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteUsedMFACodes())
        ' Selects locked-out users of institutions with a positive expiry, joined to the log rows
        ' that set them to lockedout. The ordering lets ListUsers keep only the newest row per
        ' user.
        SQL = "SELECT Users.Username, Users.Status, Users.RealName, Users.InstID," & _
              "Log.LogTime, Institutions.UserLockoutExpireTime " & _
              "FROM Users " & _
              "LEFT JOIN Institutions ON Users.InstID=Institutions.ID " & _
              "LEFT JOIN Log ON Log.Action='" & AuditLogActions.GetActionString(AuditLogActions.User.ChangeSecurityStatus) & "' " & _
              "AND Log.TargetID=Users.Username " & _
              "AND Log.Parm2='lockedout' " & _
              "WHERE Users.Status = 'lockedout' " & _
              "AND Institutions.UserLockoutExpireTime > 0 " & _
              "ORDER BY Users.Username, Log.LogTime DESC;"
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), ListUsers(SQL))
        ' UnlockIPs reads iplockout rows from the failed-access table before
        ' DeleteOldFailedAccessRecords prunes that table.
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), UnlockIPs())
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteOldFailedAccessRecords())
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeletePendingRequests())
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteSAMLMessages())
        ' File download hashes go before download hashes, because their delete joins to the old
        ' downloadhash rows removed next.
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteFileDownloadHashRecords())
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), DeleteDownloadHashRecords())

        ' A combined value other than 40 marks the run as failed: SignalError is called and no .ok
        ' file is written.
        If errcode <> 40 Then
            MyMsg = ModName & ": Failed"
            SignalError(MyMsg)
        Else
            MyMsg = ModName & ": Complete"
            ShowMsg(MyMsg)
            SignalSuccess(MyMsg)
        End If

        ' Runs on both the success and failure paths, but not after the early return when the
        ' database did not open.
        siGlobs.CleanupVariables()

        siGlobs.UnmountShareIfNecessary()
    End Sub

    Public Sub InitLogger()

        ' Console output is switched to UTF-8 before the logger wraps Console.Out.
        SILUtility.SetConsoleToUTF8()

        Dim debugLogSettings = New DefaultConfigurationProvider().GetConfiguration(Of DebugLogSettings)()

        ' Logs to standard output and standard error. The level is the configured DebugLevel when
        ' it is greater than Info, and Info otherwise.
        Dim logger = New SimpleLogger(Console.Out, Console.Error, Nothing) With {
        .Level = If(debugLogSettings.DebugLevel > LogLev.Info, debugLogSettings.DebugLevel, LogLev.Info)
        }

        logger.SetStandardPrefixes()

        _logger = logger
    End Sub


End Module

' Runs as a console job over the user database in three stages. It purges user rows already
' flagged as deleted, expires or warns users under their institution's expiration policy, and
' deletes users that have stayed expired past the institution's grace period. It also emails
' administrators about those users and about user counts nearing their limits. Main sets up
' logging and the shared globals object, runs ListUsers for the purge pass, then runs
' ListInstitutions, which calls DeleteOldExpiredUsers, ExpireUsers, ListAdmins and
' UserCountNotifyAdmins for each institution in turn. Each routine's result code is folded in with
' WorseOf, and the module-level email counters feed Main's final summary and its decision to write
' the success marker file.
Imports System.Net.Mail
Imports System.Text
Imports System.Xml
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.Data
Imports ValvoVex.DMZ.Crosscutting.Contracts
Imports ValvoVex.DMZ.Crosscutting.Contracts.Settings
Imports SILDB = ValvoVex.DMZ.ClassLib.SILDBWrap
Imports SILGlo = ValvoVex.DMZ.ClassLib.SILGlobals
Imports SILUti = ValvoVex.DMZ.Core.Xml
Imports TbSu = ValvoVex.DMZ.Core.TechBase

''' <summary>
''' All state is module-level, so every routine below shares one siGlobs instance and one set of
''' counters for the life of the process.
''' </summary>
Module DeletePendingUsers

    ''' <summary>
    ''' Reported only in the startup message written by Main.
    ''' </summary>
    Const SILVERSION As String = "13.0.3.41"

    ''' <summary>
    ''' Prefixes every log line and names the success marker file that SignalSuccess appends to.
    ''' </summary>
    Const ModName As String = "DeletePendingUsers"

    Const WARNINGTEMPLATE As String = "TempWarningmsg.xsl"
    Const EXPIREDTEMPLATE As String = "TempExpiredmsg.xsl"
    Const ADMINTEMPLATE As String = "TempAdminmsg.xsl"
    ''' <summary>
    ''' Fallback sender used by GetRegistrysettings when the registry value is empty.
    ''' </summary>
    Const FROMADDRESS As String = "noreply@mailer.example"
    ''' <summary>
    ''' Assigned in InitLogger; ShowMsg and SignalError both dereference it, so InitLogger must run
    ''' before anything logs.
    ''' </summary>
    Private _logger As IApplicationLogger
    ''' <summary>
    ''' Default sender for notifications; ListInstitutions substitutes it for any institution whose
    ''' FormResponseEmail column is empty.
    ''' </summary>
    Private RegFromAddress As String
    ''' <summary>
    ''' Filled by GetRegistrysettings, but ListInstitutions declares a local with the same name, so
    ''' the URL placed in each institution's XML comes from that row's BaseURL rather than from this
    ''' field.
    ''' </summary>
    Private RegsiLockURL As String
    Private RegTemplatePath As String
    ''' <summary>
    ''' Holds the database wrapper, engine, utility, language and user objects used throughout; Main
    ''' creates and initialises it before any query runs.
    ''' </summary>
    Private siGlobs As SILGlo

    'Global variables
    Dim errcode As String
    ''' <summary>
    ''' Scratch text for the status messages built in Main and UserCountNotifyAdmins.
    ''' </summary>
    Dim MyMsg As String
    Dim SQL As String
    ''' <summary>
    ''' Incremented only by the physical deletes in ListUsers; users removed through UserDelete in
    ''' DeleteOldExpiredUsers are not counted here.
    ''' </summary>
    Dim TotalDeleted As Integer
    ''' <summary>
    ''' Incremented by ExpireUsers once per warning whose email send was attempted, including sends
    ''' that were then skipped.
    ''' </summary>
    Dim TotalWarned As Integer
    Dim TotalSuspended As Integer
    ''' <summary>
    ''' Counts notification sends that were not skipped; each of these also gets a
    ''' SendEmailNotification audit entry.
    ''' </summary>
    Dim TotalEmails As Integer
    ''' <summary>
    ''' Subset of TotalEmails whose send reported reason 3500; any non-zero value makes Main report
    ''' the run as having email errors.
    ''' </summary>
    Dim ProblemEmails As Integer
    ''' <summary>
    ''' Counts sends that reported reason 3510; these get no audit entry, and Main reports them as
    ''' skipped because no SMTP server is configured.
    ''' </summary>
    Dim SkippedEmails As Integer

    ''' <summary>
    ''' Thin wrapper so every routine logs through the one logger at INFO unless a level is given.
    ''' </summary>
    Public Sub ShowMsg(ByVal message As String, Optional logLevel As LogLev = LogLev.INFO)
        _logger.LogMessage(logLevel, message)
    End Sub

    ''' <summary>
    ''' Walks every institution (joined to its scheme's stylesheet) and runs the per-institution
    ''' steps in a fixed order. ResultValue starts at success and each step's code is merged in with
    ''' WorseOf, so a failure in one institution stays in the result while the rest are still
    ''' processed. If the initial query fails, no institution is touched and 20 is returned.
    ''' </summary>
    Public Function ListInstitutions(ByRef SQL As String) As String

        Dim InstID As String
        Dim Name As String
        Dim FromAddress As String
        Dim RegsiLockURL As String
        Dim NoteFlags As Integer
        Dim NoteSig As String
        Dim TotalInsts As String
        Dim Itab As ADORecordset = Nothing
        Dim StyleSheet, TechName, TechPhone, TechEmail As String

        ' DoReadQuery fills Itab by reference; its return value is used only as a success flag.
        Dim ResultValue As Integer = siGlobs.objWrap.DoReadQuery(SQL, Itab)
        If ResultValue = False Then
            Return 20
        End If

        ' Resets the code after the query check so only the per-institution steps below can worsen
        ' it.
        ResultValue = SILGlobals.SILERR_SUCCESS
        TotalInsts = "0"

        While Not Itab.EOF

            InstID = Itab("ID").Value
            Name = Itab("Name").Value
            ' The optional columns go through GetNonNull with an empty default so later string
            ' tests and tag building never see DBNull.
            FromAddress = Itab.GetNonNull("FormResponseEmail", "")
            RegsiLockURL = siGlobs.objUtility.GetURLHuman(Itab("BaseURL").Value)
            NoteFlags = Itab("EmailNoteFlags").Value
            NoteSig = Itab("NoteSig").Value
            StyleSheet = Itab.GetNonNull("Stylesheet", "")
            TechName = Itab.GetNonNull("TechName", "")
            TechPhone = Itab.GetNonNull("TechPhone", "")
            TechEmail = Itab.GetNonNull("TechEmail", "")

            ' An institution with no response address of its own sends from the registry or
            ' default automation address.
            If FromAddress = "" Then
                FromAddress = RegFromAddress
            End If

            ' Switches the acting context to automation for this institution before any user is
            ' changed or audited.
            siGlobs.objUser.ActAsAutomation(InstID)

            ShowMsg(String.Concat("Inst ", InstID, " (", Name, ")"))

            ' Builds a bare run of XML elements with no root; each notification appends it inside
            ' its own worksheet envelope, so it must stay root-less.
            Dim InstText As String = String.Concat(
                                "<InstID>", InstID, "</InstID>",
                                    "<siLockURL>", RegsiLockURL, "</siLockURL>",
                                    "<InstitutionName>", Name, "</InstitutionName>",
                                    siGlobs.objEngine.MakeEmailNoteFlagsXML(NoteFlags))
            ' DeleteOldExpiredUsers runs before ExpireUsers, so users expired later in this same
            ' pass are not yet in expired status when the deletion query runs; they are only
            ' considered for deletion on a later run.
            ResultValue = siGlobs.objUtility.WorseOf(ResultValue, DeleteOldExpiredUsers(InstID))
            ' Reset per institution so admins are only told about users of their own institution;
            ' ExpireUsers appends to it by reference.
            Dim UserList As String = ""
            ResultValue = siGlobs.objUtility.WorseOf(ResultValue, ExpireUsers(InstID, InstText, Name, FromAddress, NoteSig, TechName, TechPhone, TechEmail, StyleSheet, UserList))
            ' Admin notices about expirations are sent only when at least one user was expired or
            ' flagged for a warning.
            If UserList <> "" Then
                ResultValue = siGlobs.objUtility.WorseOf(ResultValue, ListAdmins(InstText, InstID, Name, FromAddress, NoteSig, TechName, TechPhone, TechEmail, StyleSheet, UserList))
            End If

            ' The three cap columns are read from the current row here, so this call must stay
            ' ahead of MoveNext.
            ResultValue = siGlobs.objUtility.WorseOf(ResultValue, UserCountNotifyAdmins(InstText, InstID, Name, FromAddress, NoteSig, TechName, TechPhone, TechEmail, StyleSheet, Itab("MaxTotalUsers").Value, Itab("MaxEndUsers").Value, Itab("MaxTempUsers").Value))

            Itab.MoveNext()
            ' Kept as text and incremented through Double each pass; used only in the closing log
            ' line.
            TotalInsts = CStr(CDbl(TotalInsts) + 1)
        End While

        ShowMsg(String.Concat(TotalInsts, " institutions displayed."))
        Itab = Nothing

        Return ResultValue
    End Function

    ''' <summary>
    ''' Deletes users that have sat in an expired status longer than their institution's grace
    ''' period. The timing comes from the newest audit entry recording the switch to expired status,
    ''' which ExpireUsers writes when it expires a user. A user with no such entry is deleted at
    ''' once. The result stays at success unless some UserDelete call fails, which merges in 20.
    ''' </summary>
    Public Function DeleteOldExpiredUsers(ByVal InstID As String) As Integer
        Dim SQL As String
        Dim Itab As ADORecordset = Nothing
        Dim ResultValue As Integer = SILGlobals.SILERR_SUCCESS

        Dim UserName As String
        Dim RealName As String
        ' The initial 7 is never used for a decision; each row overwrites it with its
        ' institution's value.
        Dim DeleteUserAfterExpiration As Integer = 7
        Dim LastExpired As String
        Dim DateNow As DateTime = DateTime.Now

        ShowMsg(String.Format("{0}: Checking for expired users in org {1}", ModName & "." & NameOf(DeleteOldExpiredUsers), InstID))
        ' Institutions with a grace period of 0 or less drop out of the WHERE clause, so setting 0
        ' turns automatic deletion off for that institution.
        SQL = "SELECT users.Username,users.Realname,institutions.DeleteUserAfterExpiration " &
              "FROM users LEFT JOIN institutions ON users.InstID=institutions.ID WHERE users.InstID='" & InstID & "' AND users.Status IN (" & SILUtility.MakeQuotedDelimString(",", "'", "accountexpired", "accountexpiredea") & ") AND users.Deleted=" & SILGlobals.FALSEDB & " AND institutions.DeleteUserAfterExpiration > 0 ORDER BY users.Username ASC"

        ' The return value is ignored; the loop runs only when a recordset came back.
        siGlobs.objWrap.DoReadQuery(SQL, Itab)

        If Itab IsNot Nothing Then

            Do While (Not Itab.EOF)

                UserName = Itab("Username").Value
                RealName = Itab("Realname").Value
                DeleteUserAfterExpiration = Itab("DeleteUserAfterExpiration").Value

                ' Find the last user expired audit log
                SQL = "SELECT LogTime FROM Log WHERE TargetID='" & UserName & "' AND Action='" & AuditLogActions.GetActionString(AuditLogActions.User.ChangeSecurityStatus) & "' AND Parm2 IN (" & SILUtility.MakeQuotedDelimString(",", "'", "accountexpired", "accountexpiredea") & ") ORDER BY LogTime DESC LIMIT 1;"
                ' Takes the newest matching LogTime; the code treats an empty result as no
                ' expiration entry on record.
                LastExpired = siGlobs.objWrap.GetValue(SQL, "LogTime", False)

                'If there's no audit entry found, delete the user right away
                If LastExpired = "" Then
                    ShowMsg(String.Format("{0}: Expired user '{1}' ({2}): No expiration audit entry found, deleting...", ModName & "." & NameOf(DeleteOldExpiredUsers), RealName, UserName))
                    If siGlobs.objEngine.userEngine.UserDelete(UserName, SILUtility.BoolToStr(False)) = False Then
                        SignalError($"{ModName}.{NameOf(DeleteOldExpiredUsers)}: Error deleting user '{RealName}' ({UserName}): {siGlobs.objEngine.ErrorDescription}")
                        ResultValue = siGlobs.objUtility.WorseOf(ResultValue, 20)
                    End If
                Else
                    ' Example: with a 7-day grace period and an expiration stamp 10 days old,
                    ' stamp plus 7 lies 3 days in the past, so the user is deleted; a stamp 3 days
                    ' old falls through to the else branch.
                    If DateAdd(DateInterval.Day, DeleteUserAfterExpiration, CDate(LastExpired)) < DateNow Then
                        ShowMsg(String.Format("{0}: Expired user '{1}' ({2}): Expiration audit entry found; expiration stamp ({3}) more than {4} days old, deleting...",
                                              ModName & "." & NameOf(DeleteOldExpiredUsers), RealName, UserName, CDate(LastExpired), DeleteUserAfterExpiration))
                        If siGlobs.objEngine.userEngine.UserDelete(UserName, SILUtility.BoolToStr(False)) = False Then
                            SignalError($"{ModName}.{NameOf(DeleteOldExpiredUsers)}: Error deleting user '{RealName}' ({UserName}): {siGlobs.objEngine.ErrorDescription}")
                            ResultValue = siGlobs.objUtility.WorseOf(ResultValue, 20)
                        End If
                    Else
                        ' Continuing the example, a stamp 3 days old with a 7-day grace period
                        ' gives 7 - 3 = 4 days remaining; the figure is only logged.
                        Dim daysRemaining As Long = DeleteUserAfterExpiration - DateDiff(DateInterval.Day, CDate(LastExpired), DateNow)
                        ShowMsg(String.Format("{0}: Expired user '{1}' ({2}): Expiration audit entry found; {3} days remaining until deletion",
                                              ModName & "." & NameOf(DeleteOldExpiredUsers), RealName, UserName, daysRemaining))
                    End If
                End If

                Itab.MoveNext()
            Loop

        End If

        Return ResultValue
    End Function

    ''' <summary>
    ''' Applies each user's expiration policy. A user that UserIsExpired reports as expired gets
    ''' status accountexpired, an audit entry and, if the policy asks, an email. Otherwise the user
    ''' may get a warning email when today falls exactly the warning interval before the projected
    ''' expiry. Every expired or warned user is appended to UserList as a user element for
    ''' ListAdmins. The language is switched per user and restored at the end, and the function
    ''' always returns success.
    ''' </summary>
    Public Function ExpireUsers(ByVal InstID As String, ByVal InstText As String, ByVal InstName As String, ByVal InstEmail As String, ByVal RawNoteSig As String, ByVal RawTechName As String, ByVal RawTechPhone As String, ByVal RawTechEmail As String, ByVal InstStylesheet As String, ByRef UserList As String) As Integer
        Dim SQL As String
        Dim Itab As ADORecordset = Nothing
        Dim ExpiredText As String
        Dim NoteText As String
        Dim EmailBody As String = String.Empty
        Dim logMsg As String
        Dim ResultValue As Integer = SILGlobals.SILERR_SUCCESS
        Dim DateNow As DateTime = DateTime.Now

        Dim Username As String
        Dim LoginName As String
        Dim RealName As String
        Dim UserEmail As String
        Dim UsedUses As Integer

        'Expiration Policy fields
        Dim ExpireOpts As Long
        Dim ExpireDate As DateTime
        Dim CreationExpireTime As Integer
        Dim ActivityExpireTime As Integer
        Dim SignonExpireNumber As Integer
        Dim ExpireWarnTime As Integer

        'User dates
        Dim UserCreateStamp As DateTime
        Dim LastLoginStamp As DateTime
        Dim LastPkgReceivedStamp As DateTime

        Dim LastImportantActivityStamp As DateTime
        Dim ExpireType As Integer
        Dim NotifyType As Integer
        Dim WarnNeeded As Boolean

        logMsg = String.Format("{0}: Checking for users to expire in org {1}", ModName & "." & NameOf(ExpireUsers), InstID)
        ShowMsg(logMsg)

        'Query users and LEFT JOIN to Expiration policy table
        SQL = "SELECT Users.Username,Users.LoginName,Users.RealName,Users.Permission," &
            "Users.Email,Users.EmailFormat,Users.ReceivesNotification,Users.LangUser," &
            "Users.UsedUses,Users.CreateStamp,Users.LastLoginStamp,Users.LastPkgReceivedStamp," &
            "ExpirationPolicies.ID AS PolicyID,ExpirationPolicies.Name AS PolicyName," &
            "ExpirationPolicies.Opts,ExpirationPolicies.ExpireDate,ExpirationPolicies.CreationExpireTime," &
            "ExpirationPolicies.ActivityExpireTime,ExpirationPolicies.SignonExpireNumber," &
            "ExpirationPolicies.ExpireWarnTime" &
            " FROM Users" &
            " LEFT JOIN ExpirationPolicies ON Users.ExpirationPolicy=ExpirationPolicies.ID" &
            " WHERE Users.InstID='" & InstID &
            "' AND Users.ExpirationPolicy!='0" &
            "' AND Users.Status NOT IN (" & SILUtility.MakeQuotedDelimString(",", "'", "accountexpired", "accountexpiredea", "template") &
            ") AND Users.Deleted='" & SILGlobals.FALSEDB &
            "' AND ExpirationPolicies.ID IS NOT NULL ORDER BY Users.Username ASC;"

        siGlobs.objWrap.DoReadQuery(SQL, Itab)

        If Itab IsNot Nothing Then
            ' Saved because the loop switches language for each user; it is restored after the
            ' loop.
            Dim CurrentLanguage As String = siGlobs.objI11N.GetLang()
            While (Not Itab.EOF)

                ' Setting the user's language first makes the subjects from GetMsg and the
                ' GetSubstrForLang texts below come out in that user's language.
                siGlobs.objI11N.SetLang(Itab("LangUser").Value)
                ExpireOpts = Itab("Opts").Value

                'ExpireDate - if it's DBNull use Now+1 day so it won't seem expired by explicit expire date
                If IsDBNull(Itab("ExpireDate").Value) Then
                    ExpireDate = DateAdd(DateInterval.Day, 1, DateNow)
                Else
                    ExpireDate = CDate(Itab("ExpireDate").ToString())
                End If

                CreationExpireTime = Itab("CreationExpireTime").Value
                ActivityExpireTime = Itab("ActivityExpireTime").Value
                SignonExpireNumber = Itab("SignonExpireNumber").Value
                ExpireWarnTime = Itab("ExpireWarnTime").Value

                Username = Itab("Username").Value
                LoginName = Itab("LoginName").Value
                RealName = Itab("RealName").Value
                ' MakeNonNull turns a missing email into an empty string, which is what the send
                ' conditions below test against.
                UserEmail = SILDB.MakeNonNull(Itab("Email").Value, "")
                UsedUses = Itab("UsedUses").Value

                'CreateStamp - if it's DBNull use Now
                If IsDBNull(Itab("CreateStamp").Value) Then
                    UserCreateStamp = DateNow
                Else
                    UserCreateStamp = CDate(Itab("CreateStamp").ToString())
                End If

                'LastLoginStamp - if it's DBNull use the create stamp
                If IsDBNull(Itab("LastLoginStamp").Value) Then
                    LastLoginStamp = UserCreateStamp
                Else
                    LastLoginStamp = CDate(Itab("LastLoginStamp").ToString())
                End If

                'LastPkgReceivedStamp - if it's DBNull use the last login stamp
                If IsDBNull(Itab("LastPkgReceivedStamp").Value) Then
                    ' Because each fallback feeds the next, a user who never logged in and never
                    ' received a package is measured entirely from the creation stamp.
                    LastPkgReceivedStamp = LastLoginStamp
                Else
                    LastPkgReceivedStamp = CDate(Itab("LastPkgReceivedStamp").ToString())
                End If

                logMsg = $"{ModName}.{NameOf(ExpireUsers)}: User '{RealName}' ({Username}) using expiration policy '{Itab("PolicyName").Value}' ({Itab("PolicyID").Value}); " &
                    $"UsedUses={UsedUses}; CreateStamp={UserCreateStamp}; LastLoginStamp={LastLoginStamp}; LastPkgReceivedStamp={LastPkgReceivedStamp}; " &
                    $"ExpireOpts={ExpireOpts}; ExpireDate={ExpireDate}; CreationExpireTime={CreationExpireTime}; ActivityExpireTime={ActivityExpireTime}; " &
                    $"SignonExpireNumber={SignonExpireNumber}"
                ShowMsg(logMsg)

                'Build start of user description in case we need it for Audit log or notifications
                ExpiredText = SILUtility.MakeTag("Username", Username) &
                    SILUtility.MakeTag("LoginName", LoginName) &
                    SILUtility.MakeTag("UserLoginName", LoginName) &
                    SILUtility.MakeTag("RealName", RealName) &
                    SILUtility.MakeTag("Permission", Itab("Permission").Value)

                ' UserIsExpired makes the expiry decision from the stamps, use count and policy
                ' limits, and reports which rule fired through ExpireType by reference; the Select
                ' only turns that code into log text.
                If siGlobs.objEngine.userEngine.UserIsExpired(UserCreateStamp, LastLoginStamp, LastPkgReceivedStamp, UsedUses, ExpireOpts, ExpireDate, CreationExpireTime, ActivityExpireTime, SignonExpireNumber, ExpireType) Then
                    'User is expired
                    Select Case ExpireType
                        Case 8
                            logMsg = $"{ModName}.{NameOf(ExpireUsers)}: User expired by explicit expire date"
                        Case 0
                            logMsg = $"{ModName}.{NameOf(ExpireUsers)}: User expired by creation time"
                        Case 1
                            logMsg = $"{ModName}.{NameOf(ExpireUsers)}: User expired by last activity time"
                        Case 7
                            logMsg = $"{ModName}.{NameOf(ExpireUsers)}: User expired by signon count"
                        Case Else
                            logMsg = $"{ModName}.{NameOf(ExpireUsers)}: User expired by unknown expiration type"
                    End Select
                    ShowMsg(logMsg)

                    ' The ExpirationType tag lets the templates and the admin list say which rule
                    ' expired the user.
                    ExpiredText = ExpiredText & SILUtility.MakeTag("ExpirationType", CStr(ExpireType))
                    ' The same text becomes the StatusNote written below, for example "Expired on
                    ' " followed by today's short date.
                    logMsg = "Expired on " & DateNow.Date.ToShortDateString

                    'Expire the user
                    SQL = "UPDATE Users SET Status='accountexpired" &
                        "',StatusNote='" & logMsg &
                        "',LastChangeStamp=" & siGlobs.objWrap.NiceNow(False) &
                        " WHERE Username='" & Username & "';"
                    siGlobs.objWrap.DoUpdateQuery(SQL)
                    siGlobs.objEngine.LogAuditLong(AuditLogActions.User.ChangeSecurityStatus, InstID, "Automation", "", "", "", "",
                        Username, RealName, "", 0,
                        Username, "accountexpired",
                        "", "", "", "", "", "", 0,
                        "", "", "", "")

                    'Send the user an expired note if the policy asks for it and there IS a valid email
                    If (ExpireOpts And 64) > 0 AndAlso UserEmail <> "" And Itab("ReceivesNotification").Value > 0 Then
                        'No need to check for Validated user because it's mandatory
                        'I don't think I want to worry about per-user langauge for this, so skip that part
                        NoteText = ExpiredText &
                            SILUtility.MakeTag("TimeString", DateNow.ToShortTimeString) &
                            SILUtility.MakeTag("DateString", DateNow.ToShortDateString) &
                            SILUtility.MakeTag("NoteSig", SILUtility.ProcessSingleMacro(siGlobs.objUtility.GetSubstrForLang(RawNoteSig), "ORGNAME", InstName)) &
                            SILUtility.MakeTag("TechName", siGlobs.objUtility.GetSubstrForLang(RawTechName)) &
                            SILUtility.MakeTag("TechPhone", siGlobs.objUtility.GetSubstrForLang(RawTechPhone)) &
                            SILUtility.MakeTag("TechEmail", siGlobs.objUtility.GetSubstrForLang(RawTechEmail)) &
                            InstText

                        ' Wraps the tags in a single worksheet root before handing them to
                        ' SendNotification.
                        Dim textWithEnvelope As String = SILUtility.MakeTag("worksheet", NoteText)
                        Dim subject As String = siGlobs.objI11N.GetMsg(70004)
                        Dim EmailReason As Integer
                        ' SendNotification reports its outcome through EmailReason and returns the
                        ' rendered text in EmailBody, both by reference; the counters below depend
                        ' on them.
                        siGlobs.objEngine.SendNotification(textWithEnvelope, 15, InstStylesheet, Username, UserEmail, InstEmail, subject, Itab("EmailFormat").Value, "", "", "", "", EmailReason, EmailBody)
                        ' A skipped send is counted only as skipped; it is neither audited nor
                        ' added to TotalEmails.
                        If EmailReason = 3510 Then
                            SkippedEmails += 1
                        Else
                            ' The audit entry stores the reason code and the rendered body, so a
                            ' failed send is still recorded with its content.
                            siGlobs.objEngine.LogAuditLong(AuditLogActions.User.SendEmailNotification, InstID, "Automation", "", "", "", "", Username, RealName, "", EmailReason, UserEmail, "46", "", "", EmailBody, "", "", "", 0, "", "", "", "")
                            TotalEmails += 1
                            If (EmailReason = 3500) Then
                                ProblemEmails += 1
                            End If
                        End If
                    End If

                    'Add to UserList
                    NotifyType = 10
                    ' Expired users are listed whether or not their own email went out, so admins
                    ' still hear about them.
                    UserList = UserList & "<user>" & ExpiredText &
                            SILUtility.MakeTag("Notified", NotifyType.ToString) &
                            SILUtility.MakeTag("NotifiedType", CStr(NotifyType + ExpireType)) &
                            "</user>"
                Else ' Of If SILExpired Then
                    ' User Not SILExpired

                    ' Check for warns now
                    If (ExpireOpts And 4) > 0 Then ' Of If ExpireOpts And SILConstants.EXPOPTS_SEND_WARNING Then
                        ' Reset for every user so a previous user's warning cannot carry over.
                        WarnNeeded = False

                        'Add ExpirationWarnTime XML tag
                        ExpiredText = ExpiredText & SILUtility.MakeTag("ExpirationWarnTime", CStr(ExpireWarnTime))

                        If (ExpireOpts And 256) > 0 Then ' Of If ExpireOpts And SILConstants.EXPOPTS_WARNDATE Then
                            'Warn by explicit expire date
                            If DateAdd(DateInterval.Day, ExpireWarnTime, DateNow.Date).Date = ExpireDate Then
                                logMsg = "User needs warning of expiration by explicit expire date"
                                ShowMsg(logMsg)
                                WarnNeeded = True
                                ExpireType = 8
                            End If ' Of If dateAdd(DateInterval.Day, ExpireWarnTime, DateNow.Date) = ExpireDate Then
                        Else ' of If ExpireOpts And SILConstants.EXPOPTS_WARNDATE Then

                            ' Example: CreationExpireTime 30 and ExpireWarnTime 5 for a user
                            ' created 25 days ago gives today+5 = created+30, so the warning goes
                            ' out today; because the test is equality, any other day sends
                            ' nothing.
                            If (ExpireOpts And 1) > 0 Then ' Of If ExpireOpts And SILConstants.EXPOPTS_SIT_INACT Then
                                'Warn by creation time
                                If DateAdd(DateInterval.Day, ExpireWarnTime, DateNow.Date).Date = DateAdd(DateInterval.Day, CreationExpireTime, UserCreateStamp.Date).Date Then
                                    logMsg = "User needs warning of expiration by creation time"
                                    ShowMsg(logMsg)
                                    WarnNeeded = True
                                    ExpireType = 0
                                End If
                            ElseIf (ExpireOpts And 2) > 0 Then
                                'Must be SIT_LAST
                                If (ExpireOpts And 1024) > 0 AndAlso (LastPkgReceivedStamp > LastLoginStamp) Then
                                    LastImportantActivityStamp = LastPkgReceivedStamp
                                Else
                                    LastImportantActivityStamp = LastLoginStamp
                                End If

                                'Warn by last activity time
                                If DateAdd(DateInterval.Day, ExpireWarnTime, DateNow.Date).Date = DateAdd(DateInterval.Day, ActivityExpireTime, LastImportantActivityStamp.Date).Date Then
                                    logMsg = "User needs warning of expiration by last activity time"
                                    ShowMsg(logMsg)
                                    WarnNeeded = True
                                    ExpireType = 1
                                End If ' Of If DateAdd(DateInterval.Day, ExpireWarnTime, DateNow.Date) = DateAdd(DateInterval.Day, ActivityExpireTime, LastImportantActivityStamp).Date Then
                            End If ' Of If ExpireOpts And SILConstants.EXPOPTS_SIT_INACT Then
                        End If ' Of If ExpireOpts And SILConstants.EXPOPTS_WARNDATE Then

                        'Add ExpirationType XML tag
                        ExpiredText = ExpiredText & SILUtility.MakeTag("ExpirationType", CStr(ExpireType))

                        ' Only the explicit-date, creation and activity rules can set WarnNeeded,
                        ' so policies expiring by sign-on count never produce a warning here.
                        If WarnNeeded Then
                            'Q: Is this where we should check for UserEmail <> "" instead?
                            'Q: Should we consider changing our criteria from needing the GENERAL notification active to using the USERNOTIFY_ACTIVITY_FAILED as our check to do notifications?
                            ' The latter doesn't allow for task notifications. Because USERNOTIFY_ACTIVITY_FAILED is set as part of CG_DO_USER_IMPORTANT next patch.
                            If UserEmail <> "" And Itab("ReceivesNotification").Value > 0 Then ' Of If (ReceiveNotification And USERNOTIFY_ACTIVITY_FAILED) Then
                                'I don't think I want to worry about per-user langauge for this, so skip that part
                                ' How is this not using per-user lang? It's inside a loop that sets the lang per each user before we get to this point.
                                NoteText = ExpiredText &
                                    SILUtility.MakeTag("TimeString", DateNow.ToShortTimeString) &
                                    SILUtility.MakeTag("DateString", DateNow.ToShortDateString) &
                                    SILUtility.MakeTag("NoteSig", SILUtility.ProcessSingleMacro(siGlobs.objUtility.GetSubstrForLang(RawNoteSig), "ORGNAME", InstName)) &
                                    SILUtility.MakeTag("TechName", siGlobs.objUtility.GetSubstrForLang(RawTechName)) &
                                    SILUtility.MakeTag("TechPhone", siGlobs.objUtility.GetSubstrForLang(RawTechPhone)) &
                                    SILUtility.MakeTag("TechEmail", siGlobs.objUtility.GetSubstrForLang(RawTechEmail)) &
                                    InstText

                                'Send the warning

                                Dim textWithEnvelope As String = SILUtility.MakeTag("worksheet", NoteText)
                                Dim subject As String = siGlobs.objI11N.GetMsg(70005)
                                Dim EmailReason As Integer
                                siGlobs.objEngine.SendNotification(textWithEnvelope, 14, InstStylesheet, Username, UserEmail, InstEmail, subject, Itab("EmailFormat").Value, "", "", "", "", EmailReason, EmailBody)
                                If EmailReason = 3510 Then
                                    SkippedEmails += 1
                                Else
                                    siGlobs.objEngine.LogAuditLong(AuditLogActions.User.SendEmailNotification, InstID, "Automation", "", "", "", "", Username, RealName, "", EmailReason, UserEmail, "46", "", "", EmailBody, "", "", "", 0, "", "", "", "")
                                    TotalEmails += 1
                                    If (EmailReason = 3500) Then
                                        ProblemEmails += 1
                                    End If
                                End If
                                ' Counted inside the email branch, so warned users without an
                                ' address or with notifications off are not included.
                                TotalWarned += 1

                            End If ' Of If UserEmail <> "" And Itab("ReceivesNotification").Value > 0 Then
                            'Add to UserList
                            NotifyType = 20

                            ' Warned users are listed for admins even when they received no email
                            ' themselves.
                            UserList = UserList & "<user>" & ExpiredText &
                                        "<Notified>" & NotifyType & "</Notified>" &
                                        "<NotifiedType>" & NotifyType + ExpireType & "</NotifiedType>" &
                                        "</user>"
                        End If
                    End If
                End If ' Of If SILExpired Then Else End If

                Itab.MoveNext()
            End While

            ' Restores the caller's language so later steps for this institution do not run in the
            ' last user's language.
            If CurrentLanguage <> siGlobs.objI11N.GetLang() Then
                siGlobs.objI11N.SetLang(CurrentLanguage)
            End If

        End If

        Return ResultValue
    End Function
    ''' <summary>
    ''' Purge pass over the rows selected by the caller. For each user it counts references in
    ''' files, folders, folderuser and log, and it physically deletes the row only when the Deleted
    ''' flag is set and all four counts are zero. Each physical delete is audited and counted in
    ''' TotalDeleted. A failed query returns 20 merged with the query result; otherwise the result
    ''' is success even when individual deletes fail, since those are only logged.
    ''' </summary>
    Public Function ListUsers(ByRef SQL As String) As String
        Dim name As String
        Dim realname As String
        Dim inst As String

        Dim Itab As ADORecordset = Nothing
        Dim ResultValue As Integer = siGlobs.objWrap.DoReadQuery(SQL, Itab)

        If ResultValue = False Then
            Return siGlobs.objUtility.WorseOf(ResultValue, 20)

        Else
            Dim filecount As String
            Dim TotalUsers As String
            TotalUsers = "0"

            While Itab.EOF = False

                name = Itab("Username").Value
                realname = Itab("RealName").Value
                inst = Itab("InstID").Value

                ' Each count function returns 1 when its query errors, so an unknown count keeps
                ' the user instead of allowing the delete.
                Dim FileCount1 As String = CountFilesForUser(name)
                Dim TotalFolders As String = CountFoldersForUser(name)
                Dim TotalFolderUsers As String = CountFolderUsersForUser(name)
                Dim TotalLogs As String = CountLogsForUser(name)

                ShowMsg($"{ModName}.{NameOf(ListUsers)}: User '{realname}' ({name}) in org {inst} has {FileCount1} files, " &
                        $"{TotalFolders} folders, {TotalFolderUsers} folderuser entries, and {TotalLogs} log records.")

                ' Re-checks the flag for each row, since the deletion below depends only on this
                ' column and the reference counts.
                If Itab("Deleted").Value <> 0 Then
                    ShowMsg("--This user is set to be deleted")
                    ' Example: 0 files, 0 folders, 0 folderuser rows and 3 log records sum to 3,
                    ' so the row stays; a user's own log entries are enough to keep it.
                    If CLng(FileCount1) + CLng(TotalFolders) + CLng(TotalFolderUsers) + CLng(TotalLogs) = 0 Then
                        ShowMsg("--No references left for this user")
                        ' A direct DELETE of the Users row; the audit entry and TotalDeleted
                        ' increment follow only when it succeeds.
                        ResultValue = siGlobs.objWrap.DoUpdateQuery("DELETE FROM users WHERE Username='" & name & "';")
                        If ResultValue = False Then
                            ShowMsg($"{ModName}.{NameOf(ListUsers)}: Error updating database", LogLev.ERR)
                        Else
                            ShowMsg($"{ModName}.{NameOf(ListUsers)}: User '{realname}' ({name}) has been deleted.")
                            siGlobs.objEngine.LogAuditLong(AuditLogActions.User.Delete, inst, "Automation", "", "", "", "", name, realname, "", 0, name, "", "", "", "", "", "", "", 0, "", "", "", "")
                            TotalDeleted += 1
                        End If
                    Else
                        ShowMsg("--There are still references to this user")
                    End If
                End If

                Itab.MoveNext()
                TotalUsers = CStr(CDbl(TotalUsers) + 1)
            End While
            ShowMsg($"{ModName}.{NameOf(ListUsers)}: {TotalUsers} records displayed.")

            ' The built-in Anonymous and Automation accounts are only reported here; nothing is
            ' deleted for them.
            name = "Anonymous"
            filecount = CountFilesForUser(name)
            ShowMsg($"{ModName}.{NameOf(ListUsers)}: User Anonymous has {filecount} files.")
            name = "Automation"
            filecount = CountFilesForUser(name)
            ShowMsg($"{ModName}.{NameOf(ListUsers)}: User Automation has {filecount} files.")
            Itab = Nothing

            Return SILGlobals.SILERR_SUCCESS

        End If
    End Function
    ''' <summary>
    ''' Counts files uploaded by the user and returns the tally as text; the "*ERROR*" sentinel from
    ''' GetValue becomes "1".
    ''' </summary>
    Function CountFilesForUser(ByRef Username As String) As String

        Dim SQL = "SELECT COUNT(*) AS Tally FROM files WHERE UploadUsername='" & Username & "';"
        Dim Result As String = siGlobs.objWrap.GetValue(SQL, "")
        If Result = "*ERROR*" Then
            'An unknown count is treated as a remaining reference
            ShowMsg($"{ModName}.{NameOf(CountFilesForUser)}: Error counting files for user {Username}", LogLev.ERR)
            Return "1"
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Counts folders the user owns; the text tally is converted to Integer on return.
    ''' </summary>
    Function CountFoldersForUser(ByRef Username As String) As Integer
        Dim SQL = "SELECT COUNT(*) AS Tally FROM folders WHERE Owner='" & Username & "';"
        Dim Result As String = siGlobs.objWrap.GetValue(SQL, "")

        If Result = "*ERROR*" Then
            Return 1 'An unknown count is treated as a remaining reference
        End If
        Return Result

    End Function
    ''' <summary>
    ''' Counts the user's folder membership rows; an error counts as one remaining reference.
    ''' </summary>
    Function CountFolderUsersForUser(ByRef Username As String) As Integer
        Dim SQL = "SELECT COUNT(*) AS Tally FROM folderuser WHERE Username='" & Username & "';"
        Dim Result As String = siGlobs.objWrap.GetValue(SQL, "")

        If Result = "*ERROR*" Then
            Return 1 'An unknown count is treated as a remaining reference
        End If
        Return Result

    End Function
    ''' <summary>
    ''' Counts log records written under the user's name, which alone can keep a flagged user from
    ''' being purged.
    ''' </summary>
    Function CountLogsForUser(ByRef Username As String) As Long
        Dim SQL = "SELECT COUNT(*) AS Tally FROM log WHERE Username='" & Username & "';"
        Dim Result As String = siGlobs.objWrap.GetValue(SQL, "")
        If Result = "*ERROR*" Then
            Return 1 'An unknown count is treated as a remaining reference
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Warns institution admins when user counts reach 90% of a limit. The limits are the licensed
    ''' system-wide total and the institution's caps on total, end and temp users. Each limit that
    ''' is reached adds one UserCount block, and all blocks go in one email to every notifying
    ''' admin. It returns success unless the admin query fails, in which case it returns 20.
    ''' </summary>
    Function UserCountNotifyAdmins(ByRef InstText As String, ByRef InstID As String, ByRef InstName As String, ByRef InstEmail As String, ByRef RawNoteSig As String, ByRef RawTechName As String, ByRef RawTechPhone As String, ByRef RawTechEmail As String, ByRef InstStylesheet As String, ByVal MaxTotalUsers As Integer, ByVal MaxEndUsers As Integer, ByVal MaxTempUsers As Integer) As String
        Const PER_USER = 10
        Dim SQL As String
        Dim Itab As ADORecordset = Nothing
        Dim ExceedMessage As String
        Dim sysTotalUsers As Integer
        Dim instTotalUsers As Integer
        Dim instEndUsers As Integer
        Dim instTempUsers As Integer
        Dim TempStr1 As String = Nothing
        Dim TempInt1 As Integer = Nothing
        Dim TotalAllow As Integer

        ' FeatureIsValid reports the licensed total through TotalAllow; a licence total of 0 or an
        ' invalid feature is treated as unlimited by using Integer.MaxValue.
        If siGlobs.objUtility.FeatureIsValid(PER_USER, TempStr1, TempInt1, TotalAllow) Then
            If TotalAllow = 0 Then TotalAllow = Integer.MaxValue
        Else
            TotalAllow = Integer.MaxValue
        End If

        ' With no licensed total and all three institution caps at 0 there is nothing to compare,
        ' so no counting queries run.
        If TotalAllow = Integer.MaxValue AndAlso MaxTotalUsers = 0 AndAlso MaxEndUsers = 0 AndAlso MaxTempUsers = 0 Then
            ShowMsg($"{ModName}.{NameOf(UserCountNotifyAdmins)}: Unlimited Users")
            Return SILGlobals.SILERR_SUCCESS
        End If

        ' Only for the log line; the comparisons below still use the numeric TotalAllow.
        Dim TotalAllowHuman As Object = If(TotalAllow = Integer.MaxValue, "Unlimited", TotalAllow)
        MyMsg = $"{ModName}.{NameOf(UserCountNotifyAdmins)}: Licensed Users:{TotalAllowHuman}; Max Total Users:{MaxTotalUsers}; Max End Users:{MaxEndUsers} Max Temp Users:{MaxTempUsers}"

        ShowMsg(MyMsg)
        'We have a user limit for this org. Count total users for system first (existing code on both sides expects 90% to be a trigger for admin notifications about system imitations)
        sysTotalUsers = siGlobs.objWrap.GetValue("SELECT COUNT(*) FROM Users WHERE Status!='template' AND Deleted='" & SILGlobals.FALSEDB & "';", "")
        'Now count total users for this org
        instTotalUsers = siGlobs.objWrap.GetValue("SELECT COUNT(*) FROM Users WHERE InstID='" & InstID & "' AND Status!='template' AND Deleted='" & SILGlobals.FALSEDB & "';", "")
        'Count End Users for org (lookup this Permission number in securitylevels table)
        instEndUsers = siGlobs.objWrap.GetValue("SELECT COUNT(*) FROM Users WHERE InstID='" & InstID & "' AND Status!='template' AND Deleted='" & SILGlobals.FALSEDB & "' AND Permission='" & 10 & "';", "")
        'Count Temp Users for org (lookup this Permission number in securitylevels table)
        instTempUsers = siGlobs.objWrap.GetValue("SELECT COUNT(*) FROM Users WHERE InstID='" & InstID & "' AND Deleted='" & SILGlobals.FALSEDB & "' AND Permission='" & 6 & "';", "")

        MyMsg = $"{ModName}.{NameOf(UserCountNotifyAdmins)}: System Total Users:{sysTotalUsers}; Org Total Users:{instTotalUsers}; Org End Users:{instEndUsers} Org Temp Users:{instTempUsers}"
        ShowMsg(MyMsg)

        ExceedMessage = ""

        'System/license to appropriate loop max cap
        If sysTotalUsers >= TotalAllow * 0.9 Then
            ExceedMessage &= "<UserCount>" &
                SILUtility.MakeTag("WhatUser", siGlobs.objI11N.GetMsg(40025)) &
                SILUtility.MakeTag("HowManyNow", sysTotalUsers) &
                SILUtility.MakeTag("WhichLimit", siGlobs.objI11N.GetMsg(40028)) &
                SILUtility.MakeTag("HowMany", TotalAllow) &
                "</UserCount>"
        End If

        'Total Users limit
        If MaxTotalUsers <> 0 AndAlso instTotalUsers >= MaxTotalUsers * 0.9 Then
            ExceedMessage &= "<UserCount>" &
                SILUtility.MakeTag("WhatUser", siGlobs.objI11N.GetMsg(40025)) &
                SILUtility.MakeTag("HowManyNow", instTotalUsers) &
                SILUtility.MakeTag("WhichLimit", siGlobs.objI11N.GetMsg(40029)) &
                SILUtility.MakeTag("HowMany", MaxTotalUsers) &
                "</UserCount>"
        End If
        'End Users limit
        If MaxEndUsers <> 0 AndAlso instEndUsers >= MaxEndUsers * 0.9 Then
            ExceedMessage &= "<UserCount>" &
                SILUtility.MakeTag("WhatUser", siGlobs.objI11N.GetMsg(40026)) &
                SILUtility.MakeTag("HowManyNow", instEndUsers) &
                SILUtility.MakeTag("WhichLimit", siGlobs.objI11N.GetMsg(40029)) &
                SILUtility.MakeTag("HowMany", MaxEndUsers) &
                "</UserCount>"
        End If
        'Temp Users limit
        If MaxTempUsers <> 0 AndAlso instTempUsers >= MaxTempUsers * 0.9 Then
            ExceedMessage &= "<UserCount>" &
                SILUtility.MakeTag("WhatUser", siGlobs.objI11N.GetMsg(40027)) &
                SILUtility.MakeTag("HowManyNow", instTempUsers) &
                SILUtility.MakeTag("WhichLimit", siGlobs.objI11N.GetMsg(40029)) &
                SILUtility.MakeTag("HowMany", MaxTempUsers) &
                "</UserCount>"
        End If

        ' Recipients match the first query in ListAdmins: same institution, Permission of 30 or
        ' more, ReceivesNotification 2 and not deleted.
        If ExceedMessage <> "" Then
            ShowMsg($"{ModName}.{NameOf(UserCountNotifyAdmins)}: Listing interested Admins")
            SQL = "SELECT * FROM Users WHERE InstID='" & InstID & "' AND Permission>='" & 30 & "' AND ReceivesNotification='" & 2 & "' AND Deleted='" & SILGlobals.FALSEDB & "';"
            Dim ResultValue As Integer = siGlobs.objWrap.DoReadQuery(SQL, Itab)

            If ResultValue = False Then
                Return 20
            End If

            Dim TableCursor As String = "0"

            Dim FullAdminUsername As String
            Dim FullAdminRealname As String
            Dim FullAdminTemplateText As String
            Dim FullAdminEmail As String

            While Itab.EOF = False

                FullAdminUsername = Itab("Username").Value
                FullAdminRealname = Itab("RealName").Value
                ' InstID is ByRef, so this assignment writes back to the caller; the query filters
                ' on the same InstID, so the value written back is unchanged.
                InstID = Itab("InstID").Value
                FullAdminEmail = SILDB.MakeNonNull(Itab("Email").Value, "")
                Dim FullAdminEmailFormat As Integer = Convert.ToInt32(Itab("EmailFormat").Value)

                ShowMsg($"{ModName}.{NameOf(UserCountNotifyAdmins)}: Admin User '{FullAdminRealname}' ({FullAdminUsername}) {FullAdminEmail} in org {InstID}")
                ' Each admin's email is rendered in that admin's checked language code.
                siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(Itab("LangUser").Value))

                ' Admins without an address are logged but skipped, and no counter changes.
                If FullAdminEmail <> "" Then

                    ' Every admin receives all exceeded-limit blocks, not only the ones that
                    ' concern their role.
                    FullAdminTemplateText = InstText &
                        SILUtility.MakeTag("RealName", FullAdminRealname) &
                        SILUtility.MakeTag("NoteSig", SILUtility.ProcessSingleMacro(siGlobs.objUtility.GetSubstrForLang(RawNoteSig), "ORGNAME", InstName)) &
                        SILUtility.MakeTag("TechName", siGlobs.objUtility.GetSubstrForLang(RawTechName)) &
                        SILUtility.MakeTag("TechPhone", siGlobs.objUtility.GetSubstrForLang(RawTechPhone)) &
                        SILUtility.MakeTag("TechEmail", siGlobs.objUtility.GetSubstrForLang(RawTechEmail)) &
                        ExceedMessage

                    Dim FullAdminTextWithEnvelope As String = SILUtility.MakeTag("worksheet", FullAdminTemplateText)
                    Dim subject = siGlobs.objI11N.GetMsg(70017)

                    Dim EmailReason As Integer = 0
                    Dim EmailBody As String = ""
                    siGlobs.objEngine.SendNotification(FullAdminTextWithEnvelope, 42, InstStylesheet, FullAdminUsername, FullAdminEmail, InstEmail, subject, Itab("EmailFormat").Value, "", "", "", "", EmailReason, EmailBody)
                    If EmailReason = 3510 Then
                        SkippedEmails += 1
                    Else
                        siGlobs.objEngine.LogAuditLong(AuditLogActions.User.SendEmailNotification, InstID, "Automation", "", "", "", "", FullAdminUsername, FullAdminRealname, "", EmailReason, FullAdminEmail, "52", "", "", EmailBody, "", "", "", 0, "", "", "", "")
                        TotalEmails += 1
                        If EmailReason = 3500 Then
                            ProblemEmails += 1
                        End If
                    End If

                End If


                Itab.MoveNext()
                TableCursor = CStr(CDbl(TableCursor) + 1)
            End While

            ShowMsg($"{ModName}.{NameOf(UserCountNotifyAdmins)}: {TableCursor} Admin records.")
        End If

        Return SILGlobals.SILERR_SUCCESS
    End Function


    ''' <summary>
    ''' Sends the institution's expired and warned user list to two audiences. Institution admins
    ''' get the whole UserList. Group admins get only the entries for members of groups they manage
    ''' with member-management or member-password access. It returns 20 if either recipient query
    ''' fails and 10 if UserList cannot be parsed; in that case the institution admins have already
    ''' been emailed and the group-admin pass is skipped.
    ''' </summary>
    Public Function ListAdmins(ByRef InstText As String, ByRef InstID As String, ByRef InstName As String, ByRef InstEmail As String, ByRef RawNoteSig As String, ByRef RawTechName As String, ByRef RawTechPhone As String, ByRef RawTechEmail As String, ByRef InstStylesheet As String, ByVal UserList As String) As String
        Dim SQL As String
        Dim Itab As ADORecordset = Nothing

        ShowMsg($"{ModName}.{NameOf(ListAdmins)}: Listing interested Admins")

        ' Same recipient criteria as UserCountNotifyAdmins, so the same admins receive both kinds
        ' of notice.
        SQL = "SELECT * FROM Users WHERE InstID='" & InstID & "' AND Permission>='" & 30 & "' AND ReceivesNotification='" & 2 & "' AND Deleted='" & SILGlobals.FALSEDB & "';"
        Dim ResultValue As Integer = siGlobs.objWrap.DoReadQuery(SQL, Itab)

        If ResultValue = False Then
            Return 20
        End If

        Dim FullAdminUsername As String
        Dim FullAdminRealname As String
        Dim FullAdminTemplateText As String
        Dim FullAdminEmail As String
        Dim FullAdminEmailFormat As Integer

        ResultValue = SILGlobals.SILERR_SUCCESS
        Dim TableCursor As String = "0"

        While Itab.EOF = False
            FullAdminUsername = Itab("Username").Value
            FullAdminRealname = Itab("RealName").Value
            ' The query is filtered on this InstID, so writing the row's value back through the
            ' ByRef parameter leaves the caller's value unchanged.
            InstID = Itab("InstID").Value
            FullAdminEmail = SILDB.MakeNonNull(Itab("Email").Value, "")
            FullAdminEmailFormat = Convert.ToInt32(Itab("EmailFormat").Value)

            ShowMsg($"{ModName}.{NameOf(ListAdmins)}: Admin User '{FullAdminRealname}' ({FullAdminUsername}) {FullAdminEmail} in org {InstID}")
            siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(Itab("LangUser").Value))

            If FullAdminEmail <> "" Then

                ' The full UserList is appended as-is after the institution and signature tags.
                FullAdminTemplateText = InstText &
                    SILUtility.MakeTag("RealName", FullAdminRealname) &
                    SILUtility.MakeTag("NoteSig", SILUtility.ProcessSingleMacro(siGlobs.objUtility.GetSubstrForLang(RawNoteSig), "ORGNAME", InstName)) &
                    SILUtility.MakeTag("TechName", siGlobs.objUtility.GetSubstrForLang(RawTechName)) &
                    SILUtility.MakeTag("TechPhone", siGlobs.objUtility.GetSubstrForLang(RawTechPhone)) &
                    SILUtility.MakeTag("TechEmail", siGlobs.objUtility.GetSubstrForLang(RawTechEmail)) &
                    UserList

                Dim FullAdminTextWithEnvelope As String = SILUtility.MakeTag("worksheet", FullAdminTemplateText)
                Dim subject = siGlobs.objI11N.GetMsg(70014)
                Dim EmailReason As Integer = 0
                Dim EmailBody As String = ""

                siGlobs.objEngine.SendNotification(FullAdminTextWithEnvelope, 23, InstStylesheet, FullAdminUsername, FullAdminEmail, InstEmail, subject, Itab("EmailFormat").Value, "", "", "", "", EmailReason, EmailBody)
                If EmailReason = 3510 Then
                    SkippedEmails += 1
                Else
                    siGlobs.objEngine.LogAuditLong(AuditLogActions.User.SendEmailNotification, InstID, "Automation", "", "", "", "", FullAdminUsername, FullAdminRealname, "", EmailReason, FullAdminEmail, "52", "", "", EmailBody, "", "", "", 0, "", "", "", "")
                    TotalEmails += 1
                    If (EmailReason = 3500) Then
                        ProblemEmails += 1
                    End If
                End If
            End If

            Itab.MoveNext()
            TableCursor = CStr(CDbl(TableCursor) + 1)
        End While

        ShowMsg($"{ModName}.{NameOf(ListAdmins)}: {TableCursor} Admin records.")

        'Next find non-sysadmins that are GroupAdmins for at least one grp and then find the subset of those 
        ' that have the ability to add/remove members from a group, have the new member encrypt/decrypt password
        ' auth access for the Delete/Move folder, or membership access to the Move Files task
        ShowMsg($"{ModName}.{NameOf(ListAdmins)}: Listing interested GroupAdmins")
        Dim xmldoc As XmlDocument
        Try
            ' UserList is a series of user elements with no single root, so it is wrapped in a
            ' root element before parsing; ListInstitutions calls this only when the list is
            ' non-empty.
            xmldoc = SILUti.GetSafeNonValidatingXmlDocumentFromString(SILUtility.MakeTag("root", UserList))
        Catch ex1 As Exception
            ShowMsg($"{ModName}.{NameOf(ListAdmins)}: Exception caught while parsing UserList XML: " & ex1.Message)
            Return 10
        End Try

        ' Finds end users with Permission 10 who hold a group relationship above 1 in this
        ' institution; the inner GROUP BY removes duplicates for people who run several groups,
        ' and the outer join fetches their contact details.
        SQL = "SELECT users.Username,users.RealName,users.InstID,users.Email,users.EmailFormat,users.LangUser" &
            " FROM (SELECT users.Username FROM users LEFT JOIN groupuser ON users.Username=groupuser.Username" &
            " WHERE users.InstID='" & InstID & "' AND users.Permission='10" &
            "' AND users.ReceivesNotification='2" &
            "' AND users.Deleted='" & SILGlobals.FALSEDB &
            "' AND groupuser.Relationship > 1 GROUP BY users.Username)" &
            " AS tusers LEFT JOIN users ON tusers.Username=users.Username;"

        ResultValue = siGlobs.objWrap.DoReadQuery(SQL, Itab)

        If ResultValue = False Then
            Return 20
        End If

        TableCursor = "0"

        While Itab.EOF = False
            ' A fresh builder for each group admin, so one admin's member list never leaks into
            ' the next admin's email.
            Dim memberList As New StringBuilder
            FullAdminUsername = Itab("Username").Value
            FullAdminRealname = Itab("RealName").Value
            InstID = Itab("InstID").Value
            FullAdminEmail = SILDB.MakeNonNull(Itab("Email").Value, "")
            FullAdminEmailFormat = Convert.ToInt32(Itab("EmailFormat").Value)

            ShowMsg($"{ModName}.{NameOf(ListAdmins)}: GroupAdmin User '{FullAdminRealname}' ({FullAdminUsername}) {FullAdminEmail} in org {InstID}")

            Dim admGroupUsernames As SILDictionary(Of String, String)
            ' Collects ordinary members (relationship 1 or less, Permission 10 or lower) of the
            ' groups this admin runs, limited to groups with AdminMemberAccess or
            ' AdminMemberPasswordAccess set, one row per username.
            SQL = "SELECT users.Username,users.RealName" &
                " FROM (SELECT groupuser.Username FROM" &
                " (SELECT GroupID FROM groupuser WHERE Username='" & FullAdminUsername & "' AND InstID='" & InstID & "' AND Relationship > 1) AS gagroups" &
                " LEFT JOIN " & siGlobs.objWrap.EscapeName("groups") & " ON gagroups.GroupID=groups.ID" &
                " LEFT JOIN groupuser ON groups.ID=groupuser.GroupID" &
                " WHERE (groups.AdminMemberAccess=1 OR groups.AdminMemberPasswordAccess=1)" &
                " AND groupuser.Relationship<=1 GROUP BY groupuser.Username)" &
                " AS tusers LEFT JOIN users" &
                " ON tusers.Username=users.Username WHERE users.Permission<='10';"
            ' The result is used only through ContainsKey on usernames.
            admGroupUsernames = siGlobs.objWrap.DoVertDictQuery(SQL)
            If admGroupUsernames.Count > 0 Then
                ' Filters the parsed UserList by each entry's Username child and copies the whole
                ' user element; if the list holds two users and only one belongs to this admin's
                ' groups, only that element is sent.
                For Each userNode As XmlNode In xmldoc.DocumentElement.SelectNodes("user")
                    If admGroupUsernames.ContainsKey(userNode.SelectSingleNode("Username").InnerText) Then
                        memberList.Append(userNode.OuterXml)
                    End If
                Next

                ' A group admin with no matching members gets no email, and the language is
                ' switched only when an email will be built.
                If memberList.Length > 0 Then
                    siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(Itab("LangUser").Value))
                    If FullAdminEmail <> "" Then
                        FullAdminTemplateText = InstText &
                        SILUtility.MakeTag("RealName", FullAdminRealname) &
                        SILUtility.MakeTag("NoteSig", SILUtility.ProcessSingleMacro(siGlobs.objUtility.GetSubstrForLang(RawNoteSig), "ORGNAME", InstName)) &
                        SILUtility.MakeTag("TechName", siGlobs.objUtility.GetSubstrForLang(RawTechName)) &
                        SILUtility.MakeTag("TechPhone", siGlobs.objUtility.GetSubstrForLang(RawTechPhone)) &
                        SILUtility.MakeTag("TechEmail", siGlobs.objUtility.GetSubstrForLang(RawTechEmail)) & memberList.ToString()

                        Dim FullAdminTextWithEnvelope As String = SILUtility.MakeTag("worksheet", FullAdminTemplateText)
                        Dim subject = siGlobs.objI11N.GetMsg(70014)
                        Dim EmailReason As Integer = 0
                        Dim EmailBody As String = ""

                        siGlobs.objEngine.SendNotification(FullAdminTextWithEnvelope, 23, InstStylesheet, FullAdminUsername, FullAdminEmail, InstEmail, subject, Itab("EmailFormat").Value, "", "", "", "", EmailReason, EmailBody)
                        If EmailReason = 3510 Then
                            SkippedEmails += 1
                        Else
                            siGlobs.objEngine.LogAuditLong(AuditLogActions.User.SendEmailNotification, InstID, "Automation", "", "", "", "", FullAdminUsername, FullAdminRealname, "", EmailReason, FullAdminEmail, "52", "", "", EmailBody, "", "", "", 0, "", "", "", "")
                            TotalEmails += 1
                            If (EmailReason = 3500) Then
                                ProblemEmails += 1
                            End If
                        End If
                    End If
                End If
            End If
            Itab.MoveNext()
            TableCursor = CStr(CDbl(TableCursor) + 1)
        End While

        ShowMsg($"{ModName}.{NameOf(ListAdmins)}: {TableCursor} GroupAdmin records.")

        Itab = Nothing

        Return SILGlobals.SILERR_SUCCESS

    End Function

    ''' <summary>
    ''' Because of On Error Resume Next, a failing statement is skipped and the next one still runs.
    ''' If the registry read throws, RegFromAddress stays Nothing, which VB string comparison treats
    ''' as equal to "", so the default sender still applies.
    ''' </summary>
    Public Sub GetRegistrysettings()
        On Error Resume Next

        'From address
        RegFromAddress = RegUtility.GetSILRegValue("EmailAddrAutomation")

        If RegFromAddress = "" Then
            RegFromAddress = FROMADDRESS
        End If
        'end from address

        RegsiLockURL = siGlobs.objUtility.GetURLHuman("")

        'Document Path
        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot

    End Sub

    ''' <summary>
    ''' Appends the message to the marker file named after ModName with an .ok suffix; Main calls
    ''' this only when a run finishes with no failure, skipped sends or email errors.
    ''' </summary>
    Public Sub SignalSuccess(ByVal message As String)
        TbSu.AppendStringToFile(ModName & ".ok", message)
    End Sub
    ''' <summary>
    ''' Writes the same message at both warning and error level.
    ''' </summary>
    Public Sub SignalError(ByVal message As String)
        _logger.Warning(message)
        _logger.Error(message)
    End Sub

    ''' <summary>
    ''' Switches the console to UTF-8 and builds a logger on stdout and stderr. The level is the
    ''' configured DebugLevel when that is above INFO, otherwise INFO, so the level never drops
    ''' below INFO.
    ''' </summary>
    Public Sub InitLogger()
        SILUtility.SetConsoleToUTF8()
        Dim settings As DebugLogSettings = New DefaultConfigurationProvider().GetConfiguration(Of DebugLogSettings)()
        Dim newLogger As SimpleLogger = New SimpleLogger(Console.Out, Console.Error, New DefaultDateTimeProvider()) With {
            .Level = If((settings.DebugLevel > LogLev.INFO), settings.DebugLevel, LogLev.INFO)
        }
        newLogger.SetStandardPrefixes()
        _logger = newLogger
    End Sub

    ''' <summary>
    ''' The order matters: the logger first, then the globals that receive it, then the database
    ''' check, registry settings, the purge pass, the institution pass and the summary.
    ''' </summary>
    Sub Main()
        InitLogger()
        ' Created only after InitLogger, because InitGlobals is handed the logger.
        siGlobs = New SILGlo()
        siGlobs.InitGlobals(_logger)
        siGlobs.InitVariables()
        TotalDeleted = 0
        TotalWarned = 0
        TotalEmails = 0
        SkippedEmails = 0
        ProblemEmails = 0

        'Connect to SQL
        If siGlobs.DBConnected = False Then
            MyMsg = $"{ModName}: Failed to Open Database."
            SignalError(MyMsg)
            Exit Sub
        End If

        MyMsg = $"{ModName} starting. Transfer version {SILVERSION}"
        ShowMsg(MyMsg)

        ' Must run before ListInstitutions, which reads RegFromAddress as the fallback sender.
        GetRegistrysettings()

        ' The purge pass runs before any institution is processed, so it only sees rows that were
        ' already flagged when the run began.
        SQL = "SELECT * FROM Users WHERE Deleted = '1'" & ";"
        errcode = ListUsers(SQL)

        SQL = "SELECT Institutions.*,Schemes.Stylesheet FROM Institutions LEFT JOIN Schemes ON Institutions.SchemeID=Schemes.ID;"
        ' errcode is held as text and converted back to Int32 for WorseOf before the institution
        ' pass result is merged in.
        errcode = siGlobs.objUtility.WorseOf(Convert.ToInt32(errcode), ListInstitutions(SQL))

        'Report results
        If errcode <> 40 Then
            MyMsg = $"{ModName}: Failed."
            SignalError(MyMsg)
        ElseIf SkippedEmails > 0 Then
            MyMsg = $"{ModName}: Complete. {TotalDeleted} Users Deleted, {SkippedEmails} Emails Skipped. No SMTP Server configured."
            SignalError(MyMsg)
        ElseIf ProblemEmails > 0 Then
            MyMsg = $"{ModName}: Complete. {TotalDeleted} Users Deleted, {ProblemEmails} errors out of {TotalEmails} Emails Sent."
            SignalError(MyMsg)
        Else
            MyMsg = $"{ModName}: Complete. {TotalDeleted} Users Deleted, {TotalWarned} Users Warned, {TotalEmails} Emails Sent."
            ShowMsg(MyMsg)
            SignalSuccess(MyMsg)
        End If

        ' Reached only when the database connected, after every pass has finished.
        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()

    End Sub

End Module

' Runs a batch pass that marks users expired once their password is older than their policy
' allows, and emails warnings, suspension notices and summaries. Main sets up logging and the
' shared globals, reads the sender address, then passes an institution query to ListInstitutions.
' For each qualifying institution, ListInstitutions builds a per-institution user query and hands
' it to ListUsers. ListUsers updates or warns each user and builds an XML fragment of the affected
' users, which ListAdmins mails to institution admins in full and to group admins filtered to
' their group's members. All mail goes through SendTheEmail, which updates module-level counters;
' Main reads those counters and the returned code, where 40 means success, to pick the final
' summary.
Imports System.Xml

Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.Data

Module PasswordAgeUsers
    'This program is designed to be scheduled as a daily cron job.
    'It iterates through all the users and marks their account as
    'expired/suspended if their password has been older than the PasswordAgeTime
    'variable in the PasswordPolicies for their Policyset.
    'It also sends out warnings depending on the value of PasswordAgeWarn

    '  Audit Log entries that will be added:
    '  ACTION_USER_SUSPEND            8018
    '  ACTION_USER_EMAIL_SEND         8016

    ' Dev Notes:
    '   02nov2013:  Add support for $ URLEncodeLoginName $

    Private _logger As IApplicationLogger

    ''' <summary>
    ''' Created and initialised in Main before any other method runs; every database query, message
    ''' lookup, notification and audit entry in this module goes through it.
    ''' </summary>
    Private siGlobs As SILGlobals 'App dir, UNC dir, tmp dir encryption, mounting, etc.

    Private BaseDirectory As String
    Private ODBCDSN As String

    ''' <summary>
    ''' Sender used by GetRegistrysettings when the registry value comes back empty.
    ''' </summary>
    Private Const FROMADDRESS As String = "noreply@vendor.example"
    Private RegFromAddress As String
    Private RegsiLockURL As String ' Base URL of the instance

    Private Const ModName As String = "PasswordAgeUsers"

    ''' <summary>
    ''' Run-wide state shared by ListUsers, SendTheEmail and Main. The counters are Strings updated
    ''' with "+ 1" through implicit numeric conversion. Main sets TotalWarned, TotalSuspended,
    ''' TotalEmails and ProblemEmails to 0 before the run, and reads them afterwards.
    ''' </summary>
    Private errcode, MyMsg, SQL, TotalWarned, TotalSuspended, TotalEmails, ProblemEmails, SkippedEmails As String

    ''' <summary>
    ''' Every progress line goes through the logger set by InitLogger, so InitLogger must run before
    ''' the first call.
    ''' </summary>
    Public Sub ShowMsg(message As String, Optional logLevel As LogLev = LogLev.MsgOnly)
        '** Procedure: ShowMsg
        '** Description: Prints text to the console screen, with appropriate tags.
        '** Arguments: Message. info text
        _logger.LogMessage(logLevel, message)
    End Sub

    ''' <summary>
    ''' Returns "20" if the institution query fails. Otherwise it returns the code built from the
    ''' results of ListUsers and ListAdmins for each processed institution, stored as a String.
    ''' </summary>
    Public Function ListInstitutions(ByRef SQL As String) As String
        '** Procedure: ListInstitutions
        '** Description: Display Institution information
        '** Arguments: SQL - sql statement selecting the institutions.
        '** Uses Globals: Various
        '** Returns: NoError

        Dim MyRec As ADORecordset = Nothing
        Dim ReadQCode As Integer
        Dim MyCode As Integer
        Dim MyInst As String, InstName As String, InstBaseURL As String
        Dim InstEmail As String, InstStylesheet As String, AuthMethod As Integer, NoXPassword As String

        Dim TechName As String, TechPhone As String, TechEmail As String
        Dim InstText As String, RecCount As String
        Dim NoteSig As String
        Dim UserSQL As String
        Dim UserList As String = Nothing
        Dim InstFlags As Integer

        ' DoReadQuery fills MyRec. A result of -1 is treated as success; any other value ends the
        ' method with "20" before the loop runs.
        ReadQCode = CInt(siGlobs.objWrap.DoReadQuery(SQL, MyRec))

        If (ReadQCode <> -1) Then
            ' Note and jump to end
            ListInstitutions = "20"
            Return ListInstitutions
        End If

        ' Process list.
        MyCode = 40
        RecCount = 0

        Do While MyRec.EOF = False
            '  Set up Inst Variables
            MyInst = MyRec("ID").Value
            InstName = MyRec("Name").Value
            InstBaseURL = siGlobs.objUtility.GetURLHuman(CType(MyRec("BaseURL").Value, String))
            TechName = MyRec.GetNonNull("TechName", "")
            TechPhone = MyRec.GetNonNull("TechPhone", "")
            TechEmail = MyRec.GetNonNull("TechEmail", "")
            AuthMethod = MyRec("AuthMethod").Value ' numeric
            NoXPassword = MyRec("NoUserXPassword").Value ' numeric
            ' A NULL or empty FormResponseEmail falls back to RegFromAddress, so
            ' GetRegistrysettings must have run before this method.
            If (MyRec("FormResponseEmail").Value Is DBNull.Value) Then
                InstEmail = RegFromAddress
            ElseIf MyRec("FormResponseEmail").Value = "" Then
                InstEmail = RegFromAddress
            Else
                InstEmail = MyRec("FormResponseEmail").Value
            End If
            InstFlags = MyRec("EmailNoteFlags").Value
            NoteSig = MyRec("NoteSig").Value
            InstStylesheet = MyRec.GetNonNull("Stylesheet", "")
            ' Called once per institution, before that institution's users are read, updated or
            ' mailed.
            siGlobs.objUser.ActAsAutomation(MyInst)

            ShowMsg(String.Format("Inst {0} ({1}) AuthMethod={2}", MyInst, InstName, AuthMethod), LogLev.MsgOnly)

            ' Only institutions with AuthMethod 0 or 10 are processed; the others are only
            ' counted. ListUsers receives the value and uses 0 to decide whether to filter users
            ' by their own AuthMethod.
            If (AuthMethod = 0 Or AuthMethod = 10) Then
                ' These institution tags form the front of every message body sent for this
                ' institution, for users and admins alike.
                InstText = SILUtility.MakeTag("InstID", MyInst)
                InstText = InstText & SILUtility.MakeTag("siLockURL", InstBaseURL)
                InstText = InstText & SILUtility.MakeTag("InstitutionName", InstName)

                ' We need to find those users with passwords/permissions which are expired or expiring
                UserSQL = String.Format("SELECT Users.AuthMethod,Users.Deleted,Users.Email,Users.EmailFormat," & _
                    "Users.InstID,Users.LangUser,Users.PasswordChangeStamp,Users.LoginName,Users.RealName," & _
                    "Users.PasswordPolicy,Users.ReceivesNotification,Users.Status,Users.Username," & _
                    "PasswordPolicies.PasswordAgeTime,PasswordPolicies.PasswordAgeWarn," & _
                    "PasswordPolicies.PasswordAgeWarnEnabled,PasswordPolicies.PasswordAgeGrace," & _
                    "PasswordPolicies.PasswordAgeGraceEnabled,  CASE WHEN " & _
                    "(TIMESTAMPADD(DAY,PasswordPolicies.PasswordAgeTime,PasswordChangeStamp) <" & _
                    " CURRENT_TIMESTAMP) THEN 1 ELSE 0 END AS PasswordExpired  FROM Users  LEFT JOIN" & _
                    " PasswordPolicies on Users.PasswordPolicy = PasswordPolicies.ID  WHERE Users.InstID = '{0}' AND " & _
                    " Users.PasswordPolicy != '0' AND  ( (TIMESTAMPADD(DAY,PasswordPolicies.PasswordAgeTime" & _
                    ",PasswordChangeStamp) < CURRENT_TIMESTAMP) OR " & _
                    " ( DATE_FORMAT(TIMESTAMPADD(DAY,PasswordPolicies.PasswordAgeTime,PasswordChangeStamp)" & _
                    " ,'%Y%m%d') = DATE_FORMAT(CURRENT_TIMESTAMP,'%Y%m%d') ) OR " & _
                    " ( DATE_FORMAT(TIMESTAMPADD(DAY,PasswordPolicies.PasswordAgeTime-PasswordPolicies.PasswordAgeWarn," & _
                    "PasswordChangeStamp) ,'%Y%m%d') = DATE_FORMAT(CURRENT_TIMESTAMP,'%Y%m%d') ) ) ;", MyInst)

                ' We must test for WarnExpireTime Here
                MyCode = siGlobs.objUtility.WorseOf(MyCode, CInt(ListUsers(UserSQL, InstText, NoteSig, TechName, TechPhone, TechEmail, InstName, AuthMethod, NoXPassword, UserList, InstFlags, InstEmail, InstStylesheet)))
                ' UserList is filled by ListUsers through ByRef and reset at the start of each
                ' call. Admins are therefore mailed only when this institution produced at least
                ' one suspended or warned user.
                If (UserList <> "") Then
                    MyCode = siGlobs.objUtility.WorseOf(MyCode, CInt(ListAdmins(InstText, MyInst, InstName, NoteSig, TechName, TechPhone, TechEmail, UserList, InstEmail, InstFlags, InstStylesheet)))
                End If
            End If

            MyRec.MoveNext()
            RecCount = RecCount + 1

        Loop
        ShowMsg(String.Format("{0} institutions displayed.", RecCount), LogLev.MsgOnly)
        MyRec = Nothing ' Cleanup ADO
        ' The Integer code becomes the String result that Main compares with 40.
        ListInstitutions = MyCode
    End Function
    ''' <summary>
    ''' Walks the user rows for one institution. It suspends users past their limit, warns users on
    ''' their warning or expiry day, and appends a &lt;user&gt; element for each into UserList. It
    ''' returns "20" if the query fails, returns early if a send result isn't 40, and otherwise
    ''' returns "40".
    ''' </summary>
    Public Function ListUsers(ByRef SQL As String, ByRef InstText As String, ByRef RawNoteSig As String, ByRef RawTechName As String, ByRef RawTechPhone As String, ByRef RawTechEmail As String, ByRef InstName As String, ByRef InstAuthMethod As Integer, NoXPassword As String, ByRef UserList As String, ByRef InstEmailFlags As Integer, ByRef InstEmail As String, ByRef InstStylesheet As String) As String

        Dim ReadQCode As Integer
        Dim MyCode As Integer
        Dim MyUser As String, MyPub As String, RealName As String, MyInst As String
        Dim tmpstr As String
        Dim RecCount As String
        Dim MyRec As ADORecordset = Nothing

        ' Variables for PasswordAgeUsers
        Dim HTML As Boolean = True
        Dim PasswordChangeStamp As DateTime

        Dim Expired As Boolean
        Dim MyStatus As String
        Dim MyEmail As String
        Dim Warned As Boolean = True
        Dim MyDeleted As String
        Dim TempText As String

        ShowMsg("PasswordAgeUsers.ListUsers", LogLev.MsgOnly)

        ReadQCode = CInt(siGlobs.objWrap.DoReadQuery(SQL, MyRec))

        If (ReadQCode <> -1) Then
            ' Note and jump to end
            ListUsers = "20"
            Return ListUsers
        End If

        ' Process list.
        RecCount = 0
        ' Cleared here so UserList holds only this institution's users when ListAdmins reads it.
        UserList = ""
        Dim PasswordLastSet As Long
        Do While MyRec.EOF = False
            ' When the institution's AuthMethod is 0, every returned user is handled. Otherwise
            ' (10) only users whose own AuthMethod is 20 are handled; the rest are skipped but
            ' still counted.
            If (InstAuthMethod = 0 OrElse MyRec("AuthMethod").Value = 20) Then
                MyUser = MyRec("Username").Value
                MyPub = MyRec("LoginName").Value
                RealName = MyRec("RealName").Value
                MyInst = MyRec("InstID").Value
                ' A NULL stamp is replaced by the current time, which makes PasswordLastSet 0 days
                ' for that user.
                If (MyRec("PasswordChangeStamp").Value Is DBNull.Value) Then
                    PasswordChangeStamp = Now
                Else
                    PasswordChangeStamp = MyRec("PasswordChangeStamp").ToString
                End If
                Expired = SILUtility.StrToBool(MyRec("PasswordExpired").Value)
                MyStatus = MyRec("Status").Value
                MyDeleted = MyRec("Deleted").Value
                Dim PasswordAge As Long = MyRec("PasswordAgeTime").Value
                Dim PasswordWarn As Long = MyRec("PasswordAgeWarn").Value
                Dim PasswordWarnEnabled As String = MyRec("PasswordAgeWarnEnabled").Value
                Dim PasswordGrace As Long = MyRec("PasswordAgeGrace").Value
                Dim PasswordGraceEnabled As String = MyRec("PasswordAgeGraceEnabled").Value
                MyEmail = SILDBWrap.MakeNonNull(MyRec("Email").Value, "")
                Dim bWarnDays As Boolean = PasswordWarnEnabled = "1"
                ' HTML starts True and changes only for EmailFormat 1 or 2. Any other value keeps
                ' the format of the previous user in the loop.
                Select Case CInt(MyRec("EmailFormat").Value)
                    Case 1
                        HTML = True ' HTML format
                    Case 2
                        HTML = False ' Plain text format
                End Select
                Dim InstRecvsNotifications As String = MyRec("ReceivesNotification").Value
                ' The language is set per user, before the message and substring lookups below
                ' that depend on it.
                siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(MyRec("LangUser").Value))
                ' DateDiff with "d" counts day boundaries crossed, not full 24-hour spans. For
                ' example, a change at 23:00 yesterday checked at 01:00 today gives 1.
                PasswordLastSet = DateDiff("d", PasswordChangeStamp, Now)
                ' Warned, which here decides suspension, starts equal to Expired and is cleared
                ' while the user is still within the grace period. Example: age 90, grace enabled
                ' with 5 days, 93 days since the change gives 93 <= 95, so there is no suspension;
                ' at 96 days the suspension goes ahead.
                Warned = Expired
                If PasswordGraceEnabled = "1" Then
                    If PasswordLastSet <= PasswordAge + PasswordGrace Then
                        Warned = False
                    End If
                End If
                ' 1st account for expired
                TempText = SILUtility.MakeTag("UserName", MyUser)
                TempText = TempText & SILUtility.MakeTag("LoginName", MyPub)
                TempText = TempText & SILUtility.MakeTag("UserLoginName", MyPub) ' alias
                TempText = TempText & SILUtility.MakeTag("URLEncodeUserLoginName", System.Web.HttpUtility.UrlEncode(MyPub))
                TempText = TempText & SILUtility.MakeTag("RealName", RealName)
                TempText = TempText & SILUtility.MakeTag("NoteSig", SILUtility.ProcessSingleMacro(siGlobs.objUtility.GetSubstrForLang(RawNoteSig), "ORGNAME", InstName))
                TempText = TempText & SILUtility.MakeTag("TechName", siGlobs.objUtility.GetSubstrForLang(RawTechName))
                TempText = TempText & SILUtility.MakeTag("TechPhone", siGlobs.objUtility.GetSubstrForLang(RawTechPhone))
                TempText = TempText & SILUtility.MakeTag("TechEmail", siGlobs.objUtility.GetSubstrForLang(RawTechEmail))
                TempText = TempText & SILUtility.MakeTag("PasswordAgeTime", PasswordAge)
                TempText = TempText & SILUtility.MakeTag("PasswrdAgeWarnEnabled", PasswordWarnEnabled)
                ShowMsg(String.Format("{0}: User {1} ({2}) {3} ({4}) {5} PwStamp={6}={7}", _
                                      "PasswordAgeUsers.ListUsers", RealName, MyUser, MyEmail, MyInst, MyStatus, _
                                      PasswordChangeStamp, PasswordLastSet), LogLev.MsgOnly)

                ' Only active, non-deleted accounts are changed or mailed; other rows fall through
                ' to the next record.
                If MyStatus = "active" And MyDeleted = 0 Then
                    If Expired AndAlso Warned Then
                        ' send suspended message
                        ShowMsg("Expired Message!", LogLev.MsgOnly)
                        ' StatusNote is filled from message 70012, formatted with the policy age
                        ' and passed through XHTMLClean before being placed in the SQL. As with
                        ' reads, -1 counts as success, and only then are the audit entry and
                        ' TotalSuspended recorded.
                        ReadQCode = CInt(siGlobs.objWrap.DoUpdateQuery( _
                            "UPDATE users SET Status='expired', StatusNote='" & _
                            SILUtility.XHTMLClean(siGlobs.objI11N.GetMsg(70012, PasswordAge)) & "' WHERE UserName='" & MyUser & "';"))
                        If (ReadQCode <> -1) Then
                            ShowMsg(String.Format("{0}: User could not be suspended.", "PasswordAgeUsers.ListUsers"),
                                    LogLev.MsgAndWarn)
                        Else
                            ShowMsg(String.Format("{0}: User Suspended.", "PasswordAgeUsers.ListUsers"),
                                    LogLev.MsgOnly)
                            siGlobs.objEngine.LogAuditLong(AuditLogActions.User.Suspend, MyInst, "Automation", "",
                                                           "", "", "", MyUser, RealName, "", 0, MyUser)
                            TotalSuspended = TotalSuspended + 1
                        End If
                        ' Receives Email notifications
                        tmpstr = InstText & TempText
                        ' The user is listed with Notified 0 whether or not the update succeeded.
                        ' Each such entry ends with a line break.
                        UserList = UserList & "<user>" & TempText & SILUtility.MakeTag("Notified", "0") & "</user>" & vbCrLf
                        ' The suspension mail (template 13) goes out only when the user's
                        ' ReceivesNotification is above 0, NoXPassword is 0 and warnings are
                        ' enabled in the policy.
                        If (InstRecvsNotifications > 0) Then
                            If NoXPassword = 0 Then
                                If bWarnDays = True Then
                                    MyCode = SendTheEmail(MyUser, MyPub, RealName, MyInst, MyEmail, tmpstr, InstEmail, InstEmailFlags, InstStylesheet, 13, HTML)
                                    ' Any code other than 40 releases the recordset and returns at
                                    ' once, so the institution's remaining users are not
                                    ' processed.
                                    If (MyCode <> 40) Then
                                        MyRec.CleanUp()
                                        Return siGlobs.objUtility.WorseOf(MyCode, 20)
                                    End If
                                End If
                            End If
                        End If
                    ElseIf Expired = False OrElse PasswordLastSet = PasswordAge Then
                        If bWarnDays = True AndAlso InstRecvsNotifications > 0 Then
                            ShowMsg(String.Format("{0}: Warning Message!", "PasswordAgeUsers.ListUsers"), LogLev.MsgOnly)
                            ' Days left is the policy age minus the days since the change. For
                            ' example, day 83 of a 90-day policy gives 7.
                            tmpstr = InstText & TempText & SILUtility.MakeTag("PasswordDaysLeft",
                                CStr(PasswordAge - PasswordLastSet))
                            ' Warned users are listed with Notified 1, and unlike suspended
                            ' entries no line break is added.
                            UserList = UserList & "<user>" & TempText & SILUtility.MakeTag("Notified", "1") & "</user>"
                            MyCode = SendTheEmail(MyUser, MyPub, RealName, MyInst, MyEmail, tmpstr, InstEmail, InstEmailFlags, InstStylesheet, 12, HTML)
                            If MyCode <> 40 Then
                                MyRec.CleanUp()
                                Return siGlobs.objUtility.WorseOf(MyCode, 20)
                            End If
                            ' TotalWarned grows only after the send returned 40.
                            TotalWarned = TotalWarned + 1
                        End If
                    End If
                End If
            End If

            MyRec.MoveNext()
            RecCount = RecCount + 1
        Loop
        ShowMsg(String.Format("{0}: {1} records displayed.", "PasswordAgeUsers.ListUsers", RecCount), LogLev.MsgOnly)
        MyRec = Nothing ' Cleanup ADO
        Return "40"
    End Function
    ''' <summary>
    ''' Mails the UserList fragment first to every institution admin, then to each group admin,
    ''' filtered to that group's members. It returns "20" on a failed query, "10" if UserList can't
    ''' be parsed, and "40" when both passes finish. InstID is ByRef and is overwritten from each
    ''' row, but the query filters on that same InstID, so the value written back doesn't change.
    ''' </summary>
    Public Function ListAdmins(ByRef InstText As String, ByRef InstID As String, ByRef InstName As String, ByRef RawNoteSig As String, ByRef RawTechName As String, ByRef RawTechPhone As String, ByRef RawTechEmail As String, ByVal UserList As String, ByRef InstEmail As String, ByRef InstEmailFlags As Integer, ByRef InstStylesheet As String) As String

        Dim ReadQCode As Integer
        Dim SQL As String
        Dim tmpstr, TechText, PubName, MyUser, MyPub, Email, tstr As String
        Dim MyDeleted As String, MyRec As ADORecordset = Nothing
        '
        Dim HTML As Boolean = True
        '
        ' Use these variables to pad emails from Admins to Users
        ShowMsg(String.Format("{0}: Listing interested Admins", "PasswordAgeUsers.ListAdmins"), LogLev.MsgOnly)

        ' Selects institution admins: Permission of 30 or more, ReceivesNotification 2, not
        ' deleted.
        SQL = "SELECT * FROM Users WHERE InstID='" & InstID & "'" & _
        " AND Permission>='" & 30 & "'" & _
        " AND ReceivesNotification='" & 2 & "'" & _
        " AND Deleted='" & 0 & "';"

        ReadQCode = CInt(siGlobs.objWrap.DoReadQuery(SQL, MyRec))

        If (ReadQCode <> -1) Then
            ' Note and jump to end
            ListAdmins = "20"
            Return ListAdmins
        End If

        ' tmpstr serves only as a row counter for the log line after the loop.
        tmpstr = 0
        Do While MyRec.EOF = False
            MyUser = MyRec("Username").Value
            MyPub = MyRec("LoginName").Value
            PubName = MyRec("RealName").Value
            InstID = MyRec("InstID").Value
            MyDeleted = MyRec("Deleted").Value
            Email = MyRec("Email").Value
            Select Case CInt(MyRec("EmailFormat").Value)
                Case 1
                    HTML = True
                Case 2
                    HTML = False
            End Select
            tstr = String.Format("{0}: Admin User {1} ({2}) {3} ({4})", "PasswordAgeUsers.ListAdmins", PubName, MyUser, Email, InstID)
            ShowMsg(tstr, LogLev.MsgOnly)
            siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(MyRec("LangUser").Value))
            If MyDeleted = 0 Then
                ' Each admin receives the whole UserList plus their own name and the contact tags,
                ' sent with template 24. Unlike the group admin pass below, no check for an empty
                ' address is made here.
                TechText = InstText & UserList & SILUtility.MakeTag("RealName", PubName)
                TechText = TechText & SILUtility.MakeTag("NoteSig", SILUtility.ProcessSingleMacro(siGlobs.objUtility.GetSubstrForLang(RawNoteSig), "ORGNAME", InstName))
                TechText = TechText & SILUtility.MakeTag("TechName", siGlobs.objUtility.GetSubstrForLang(RawTechName))
                TechText = TechText & SILUtility.MakeTag("TechPhone", siGlobs.objUtility.GetSubstrForLang(RawTechPhone))
                TechText = TechText & SILUtility.MakeTag("TechEmail", siGlobs.objUtility.GetSubstrForLang(RawTechEmail))

                ReadQCode = SendTheEmail(MyUser, MyPub, PubName, InstID, Email, TechText, InstEmail, InstEmailFlags, InstStylesheet, 24, HTML)
                If (ReadQCode <> 40) Then
                    MyRec.CleanUp()
                    Return siGlobs.objUtility.WorseOf(ReadQCode, 20)
                End If
            End If
            MyRec.MoveNext()
            tmpstr = tmpstr + 1
        Loop

        ShowMsg(String.Format("{0}: {1} Admin records.", "PasswordAgeUsers.ListAdmins", tmpstr), LogLev.MsgOnly)
        ShowMsg(String.Format("{0}: Listing interested GroupAdmins", "PasswordAgeUsers.ListAdmins"), LogLev.MsgOnly)
        Dim userPermissionNode As XmlNode
        Dim xmlSelectedUserList As System.Text.StringBuilder
        Dim GroupAdminList As SILDictionary(Of String, String)

        Dim doc As XmlDocument
        Try
            ' UserList is a run of <user> elements with no single root, so it is wrapped in <root>
            ' before parsing. If parsing fails, the method returns "10" after the full admins have
            ' already been mailed, and no group admin is mailed.
            doc = ValvoVex.DMZ.Core.Xml.GetSafeNonValidatingXmlDocumentFromString(SILUtility.MakeTag("root", UserList))
        Catch ex As Exception
            tstr = "Exception caught while parsing UserList XML: " & ex.Message
            ShowMsg(String.Format("{0}: {1}", "PasswordAgeUsers.ListAdmins", tstr), LogLev.MsgAndWarn)
            _logger.Exception(LogLev.MsgAndWarn, "PasswordAgeUsers.ListAdmins", ex)
            Return "10"
        End Try

        ' One row for each distinct pairing of a group admin and a group where their Relationship
        ' is above 1. An admin of two groups therefore appears twice and can receive two separate
        ' mails.
        SQL = "SELECT Users.Username,Users.LoginName,Users.RealName,Users.Email,Users.EmailFormat,Users.LangUser,groupuser.GroupID" & _
        " FROM Users" & _
        " LEFT JOIN groupuser ON Users.Username=groupuser.Username" & _
        " WHERE Users.InstID='" & InstID & "'" & _
        " AND Users.Permission='" & 10 & "'" & _
        " AND Users.ReceivesNotification='" & 2 & "'" & _
        " AND Users.Deleted='" & 0 & "'" & _
        " AND groupuser.Relationship > 1" & _
        " GROUP BY Users.Username,Users.LoginName,Users.RealName,Users.Email,Users.EmailFormat,Users.LangUser,groupuser.GroupID;"

        ReadQCode = CInt(siGlobs.objWrap.DoReadQuery(SQL, MyRec))

        If (ReadQCode <> -1) Then
            ' Note and jump to end
            ListAdmins = "20"
            Return ListAdmins
        End If

        tmpstr = 0

        Do While MyRec.EOF = False
            xmlSelectedUserList = New System.Text.StringBuilder()

            MyUser = MyRec("Username").Value
            MyPub = MyRec("LoginName").Value
            PubName = MyRec("RealName").Value
            Email = SILDBWrap.MakeNonNull(MyRec("Email").Value, "")
            Select Case CInt(MyRec("EmailFormat").Value)
                Case 1
                    HTML = True
                Case 2
                    HTML = False
            End Select
            tstr = String.Format("{0}: GroupAdmin User {1} ({2}) {3} ({4})", "PasswordAgeUsers.ListAdmins", PubName, MyUser, Email, InstID)
            ShowMsg(tstr, LogLev.MsgOnly)
            ' Get the list of users assigned to the groupadmin
            ' Condition: [ INNER JOIN if adminmemberaccess = 0
            '                   OR adminmemberpasswordaccess = 0 ]
            '            AND [ group is not PV_GROUP_ALLUSER
            '                   OR group is PV_GROUP_ALLUSER AND PV_SITE_ALLADMINS ]
            SQL = "SELECT users.Username,users.RealName FROM users" & _
            " LEFT JOIN groupuser ON users.Username=groupuser.Username" & _
            " LEFT JOIN " & siGlobs.objWrap.EscapeName("groups") & _
            " ON groupuser.GroupID=groups.ID" & _
            " WHERE groupuser.GroupID='" & MyRec("GroupID").Value & "' " & _
            "AND (groups.AdminMemberAccess='1'" & _
            " OR groups.AdminMemberPasswordAccess='1') " & _
            "AND users.Permission<='" & 10 & "' " & _
            "AND groupuser.Relationship<='1';"

            ' The code looks up each listed UserName among the keys of this dictionary, so the
            ' first selected column, Username, is what matching relies on.
            GroupAdminList = siGlobs.objWrap.DoVertDictQuery(SQL, "")

            If (GroupAdminList.Count > 0) Then
                ' Copies only the <user> elements whose UserName belongs to this group. OuterXml
                ' keeps each element whole, including its Notified tag.
                For Each userPermissionNode In doc.DocumentElement.SelectNodes("user")
                    If (GroupAdminList.ContainsKey(userPermissionNode.SelectSingleNode("UserName").InnerText)) Then
                        xmlSelectedUserList.Append(userPermissionNode.OuterXml)
                    End If
                Next

                ' A group admin is mailed only when at least one of their members is in the list
                ' and their address is non-blank; the language is set only in that case.
                If (xmlSelectedUserList.Length > 0) Then
                    siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(MyRec("LangUser").Value))
                    If Email <> "" Then
                        TechText = InstText & xmlSelectedUserList.ToString & SILUtility.MakeTag("RealName", PubName)
                        TechText = TechText & SILUtility.MakeTag("NoteSig", _
                                                                 SILUtility.ProcessSingleMacro( _
                                                                 siGlobs.objUtility.GetSubstrForLang(RawNoteSig), _
                                                                 "ORGNAME", InstName))
                        TechText = TechText & SILUtility.MakeTag("TechName", _
                                                                 siGlobs.objUtility.GetSubstrForLang(RawTechName))
                        TechText = TechText & SILUtility.MakeTag("TechPhone", _
                                                                 siGlobs.objUtility.GetSubstrForLang(RawTechPhone))
                        TechText = TechText & SILUtility.MakeTag("TechEmail", _
                                                                 siGlobs.objUtility.GetSubstrForLang(RawTechEmail))

                        ReadQCode = _
                        SendTheEmail(MyUser, MyPub, PubName, InstID, Email, TechText, InstEmail, _
                                     InstEmailFlags, InstStylesheet, 24, HTML)
                        If (ReadQCode <> 40) Then
                            MyRec.CleanUp()
                            Return siGlobs.objUtility.WorseOf(ReadQCode, 20)
                        End If
                    End If
                End If
            End If
            MyRec.MoveNext()
            tmpstr = tmpstr + 1
        Loop

        ShowMsg(String.Format("{0}: {1} GroupAdmin records.", "PasswordAgeUsers.ListAdmins", tmpstr), LogLev.MsgOnly)
        MyRec = Nothing ' Cleanup ADO
        Return "40"
    End Function

    ''' <summary>
    ''' Wraps the caller's text in an &lt;X&gt; root together with user name macros and the
    ''' institution's email note flags, picks a sender display name by template, and calls
    ''' SendNotification. Templates 12, 13 and 24 each have their own message; any other template
    ''' uses a default. It returns "40" in every case and reports problems only through the
    ''' counters, audit entries and SignalError.
    ''' </summary>
    Public Function SendTheEmail(ByRef UserName As String, ByRef LoginName As String, ByRef RealName As String, ByRef InstID As String, ByRef EmailAddr As String, ByRef EmailText As String, ByRef InstEmail As String, ByRef InstEmailFlags As Integer, ByRef InstStylesheet As String, ByRef Template As String, ByRef HTML As Boolean) As String
        '
        Dim MyCode As Integer
        '
        Dim EmailMacros As String
        Dim DisplayFrom As String
        '
        Dim MailFormat As Integer
        ' We have to use Null variables in emailnote
        Dim EmptyNull1 As Integer = Nothing
        Dim EmptyNull2 As String = Nothing
        '
        EmailMacros = "<X>" & SILUtility.MakeTag("MyUsername", UserName) & SILUtility.MakeTag("MyLoginName", LoginName) & SILUtility.MakeTag("URLEncodeUserLoginName", System.Web.HttpUtility.UrlEncode(LoginName)) & SILUtility.MakeTag("Username", UserName) & SILUtility.MakeTag("LoginName", LoginName) & SILUtility.MakeTag("UserLoginName", LoginName) & siGlobs.objEngine.MakeEmailNoteFlagsXML(InstEmailFlags) & EmailText & "</X>"
        '
        Select Case Template
            Case 12
                DisplayFrom = siGlobs.objI11N.GetMsg(70006)
            Case 13
                DisplayFrom = siGlobs.objI11N.GetMsg(70007)
            Case 24
                DisplayFrom = siGlobs.objI11N.GetMsg(70010)
            Case Else
                DisplayFrom = siGlobs.objI11N.GetMsg(70011)
        End Select
        EmptyNull2 = Nothing
        ' MailFormat 1 is used for HTML and 2 for plain text, the same codes as the EmailFormat
        ' values read in the list methods.
        MailFormat = 2
        If HTML = True Then MailFormat = 1
        siGlobs.objEngine.SendNotification(EmailMacros, Template, InstStylesheet, UserName, EmailAddr, InstEmail, _
                                           DisplayFrom, MailFormat, "", "", "", "", EmptyNull1, EmptyNull2, -1, Nothing, _
                                           Nothing, "", Nothing, Nothing)

        ' An outcome of 0 counts as sent and is audited. 3510 only raises SkippedEmails. Any other
        ' value raises an error, writes a failure audit entry, and counts toward both
        ' ProblemEmails and TotalEmails, which gives Main's "errors out of" figure.
        Select Case EmptyNull1
            Case 0
                ShowMsg(String.Format("{0}: Sent Email for user {1} ({2})", _
                      "PasswordAgeUsers.SendTheEmail", RealName, UserName), LogLev.MsgOnly)
                siGlobs.objEngine.LogAuditLong(AuditLogActions.User.SendEmailNotification, InstID, "Automation", "", "", "",
                                               "", UserName, RealName, "", 0, EmailAddr, CStr(45))
                TotalEmails = TotalEmails + 1
            Case 3510
                ' No SMTP Server
                SkippedEmails = SkippedEmails + 1
            Case Else
                '** Major error
                MyCode = siGlobs.objUtility.WorseOf(MyCode, 20)
                SignalError(String.Format("{0}: Error sending email to: {1} at Inst: {2}", _
                                           "PasswordAgeUsers.SendTheEmail", EmailAddr, InstID))
                siGlobs.objEngine.LogAuditLong(AuditLogActions.User.SendEmailNotification, InstID, "Automation", "", "", "", _
                                               "", UserName, RealName, "", 3500, EmailAddr, CStr(45), "", "", EmptyNull2)
                ProblemEmails = ProblemEmails + 1
                TotalEmails = TotalEmails + 1
        End Select
        SendTheEmail = "40"
    End Function

    ''' <summary>
    ''' Must run first, since ShowMsg, SignalError and InitGlobals all use _logger.
    ''' </summary>
    Public Sub InitLogger()
        SILUtility.SetConsoleToUTF8()

        Dim setting As ValvoVex.DMZ.Crosscutting.Contracts.Settings.DebugLogSettings = _
            (New DefaultConfigurationProvider).GetConfiguration(Of ValvoVex.DMZ.Crosscutting.Contracts.Settings.DebugLogSettings)()
        Dim l = New SimpleLogger(Console.Out, Console.Error, New DefaultDateTimeProvider)
        ' The configured DebugLevel is used only when it is above MsgOnly; otherwise the level is
        ' MsgOnly, so progress messages are always written.
        l.Level = CType(If(setting.DebugLevel > LogLev.MsgOnly, setting.DebugLevel, LogLev.MsgOnly), LogLev)
        l.SetStandardPrefixes()
        _logger = l
    End Sub
    Public Sub InitArgs()

    End Sub

    ''' <summary>
    ''' With On Error Resume Next, any failing step is skipped. If the registry read fails,
    ''' RegFromAddress stays Nothing; VB treats Nothing = "" as True, so the fallback sender is
    ''' still used.
    ''' </summary>
    Public Sub GetRegistrysettings()
        On Error Resume Next
        RegFromAddress = RegUtility.GetSILRegValueDef("EmailAddrAutomation")
        If (RegFromAddress = "") Then
            RegFromAddress = FROMADDRESS
        End If
        RegsiLockURL = siGlobs.objUtility.GetURLHuman("")

        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot
    End Sub

    ''' <summary>
    ''' Appends the summary to the PasswordAgeUsers.ok file. Main calls this only on a clean run.
    ''' </summary>
    Public Sub SignalSuccess(message As String)
        TechBase.AppendStringToFile("PasswordAgeUsers.ok", message)
    End Sub
    ''' <summary>
    ''' Each error is written to the logger twice, once at warning level and once at error level.
    ''' </summary>
    Public Sub SignalError(message As String)
        _logger.Warning(message)
        _logger.Error(message)
    End Sub
    ''' <summary>
    ''' The order matters: logger, then globals, then counter reset, the database check, registry
    ''' settings, and only then the institution pass.
    ''' </summary>
    Public Sub Main()
        InitLogger()
        InitArgs()

        siGlobs = New SILGlobals()
        siGlobs.InitGlobals(_logger) 'TE - init with logger
        siGlobs.InitVariables(False)

        TotalWarned = 0
        TotalSuspended = 0
        TotalEmails = 0
        ProblemEmails = 0
        ' A failed connection returns before CleanupVariables and UnmountShareIfNecessary are
        ' reached.
        If Not siGlobs.DBConnected Then
            MyMsg = String.Format("{0}: Failed to Open Database.", ModName)
            SignalError(MyMsg)
            Return
        End If

        MyMsg = String.Format("{0} starting. Transfer version {1}", ModName, "13.0.3.41")
        ShowMsg(MyMsg)

        ' Must precede ListInstitutions, which uses RegFromAddress as the sender fallback.
        GetRegistrysettings()

        SQL = "SELECT Institutions.*,Schemes.Stylesheet FROM Institutions LEFT JOIN Schemes ON Institutions.SchemeID=Schemes.ID;"
        errcode = ListInstitutions(SQL)

        ' Outcomes are checked in order of priority: an overall code other than 40, then skipped
        ' emails, then failed emails. Only when all three are clear is the success summary logged
        ' and written to the .ok file.
        If (errcode <> 40) Then
            MyMsg = String.Format("{0}: Failed.", ModName)
            SignalError(MyMsg)
        ElseIf SkippedEmails > 0 Then
            MyMsg = String.Format("{0}: {1} Emails Skipped. No SMTP Server configured.", ModName, SkippedEmails)
            SignalError(MyMsg)
        ElseIf ProblemEmails > 0 Then
            MyMsg = String.Format("{0}: {1} errors out of {2} Emails Sent.", ModName, ProblemEmails, TotalEmails)
            SignalError(MyMsg)
        Else
            MyMsg = String.Format("{0}: Complete. {1} Users Warned, {2} Users Suspended, {3} Emails Sent.",
                ModName, TotalWarned, TotalSuspended, TotalEmails)
            ShowMsg(MyMsg)
            SignalSuccess(MyMsg)
        End If

        ' Runs after every outcome except a failed database connection.
        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()
    End Sub
End Module

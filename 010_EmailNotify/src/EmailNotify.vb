Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Xml
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Crosscutting.Contracts.Settings
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure
Imports ValvoVex.DMZ.Core.Data

''' <summary>
''' Console job with three passes over new files: confirmations to uploaders, alerts to users with
''' access, and reminders for files left undownloaded. Each pass reads one ordered recordset, groups
''' the rows by institution and addressee, builds Folder/File XML for each group, and sends it
''' through SendTheEmail with at most 1100 files per email.
''' </summary>
Module EmailNotify
    Private _logger As IApplicationLogger
    Private siGlobs As SILGlobals

    Const SENDERTEMPLATE = "fileuplist2Postermsg.xsl"
    Const RECIPIENTTEMPLATE = "fileuplist2interestmsg.xsl"
    Const NODOWNLOADTEMPLATE = "filenodownloadlistmsg.xsl"

    Const FROMADDRESS = "noreply@notify.example"
    Const SENDER As String = "sender"
    Const RECIPIENT As String = "recipient"
    Const NODOWNLOAD As String = "nodownload"

    Const UPDATE_LIMIT = 1000 'We need to batch our updates, since a large list may exceed maximum query size.

    Private RegFromAddress As String
    Private RegsiLockURL As String
    Private WebPostID As String
    Const ModName As String = "EmailNotify"
    Dim errcode As Integer
    Private MyMsg As String
    Private TotalEmails As String
    Private ProblemEmails As String
    Private SkippedEmails As String

    ' Wrapper for ShowMsg from SILUtils
    Public Sub ShowMsg(ByVal message As String, Optional ByVal logLevel As LogLev = LogLev.Information)
        _logger.LogMessage(logLevel, message)
    End Sub

    ''' <summary>
    ''' Sends one notification email built from the Folder/File XML in EmailText and writes one
    ''' audit entry per File element. It adds to TotalEmails, SkippedEmails or ProblemEmails. It
    ''' returns "40" when the send succeeded or was skipped with code 3510, which Main reports as no
    ''' SMTP server configured; otherwise it returns the WorseOf result with 20. InstNoteSig and
    ''' EmailFromAddr are ByRef and are rewritten here, so the caller's variables keep the changed
    ''' values for that user's later sends.
    ''' </summary>
    Public Function SendTheEmail(ByRef Username As String, ByRef LoginName As String, ByRef RealName As String, ByRef EmailAddress As String, ByRef InstID As String, ByRef Instname As String, ByRef InstBaseURL As String, ByRef InstNoteSig As String, ByRef EmailFromAddr As String, ByRef InstEmailFlags As Integer, ByRef InstStylesheet As String, ByRef FileCount As String, ByRef EmailText As String, ByRef TypeFlag As String, FileDict As SILDictionary(Of String, String), HTML As Boolean) As String
        Dim NotificationID As String = String.Empty
        Dim Subject As String = String.Empty
        Dim tempXML As String = String.Empty
        Dim errcode As Integer
        Dim EmailErrCode As Integer
        Dim MyErrCode As Integer
        Dim MyLogActionText As String = String.Empty

        ' Only SENDER, RECIPIENT and NODOWNLOAD are handled; any other TypeFlag leaves
        ' NotificationID, Subject and the audit action text empty. Each type has separate HTML and
        ' text notification IDs.
        Select Case TypeFlag
            Case SENDER
                If HTML Then
                    NotificationID = CStr(30)
                Else
                    NotificationID = CStr(27)
                End If
                MyLogActionText = CStr(1)
                ' The subject comes from GetMsg in whatever language the caller last set with
                ' SetLang.
                Subject = siGlobs.objI11N.GetMsg(70002)
            Case RECIPIENT
                If HTML Then
                    NotificationID = CStr(29)
                Else
                    NotificationID = CStr(26)
                End If
                MyLogActionText = CStr(11)
                Subject = siGlobs.objI11N.GetMsg(70003)
            Case NODOWNLOAD
                If HTML Then
                    NotificationID = CStr(31)
                Else
                    NotificationID = CStr(28)
                End If
                MyLogActionText = CStr(22)
                Subject = siGlobs.objI11N.GetMsg(70013)
        End Select


        ' Because InstNoteSig is ByRef, this substitution also lands in the caller's signature
        ' variable.
        InstNoteSig = SILUtility.ProcessSingleMacro(InstNoteSig, "ORGNAME", Instname)

        ' An institution with no FormResponseEmail sends from the EmailAddrAutomation setting, or
        ' from FROMADDRESS when that setting is empty. The assignment writes through ByRef into
        ' the caller's CurrentInstReplyEmail.
        If EmailFromAddr = "" Then
            EmailFromAddr = RegFromAddress
        End If

        ' EmailText is inserted as raw markup and must be a sequence of well-formed Folder
        ' elements; the other values go through MakeTag. UrlEncode turns the login name into link
        ' form, so "a b" becomes "a+b".
        tempXML = "<X>" & SILUtility.MakeTag("MyUsername", Username) & SILUtility.MakeTag("MyLoginName", LoginName) _
        & SILUtility.MakeTag("URLEncodeUserLoginName", System.Web.HttpUtility.UrlEncode(LoginName)) & SILUtility.MakeTag("MyRealName", RealName) _
        & SILUtility.MakeTag("InstID", InstID) & SILUtility.MakeTag("InstitutionName", Instname) & SILUtility.MakeTag("siLockURL", InstBaseURL) _
        & SILUtility.MakeTag("NoteSig", InstNoteSig) & SILUtility.MakeTag("NewFileCount", FileCount) & siGlobs.objEngine.MakeEmailNoteFlagsXML(InstEmailFlags) & EmailText & "</X>"
        ' The document is parsed only to read the File nodes back for the icon check and the audit
        ' loop; SendNotification still receives the string.
        Dim XmlDoc As XmlDocument = ValvoVex.DMZ.Core.Xml.GetSafeNonValidatingXmlDocumentFromString(tempXML)
        ShowMsg(("EmailNotify.SendTheEmail: Sending email to " & EmailAddress & " with " & FileCount & " file notifications"))

        Dim singlefolderfile As String = ""
        ' The integrity icon is used only when at least one file has UploadIntegrity 1 and the
        ' institution has both antivirus flags set. Otherwise that icon argument stays empty.
        If XmlDoc.DocumentElement.SelectNodes("Folder/File[UploadIntegrity = 1]").Count > 0 Then
            If (InstEmailFlags And InstitutionNoteFlag.EmailNotificationCheckSenderPostingFilesHaveAntivirus) > 0 AndAlso
                (InstEmailFlags And InstitutionNoteFlag.EmailNotificationCheckSenderPostingFilesNotVirusInfected) > 0 Then
                singlefolderfile = "iconintegok.png"
            End If
        End If

        Dim EmailErrMsg As String = Nothing
        Dim EmailFormat As Integer
        ' SendNotification takes 1 for HTML and 2 for text, matching the user EmailFormat values
        ' noted in the callers.
        If HTML Then
            EmailFormat = 1
        Else
            EmailFormat = 2
        End If
        ' The error code and message come back through the last two arguments, and the code
        ' decides the counting, auditing and return value below.
        siGlobs.objEngine.SendNotification(tempXML, NotificationID, InstStylesheet, Username, EmailAddress, EmailFromAddr, Subject, EmailFormat, String.Empty, "iconfolder1.png", "iconfile1.png",
                  singlefolderfile, EmailErrCode, EmailErrMsg)

        Select Case EmailErrCode
            Case 0
                TotalEmails = CStr(CDbl(TotalEmails) + 1)
                MyErrCode = 40
            ' A skip counts only in SkippedEmails, not in TotalEmails, and still returns success.
            Case 3510
                SkippedEmails = CStr(CDbl(SkippedEmails) + 1)
                MyErrCode = 40
            ' A failed send counts both as a problem and in the total, so in Main's "N errors out
            ' of M" summary, M includes the failures.
            Case Else
                ProblemEmails = CStr(CDbl(ProblemEmails) + 1)
                TotalEmails = CStr(CDbl(TotalEmails) + 1)
                MyErrCode = siGlobs.objUtility.WorseOf(errcode, 20)
        End Select

        '//Loop through the Folder/File nodes and log each file for updating the Log table with an Audit transaction.
        For Each FileNode As XmlElement In XmlDoc.DocumentElement.SelectNodes("Folder/File")
            ' These three reads take FirstChild without a check, so each File element needs a
            ' non-empty ID, FolderID and FolderPath. OriginalFileName may be empty and is checked
            ' below.
            Dim FolderID As String = SILUtility.XHTMLClean(FileNode.SelectSingleNode("FolderID").FirstChild.Value, True)
            Dim FolderPath As String = SILUtility.XHTMLClean(FileNode.SelectSingleNode("FolderPath").FirstChild.Value, True)
            Dim FileID As String = SILUtility.XHTMLClean(FileNode.SelectSingleNode("ID").FirstChild.Value, True)
            Dim OriginalFileName As String
            If FileNode.SelectSingleNode("OriginalFileName").HasChildNodes Then
                OriginalFileName = SILUtility.XHTMLClean(FileNode.SelectSingleNode("OriginalFileName").FirstChild.Value, True)
            Else
                OriginalFileName = ""
            End If

            ' Audit entries use status 0 for a sent email, and 3500 plus the error text for a
            ' failure, once per file in the email.
            Select Case EmailErrCode
                Case 0
                    siGlobs.objEngine.LogAuditLong(AuditLogActions.File.UploadNotifySent, InstID, "Automation", FolderID, FolderPath, FileID, OriginalFileName, Username, RealName, "",
                                                    0, Username, EmailAddress, TypeFlag, MyLogActionText, "", "", "", "", 0, "", "", "", "")
                Case 3510
                    ' We are not logging each file audit if we don't have an SMTP server configured, since it will fill up the log with worthless transactions
                    ' which would not be harmful except that THIS serverlet does for every user, every instance, every folder where there is a new file at a Send Notifications.
                Case Else
                    siGlobs.objEngine.LogAuditLong(AuditLogActions.File.UploadNotifySent, InstID, "Automation", FolderID, FolderPath, FileID, OriginalFileName, Username, RealName, "",
                                                    3500, Username, EmailAddress, TypeFlag, MyLogActionText, EmailErrMsg, "", "", "", 0, "", "", "", "")
                    ' A failed email raises one error per file it listed, so a full 1100-file
                    ' batch logs 1100 error lines.
                    SignalError("Error sending email to: " & EmailAddress & " for file: " & SILUtility.XHTMLUnClean(FolderPath) & "/" & SILUtility.XHTMLUnClean(OriginalFileName) & " at Inst: " & Instname & "; " & EmailErrMsg)
            End Select

        Next

        ' Returned as a string; callers pass it straight to WorseOf.
        Return CStr(MyErrCode)
    End Function

    ''' <summary>
    ''' Runs first because every later step, InitGlobals included, logs through _logger. The level
    ''' is the larger of the configured DebugLevel and Information.
    ''' </summary>
    Public Sub InitLogger()
        SILUtility.SetConsoleToUTF8()
        Dim debugLogSettings = New DefaultConfigurationProvider().GetConfiguration(Of DebugLogSettings)()
        _logger = New SimpleLogger(Console.Out, Console.Error, New DefaultDateTimeProvider) With {
            .Level = If(debugLogSettings.DebugLevel > LogLev.Information,
                      debugLogSettings.DebugLevel,
                      LogLev.Information)
        }
        DirectCast(_logger, SimpleLogger).SetStandardPrefixes()
    End Sub

    Public Sub InitArgs()
    End Sub


	''' <summary>
	''' With On Error Resume Next, each step continues after a failure. A failed or empty read of
	''' EmailAddrAutomation ends at FROMADDRESS, because VB treats Nothing as equal to an empty
	''' string.
	''' </summary>
	Public Sub GetRegistrysettings()
		On Error Resume Next
        RegFromAddress = RegUtility.GetSILRegValueDef("EmailAddrAutomation")
		If RegFromAddress = "" Then
			RegFromAddress = FROMADDRESS
		End If

        RegsiLockURL = siGlobs.objUtility.GetURLHuman("")
        ' A value ending in "/" loses that one character, so the stored address never ends with a
        ' slash.
        If Right(RegsiLockURL, 1) = "/" Then
            RegsiLockURL = Left(RegsiLockURL, Len(RegsiLockURL) - 1)
        End If
        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot
	End Sub

    ''' <summary>
    ''' The .ok file is appended to only on a clean run; runs with skipped or failed emails leave it
    ''' untouched.
    ''' </summary>
    Sub SignalSuccess(ByVal message As String)
        TechBase.AppendStringToFile(ModName & ".ok", message)
    End Sub

    Sub SignalError(ByVal message As String)
        _logger.Warning(message)
        _logger.Error(message)
    End Sub

    ''' <summary>
    ''' Runs the sender, recipient and no-download passes in that order and reports one overall
    ''' result. errcode starts at 40, the success code, and each pass's result is folded in with
    ''' WorseOf.
    ''' </summary>
    Sub Main()
        InitLogger()  'Initializes logging prior to all other actions.
		InitArgs()
		' Globals are created after the logger because InitGlobals takes it.
		siGlobs = New SILGlobals
        siGlobs.InitGlobals(_logger)
		siGlobs.InitVariables(False)

		' The counters are strings that SendTheEmail increases through CDbl, so they must start as
		' "0" before any pass.
		TotalEmails = CStr(0)
		SkippedEmails = CStr(0)
		ProblemEmails = CStr(0)
		errcode = 40

        ' Without a database the job stops here, before any pass and before CleanupVariables and
        ' UnmountShareIfNecessary.
        If Not siGlobs.DBConnected Then
			MyMsg = ModName & ": Failed to Open Database."
			SignalError(MyMsg)
			Exit Sub
		End If

        MyMsg = ModName & " starting. Transfer version " & ServletUtilities.ProductVersion
        ShowMsg(MyMsg)

        ' This must run before the passes, since SendTheEmail falls back to RegFromAddress for
        ' institutions without a reply address.
        GetRegistrysettings()

        WebPostID = CStr(SILDBWrap.WebPostAnonUserIDValue)

        ' All three passes always run; a failure in one does not stop the next.
        errcode = siGlobs.objUtility.WorseOf(DoSenderNotifications(), errcode)
        errcode = siGlobs.objUtility.WorseOf(DoRecipientNotifications(), errcode)
        errcode = siGlobs.objUtility.WorseOf(DoNoDownloadNotifications(), errcode)

        ' A failure code from any pass takes precedence.
        If errcode <> 40 Then
            MyMsg = ModName & ": Failed."
            SignalError(MyMsg)
        Else
            ' Skipped emails count as an error in the summary even though SendTheEmail returned
            ' success for them. They are checked before ProblemEmails, so when both are non-zero
            ' only the skip count is reported.
            If CDbl(SkippedEmails) > 0 Then
                MyMsg = ModName & ": " & SkippedEmails & " Emails Skipped. No SMTP Server configured."
                SignalError(MyMsg)
            ElseIf CDbl(ProblemEmails) > 0 Then
                MyMsg = ModName & ": " & ProblemEmails & " errors out of " & TotalEmails & " Emails Sent."
                SignalError(MyMsg)
            Else
                MyMsg = ModName & ": Complete. " & TotalEmails & " Emails Sent."
                ShowMsg(MyMsg)
                SignalSuccess(MyMsg)
            End If
        End If

        ' Cleanup runs on every path except the early exit for a missing database.
        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()

    End Sub

    ''' <summary>
    ''' Checks new files to determine whether there are any eligible for sender
    ''' notifications.
    ''' </summary>
    ''' <returns>
    ''' If successful, returns <c>40</c>; otherwise, returns <c>20</c>.
    ''' </returns>
    ''' <remarks>
    ''' The folder types:
    ''' <list type="bullet">
    '''   <item>ID 4: <c>Sender Pickup Web Form</c></item>
    '''   <item>ID 99: <c>My Table</c></item>
    ''' </list>
    ''' </remarks>
    Private Function DoSenderNotifications() As Integer
        Dim MyReadSQL As String                             '//The main SQL query string.
        Dim FolderList As ADORecordset = Nothing            '//The main query's result recordset.
        ' UpdateStamp is read once and does two jobs. It is the query's upper bound (UploadStamp <
        ' UpdateStamp), and it is the value written to every reminder stamp in this pass. The next
        ' run selects UploadStamp >= that stamp, so a file uploaded while this pass runs falls
        ' into the next run instead of being lost between the two bounds.
        Dim UpdateStamp As String = siGlobs.objWrap.NiceNow '//String with current timestamp
        Dim CurrentInstID As String = String.Empty          '//String containing current InstID.
        Dim CurrentInstName As String = String.Empty        '//String containing current Instname
        Dim CurrentInstBaseURL As String = String.Empty     '//String containing current Baseurl
        Dim CurrentInstNoteSig As String = String.Empty     '//String containing current Note Sig (for new logins).
        Dim CurrentInstReplyEmail As String = String.Empty  '//String containing current Instrepleasemail
        Dim CurrentEmailFlags As Integer = 0                '//Integer containing the current bit coded options
        Dim CurrentInstStylesheet As String = String.Empty  '//The inst's stylesheet
        Dim CurrentUploadUsername As String = String.Empty  '//String containing current section's Loginname.
        Dim CurrentUploadLoginName As String = String.Empty '//The sender's Username
        Dim CurrentUploadRealName As String = String.Empty  '//The sender's Real Name
        Dim CurrentUploadEmail As String = String.Empty     '//Current Email to Send notification (lastname order)
        Dim CurrentUploadFormat As Integer = 1              '//Email user formats (1=HTML, 2=Text)
        Dim CurrentHTMLFormat As Boolean = True             'defaults to True
        Dim MyEmailText As String = String.Empty            '//XML string for building email notifications
        Dim MyFolderPath As String                          '//Folderpath as read from Files table
        Dim UnalarmedFilesCount As Integer = 0              '// integer to monitor the number of files being added to an email notification in DoSenderNotifications
        Dim FileBuilder As New StringBuilder                '//Class with fast appending to a string variable
        Dim MyErrCode As Integer = 40                       '// Initialize to success condition code
        Dim FolderPathDict As SILDictionary(Of String, List(Of String)) = Nothing ' FolderPathDict is a dictionary of folderpaths to recipients for files on that folderpath.
        Dim MyFolderPathDictKeys As List(Of String) = Nothing    '//Variable to hold list of sorted keys
        Dim FoldersToFolderIDs As New SILDictionary(Of String, SILFolder)(Nothing)                      '// This dictionary is folderpath to folder
        Dim FoldersToFunctionalFolderIDs As New SILDictionary(Of String, SILFolder)(Nothing)      '// dictionary of folder path to functional folder
        Dim BadVirtualFolders As New List(Of String) 'this List has folderpath of known bad virtual paths so we don't look them up against the DB again

        Dim MyCurrentFolder As SILFolder = Nothing '//Folder record loaded when getting the next password for the folder
        Dim MyCurrentFunctionalFolder As SILFolder = Nothing ' the true folder record representing this folder as presented to the user

        ShowMsg(("EmailNotify.DoSenderNotifications: Starting"))

        ' Construct the MyReadSQL.
        MyReadSQL =
            "SELECT Files.ID AS FileID,Files.OriginalFileTypeID,Files.OriginalFilename,Files.FileSize,Files.UploadStamp,Files.UploadComment," &
            "Files.UploadIntegrity,Files.CScanName,Files.CScanID,Files.DLPViolation,Files.DLPMetaData,CAST(FORMAT(Files.FileSize,0) AS CHAR) AS NiceFileSize," &
            "Institutions.ID AS InstID,Institutions.Name AS InstName,Institutions.BaseURL,Institutions.NoteSig,Institutions.FormResponseEmail,Institutions.EmailNoteFlags,Schemes.Stylesheet," &
            "Users.Username AS UploadUsername,Users.LoginName AS UploadUserLoginName,Users.RealName AS UploadUserRealName,Users.Email AS UploadUserEmail," &
            "Users.EmailFormat AS UploadUserEmailFormat,Users.LangUser AS UploadUserLang," &
            "Folders.ID AS FolderID,Folders.FolderPath,Folders.SenderReminderType,Folders.SenderReminderTime,FolderNotifStamps.ReminderLastDoneStamp,Log.VirtualFolderPath " &
            "FROM Files " &
            "LEFT JOIN Folders ON Files.FolderID=Folders.ID " &
            "LEFT JOIN Users ON Files.UploadUsername=Users.Username " &
            "LEFT JOIN Institutions ON Files.InstID=Institutions.ID " &
            "LEFT JOIN Schemes ON Institutions.SchemeID=Schemes.ID " &
            "LEFT JOIN FolderNotifStamps ON Folders.InstID=FolderNotifStamps.InstID AND Folders.SenderReminderType=FolderNotifStamps.ReminderType AND " &
                "Folders.SenderReminderTime=FolderNotifStamps.ReminderTime AND FolderNotifStamps.ReminderClass=" & FolderNotifStampClass.SelfNotification & " " &
            "LEFT JOIN Log ON Files.ID=Log.FileID AND Log.Action='" & AuditLogActions.GetActionString(AuditLogActions.File.UploadFile) & "' " &
            "WHERE Folders.FolderType IN (" & SILUtility.MakeQuotedDelimString(",", "",
                                                                               FolderTypes.MyTable,
                                                                               FolderTypes.SenderPickup) & ") " &
                "AND Folders.SenderReminderType=" & SenderFolderNoteType.NewFilesUpload & " " &
                "AND Files.UploadStamp < " & UpdateStamp & " AND Files.UploadStamp >= CASE WHEN FolderNotifStamps.ReminderLastDoneStamp IS NULL THEN '1900-01-01 00:00:00' ELSE FolderNotifStamps.ReminderLastDoneStamp END " &
                        "AND Files.UploadStamp >= CASE WHEN Folders.SenderReminderLastDoneStamp IS NULL THEN '1900-01-01 00:00:00' ELSE Folders.SenderReminderLastDoneStamp END " &
                "AND Files.Deleted=" & FileDeletedFlag.NotDeleted & " " &
                "AND CASE WHEN FolderNotifStamps.ReminderLastDoneStamp IS NULL THEN '1900-01-01 00:00:00' ELSE FolderNotifStamps.ReminderLastDoneStamp END " &
                        "<= (TIMESTAMPADD(Minute, -Folders.SenderReminderTime, " & UpdateStamp & ")) AND (Files.MiscBitField & " & CDbl(FileFlag.SenderNotifySuppressedBelowQuotaCrossing) & ") = 0 AND Users.ReceivesNotification > 0 AND Users.Email != '' AND Users.Status='active' AND Users.Deleted=" & UserDeletedFlag.NotDeleted & " " &
            "ORDER BY Files.InstID,Users.Username,Folders.FolderPath,Files.OriginalFilename;"

        ' The query returns one row per file the uploader should be told about. Files must be in
        ' My Table or Sender Pickup folders set to NewFilesUpload, not deleted, and without the
        ' SenderNotifySuppressedBelowQuotaCrossing bit. The uploader must be active, undeleted,
        ' have an email address and receive notifications. A file qualifies only if it was
        ' uploaded at or after both the folder's SenderReminderLastDoneStamp and the
        ' institution-wide FolderNotifStamps stamp for the same reminder type and time. A missing
        ' stamp counts as 1900-01-01, so the first run takes everything. The shared stamp must
        ' also be at least SenderReminderTime minutes old. With a time of 60 and a stamp of 10:00,
        ' a run at 10:30 returns nothing, and a run at 11:05 returns the files uploaded since
        ' 10:00. The Log join adds the VirtualFolderPath from the upload entry, and it can return
        ' more than one row for a file when more than one such entry exists.
        siGlobs.objWrap.DoReadQuery(MyReadSQL, FolderList, True, True)
        ' Don't attempt anything if we don't have any potential recipients
        If FolderList Is Nothing OrElse FolderList.EOF Then
            ShowMsg("EmailNotify.DoSenderNotifications: Found 0 notifications")
            Return MyErrCode
        End If
        ' RecordCount counts rows, not emails, and the Log join can add rows for one file.
        ShowMsg(("EmailNotify.DoSenderNotifications: Found " & FolderList.RecordCount & " possible notifications"))

        While Not FolderList.EOF
            ' A change of institution or uploader closes the previous group, so that group's email
            ' is sent here before the Current* fields switch to the new row. This relies on the
            ' ORDER BY (InstID, Username, FolderPath, OriginalFilename) keeping each user's rows
            ' together; if the order changes, one user's files are split over several emails. On
            ' the first row CurrentInstID is empty, so the branch always runs, and FolderPathDict
            ' is still Nothing, so nothing is sent.
            If Not ((FolderList.Fields("InstID").Value.ToString = CurrentInstID) And (FolderList.Fields("UploadUsername").Value = CurrentUploadUsername)) Then
                ' We are writing this on the standard condition when we have a new user id and a new inst id.
                ' This can be written in all cases and we will use the same xml string for all the people who are receiving
                ' this notification. In other words, this is where we send the Notification emails and pass into the XML
                ' string all the personalization that applies to all users receiving files to be downloaded.
                If Not (FolderPathDict Is Nothing) Then
                    If FolderPathDict.Count > 0 Then
                        'The XML string has been built so now write it to write out the email message.
                        MyFolderPathDictKeys = FolderPathDict.KeysToList
                        ' Keys can be virtual paths from the Log instead of Folders.FolderPath, so
                        ' the SQL order does not put them in path order; this sort does.
                        MyFolderPathDictKeys.Sort()

                        ' First we have to wrap all our file metadata inside of folder nodes. Once that is
                        ' done we build the final XML string that we will be sending out.
                        UnalarmedFilesCount = 0
                        For Each MyKey As String In MyFolderPathDictKeys
                            If FolderPathDict(MyKey).Count > 0 Then
                                MyCurrentFolder = FoldersToFolderIDs.Item(MyKey)
                                MyCurrentFunctionalFolder = FoldersToFunctionalFolderIDs.Item(MyKey)

                                ' The Folder ID attribute is the folder ID, plus "-" and the
                                ' PathHash when one is set. Folder 512 with hash h gives
                                ' ID="512-h"; with no hash it gives ID="512". Path is the grouping
                                ' key, which may be a virtual path.
                                FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID &
                                                   IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) &
                                                   """ Path=""" & MyKey & """>")
                                For Each MyValue As String In FolderPathDict.Item(MyKey)
                                    ' An email carries at most 1100 File entries. When the count
                                    ' reaches 1100, the open Folder element is closed, the batch
                                    ' is sent, and the same Folder element is reopened, so one
                                    ' folder can span several emails. The count runs across all
                                    ' folders of the user. For example, folder A with 800 files
                                    ' and folder B with 500 files give one email with A(800) and
                                    ' B(300), then a second with B(200).
                                    If UnalarmedFilesCount >= 1100 Then
                                        FileBuilder.Append("</Folder>")
                                        MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentUploadUsername, CurrentUploadLoginName, CurrentUploadRealName, CurrentUploadEmail,
                                                                                            CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                                            CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, SENDER, Nothing, CurrentHTMLFormat), MyErrCode)
                                        UnalarmedFilesCount = 0
                                        FileBuilder.Remove(0, FileBuilder.Length)
                                        FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID & IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) & """ Path=""" & MyKey & """>")
                                    End If
                                    FileBuilder.Append(MyValue)
                                    UnalarmedFilesCount += 1
                                Next

                                'Append the ending tag for the leaf node
                                FileBuilder.Append("</Folder>")
                                'Now that we've gathered up all the files on this custom folder path the node value of NewPassPath =
                                'NewPassPath, we set this folder's notify stamp to indicate that we had a passthrough notification.
                                siGlobs.objWrap.DoUpdateQuery("UPDATE Folders SET SenderReminderLastDoneStamp=" & UpdateStamp & " WHERE ID=" & MyCurrentFunctionalFolder.ID)
                                ' Both stamps are written per folder as soon as its files are in
                                ' the builder. Folders gets the stamp on the functional folder's
                                ' ID, not on the resolved folder. FolderNotifStamps holds one row
                                ' per institution, reminder class, type and time. All folders with
                                ' the same settings share that row, and the query's throttle reads
                                ' it.
                                MyEmailText = "WHERE InstID=" & CurrentInstID & " AND ReminderClass=" & FolderNotifStampClass.SelfNotification & " AND ReminderType=" & MyCurrentFunctionalFolder.SenderReminderType & " AND ReminderTime=" & MyCurrentFunctionalFolder.SenderReminderTime
                                ' Updates when the row exists and inserts otherwise. After the
                                ' first folder of a group creates the row, later folders with the
                                ' same type and time take the update path.
                                If siGlobs.objWrap.Exists("SELECT 1 FROM foldernotifstamps " & MyEmailText) Then
                                    siGlobs.objWrap.DoUpdateQuery("UPDATE FolderNotifStamps SET ReminderLastDoneStamp=" & UpdateStamp & " " & MyEmailText)
                                Else
                                    MyEmailText = "INSERT INTO FolderNotifStamps (InstID,ReminderClass,ReminderType,ReminderTime,ReminderLastDoneStamp) VALUES (" & CurrentInstID & "," & FolderNotifStampClass.SelfNotification & "," & MyCurrentFunctionalFolder.SenderReminderType & "," & MyCurrentFunctionalFolder.SenderReminderTime & "," & UpdateStamp & ");"
                                    siGlobs.objWrap.DoUpdateQuery(MyEmailText)
                                End If
                            End If
                        Next
                        ' Sends whatever remains after the last folder. When the user has fewer
                        ' than 1100 files, this is the only email they get.
                        If FileBuilder.Length > 0 Then
                            MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentUploadUsername, CurrentUploadLoginName, CurrentUploadRealName, CurrentUploadEmail,
                                                                                CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                                CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, SENDER, Nothing, CurrentHTMLFormat), MyErrCode)
                        End If
                    End If
                End If
                'Always Re initialize the Dictionary of folderpaths with their file lists with each new instid/emailaddress combination
                FolderPathDict = New SILDictionary(Of String, List(Of String))(Nothing)
                ' The builder and count are cleared here as well, because the send above leaves
                ' the last batch in the builder.
                UnalarmedFilesCount = 0
                FileBuilder.Remove(0, FileBuilder.Length)

                ' Institution settings and ActAsAutomation change only when InstID changes; a new
                ' user in the same institution keeps them.
                If FolderList.Fields("InstID").Value.ToString <> CurrentInstID Then
                    CurrentInstID = CStr(FolderList.Fields("InstID").Value)
                    CurrentInstName = CStr(FolderList.Fields("InstName").Value)
                    CurrentInstBaseURL = siGlobs.objUtility.GetURLHuman(CStr(FolderList.Fields("BaseURL").Value))
                    CurrentInstNoteSig = CStr(FolderList.Fields("NoteSig").Value)
                    CurrentInstReplyEmail = FolderList.GetNonNull("FormResponseEmail", "")
                    CurrentEmailFlags = CInt(FolderList.Fields("EmailNoteFlags").Value)
                    CurrentInstStylesheet = FolderList.GetNonNull("Stylesheet", "")
                    siGlobs.objUser.ActAsAutomation(CInt(CurrentInstID)) 'Otherwise we won't be able to get any info below
                End If

                '// This is now the sender info
                CurrentUploadUsername = CStr(FolderList.Fields("UploadUsername").Value)
                CurrentUploadLoginName = CStr(FolderList.Fields("UploadUserLoginName").Value)
                CurrentUploadRealName = CStr(FolderList.Fields("UploadUserRealName").Value)
                CurrentUploadEmail = CStr(FolderList.Fields("UploadUserEmail").Value)

                CurrentUploadFormat = CInt(FolderList.Fields("UploadUserEmailFormat").Value)
                Select Case CurrentUploadFormat
                    Case EmailFormat.HTML
                        CurrentHTMLFormat = True
                    Case EmailFormat.Text
                        CurrentHTMLFormat = False
                End Select

                ' The language is set only after the previous user's email has gone out above.
                ' That way each email's subject, read through GetMsg inside SendTheEmail, and its
                ' signature use the addressee's language.
                siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(CStr(FolderList.Fields("UploadUserLang").Value)))
                ' The signature is rebuilt from the raw NoteSig for each user, because the
                ' language differs per user and SendTheEmail rewrites its ByRef signature
                ' argument.
                CurrentInstNoteSig = siGlobs.objUtility.GetSubstrForLang(SILDBWrap.MakeNonNull(FolderList.Fields("NoteSig").Value)) 'substitute languages for nolangmarkers
                CurrentInstNoteSig = SILUtility.ProcessSingleMacro(CurrentInstNoteSig, "ORGNAME", CurrentInstName)
            End If

            ' Not only do we need to get the user name and folderpath from the recordset to let the toplevel .ASP
            ' file know who this email is going to, but we also need to set up the sequence of verticle tabs on the email. These are the nodes.
            MyFolderPath = siGlobs.objUtility.NormalizeFolderPath(SILDBWrap.MakeNonNull(FolderList.Fields("VirtualFolderPath").Value), False)   '//Convert the ltl string just read from Files into the Folderpath field to a normalized folderpath
            'If the virtual folirerpath hasn't been initialised, set it to folderpath
            If MyFolderPath = String.Empty OrElse BadVirtualFolders.Contains(MyFolderPath) Then MyFolderPath = CStr(FolderList.Fields("FolderPath").Value)

            'Next convert the possibly virtual folderpath from the Log table into the barefoot hashed real folderpath
            MyCurrentFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(MyFolderPath, True, "")
            ' A virtual path that no folder resolves to is stored in BadVirtualFolders for
            ' the rest of the pass. Later rows then skip straight to the real path without
            ' retrying it, and this row falls back to Folders.FolderPath.
            If MyCurrentFolder Is Nothing Then
                ' this folder path from Log's VirtualFolderPath isn't valid, so skip it for the rest of this run
                BadVirtualFolders.Add(MyFolderPath)
                MyFolderPath = CStr(FolderList.Fields("FolderPath").Value)
                MyCurrentFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(MyFolderPath, True, "")
            End If
            ' A path is resolved and registered once per user group. Its key is the Log's
            ' VirtualFolderPath when that is set and not already known to be unresolvable;
            ' otherwise it is Folders.FolderPath. Files are grouped under that key, so two virtual
            ' paths to one folder become two Folder elements.
            If Not FolderPathDict.ContainsKey(MyFolderPath) Then
                If Not FoldersToFolderIDs.ContainsKey(MyFolderPath) Then

                    ' The functional folder supplies the ID and reminder settings written to the
                    ' stamps; the resolved folder supplies the ID and hash shown in the email.
                    FoldersToFunctionalFolderIDs.Add(MyFolderPath, siGlobs.objEngine.folderEngine.FolderGetFunctional(MyCurrentFolder))
                    '// Check if we just got this path from the Log table
                    If MyCurrentFolder.Path <> MyFolderPath Then
                        'Yes, this path is from the Log so synthesize PathHash and override what was read from the Folders table
                        MyCurrentFolder.PathHash = siGlobs.objEngine.folderEngine.FolderMakePathHash(MyFolderPath)
                    End If
                    FoldersToFolderIDs.Add(MyFolderPath, MyCurrentFolder) 'What we need to pass to NotificationURLToken is a real folderID
                End If
                FolderPathDict.Add(MyFolderPath, New List(Of String))
            End If
            Dim MyFolderPathDictValue = FolderPathDict.Item(MyFolderPath)
            ' Each file becomes one File element. Web-post uploads show "(WebPost)" and
            ' "(Anonymous)" in place of the stored name and uploader. The upload comment is
            ' decrypted before it goes into the XML. NiceFileSize comes from SQL FORMAT with no
            ' decimals, so 1234567 becomes "1,234,567".
            MyFolderPathDictValue.Add(SILUtility.MakeTag("File",
			        SILUtility.MakeTag("ID", FolderList.Fields("FileID").Value) &
			        SILUtility.MakeTag("OriginalFileName", IIf(FolderList.Fields("OriginalFileTypeID").Value = FileType.WebPost, "(WebPost)", SILDBWrap.MakeNonNull(FolderList.Fields("OriginalFilename").Value))) &
			        SILUtility.MakeTag("UploadUserRealName", IIf(FolderList.Fields("OriginalFileTypeID").Value = FileType.WebPost, "(Anonymous)", SILDBWrap.MakeNonNull(FolderList.Fields("UploadUserRealName").Value))) &
			        SILUtility.MakeTag("FileSize", FolderList.Fields("FileSize").Value) &
			        SILUtility.MakeTag("NiceFileSize", FolderList.Fields("NiceFileSize").Value) &
			        SILUtility.MakeTag("UploadStamp", FolderList.Fields("UploadStamp").ToString) &
			        SILUtility.MakeTag("UploadComment", siGlobs.objUtility.DBFieldDecrypt(SILDBWrap.MakeNonNull(FolderList.Fields("UploadComment").Value))) &
			        SILUtility.MakeTag("UploadIntegrity", FolderList.Fields("UploadIntegrity").Value) &
			        SILUtility.MakeTag("UploadCScanName", SILDBWrap.MakeNonNull(FolderList.Fields("CScanName").Value)) &
			        SILUtility.MakeTag("UploadCScanID", SILDBWrap.MakeNonNull(FolderList.Fields("CScanID").Value)) &
			        SILUtility.MakeTag("DLPViolation", SILDBWrap.MakeNonNull(FolderList.Fields("DLPViolation").Value)) &
			        SILUtility.MakeTag("DLPMetaData", FolderList.Fields("DLPMetaData").Value) &
			        SILUtility.MakeTag("FolderID", FolderList.Fields("FolderID").Value) &
			        SILUtility.MakeTag("FolderPath", FolderList.Fields("FolderPath").Value)))

            ' Process the record.
            FolderList.MoveNext()
        End While
        'At the end we need to account for the user, etc. on the last record
        'test to make sure there actually is a FolderList dictionary
        If Not (FolderPathDict Is Nothing) Then
            ' The last group never meets a change of user inside the loop, so it is flushed here
            ' with the same steps as above.
            If FolderPathDict.Count > 0 Then
                'The XML string has been built so now write it to write out the email message.
                MyFolderPathDictKeys = FolderPathDict.KeysToList
                MyFolderPathDictKeys.Sort()

                UnalarmedFilesCount = 0
                'First we have to wrap all our file info inside of folder nodes.
                For Each MyKey As String In MyFolderPathDictKeys
                    If FolderPathDict(MyKey).Count > 0 Then
                        MyCurrentFolder = FoldersToFolderIDs.Item(MyKey)
                        MyCurrentFunctionalFolder = FoldersToFunctionalFolderIDs.Item(MyKey)

                        FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID & IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) & """ Path=""" & MyKey & """>")
                        For Each MyValue As String In FolderPathDict.Item(MyKey)
                            If UnalarmedFilesCount >= 1100 Then
                                FileBuilder.Append("</Folder>")
                                MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentUploadUsername, CurrentUploadLoginName, CurrentUploadRealName, CurrentUploadEmail,
                                                                                    CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                                    CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, SENDER, Nothing, CurrentHTMLFormat), MyErrCode)
                                UnalarmedFilesCount = 0
                                FileBuilder.Remove(0, FileBuilder.Length)
                                FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID & IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) & """ Path=""" & MyKey & """>")
                            End If
                            FileBuilder.Append(MyValue)
                            UnalarmedFilesCount += 1
                        Next

                        'Append the ending tag for the leaf node
                        FileBuilder.Append("</Folder>")
                        ' These are the same stamp writes as inside the loop, and the two copies
                        ' must stay in step.
                        siGlobs.objWrap.DoUpdateQuery("UPDATE Folders SET SenderReminderLastDoneStamp=" & UpdateStamp & " WHERE ID=" & MyCurrentFunctionalFolder.ID)
                        MyEmailText = "WHERE InstID=" & CurrentInstID & " AND ReminderClass=" & FolderNotifStampClass.SelfNotification & " AND ReminderType=" & MyCurrentFunctionalFolder.SenderReminderType & " AND ReminderTime=" & MyCurrentFunctionalFolder.SenderReminderTime
                        If siGlobs.objWrap.Exists("SELECT 1 FROM foldernotifstamps " & MyEmailText) Then
                            siGlobs.objWrap.DoUpdateQuery("UPDATE FolderNotifStamps SET ReminderLastDoneStamp=" & UpdateStamp & " " & MyEmailText)
                        Else
                            MyEmailText = "INSERT INTO FolderNotifStamps (InstID,ReminderClass,ReminderType,ReminderTime,ReminderLastDoneStamp) VALUES (" & CurrentInstID & "," & FolderNotifStampClass.SelfNotification & "," & MyCurrentFunctionalFolder.SenderReminderType & "," & MyCurrentFunctionalFolder.SenderReminderTime & "," & UpdateStamp & ");"
                            siGlobs.objWrap.DoUpdateQuery(MyEmailText)
                        End If
                    End If
                Next

                If FileBuilder.Length > 0 Then
                    ' Send the email outside the For-Loop because this is the cleanup code after last record
                    MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentUploadUsername, CurrentUploadLoginName, CurrentUploadRealName, CurrentUploadEmail,
                                                                        CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                        CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, SENDER, Nothing, CurrentHTMLFormat), MyErrCode)
                End If
            End If
        End If
        Return MyErrCode
    End Function

    ''' <summary>
    ''' Checks that new files need to be delivered to the recipient via email.
    ''' </summary>
    ''' <returns>
    ''' If successful, returns <c>40</c>; otherwise, returns <c>20</c>.
    ''' </returns>
    ''' <remarks>
    ''' The table source's folder types:
    ''' <list type="bullet">
    '''   <item>ID 4: <c>Sender Pickup Web Form</c></item>
    '''   <item>ID 10: <c>Email Archive</c></item>
    '''   <item>ID 19: <c>Access Download</c></item>
    '''   <item>ID 99: <c>My Table</c></item>
    ''' </list>
    ''' </remarks>
    Private Function DoRecipientNotifications() As Integer

        Dim MyReadSQL As String                             '//The main SQL query string.
        Dim FolderList As ADORecordset = Nothing            '//The main query's result recordset.
        ' As in the sender pass, one timestamp bounds the query and is written to every stamp.
        Dim UpdateStamp As String = siGlobs.objWrap.NiceNow '//String with current timestamp
        Dim CurrentInstID As String = String.Empty          '//String containing current InstID.
        Dim CurrentInstName As String = String.Empty        '//String containing current Instname
        Dim CurrentInstBaseURL As String = String.Empty     '//String containing current Baseurl
        Dim CurrentInstNoteSig As String = String.Empty     '//String containing current Note Sig (for new logins).
        Dim CurrentInstReplyEmail As String = String.Empty  '//String containing current Instrepleasemail
        Dim CurrentEmailFlags As Integer = 0                '//Integer containing the current bit coded options
        Dim CurrentInstStylesheet As String = String.Empty  '//The inst's stylesheet
        Dim CurrentRecipUsername As String = String.Empty   '//String containing current section's Loginname.
        Dim CurrentRecipLoginName As String = String.Empty  '//The recipient's Username
        Dim CurrentRecipRealName As String = String.Empty   '//The recipients's Real Name
        Dim CurrentRecipEmail As String = String.Empty      '//Current Email to Send notification (lastname order)
        Dim CurrentRecipFormat As Integer = 1               '//Email user formats (1=HTML, 2=Text)
        Dim CurrentHTMLFormat As Boolean = True             '//Boolean with values as True, False, and Nothing
        Dim MyEmailText As String = String.Empty            '//XML string for building email notifications
        Dim MyFolderPath As String                          '//Folderpath as read from Files table
        Dim UnalarmedFilesCount As Integer = 0              '// integer to monitor the number of files being added to an email notification in DoSenderNotifications
        Dim FileBuilder As New StringBuilder                '//Class with fast appending to a string variable
        Dim MyErrCode As Integer = 40                       '// Initialize to success condition code
        Dim FolderPathDict As SILDictionary(Of String, List(Of String)) = Nothing ' FolderPathDict is a dictionary of folderpaths to recipients for files on that folderpath.
        Dim RecipientFolderPathDict As SILDictionary(Of String, List(Of SILDictionary(Of String, String))) = New SILDictionary(Of String, List(Of SILDictionary(Of String, String)))(Nothing)
        Dim MyFolderPathDictKeys As List(Of String) = Nothing    '//Variable to hold list of sorted keys
        Dim FoldersToFolderIDs As New SILDictionary(Of String, SILFolder)(Nothing)                      '// This dictionary is folderpath to folder
        Dim FoldersToFunctionalFolderIDs As New SILDictionary(Of String, SILFolder)(Nothing)      '// dictionary of folder path to functional folder
        Dim BadVirtualFolders As New List(Of String) 'this List has folderpath of known bad virtual paths so we don't look them up against the DB again

        Dim MyCurrentFolder As SILFolder = Nothing '//Folder record loaded when getting the next password for the folder
        Dim MyCurrentFunctionalFolder As SILFolder = Nothing ' the true folder record representing this folder as presented to the user

        ShowMsg(("EmailNotify.DoRecipientNotifications: Starting"))

        MyReadSQL = "SELECT Files.ID AS FileID,Files.OriginalFileTypeID,Files.OriginalFilename,Files.FileSize,Files.UploadStamp,Files.UploadComment," &
          "Files.UploadIntegrity,Files.CScanName,Files.CScanID,Files.DLPViolation,Files.DLPMetaData,CAST(FORMAT(Files.FileSize,0) AS CHAR) AS NiceFileSize," &
          "Institutions.ID AS InstID,Institutions.Name AS InstName,Institutions.BaseURL,Institutions.NoteSig,Institutions.FormResponseEmail,Institutions.EmailNoteFlags,Schemes.Stylesheet," &
          "Users.Username AS RecipientUsername,Users.LoginName AS RecipientUserLoginName,Users.RealName AS RecipientUserRealName,Users.Email AS RecipientUserEmail," &
          "Users.EmailFormat AS RecipientUserEmailFormat,Users.LangUser AS RecipientUserLang," &
          "CASE WHEN Users.HomeFolder=Folders.ID THEN '1' ELSE '0' END AS RecipientIsHomeFolderUser," &
          "Files.UploadUsername,CASE WHEN Files.UploadUsername='Automation' THEN 'Automation' ELSE Users2.RealName END AS UploadUserRealName," &
          "CASE WHEN Users2.HomeFolder=Folders.ID THEN '1' ELSE '0' END AS SenderIsHomeFolderUser," &
          "Folders.ID AS FolderID,Folders.ParentID AS FolderParentID,Folders.FolderPath,Folders.FolderType,Folders.Owner AS FolderOwner,Folders.NotificationStyle,Folders.RecipientReminderType,Folders.RecipientReminderTime " &
          "FROM NewFiles " &
          "LEFT JOIN Files ON NewFiles.FileID=Files.ID " &
          "LEFT JOIN Folders ON NewFiles.FolderID=Folders.ID " &
          "LEFT JOIN Users ON NewFiles.Username=Users.Username " &
          "LEFT JOIN Users AS Users2 ON Files.UploadUsername=Users2.Username " &
          "LEFT JOIN Institutions ON NewFiles.InstID=Institutions.ID " &
          "LEFT JOIN Schemes ON Institutions.SchemeID=Schemes.ID " &
          "LEFT JOIN FolderNotifStamps ON Folders.InstID=FolderNotifStamps.InstID AND Folders.RecipientReminderType=FolderNotifStamps.ReminderType AND Folders.RecipientReminderTime=FolderNotifStamps.ReminderTime AND FolderNotifStamps.ReminderClass='" & CInt(FolderNotifStampClass.RecipientNotification).ToString & "' " &
          "WHERE Folders.FolderType IN (" & SILUtility.MakeQuotedDelimString(",", "",
                                                                             FolderTypes.MyTable,
                                                                             FolderTypes.SenderPickup,
                                                                             FolderTypes.InsideEmailArchive,
                                                                             FolderTypes.AccessDL) & ") " &
          "AND Folders.RecipientReminderType='" & RecipientFolderNoteType.NewFilesAvailDL & "' AND Files.UploadStamp < " & UpdateStamp & " " &
          "AND Files.UploadStamp >= CASE WHEN FolderNotifStamps.ReminderLastDoneStamp IS NULL THEN '1900-01-01 00:00:00' ELSE FolderNotifStamps.ReminderLastDoneStamp END " &
          "AND Files.UploadStamp >= CASE WHEN Folders.RecipientReminderLastDoneStamp IS NULL THEN '1900-01-01 00:00:00' ELSE Folders.RecipientReminderLastDoneStamp END " &
          "AND Files.Deleted='" & FileDeletedFlag.NotDeleted & "' " &
          "AND CASE WHEN FolderNotifStamps.ReminderLastDoneStamp IS NULL THEN '1900-01-01 00:00:00' ELSE FolderNotifStamps.ReminderLastDoneStamp END " &
          "<= (TIMESTAMPADD(Minute, -Folders.RecipientReminderTime, " & UpdateStamp & ")) AND Users.ReceivesNotification > 0 AND Users.Email != '' AND " &
          "Users.Status='active' AND Users.Deleted='" & UserDeletedFlag.NotDeleted & "' " &
          "ORDER BY Files.InstID,Users.Username,Folders.FolderPath,Files.OriginalFilename;"

        ' NewFiles supplies one row per file, folder and user to notify. Users is that recipient
        ' and Users2 is the uploader. Rows are limited to the four folder types set to
        ' NewFilesAvailDL, files that are not deleted, and active, undeleted recipients with an
        ' email address who receive notifications. The two stamp conditions and the
        ' RecipientReminderTime throttle work as in the sender pass, but against the
        ' RecipientNotification stamp class. The two IsHomeFolderUser columns are the strings '1'
        ' or '0' and feed the inclusion test below. An upload by 'Automation' shows that name as
        ' the uploader.
        siGlobs.objWrap.DoReadQuery(MyReadSQL, FolderList, True, True)
        If FolderList Is Nothing OrElse FolderList.EOF Then
            ShowMsg("EmailNotify.DoRecipientNotifications: Found 0 notifications")
            Return MyErrCode
        End If
        ' Rows are file-recipient pairs, and some are dropped by the inclusion test, so this count
        ' is not the number of emails.
        ShowMsg(("EmailNotify.DoRecipientNotifications: Found " & FolderList.RecordCount & " possible notifications"))

        While Not FolderList.EOF
            ' Groups rows by institution and recipient. It follows the same flush-before-switch
            ' order as the sender pass and relies on the ORDER BY to keep each recipient's rows
            ' together.
            If Not ((FolderList.Fields("InstID").Value.ToString = CurrentInstID) And (FolderList.Fields("RecipientUsername").Value = CurrentRecipUsername)) Then
                ' We are writing this on the standard condition when we have a new user id and a new inst id.
                ' This can be written in all cases and we will use the same xml string for all the people who are receiving
                ' this notification. In other words, this is where we send the Notification emails and pass into the XML
                ' string all the personalization that applies to all users receiving files to be downloaded.
                If Not (FolderPathDict Is Nothing) Then
                    If FolderPathDict.Count > 0 Then
                        'The XML string has been built so now write it to write out the email message.
                        MyFolderPathDictKeys = FolderPathDict.KeysToList
                        MyFolderPathDictKeys.Sort()

                        ' First we have to wrap all our file metadata inside of folder nodes. Once that is
                        ' done we build the final XML string that we will be sending out.
                        UnalarmedFilesCount = 0
                        For Each MyKey As String In MyFolderPathDictKeys
                            ' A folder key can exist with no files, because the path is registered
                            ' before the inclusion test below. Such folders get no Folder element
                            ' and no stamp update.
                            If FolderPathDict(MyKey).Count > 0 Then
                                MyCurrentFolder = FoldersToFolderIDs.Item(MyKey)
                                MyCurrentFunctionalFolder = FoldersToFunctionalFolderIDs.Item(MyKey)

                                FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID &
                                                   IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) &
                                                   """ Path=""" & MyKey & """>")
                                For Each MyValue As String In FolderPathDict.Item(MyKey)
                                    If UnalarmedFilesCount >= 1100 Then
                                        FileBuilder.Append("</Folder>")
                                        MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentRecipUsername, CurrentRecipLoginName, CurrentRecipRealName, CurrentRecipEmail,
                                                                                            CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                                            CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, RECIPIENT, Nothing, CurrentHTMLFormat), MyErrCode)
                                        UnalarmedFilesCount = 0
                                        FileBuilder.Remove(0, FileBuilder.Length)
                                        FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID &
                                                           IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) &
                                                           """ Path=""" & MyKey & """>")
                                    End If
                                    FileBuilder.Append(MyValue)
                                    UnalarmedFilesCount += 1
                                Next

                                'Append the ending tag for the leaf node
                                FileBuilder.Append("</Folder>")
                                'Now that we've gathered up all the files on this custom folder path the node value of NewPassPath =
                                'NewPassPath, we set this folder's notify stamp to indicate that we had a passthrough notification.
                                siGlobs.objWrap.DoUpdateQuery("UPDATE Folders SET RecipientReminderLastDoneStamp=" & UpdateStamp & " WHERE ID=" & MyCurrentFunctionalFolder.ID)
                                ' Stamps use the functional folder's recipient reminder type and
                                ' time under the RecipientNotification class, separate from the
                                ' sender stamps.
                                MyEmailText = "WHERE InstID=" & CurrentInstID & " AND ReminderClass=" & FolderNotifStampClass.RecipientNotification & " AND ReminderType=" & MyCurrentFunctionalFolder.RecipientReminderType & " AND ReminderTime=" & MyCurrentFunctionalFolder.RecipientReminderTime
                                If siGlobs.objWrap.Exists("SELECT 1 FROM foldernotifstamps " & MyEmailText) Then
                                    siGlobs.objWrap.DoUpdateQuery("UPDATE FolderNotifStamps SET ReminderLastDoneStamp=" & UpdateStamp & " " & MyEmailText)
                                Else
                                    MyEmailText = "INSERT INTO FolderNotifStamps (InstID,ReminderClass,ReminderType,ReminderTime,ReminderLastDoneStamp) VALUES (" & CurrentInstID & "," & FolderNotifStampClass.RecipientNotification & "," & MyCurrentFunctionalFolder.RecipientReminderType & "," & MyCurrentFunctionalFolder.RecipientReminderTime & "," & UpdateStamp & ");"
                                    siGlobs.objWrap.DoUpdateQuery(MyEmailText)
                                End If
                            End If
                        Next
                        If FileBuilder.Length > 0 Then
                            MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentRecipUsername, CurrentRecipLoginName, CurrentRecipRealName, CurrentRecipEmail,
                                                                                CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                                CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, RECIPIENT, Nothing, CurrentHTMLFormat), MyErrCode)
                        End If
                    End If
                End If
                'Always Re initialize the Dictionary of folderpaths with their file lists with each new instid/emailaddress combination
                FolderPathDict = New SILDictionary(Of String, List(Of String))(Nothing)
                UnalarmedFilesCount = 0
                FileBuilder.Remove(0, FileBuilder.Length)

                If FolderList.Fields("InstID").Value.ToString <> CurrentInstID Then
                    CurrentInstID = CStr(FolderList.Fields("InstID").Value)
                    CurrentInstName = CStr(FolderList.Fields("InstName").Value)
                    CurrentInstBaseURL = siGlobs.objUtility.GetURLHuman(CStr(FolderList.Fields("BaseURL").Value))
                    CurrentInstNoteSig = CStr(FolderList.Fields("NoteSig").Value)
                    CurrentInstReplyEmail = FolderList.GetNonNull("FormResponseEmail", "")
                    CurrentEmailFlags = CInt(FolderList.Fields("EmailNoteFlags").Value)
                    CurrentInstStylesheet = FolderList.GetNonNull("Stylesheet", "")
                    siGlobs.objUser.ActAsAutomation(CInt(CurrentInstID)) 'Otherwise we won't be able to get any info below
                End If
                'set user variables from recordset
                CurrentRecipUsername = CStr(FolderList.Fields("RecipientUsername").Value)
                CurrentRecipLoginName = CStr(FolderList.Fields("RecipientUserLoginName").Value)
                CurrentRecipRealName = CStr(FolderList.Fields("RecipientUserRealName").Value)
                CurrentRecipEmail = CStr(FolderList.Fields("RecipientUserEmail").Value)
                CurrentRecipFormat = CInt(FolderList.Fields("RecipientUserEmailFormat").Value)
                Select Case CurrentRecipFormat
                    Case EmailFormat.HTML
                        CurrentHTMLFormat = True
                    Case EmailFormat.Text
                        CurrentHTMLFormat = False
                End Select

                ' The language is set per recipient, after the previous recipient's email has been
                ' sent.
                siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(CStr(FolderList.Fields("RecipientUserLang").Value)))
                CurrentInstNoteSig = siGlobs.objUtility.GetSubstrForLang(SILDBWrap.MakeNonNull(FolderList.Fields("NoteSig").Value)) 'substitute languages for nolangmarkers
                CurrentInstNoteSig = SILUtility.ProcessSingleMacro(CurrentInstNoteSig, "ORGNAME", CurrentInstName)


            End If

            ' Permission lists are fetched once per FolderID and kept for the whole pass, shared
            ' by all recipients and institutions.
            If Not RecipientFolderPathDict.ContainsKey(CStr(FolderList.Fields("FolderID").Value)) Then
                ShowMsg(("EmailNotify.DoRecipientNotifications: Getting folder/user list for folder ID " & FolderList.Fields("FolderID").Value), LogLev.Verbose)
                RecipientFolderPathDict.Add(CStr(FolderList.Fields("FolderID").Value), siGlobs.objEngine.folderEngine.FolderGetUsersWithPermission(SILFolder.FromID(siGlobs.objWrap, CStr(FolderList.Fields("FolderID").Value)), PermissionSet.All))
            End If

            ' Not only do we need to get the user name and folderpath from the recordset to let the toplevel .ASP
            ' file know who this email is going to, but we also need to set up the sequence of verticle tabs on the email. These are the nodes.
            MyFolderPath = String.Empty
            'Look up and figure out the correct user's folderpath to be notified
            If RecipientFolderPathDict.Item(CStr(FolderList.Fields("FolderID").Value)) IsNot Nothing Then
                ' The recipient's own path to the folder comes from the permission list. If the
                ' user appears more than once, the last entry wins. If the user is missing, or the
                ' list is Nothing, MyFolderPath stays empty and this file is left out of the
                ' recipient's email.
                For Each UserDict As SILDictionary(Of String, String) In RecipientFolderPathDict.Item(CStr(FolderList.Fields("FolderID").Value))
                    If UserDict.Item("Username") = CurrentRecipUsername Then
                        MyFolderPath = UserDict.Item("FolderPath")
                        ShowMsg(("EmailNotify.DoRecipientNotifications: Found " & ("folderpath '" & MyFolderPath & "' for user '" & UserDict.Item("RealName") & "' (" & CurrentRecipUsername & ")")), LogLev.Verbose)
                    End If
                Next
            End If

            If MyFolderPath <> String.Empty Then
                'Convert the folder path in the dictionary into its leaf IDs for building email send links
                MyCurrentFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(MyFolderPath, True, "")
                ' A permission path that does not resolve falls back to
                ' Folders.FolderPath, as in the sender pass.
                If MyCurrentFolder Is Nothing Then
                    BadVirtualFolders.Add(MyFolderPath)
                    MyFolderPath = CStr(FolderList.Fields("FolderPath").Value)
                    MyCurrentFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(MyFolderPath, True, "")
                End If
                If Not FolderPathDict.ContainsKey(MyFolderPath) Then
                    If Not FoldersToFolderIDs.ContainsKey(MyFolderPath) Then

                        FoldersToFunctionalFolderIDs.Add(MyFolderPath, siGlobs.objEngine.folderEngine.FolderGetFunctional(MyCurrentFolder))
                        ' Check if we just got this path from the Log table
                        If MyCurrentFolder.Path <> MyFolderPath Then
                            ' Yes, this path is from the Log so synthesize PathHash and override what was read from the Folders table
                            MyCurrentFolder.PathHash = siGlobs.objEngine.folderEngine.FolderMakePathHash(MyFolderPath)
                        End If
                        'What we need to pass to NotificationURLToken is a real folderID
                        FoldersToFolderIDs.Add(MyFolderPath, MyCurrentFolder)
                    End If
                    FolderPathDict.Add(MyFolderPath, New List(Of String))
                End If
                ' A file is listed when the folder's NotificationStyle is HelpDeskAdmin, or when
                ' exactly one of the uploader and the recipient has this folder as home folder.
                ' Outside HelpDeskAdmin, a recipient is not told of a file when both or neither of
                ' the two have the folder as home folder.
                If (FolderList.Fields("NotificationStyle").Value = VisibilitySetting.HelpDeskAdmin) OrElse
                    ((FolderList.Fields("RecipientIsHomeFolderUser").Value = "1") And (FolderList.Fields("SenderIsHomeFolderUser").Value = "0")) OrElse
                    ((FolderList.Fields("SenderIsHomeFolderUser").Value = "1") And (FolderList.Fields("RecipientIsHomeFolderUser").Value = "0")) Then
                    ShowMsg(("EmailNotify.DoRecipientNotifications: Adding file ID " & FolderList.Fields("FileID").Value.ToString & " to FolderPathDict for folderpath '" & MyFolderPath & "'"), LogLev.Verbose)
                    Dim MyFolderPathDictValue = FolderPathDict.Item(MyFolderPath)
                    MyFolderPathDictValue.Add(SILUtility.MakeTag("File",
                                   SILUtility.MakeTag("ID", FolderList.Fields("FileID").Value) &
                                   SILUtility.MakeTag("OriginalFileName", IIf(FolderList.Fields("OriginalFileTypeID").Value = FileType.WebPost, "(WebPost)", SILDBWrap.MakeNonNull(FolderList.Fields("OriginalFilename").Value))) &
                                   SILUtility.MakeTag("UploadUserRealName", IIf(FolderList.Fields("OriginalFileTypeID").Value = FileType.WebPost, "(Anonymous)", SILDBWrap.MakeNonNull(FolderList.Fields("UploadUserRealName").Value))) &
                                   SILUtility.MakeTag("FileSize", FolderList.Fields("FileSize").Value) &
                                   SILUtility.MakeTag("NiceFileSize", FolderList.Fields("NiceFileSize").Value) &
                                   SILUtility.MakeTag("UploadStamp", FolderList.Fields("UploadStamp").ToString) &
                                   SILUtility.MakeTag("UploadComment", siGlobs.objUtility.DBFieldDecrypt(SILDBWrap.MakeNonNull(FolderList.Fields("UploadComment").Value))) &
                                   SILUtility.MakeTag("UploadIntegrity", FolderList.Fields("UploadIntegrity").Value) &
                                   SILUtility.MakeTag("UploadCScanName", SILDBWrap.MakeNonNull(FolderList.Fields("CScanName").Value)) &
                                   SILUtility.MakeTag("UploadCScanID", SILDBWrap.MakeNonNull(FolderList.Fields("CScanID").Value)) &
                                   SILUtility.MakeTag("DLPViolation", SILDBWrap.MakeNonNull(FolderList.Fields("DLPViolation").Value)) &
                                   SILUtility.MakeTag("DLPMetaData", FolderList.Fields("DLPMetaData").Value) &
                                   SILUtility.MakeTag("FolderID", FolderList.Fields("FolderID").Value) &
                                   SILUtility.MakeTag("FolderPath", FolderList.Fields("FolderPath").Value)))
                End If
            End If

            ' Process the record.
            FolderList.MoveNext()
        End While
        'At the end we need to account for the user, etc. on the last record
        'test to make sure there actually is a FolderList dictionary
        If Not (FolderPathDict Is Nothing) Then
            If FolderPathDict.Count > 0 Then
                'The XML string has been built so now write it to write out the email message.
                MyFolderPathDictKeys = FolderPathDict.KeysToList
                MyFolderPathDictKeys.Sort()

                UnalarmedFilesCount = 0
                'First we have to wrap all our file info inside of folder nodes.
                For Each MyKey As String In MyFolderPathDictKeys
                    If FolderPathDict(MyKey).Count > 0 Then
                        MyCurrentFolder = FoldersToFolderIDs.Item(MyKey)
                        MyCurrentFunctionalFolder = FoldersToFunctionalFolderIDs.Item(MyKey)

                        FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID &
                                           IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) &
                                           """ Path=""" & MyKey & """>")
                        For Each MyValue As String In FolderPathDict.Item(MyKey)
                            If UnalarmedFilesCount >= 1100 Then
                                FileBuilder.Append("</Folder>")
                                MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentRecipUsername, CurrentRecipLoginName, CurrentRecipRealName, CurrentRecipEmail,
                                                                                    CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                                    CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, RECIPIENT, Nothing, CurrentHTMLFormat), MyErrCode)
                                UnalarmedFilesCount = 0
                                FileBuilder.Remove(0, FileBuilder.Length)
                                FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID &
                                                   IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) &
                                                   """ Path=""" & MyKey & """>")
                            End If
                            FileBuilder.Append(MyValue)
                            UnalarmedFilesCount += 1
                        Next

                        'Append the ending tag for the leaf node
                        FileBuilder.Append("</Folder>")
                        siGlobs.objWrap.DoUpdateQuery("UPDATE Folders SET RecipientReminderLastDoneStamp=" & UpdateStamp & " WHERE ID=" & MyCurrentFunctionalFolder.ID)
                        MyEmailText = "WHERE InstID=" & CurrentInstID & " AND ReminderClass=" & FolderNotifStampClass.RecipientNotification & " AND ReminderType=" & MyCurrentFunctionalFolder.RecipientReminderType & " AND ReminderTime=" & MyCurrentFunctionalFolder.RecipientReminderTime
                        If siGlobs.objWrap.Exists("SELECT 1 FROM foldernotifstamps " & MyEmailText) Then
                            siGlobs.objWrap.DoUpdateQuery("UPDATE FolderNotifStamps SET ReminderLastDoneStamp=" & UpdateStamp & " " & MyEmailText)
                        Else
                            MyEmailText = "INSERT INTO FolderNotifStamps (InstID,ReminderClass,ReminderType,ReminderTime,ReminderLastDoneStamp) VALUES (" & CurrentInstID & "," & FolderNotifStampClass.RecipientNotification & "," & MyCurrentFunctionalFolder.RecipientReminderType & "," & MyCurrentFunctionalFolder.RecipientReminderTime & "," & UpdateStamp & ");"
                            siGlobs.objWrap.DoUpdateQuery(MyEmailText)
                        End If
                    End If
                Next

                If FileBuilder.Length > 0 Then
                    ' Send the email outside the For-Loop because this is the cleanup code after last record
                    MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentRecipUsername, CurrentRecipLoginName, CurrentRecipRealName, CurrentRecipEmail,
                                                                        CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                        CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, RECIPIENT, Nothing, CurrentHTMLFormat), MyErrCode)
                End If
            End If
        End If
        Return MyErrCode
    End Function

    ''' <summary>
    ''' Checks that new files not downloaded within a specified time period
    ''' are eligible for notification.
    ''' </summary>
    ''' <returns>
    ''' If successful, returns <c>40</c>; otherwise, returns <c>20</c>.
    ''' </returns>
    Private Function DoNoDownloadNotifications() As Integer
        Dim MyReadSQL As String                             '//The main SQL query string.
        Dim FolderList As ADORecordset = Nothing            '//The main query's result recordset.
        ' Here UpdateStamp is only the reference time for the age thresholds; nothing in this pass
        ' stores it.
        Dim UpdateStamp As String = siGlobs.objWrap.NiceNow '//String with current timestamp
        Dim CurrentInstID As String = String.Empty          '//String containing current InstID.
        Dim CurrentInstName As String = String.Empty        '//String containing current Instname
        Dim CurrentInstBaseURL As String = String.Empty     '//String containing current Baseurl
        Dim CurrentInstNoteSig As String = String.Empty     '//String containing current Note Sig (for new logins).
        Dim CurrentInstReplyEmail As String = String.Empty  '//String containing current Instrepleasemail
        Dim CurrentEmailFlags As Integer = 0                '//Integer containing the current bit coded options
        Dim CurrentInstStylesheet As String = String.Empty  '//The inst's Stylesheet
        Dim CurrentUploadUsername As String = String.Empty  '//String containing current section's Loginname.
        Dim CurrentUploadLoginName As String = String.Empty '//The sender's Username
        Dim CurrentUploadRealName As String = String.Empty  '//The sender's Real Name
        Dim CurrentUploadEmail As String = String.Empty     '//Current Email to Send notification (lastname order)
        Dim CurrentUploadFormat As Integer = 1              '//Email user formats (1=HTML, 2=Text)
        ' The integer 1 converts to True.
        Dim CurrentHTMLFormat As Boolean = 1                '//Boolean with values as True, False, and Nothing
        Dim MyFolderPath As String                          '//Folderpath as read from Files table
        Dim UnalarmedFilesCount As Integer = 0              '// integer to monitor the number of files being added to an email notification in DoSenderNotifications
        Dim FileBuilder As New StringBuilder                '//Class with fast appending to a string variable
        Dim MyErrCode As Integer = 40                       '// Initialize to success condition code
        Dim FolderPathDict As SILDictionary(Of String, List(Of String)) = Nothing ' FolderPathDict is a dictionary of folderpaths to recipients for files on that folderpath.
        Dim MyFolderPathDictKeys As List(Of String) = Nothing    '//Variable to hold list of sorted keys
        Dim FoldersToFolderIDs As New SILDictionary(Of String, SILFolder)(Nothing)                      '// This dictionary is folderpath to folder
        Dim FoldersToFunctionalFolderIDs As New SILDictionary(Of String, SILFolder)(Nothing)      '// dictionary of folder path to functional folder
        Dim BadVirtualFolders As New List(Of String) 'this List has folderpath of known bad virtual paths so we don't look them up against the DB again

        Dim MyCurrentFolder As SILFolder = Nothing '//Folder record loaded when getting the next password for the folder
        Dim MyCurrentFunctionalFolder As SILFolder = Nothing ' the true folder record representing this folder as presented to the user

        ShowMsg(("EmailNotify.DoNoDownloadNotifications: Starting"))

        ' Construct the MyReadSQL.
        MyReadSQL = "SELECT Files.ID AS FileID,Files.OriginalFileTypeID,Files.OriginalFilename,Files.FileSize,Files.UploadStamp,Files.UploadComment," &
                    "Files.UploadIntegrity,Files.CScanName,Files.CScanID,Files.DLPViolation,Files.DLPMetaData,CAST(FORMAT(Files.FileSize,0) AS CHAR) AS NiceFileSize," &
                    "Institutions.ID AS InstID,Institutions.Name AS InstName,Institutions.BaseURL,Institutions.NoteSig,Institutions.FormResponseEmail,Institutions.EmailNoteFlags,Schemes.Stylesheet," &
                    "Users.Username AS UploadUsername,Users.LoginName AS UploadUserLoginName,Users.RealName AS UploadUserRealName,Users.Email AS UploadUserEmail," &
                    "Users.EmailFormat AS UploadUserEmailFormat,Users.LangUser AS UploadUserLang," &
                    "Folders.ID AS FolderID,Folders.FolderPath,Folders.NoDownloadNotificationType,Folders.NoDownloadNotificationTime,Log.VirtualFolderPath " &
                    "FROM Files " &
                    "LEFT JOIN Folders ON Files.FolderID=Folders.ID " &
                    "LEFT JOIN Users ON Files.UploadUsername=Users.Username " &
                    "LEFT JOIN Institutions ON Files.InstID=Institutions.ID " &
                    "LEFT JOIN Schemes ON Institutions.SchemeID=Schemes.ID " &
                    "LEFT JOIN Log ON Files.ID=Log.FileID AND Log.Action='" & AuditLogActions.GetActionString(AuditLogActions.File.UploadFile) & "' " &
                    "WHERE Folders.FolderType IN (" & CInt(FolderTypes.Drop) & "," & CInt(FolderTypes.AccessOnly) & ") AND " &
                    "Folders.NoDownloadNotificationType != " & CStr(ReminderTimeTypes.Off) & " AND (Files.MiscBitField & " & CDbl(FileFlag.NoDownloadNotifyEligible) & ") > 0 AND " &
                    "Files.Deleted=" & FileDeletedFlag.NotDeleted & " AND ((Folders.NoDownloadNotificationType=" & ReminderTimeTypes.Days & " AND Files.UploadStamp < (TIMESTAMPADD(Day, -Folders.NoDownloadNotificationTime, " & UpdateStamp & "))) OR " &
                                                                           "(Folders.NoDownloadNotificationType=" & ReminderTimeTypes.Hours & " AND Files.UploadStamp < (TIMESTAMPADD(Hour, -Folders.NoDownloadNotificationTime, " & UpdateStamp & "))) OR " &
                                                                           "(Folders.NoDownloadNotificationType=" & ReminderTimeTypes.Minutes & " AND Files.UploadStamp < (TIMESTAMPADD(Minute, -Folders.NoDownloadNotificationTime, " & UpdateStamp & ")))) AND " &
                    "Users.ReceivesNotification > 0 AND Users.Email != '' AND Users.Status='active' AND Users.Deleted=" & UserDeletedFlag.NotDeleted & " " &
                    "ORDER BY Files.InstID,Users.Username,Folders.FolderPath,Files.OriginalFilename;"
        ' Selects files in Drop or AccessOnly folders whose NoDownloadNotificationType is not Off.
        ' The files must still carry the NoDownloadNotifyEligible bit, must not be deleted, and
        ' must be older than NoDownloadNotificationTime in the unit the type names (days, hours or
        ' minutes). With type Hours and time 24, a file qualifies once its UploadStamp is more
        ' than 24 hours before UpdateStamp. A type other than Off, Days, Hours or Minutes matches
        ' none of the three branches, so such folders yield no rows. The email goes to the
        ' uploader, who must be active, undeleted, have an address and receive notifications.
        siGlobs.objWrap.DoReadQuery(MyReadSQL, FolderList, True, True)
        ' Don't attempt anything if we don't have any potential recipients
        If FolderList Is Nothing OrElse FolderList.EOF Then
            ShowMsg("EmailNotify.DoNoDownloadNotifications: Found 0 notifications")
            Return MyErrCode
        End If

        ShowMsg(("EmailNotify.DoNoDownloadNotifications: Found " & FolderList.RecordCount & " possible notifications"))

        ' Every file read into an email is queued here. After all sends, the eligibility bit is
        ' cleared on these IDs, which stops them matching this query again. This pass writes no
        ' reminder stamps.
        Dim FilesToFlagArray As New List(Of String) 'This List of file ID's to be flagged will be checked after the first pass through all analysis, and the ones which we did actually notify and log will be flagged as notified.

        While Not FolderList.EOF
            ' Groups rows by institution and uploader, with the same flush-before-switch order as
            ' the other passes.
            If Not ((FolderList.Fields("InstID").Value.ToString = CurrentInstID) And (FolderList.Fields("UploadUsername").Value = CurrentUploadUsername)) Then
                ' We are writing this on the standard condition when we have a new user id and a new inst id.
                ' This can be written in all cases and we will use the same xml string for all the people who are receiving
                ' this notification. In other words, this is where we send the Notification emails and pass into the XML
                ' string all the personalization that applies to all users receiving files to be downloaded.
                If Not (FolderPathDict Is Nothing) Then
                    If FolderPathDict.Count > 0 Then
                        'The XML string has been built so now write it to write out the email message.
                        MyFolderPathDictKeys = FolderPathDict.KeysToList
                        MyFolderPathDictKeys.Sort()

                        ' First we have to wrap all our file metadata inside of folder nodes. Once that is
                        ' done we build the final XML string that we will be sending out.
                        UnalarmedFilesCount = 0
                        For Each MyKey As String In MyFolderPathDictKeys
                            If FolderPathDict(MyKey).Count > 0 Then
                                MyCurrentFolder = FoldersToFolderIDs.Item(MyKey)
                                MyCurrentFunctionalFolder = FoldersToFunctionalFolderIDs.Item(MyKey)

                                ' This pass adds NoDownloadNotificationType and
                                ' NoDownloadNotificationTime attributes, taken from the functional
                                ' folder, to each Folder element.
                                FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID & IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) & """ Path=""" & MyKey & """ NoDownloadNotificationType=""" & MyCurrentFunctionalFolder.NoDownloadNotificationType & """ NoDownloadNotificationTime=""" & MyCurrentFunctionalFolder.NoDownloadNotificationTime & """>")
                                For Each MyValue As String In FolderPathDict.Item(MyKey)
                                    If UnalarmedFilesCount >= 1100 Then
                                        FileBuilder.Append("</Folder>")
                                        MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentUploadUsername, CurrentUploadLoginName, CurrentUploadRealName, CurrentUploadEmail,
                                                                                            CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                                            CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, NODOWNLOAD, Nothing, CurrentHTMLFormat), MyErrCode)
                                        UnalarmedFilesCount = 0
                                        FileBuilder.Remove(0, FileBuilder.Length)
                                        FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID & IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) & """ Path=""" & MyKey & """ NoDownloadNotificationType=""" & MyCurrentFunctionalFolder.NoDownloadNotificationType & """ NoDownloadNotificationTime=""" & MyCurrentFunctionalFolder.NoDownloadNotificationTime & """>")
                                    End If
                                    FileBuilder.Append(MyValue)
                                    UnalarmedFilesCount += 1
                                Next

                                'Append the ending tag for the leaf node
                                FileBuilder.Append("</Folder>")
                                'No point in stamping a Folder for having sent a comprehensive notification
                            End If
                        Next
                        If FileBuilder.Length > 0 Then
                            MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentUploadUsername, CurrentUploadLoginName, CurrentUploadRealName, CurrentUploadEmail,
                                                                                CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                                CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, NODOWNLOAD, Nothing, CurrentHTMLFormat), MyErrCode)
                        End If
                    End If
                End If
                'Always Re initialize the Dictionary of folderpaths with their file lists with each new instid/emailaddress combination
                FolderPathDict = New SILDictionary(Of String, List(Of String))(Nothing)
                UnalarmedFilesCount = 0
                FileBuilder.Remove(0, FileBuilder.Length)

                If FolderList.Fields("InstID").Value.ToString <> CurrentInstID Then
                    CurrentInstID = CStr(FolderList.Fields("InstID").Value)
                    CurrentInstName = CStr(FolderList.Fields("InstName").Value)
                    CurrentInstBaseURL = siGlobs.objUtility.GetURLHuman(CStr(FolderList.Fields("BaseURL").Value))
                    CurrentInstNoteSig = CStr(FolderList.Fields("NoteSig").Value)
                    CurrentInstReplyEmail = FolderList.GetNonNull("FormResponseEmail", "")
                    CurrentEmailFlags = CInt(FolderList.Fields("EmailNoteFlags").Value)
                    CurrentInstStylesheet = FolderList.GetNonNull("Stylesheet", "")
                    siGlobs.objUser.ActAsAutomation(CInt(CurrentInstID)) 'Otherwise we won't be able to get any info below
                End If

                '// This is now the sender info
                CurrentUploadUsername = CStr(FolderList.Fields("UploadUsername").Value)
                CurrentUploadLoginName = CStr(FolderList.Fields("UploadUserLoginName").Value)
                CurrentUploadRealName = CStr(FolderList.Fields("UploadUserRealName").Value)
                CurrentUploadEmail = CStr(FolderList.Fields("UploadUserEmail").Value)

                CurrentUploadFormat = CInt(FolderList.Fields("UploadUserEmailFormat").Value)
                Select Case CurrentUploadFormat
                    Case EmailFormat.HTML
                        CurrentHTMLFormat = True
                    Case EmailFormat.Text
                        CurrentHTMLFormat = False
                End Select

                ' The language is set per uploader, after the previous uploader's email has been
                ' sent.
                siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(CStr(FolderList.Fields("UploadUserLang").Value)))
                CurrentInstNoteSig = siGlobs.objUtility.GetSubstrForLang(SILDBWrap.MakeNonNull(FolderList.Fields("NoteSig").Value)) 'substitute languages for nolangmarkers
                CurrentInstNoteSig = SILUtility.ProcessSingleMacro(CurrentInstNoteSig, "ORGNAME", CurrentInstName)
            End If

            ' Not only do we need to get the user name and folderpath from the recordset to let the toplevel .ASP
            ' file know who this email is going to, but we also need to set up the sequence of verticle tabs on the email. These are the nodes.
            MyFolderPath = siGlobs.objUtility.NormalizeFolderPath(SILDBWrap.MakeNonNull(FolderList.Fields("VirtualFolderPath").Value), False)   '//Convert the ltl string just read from Files into the Folderpath field to a normalized folderpath
            'If the virtual folirerpath hasn't been initialised, set it to folderpath
            If MyFolderPath = String.Empty OrElse BadVirtualFolders.Contains(MyFolderPath) Then MyFolderPath = CStr(FolderList.Fields("FolderPath").Value)

            'Next convert the possibly virtual folderpath from the Log table into the barefoot hashed real folderpath
            MyCurrentFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(MyFolderPath, True, "")

            ' Track each failure to figure out the requested VirtualFolderPath
            If MyCurrentFolder Is Nothing Then
                BadVirtualFolders.Add(MyFolderPath)
                MyFolderPath = CStr(FolderList.Fields("FolderPath").Value)
                MyCurrentFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(MyFolderPath, True, "")
            End If

            If Not FolderPathDict.ContainsKey(MyFolderPath) Then
                If Not FoldersToFolderIDs.ContainsKey(MyFolderPath) Then
                    If Not FoldersToFunctionalFolderIDs.ContainsKey(MyFolderPath) Then
                        FoldersToFunctionalFolderIDs.Add(MyFolderPath, siGlobs.objEngine.folderEngine.FolderGetFunctional(MyCurrentFolder))
                    End If
                    ' Check if we just got this path from the Log table
                    If MyCurrentFolder.Path <> MyFolderPath Then
                        ' Yes, this path is from the Log so synthesize PathHash and override what was read from the Folders table
                        MyCurrentFolder.PathHash = siGlobs.objEngine.folderEngine.FolderMakePathHash(MyFolderPath)
                    End If
                    'What we need to pass to NotificationURLToken is a real folderID
                    FoldersToFolderIDs.Add(MyFolderPath, MyCurrentFolder)
                End If
                FolderPathDict.Add(MyFolderPath, New List(Of String))
            End If
            Dim MyFolderPathDictValue = FolderPathDict.Item(MyFolderPath)
            MyFolderPathDictValue.Add(SILUtility.MakeTag("File",
			        SILUtility.MakeTag("ID", FolderList.Fields("FileID").Value) &
			        SILUtility.MakeTag("OriginalFileName", IIf(FolderList.Fields("OriginalFileTypeID").Value = FileType.WebPost, "(WebPost)", SILDBWrap.MakeNonNull(FolderList.Fields("OriginalFilename").Value))) &
			        SILUtility.MakeTag("UploadUserRealName", IIf(FolderList.Fields("OriginalFileTypeID").Value = FileType.WebPost, "(Anonymous)", SILDBWrap.MakeNonNull(FolderList.Fields("UploadUserRealName").Value))) &
			        SILUtility.MakeTag("FileSize", FolderList.Fields("FileSize").Value) &
			        SILUtility.MakeTag("NiceFileSize", FolderList.Fields("NiceFileSize").Value) &
			        SILUtility.MakeTag("UploadStamp", FolderList.Fields("UploadStamp").ToString) &
			        SILUtility.MakeTag("UploadComment", siGlobs.objUtility.DBFieldDecrypt(SILDBWrap.MakeNonNull(FolderList.Fields("UploadComment").Value))) &
			        SILUtility.MakeTag("UploadIntegrity", FolderList.Fields("UploadIntegrity").Value) &
			        SILUtility.MakeTag("FolderID", FolderList.Fields("FolderID").Value) &
			        SILUtility.MakeTag("FolderPath", FolderList.Fields("FolderPath").Value) &
			        SILUtility.MakeTag("DLPViolation", SILDBWrap.MakeNonNull(FolderList.Fields("DLPViolation").Value)) &
			        SILUtility.MakeTag("DLPMetaData", FolderList.Fields("DLPMetaData").Value) &
			        SILUtility.MakeTag("UploadCScanName", SILDBWrap.MakeNonNull(FolderList.Fields("CScanName").Value)) &
			        SILUtility.MakeTag("UploadCScanID", SILDBWrap.MakeNonNull(FolderList.Fields("CScanID").Value))))

            ' Added for every row, including duplicates from the Log join; GetDistinctList removes
            ' them before the update.
            FilesToFlagArray.Add(CStr(FolderList.Fields("FileID").Value))

            ' Process the record.
            FolderList.MoveNext()
        End While
        'At the end we need to account for the user, etc. on the last record
        'test to make sure there actually is a FolderList dictionary
        If Not (FolderPathDict Is Nothing) Then
            If FolderPathDict.Count > 0 Then
                'The XML string has been built so now write it to write out the email message.
                MyFolderPathDictKeys = FolderPathDict.KeysToList
                MyFolderPathDictKeys.Sort()

                UnalarmedFilesCount = 0
                'First we have to wrap all our file info inside of folder nodes.
                For Each MyKey As String In MyFolderPathDictKeys
                    If FolderPathDict(MyKey).Count > 0 Then
                        MyCurrentFolder = FoldersToFolderIDs.Item(MyKey)
                        MyCurrentFunctionalFolder = FoldersToFunctionalFolderIDs.Item(MyKey)

                        FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID & IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) & """ Path=""" & MyKey & """ NoDownloadNotificationType=""" & MyCurrentFunctionalFolder.NoDownloadNotificationType & """ NoDownloadNotificationTime=""" & MyCurrentFunctionalFolder.NoDownloadNotificationTime & """>")
                        For Each MyValue As String In FolderPathDict.Item(MyKey)
                            If UnalarmedFilesCount >= 1100 Then
                                FileBuilder.Append("</Folder>")
                                MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentUploadUsername, CurrentUploadLoginName, CurrentUploadRealName, CurrentUploadEmail,
                                                                                    CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                                    CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, NODOWNLOAD, Nothing, CurrentHTMLFormat), MyErrCode)
                                UnalarmedFilesCount = 0
                                FileBuilder.Remove(0, FileBuilder.Length)
                                FileBuilder.Append("<Folder ID=""" & MyCurrentFolder.ID & IIf(MyCurrentFolder.PathHash = String.Empty, String.Empty, "-" & MyCurrentFolder.PathHash) & """ Path=""" & MyKey & """ NoDownloadNotificationType=""" & MyCurrentFunctionalFolder.NoDownloadNotificationType & """ NoDownloadNotificationTime=""" & MyCurrentFunctionalFolder.NoDownloadNotificationTime & """>")
                            End If
                            FileBuilder.Append(MyValue)
                            UnalarmedFilesCount += 1
                        Next

                        'Append the ending tag for the leaf node
                        FileBuilder.Append("</Folder>")
                        'No point in stamping a Folder for having sent a comprehensive notification
                    End If
                Next

                If FileBuilder.Length > 0 Then
                    ' Send the email outside the For-Loop because this is the cleanup code after last record
                    MyErrCode = siGlobs.objUtility.WorseOf(SendTheEmail(CurrentUploadUsername, CurrentUploadLoginName, CurrentUploadRealName, CurrentUploadEmail,
                                                                        CurrentInstID, CurrentInstName, CurrentInstBaseURL, CurrentInstNoteSig,
                                                                        CurrentInstReplyEmail, CurrentEmailFlags, CurrentInstStylesheet, CStr(UnalarmedFilesCount), FileBuilder.ToString, NODOWNLOAD, Nothing, CurrentHTMLFormat), MyErrCode)
                End If
            End If
        End If

        ' Removes duplicate IDs so that each file appears once in the update statements.
        FilesToFlagArray = SILUtility.GetDistinctList(FilesToFlagArray)
        ' The capacity is only a starting size; the StringBuilder grows if the text runs longer.
        Dim FlagSQL As New StringBuilder(80 + FilesToFlagArray.Count * 6) 'guesstimating average file ID length to 5 digits
        ' ANDing with Integer.MaxValue minus the flag clears that flag and keeps the other low 31
        ' bits, as long as the flag is a single bit. With a flag of 8 the mask is 2147483639, and
        ' a field of 13 becomes 5.
        FlagSQL.Append("UPDATE files SET MiscBitField=(MiscBitField & " & CDbl(Integer.MaxValue - FileFlag.NoDownloadNotifyEligible) & ") WHERE ID IN ")
        ' IDs go out in groups of UPDATE_LIMIT, and the IIf sizes the last group to the remainder.
        ' For example, 2500 IDs give three statements covering 1000, 1000 and 500 IDs.
        For iCtr As Integer = 0 To FilesToFlagArray.Count - 1 Step UPDATE_LIMIT
            ' A failed group is logged and the pass result is worsened with 20, but the remaining
            ' groups still run. Files in the failed group keep the eligibility bit and match the
            ' query again on the next run.
            If Not siGlobs.objWrap.DoUpdateQuery(FlagSQL.ToString & "(" & SILUtility.ListJoin(FilesToFlagArray.GetRange(iCtr, IIf((FilesToFlagArray.Count - iCtr) >= UPDATE_LIMIT, UPDATE_LIMIT, (FilesToFlagArray.Count - iCtr))), ",") & ")") Then
                MyMsg = "EmailNotify.DoNoDownloadNotifications: Error updating files table"
                ShowMsg(MyMsg, LogLev.Error)
                MyErrCode = siGlobs.objUtility.WorseOf(MyErrCode, 20)
            End If
        Next
        Return MyErrCode

    End Function

End Module

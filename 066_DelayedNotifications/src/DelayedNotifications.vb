' Runs as a console job that emails each sender a digest of read and download events on their
' packages that were recorded before a cutoff time, then clears those events from the
' delayednotifications table. Main sets up logging and globals and calls ReadAddresses.
' ReadAddresses finds each recipient and calls ReadMessages, which nests the XML from
' ReadNotifications for each package, and then sends one email per user. Every query shares the
' module-level cutoffDate and the errcode status, so an error deep in a query is visible to the
' outer loop. The text, HTML and link builders read the cur* fields that ReadInstInformation
' fills.
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data

Imports System.Text
Imports System.Console
Imports System.IO.File
Imports ValvoVex.DMZ.Shared.Const
Imports ValvoVex.DMZ.Shared
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.Data

Module DelayedNotifications
    Private _logger As ValvoVex.DMZ.Core.IApplicationLogger

    Private siGlobs As ValvoVex.DMZ.ClassLib.SILGlobals

    Const ModName As String = "DelayedNotifications"
    Dim SQL As String
    Dim errcode As Integer

    ''' <summary>
    ''' Institution details are cached here by ReadInstInformation and read by MakeTextMsg,
    ''' MakeHtmlMsg and MakeAttachmentHistoryLink. Each lookup resets them first, so they hold only
    ''' the most recently read institution.
    ''' </summary>
    Dim curInstID As String = String.Empty, curInstName As String = String.Empty, curInstBaseURL As String = String.Empty, curInstNoteSig As String = String.Empty, curInstEmailFromAddr As String = String.Empty
    Dim curInstEmailNoteFlags As Integer = 0
    Dim curStylesheet As String = ""
    Dim curFolderPath As String = String.Empty
    ''' <summary>
    ''' This is overwritten on each row in ReadNotificationsText, so after that function it holds
    ''' the type of the last row read.
    ''' </summary>
    Dim CurrentFileTypeID As String = String.Empty

    ''' <summary>
    ''' The time is taken once, when the module initializes. Every query and the final delete
    ''' compare against this same instant.
    ''' </summary>
    Dim dt As DateTime = DateTime.Now

    Dim cutoffDate As String = String.Empty
    Dim MyMsg, RootDir, RegFromAddress, RegsiLockURL As String
    ''' <summary>
    ''' Each sent email adds to exactly one of these three counters. Main resets them to zero before
    ''' the run and uses them to pick the final status message.
    ''' </summary>
    Dim TotalEmails, ProblemEmails, SkippedEmails As String
    Dim TotalArchived As Long = 0, TotalDeleted As Long = 0

    ''' <summary>
    ''' Returns the run status, where 40 is the value Main treats as success. An early return skips
    ''' RemoveDelayedNotifications, which leaves the rows in the table for a later run.
    ''' </summary>
    Function ReadAddresses() As Integer
        Dim sqlQ As String = ""
        Dim rs As ValvoVex.DMZ.Core.ADORecordset = Nothing
        Dim subject As String = ""

        Dim notificationXml As String = ""
        Dim NoteTo As String = ""


        Dim sb As System.Text.StringBuilder = Nothing
        ' The cutoff is formatted once and then spliced into every query and the delete. Rows
        ' added after dt are therefore neither reported nor deleted by this run.
        cutoffDate = siGlobs.objWrap.FormatDateTime(dt, False)

        ShowMsg("Starting Delayed Notifications", ValvoVex.DMZ.Core.LogLev.Diagnostic)
        ' The UNION gathers both the uploader and the actual sender of each pending package, per
        ' institution, and GROUP BY with UNION removes duplicates. Only active, non-deleted users
        ' who have an email address and have notifications enabled are kept. Ordering by InstID
        ' groups users of the same institution together.
        sqlQ = "SELECT dn.Username,users.LoginName,users.RealName,users.Email,users.EmailFormat,users.LangUser," &
            "dn.InstID,institutions.NoteSig " &
            "FROM ((SELECT files.UploadUsername AS Username,files.InstID " &
            "FROM delayednotifications LEFT JOIN files ON delayednotifications.MessageID=files.ID " &
            "WHERE delayednotifications.NotificationDate < " & cutoffDate & " " &
            "GROUP BY files.UploadUsername,files.InstID) " &
            "UNION " &
            "(SELECT files.ActualSender AS Username,files.InstID " &
            "FROM delayednotifications LEFT JOIN files ON delayednotifications.MessageID=files.ID " &
            "WHERE delayednotifications.NotificationDate < " & cutoffDate & " AND files.ActualSender IS NOT NULL " &
            "GROUP BY files.ActualSender,files.InstID)) AS dn " &
            "LEFT JOIN users ON dn.Username=users.Username LEFT JOIN institutions ON dn.InstID=institutions.ID " &
            "WHERE users.ReceivesNotification > 0 AND users.Email != '' AND users.Status='active' AND " &
            "users.Deleted=" & 0 & " ORDER BY dn.InstID,dn.Username"
        siGlobs.objWrap.DoReadQuery(sqlQ, rs)
        Do Until rs.EOF
            ' The institution context is switched only when the row's InstID differs from the
            ' current one. Because of the InstID ordering, this normally happens once per
            ' institution.
            If Not (rs("InstID").Value = siGlobs.objUser.InstID) Then
                siGlobs.objUser.ActAsAutomation(rs("InstID").Value)
            End If
            'Switch to user's language
            siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(rs("LangUser").Value))

            ' The signature is resolved for the current language, and its ORGNAME macro is
            ' replaced with the institution name before the note is built.
            siGlobs.objUser.Org.NoteSig = ValvoVex.DMZ.ClassLib.SILUtility.ProcessSingleMacro(siGlobs.objUtility.GetSubstrForLang(ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(rs("NoteSig").Value)), "ORGNAME", siGlobs.objUser.InstName)
            ' create the note...
            sb = New StringBuilder

            sb.Append(ReadMessages(rs("Username").Value))
            ' errcode is the shared module status that the last query inside ReadMessages or
            ' ReadNotifications set. The string returned by ReadMessages is not used as a status.
            If errcode <> 40 Then Return errcode
            ' A user with no matching packages produces an empty builder and is sent no email.
            If sb.Length > 0 Then
                subject = siGlobs.objI11N.GetMsg(70016)
                notificationXml = ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("root",
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("MyUsername", rs("Username").Value),
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("MyLoginName", rs("LoginName").Value),
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("URLEncodeUserLoginName", System.Web.HttpUtility.UrlEncode(rs("LoginName").Value)),
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("MyRealName", rs("RealName").Value),
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("InstID", siGlobs.objUser.InstID),
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("InstName", siGlobs.objUser.InstName),
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("siLockURL", siGlobs.objUtility.GetURLHuman(siGlobs.objUser.InstBaseURL)),
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("NoteSig", siGlobs.objUser.InstNoteSig),
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("MsgFolderID", siGlobs.objUser.InstMessagesFolderID),
                        siGlobs.objEngine.MakeEmailNoteFlagsXML(siGlobs.objUser.InstEmailNoteFlags),
                        sb.ToString
                    )

                ' send mail
                Dim emailID As Integer
                Dim outEmailBody As String = String.Empty
                ' An EmailFormat of 1 selects template argument 41; any other format selects 40.
                ' All other arguments are the same in both calls.
                If rs("EmailFormat").Value = 1 Then
                    siGlobs.objEngine.SendNotification(
                        notificationXml,
                        41,
                        siGlobs.objUser.InstStylesheetFile,
                        rs("Username").Value,
                        rs("Email").Value,
                        siGlobs.objUser.InstFormResponseEmail,
                        subject, rs("EmailFormat").Value, String.Empty, "iconpkg1.png", "iconintegok.png", "iconintegok.png", emailID, outEmailBody
                    )
                Else
                    siGlobs.objEngine.SendNotification(
                        notificationXml,
                        40,
                        siGlobs.objUser.InstStylesheetFile,
                        rs("Username").Value,
                        rs("Email").Value,
                        siGlobs.objUser.InstFormResponseEmail,
                        subject, rs("EmailFormat").Value, String.Empty, "iconpkg1.png", "iconintegok.png", "iconintegok.png", emailID, outEmailBody
                    )
                End If

                ' emailID is the result code returned by SendNotification. 0 counts as sent, 3510
                ' counts as skipped, and any other value counts as a problem.
                If emailID = 0 Then TotalEmails = TotalEmails + 1
                If emailID = 3510 Then SkippedEmails = SkippedEmails + 1
                If emailID <> 0 AndAlso emailID <> 3510 Then ProblemEmails = ProblemEmails + 1

                ' add entry in audit log
                Dim xmlDoc As System.Xml.XmlDocument = ValvoVex.DMZ.Core.Xml.GetSafeNonValidatingXmlDocumentFromString(notificationXml)

                ' The Package elements are direct children of root because the builder's text was
                ' appended as root's last content. The loop therefore writes one audit entry per
                ' package in the email.
                For Each PackageElem As System.Xml.XmlElement In xmlDoc.DocumentElement.SelectNodes("Package")
                    Select Case emailID
                        Case 0
                            ' A successful send is logged with status 0. A failed send is logged
                            ' with 3500 and the returned body text, and a skipped send writes no
                            ' audit entry.
                            siGlobs.objEngine.LogAuditLong(ValvoVex.DMZ.Core.AuditLogActions.File.FileDeliveredToRecipient, siGlobs.objUser.InstID, "Automation", "", "", PackageElem.SelectSingleNode("ID").InnerText, "", rs("Username").Value, rs("RealName").Value, "",
                                                   0, rs("Username").Value, rs("Email").Value, "sender", 21, "", "", "", "", 0, "", "", "", "")
                        Case 3510
                            ' Skipped
                        Case Else
                            siGlobs.objEngine.LogAuditLong(ValvoVex.DMZ.Core.AuditLogActions.File.FileDeliveredToRecipient, siGlobs.objUser.InstID, "Automation", "", "", PackageElem.SelectSingleNode("ID").InnerText, "", rs("Username").Value, rs("RealName").Value, "",
                                                   3500, rs("Username").Value, rs("Email").Value, "sender", 21, outEmailBody, "", "", "", 0, "", "", "", "")
                            ' Each failed package is also logged separately through SignalError,
                            ' so one failed email can raise several messages.
                            MyMsg = "Error sending email to: " & rs("Email").Value & " for package: " & PackageElem.SelectSingleNode("ID").InnerText & " at Inst: " & siGlobs.objUser.InstNoteSig & "; " & outEmailBody
                            SignalError(MyMsg)
                    End Select
                Next
            End If
            rs.MoveNext()
        Loop
        ' Runs after every user has been processed and whatever the send results were. Rows whose
        ' email failed, or whose sender was filtered out above, are removed too and are not
        ' retried. ReadAddresses returns the status left after this step.
        RemoveDelayedNotifications()
        Return errcode
    End Function

    ''' <summary>
    ''' The delete uses the same cutoff as the reads, so only rows that could have been reported are
    ''' removed. A failure does not overwrite errcode; it is merged with 10 through WorseOf.
    ''' </summary>
    Sub RemoveDelayedNotifications()
        Dim sqlQ As String = "DELETE FROM delayednotifications WHERE NotificationDate < " & cutoffDate
        If Not siGlobs.objWrap.DoUpdateQuery(sqlQ) Then
            ShowMsg("Error deleting entries from delayednotifications table", ValvoVex.DMZ.Core.LogLev.Err)
            errcode = siGlobs.objUtility.WorseOf(10, errcode)
        End If

    End Sub
    ''' <summary>
    ''' Builds the Package elements for every pending package that Username uploaded or actually
    ''' sent, oldest upload first. Each package carries its Events from ReadNotifications.
    ''' </summary>
    Function ReadMessages(ByVal Username As String) As String
        Dim SQL As String = ""
        Dim sqlQ As String = ""
        Dim rs As ValvoVex.DMZ.Core.ADORecordset = Nothing

        Dim MessageID, MessageSubj, MailboxOwner As String
        Dim xmlsb As System.Text.StringBuilder = New StringBuilder

        Dim dn As String = ""
        dn = "dn."

        ' The dn subquery lists each pending MessageID once, even when it has many notification
        ' rows. Quotes in Username are doubled before being placed inside the string literal.
        SQL = "SELECT " & dn & "MessageID,files.UploadComment,files.UploadStamp,files.DLPViolation," & _
            "files.UploadUsername AS MailboxOwner " & _
            "FROM (SELECT DISTINCT MessageID FROM delayednotifications " & _
            "WHERE NotificationDate < " & cutoffDate & ") AS dn " & _
            "LEFT JOIN files ON " & dn & "MessageID=files.ID " & _
            "WHERE (files.UploadUsername='" & Strings.Replace(Username, "'", "''") & "' OR files.ActualSender='" & Strings.Replace(Username, "'", "''") & "') " & _
            "ORDER BY files.UploadStamp ASC"
        ' IIf maps the query result to 40 on success or 20 on failure, and stores it in the shared
        ' errcode that ReadAddresses checks.
        errcode = IIf(siGlobs.objWrap.DoReadQuery(SQL, rs), 40, 20)
        If errcode <> 40 Then Return errcode
        Do Until rs.EOF


            MessageID = rs("MessageID").Value
            ' The package subject is stored encrypted and is decrypted before it goes into the
            ' XML.
            MessageSubj = siGlobs.objUtility.DBFieldDecrypt(rs("UploadComment").Value)

            MailboxOwner = rs("MailboxOwner").Value

            ShowMsg("Reading notifications for package ID " & MessageID, ValvoVex.DMZ.Core.LogLev.Diagnostic)

            xmlsb.Append(ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("Package",
                ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("ID", MessageID),
                ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("Subject", MessageSubj),
                ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("DLPViolation", ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(rs("DLPViolation").Value)),
                 ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("SendStamp", rs("UploadStamp").Value),
                ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("MailboxOwner", MailboxOwner),
                ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("Events", ReadNotifications(MessageID, MailboxOwner))
                ))

            rs.MoveNext()
        Loop

        Return xmlsb.ToString

    End Function

    ''' <summary>
    ''' Returns the Event elements for one package, in download-time order, for rows before the
    ''' cutoff. If the package has no rows, the result is an empty string.
    ''' </summary>
    Function ReadNotifications(ByVal MessageID As String, ByVal MailboxOwner As String) As String
        Dim SQL As String = ""
        Dim rs As ValvoVex.DMZ.Core.ADORecordset = Nothing
        Dim xmlsb As System.Text.StringBuilder = New StringBuilder
        SQL = "SELECT dn.Username AS RecipUsername," &
            "recip.RealName AS RecipRealName," &
            "dn.GuestDisplayName AS RecipGuestDisplayName," &
            "dn.Downloaded AS EventStamp," &
            "dn.DetailID AS AttchID," &
            "attch.OriginalFilename AS AttchOriginalFilename," &
            "attch.DLPMetaData AS AttchDLPMetaData," &
            "attch.FileSize AS AttchFileSize," &
            "CAST(FORMAT(attch.FileSize,0) AS CHAR) AS AttchNiceFileSize," &
            "dn.DownloadIntegrity " &
            "FROM delayednotifications AS dn " &
            "LEFT JOIN users AS recip ON dn.Username=recip.Username " &
            "LEFT JOIN files AS attch ON dn.DetailID=attch.ID " &
            "WHERE dn.MessageID='" & Strings.Replace(MessageID, "'", "''") & "' AND dn.NotificationDate < " & cutoffDate & " " &
            "ORDER BY dn.Downloaded"
        errcode = IIf(siGlobs.objWrap.DoReadQuery(SQL, rs), 40, 20)
        If errcode <> 40 Then Return errcode

        If Not rs.EOF Then
            Do Until rs.EOF
                Dim RecipGuestDisplayName As String = ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(rs("RecipGuestDisplayName").Value)
                ' When a guest recipient has no stored display name, "Guest" is used instead.
                If RecipGuestDisplayName = String.Empty Then
                    RecipGuestDisplayName = "Guest"
                End If

                ' A row whose DetailID equals the package ID is a "read" event and gets no
                ' Attachment element. Any other row is a "download" event carrying the
                ' attachment's name, size, DLP metadata and integrity value.
                ValvoVex.DMZ.ClassLib.SILUtility.MakeTag(xmlsb, "Event",
                    ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("Type",
                            IIf(rs("AttchID").Value = MessageID, "read", "download")
                    ),
                    ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("Stamp", rs("EventStamp").Value),
                    ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("MailboxOwner", MailboxOwner),
                    ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("Recipient",
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("Username", rs("RecipUsername").Value),
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("RealName",
                            IIf(rs("RecipUsername").Value = "Guest", RecipGuestDisplayName,
                                                                     ValvoVex.DMZ.ClassLib.SILDBWrap.MakeNonNull(rs("RecipRealName").Value))
                        )
                    ),
                    If(rs("AttchID").Value = MessageID, String.Empty,
                        ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("Attachment",
                            ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("ID", rs("AttchID").Value),
                            ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("OriginalFilename", rs("AttchOriginalFilename").Value),
                            ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("AttDLPMetaData", rs("AttchDLPMetaData").Value),
                            ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("FileSize", rs("AttchFileSize").Value),
                            ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("NiceFileSize", rs("AttchNiceFileSize").Value),
                            ValvoVex.DMZ.ClassLib.SILUtility.MakeTag("DownloadIntegrity", rs("DownloadIntegrity").Value)
                        )
                    )
                )
                rs.MoveNext()
            Loop
        End If
        Return xmlsb.ToString
    End Function


    ''' <summary>
    ''' Builds a plain-text table of download events for one package, sorted by user and time. Each
    ''' column is padded and then cut to a fixed width.
    ''' </summary>
    Function ReadNotificationsText(ByVal MessageID As String, ByVal MessageDesc As String, ByVal InstID As String) As String
        Dim SQL As String = ""
        Dim rs As ValvoVex.DMZ.Core.ADORecordset = Nothing
        ' Forty spaces are appended to every field, so each Substring below always has enough
        ' characters. For example, "bob" becomes 43 characters and is cut to "bob" followed by 17
        ' spaces at width 20, while a 25-character name is truncated to 20.
        Dim spceStr As String = "                                        "
        Dim UserName, FileName, FileSize, Downloaded As String

        SQL = ""
        SQL = SQL & "select distinct dn.UserName, f.OriginalFilename, dn.Downloaded, f.FileSize,CAST(FORMAT(f.FileSize,0) AS CHAR) AS NiceFileSize,f.CurrentFileTypeID "
        SQL = SQL & "from delayednotifications dn, Files f "
        SQL = SQL & "where dn.DetailID = f.ID and NotificationDate < " & cutoffDate & " and "
        SQL = SQL & "dn.MessageID = " & MessageID

        SQL = SQL & " order by UserName, Downloaded "

        siGlobs.objWrap.Connection.EscapeName("Subject")
        errcode = IIf(siGlobs.objWrap.DoReadQuery(SQL, rs), 40, 20)
        If errcode <> 40 Then Return errcode
        Dim comp As String = ""


        comp = vbCrLf

        comp = comp & "Subject: " & MessageDesc
        comp = comp & vbCrLf
        comp = comp & vbTab & "Recipient               "
        comp = comp & "File Name                           "
        comp = comp & "Downloaded                          "
        comp = comp & "Size" & vbCrLf

        Do Until rs.EOF
            UserName = rs("UserName").Value
            FileName = rs("OriginalFilename").Value
            FileSize = rs("NiceFileSize").Value
            CurrentFileTypeID = rs("CurrentFileTypeID").Value
            're-label a delivery receipt
            Downloaded = rs("Downloaded").Value
            ' Rows whose file type is "7" are shown as "Read Receipt" with a blank size instead of
            ' a file name.
            If CurrentFileTypeID = "7" Then
                FileName = "Read Receipt"
                FileSize = ""
            End If
            UserName = UserName & spceStr
            FileName = FileName & spceStr
            FileSize = FileSize & spceStr
            Downloaded = Downloaded & spceStr
            comp = comp & vbTab & UserName.Substring(0, 20)
            comp = comp & vbTab & FileName.Substring(0, 30)
            comp = comp & vbTab & Downloaded.Substring(0, 30)
            comp = comp & vbTab & FileSize.Substring(0, 10) & vbCrLf
            rs.MoveNext()
        Loop

        Return comp
    End Function

    ''' <summary>
    ''' The signature comes from curInstNoteSig, so ReadInstInformation must have run for the right
    ''' institution before this is called.
    ''' </summary>
    Function MakeTextMsg(ByVal msg As String, ByVal instname As String) As String

        MakeTextMsg = "Package Delivery Receipts" + vbLf + msg + vbLf + vbLf
        MakeTextMsg = MakeTextMsg & "You are receiving this email because our records show you sent "
        MakeTextMsg = MakeTextMsg & "these packages, and requested delivery receipts. " & vbLf & vbLf
        MakeTextMsg = MakeTextMsg & "Regards," & vbLf
        MakeTextMsg = MakeTextMsg & curInstNoteSig

    End Function

    ''' <summary>
    ''' The style rules colour rows of a table with id playlist grey, and odd rows white, so that
    ''' table is expected inside msg. As in MakeTextMsg, the signature comes from curInstNoteSig.
    ''' </summary>
    Function MakeHtmlMsg(ByVal msg As String, ByVal instname As String, ByVal msgid As String, ByVal instid As String) As String

        MakeHtmlMsg = "<html><head>"
        MakeHtmlMsg = MakeHtmlMsg & "<style type='text/css'>"
        MakeHtmlMsg = MakeHtmlMsg & "#playlist tbody tr td {"
        MakeHtmlMsg = MakeHtmlMsg & "background-color: #eee;"
        MakeHtmlMsg = MakeHtmlMsg & "}"
        MakeHtmlMsg = MakeHtmlMsg & "#playlist tbody tr.odd  td {"
        MakeHtmlMsg = MakeHtmlMsg & "background-color: #fff;"
        MakeHtmlMsg = MakeHtmlMsg & "}"
        MakeHtmlMsg = MakeHtmlMsg & "</style>"
        MakeHtmlMsg = MakeHtmlMsg & "</head><body>"
        MakeHtmlMsg = MakeHtmlMsg & "<div class='textbig'>"
        MakeHtmlMsg = MakeHtmlMsg & "<img src='cid:[**IMG1ID**]' alt='' align='bottom'/> "
        MakeHtmlMsg = MakeHtmlMsg & "&#160;Package Delivery Receipts"
        MakeHtmlMsg = MakeHtmlMsg & "</div>"
        MakeHtmlMsg = MakeHtmlMsg & msg

        MakeHtmlMsg = MakeHtmlMsg & "You are receiving this email because our records show you sent "
        MakeHtmlMsg = MakeHtmlMsg & "these packages, and requested delivery receipts. "
        MakeHtmlMsg = MakeHtmlMsg & "<br/><br/>"
        MakeHtmlMsg = MakeHtmlMsg & "Please click on a package subject to view its complete history. "
        MakeHtmlMsg = MakeHtmlMsg & "You may be prompted to sign on with your username and password before continuing."

        MakeHtmlMsg = MakeHtmlMsg & "<br/><br/>" & "Regards," + "<br/>" + curInstNoteSig
        MakeHtmlMsg = MakeHtmlMsg & "</body></html> "


    End Function

    ''' <summary>
    ''' Returns only the opening anchor tag; the caller must supply the link text and the closing
    ''' tag. The base URL comes from GetURLHuman with an empty argument, not from an institution's
    ''' base URL.
    ''' </summary>
    Function MakeHistoryLink(ByVal instid As String, ByVal msgid As String) As String
        Dim link As String = ""
        MakeHistoryLink = "<a href='" + siGlobs.objUtility.GetURLHuman("") + "/human.aspx?OrgID=" + instid
        MakeHistoryLink = MakeHistoryLink & "&Arg12=msghistory" & "&msghistory"
        MakeHistoryLink = MakeHistoryLink & "&Arg06=" & msgid + "'>"

    End Function

    ''' <summary>
    ''' The folder argument is curFolderPath, so ReadInstInformation must have run first.
    ''' </summary>
    Function MakeAttachmentHistoryLink(ByVal msgid As String) As String
        Dim link As String = ""

        MakeAttachmentHistoryLink = "<a href='" + siGlobs.objUtility.GetURLHuman("")
        MakeAttachmentHistoryLink = MakeAttachmentHistoryLink & "/human.aspx?Arg12=msgattchview&"
        MakeAttachmentHistoryLink = MakeAttachmentHistoryLink & "Arg06=" + curFolderPath & "&Arg07=" & msgid + "'>"

    End Function

    ''' <summary>
    ''' Loads one institution joined with its scheme and with its folder of type 22. If no row
    ''' matches, the cur* fields stay empty but the function still returns 40. A query failure
    ''' returns 20.
    ''' </summary>
    Function ReadInstInformation(ByVal InstID As String) As Object
        Dim sqlQ As String = ""
        Dim rs As ValvoVex.DMZ.Core.ADORecordset = Nothing

        curInstID = String.Empty
        curInstName = String.Empty
        curInstBaseURL = String.Empty
        curInstNoteSig = String.Empty
        curInstEmailFromAddr = String.Empty
        curStylesheet = String.Empty
        curFolderPath = String.Empty
        sqlQ = "select i.id, i.name, i.baseurl, i.notesig, i.formresponseemail, i.EmailNoteFlags, "
        sqlQ = sqlQ & "s.stylesheet, f.id as FolderPath "
        sqlQ = sqlQ & "from institutions i, schemes s, folders f "
        sqlQ = sqlQ & "where i.schemeid = s.id and i.id = f.instid and f.foldertype = 22 and "
        sqlQ = sqlQ & "i.id = " & InstID

        errcode = IIf(siGlobs.objWrap.DoReadQuery(sqlQ, rs), 40, 20)
        If errcode <> 40 Then Return errcode

        ' When more than one folder row matches, each row overwrites the fields, so the last row
        ' wins.
        Do Until rs.EOF
            curInstID = rs("ID").ToString
            curInstName = rs("Name").ToString
            curInstBaseURL = siGlobs.objUtility.GetURLHuman(rs("BaseURL").ToString)
            curInstNoteSig = rs("NoteSig").ToString
            curInstEmailFromAddr = rs("FormResponseEmail").ToString
            curInstEmailNoteFlags = rs("EmailNoteFlags").Value
            curStylesheet = rs.GetNonNull("Stylesheet")
            curFolderPath = rs("FolderPath").ToString

            ' The name is unescaped before being put into the signature, so "A &amp; B" becomes "A
            ' & B".
            curInstName = curInstName.Replace("&amp;", "&")

            ' The signature's [ORGNAME] placeholder is replaced with the institution name after it
            ' has been unescaped.
            curInstNoteSig = curInstNoteSig.Replace("[ORGNAME]", curInstName)
            rs.MoveNext()

        Loop

        Return 40

    End Function

    ''' <summary>
    ''' The console is switched to UTF-8 before the logger writes anything. The logger level is
    ''' whichever is larger, the configured DebugLevel or Diagnostic.
    ''' </summary>
    Sub InitLogger()

        ValvoVex.DMZ.ClassLib.SILUtility.SetConsoleToUTF8()
        Dim settings = (New ValvoVex.DMZ.Core.DefaultConfigurationProvider).GetConfiguration(Of ValvoVex.DMZ.Crosscutting.Contracts.Settings.DebugLogSettings)()
        Dim logger As New ValvoVex.DMZ.Core.SimpleLogger(System.Console.Out, System.Console.Error, New ValvoVex.DMZ.Core.DefaultDateTimeProvider) With
        {
         .Level =
               CType(If(settings.DebugLevel > CInt(ValvoVex.DMZ.Core.LogLev.Diagnostic), settings.DebugLevel, CInt(ValvoVex.DMZ.Core.LogLev.Diagnostic)), ValvoVex.DMZ.Core.LogLev)
        }
        logger.SetStandardPrefixes()
        _logger = logger
    End Sub

    Sub InitArgs()

    End Sub


    ''' <summary>
    ''' Any error raised while assigning the XSL path is ignored, so the path keeps its previous
    ''' value.
    ''' </summary>
    Sub GetRegistrysettings()
        On Error Resume Next
        siGlobs.objUtility.XSLPath = ValvoVex.DMZ.Core.SystemSettings.XSLPathRoot
    End Sub

    ''' <summary>
    ''' Appends the message to a file named ModName plus ".ok", which is written only on a fully
    ''' successful run.
    ''' </summary>
    Sub SignalSuccess(ByVal message As String)
        ValvoVex.DMZ.Core.TechBase.AppendStringToFile(ModName & ".ok", message)
    End Sub

    ''' <summary>
    ''' Each error is written twice, once as a warning and once as an error.
    ''' </summary>
    Sub SignalError(ByVal message As String)
        _logger.Warning(message)
        _logger.Error(message)
    End Sub

    Sub ShowMsg(ByVal message As String, Optional ByVal logLevel As ValvoVex.DMZ.Core.LogLev = ValvoVex.DMZ.Core.LogLev.Diagnostic)
        _logger.LogMessage(logLevel, message)

    End Sub

    ''' <summary>
    ''' The logger must exist before InitGlobals, which receives it. errcode starts at 40 so that a
    ''' run with no recipients, where only RemoveDelayedNotifications can change it, still ends in
    ''' success.
    ''' </summary>
    Sub Main()
        InitLogger()
        InitArgs()
        siGlobs = New ValvoVex.DMZ.ClassLib.SILGlobals
        siGlobs.InitGlobals(_logger)
        siGlobs.InitVariables(False)
        TotalEmails = 0
        SkippedEmails = 0
        ProblemEmails = 0
        errcode = 40
        ' Without a database connection the run stops here, before the cleanup calls at the end.
        If Not siGlobs.DBConnected Then
            MyMsg = String.Format("{0}: Failed to Open Database.", ModName)
            SignalError(MyMsg)
            Exit Sub
        End If

        MyMsg = String.Format("{0} starting. Transfer version {1}", ModName, "13.0.3.41")
        ShowMsg(MyMsg, ValvoVex.DMZ.Core.LogLev.Diagnostic)

        GetRegistrysettings()
        ' English is the starting language. ReadAddresses then switches to each user's own
        ' language.
        siGlobs.objI11N.SetLang("en")
        errcode = ReadAddresses()
        ' A failed status takes priority, then skipped emails, then per-email errors. Only when
        ' none of these occur is the success message logged and the .ok file written.
        If errcode <> 40 Then
            MyMsg = String.Format("{0}: Failed.", ModName)
            SignalError(MyMsg)
        Else
            If SkippedEmails > 0 Then
                MyMsg = String.Format("{0}: {1} Emails Skipped. No SMTP Server configured.", ModName, SkippedEmails)
                SignalError(MyMsg)
            Else
                If ProblemEmails > 0 Then
                    MyMsg = String.Format("{0}: {1} errors out of {2} Emails Sent.", ModName, ProblemEmails, TotalEmails)
                    SignalError(MyMsg)
                Else
                    MyMsg = String.Format("{0}: Complete. {1} Package Delivery Receipts sent.", ModName, TotalEmails)
                    ShowMsg(MyMsg, ValvoVex.DMZ.Core.LogLev.Diagnostic)
                    SignalSuccess(MyMsg)
                End If
            End If
        End If
        ' Cleanup runs after every path that got past the database check, whether or not the run
        ' succeeded.
        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()
    End Sub

End Module

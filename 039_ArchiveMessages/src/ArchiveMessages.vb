' For each institution with messaging enabled, this console job finds expired message, draft and
' template files in the institution's messaging folder. When the institution asks for it, the
' messages and their attachments are first packed into one encrypted zip, which is recorded as a
' new file. The expired files are then deleted along with their database rows, and the job writes
' audit entries and sends delivery-receipt emails. Main sets up logging, globals and the file
' system, then ListInstitutions walks the institution rows and calls ListMessages once for each.
' ListMessages calls MakeArchiveXml to build each message's zip entry and MakeNiceTime to date the
' zip comment. Module fields hold the state shared between these calls: the logger, globals and
' file system set once in Main, MyMsg as the latest status text that audit records pick up, and
' running totals reported at the end.
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.Cryptography
Imports ValvoVex.DMZ.Core.Data
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Crosscutting.Contracts.Settings
Imports ValvoVex.DMZ.Crosscutting.Contracts
Imports ValvoVex.DMZ.Cryptography.Contracts
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.Data
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip

Module ArchiveMessages

#Region " Global Variables "
    ''' <summary>
    ''' Set by InitLogger before anything else runs, because InitGlobals receives it and every
    ''' ShowMsg and SignalError call writes through it.
    ''' </summary>
    Dim _logger As IApplicationLogger
    Dim siGlobs As SILGlobals
    Dim ModName As String
    ''' <summary>
    ''' Module-level query text used by Main; ListMessages declares its own local SQL, which shadows
    ''' this one inside that function.
    ''' </summary>
    Dim SQL As String
    Dim errcode As Integer
    ''' <summary>
    ''' Shared status text. Many steps overwrite it, and the audit calls pass whatever it holds at
    ''' that moment as their message, so the order of assignments decides what each audit entry
    ''' shows.
    ''' </summary>
    Dim MyMsg As String
    ''' <summary>
    ''' Running totals across all institutions; ListMessages adds to them at its end and Main prints
    ''' them in the success message.
    ''' </summary>
    Dim TotalArchived As Long = 0
    Dim TotalDeleted As Long = 0
    Dim RootDir As String
    Dim RegFromAddress As String
    Dim RegsiLockURL As String
    ''' <summary>
    ''' Assigned in Main after the database check and before ListInstitutions runs; every read,
    ''' write and delete of stored files goes through it.
    ''' </summary>
    Dim fs As IFileSystem = Nothing
#End Region


#Region " Registry functions "

    ''' <summary>
    ''' Needs siGlobs to be initialised first, since it reads the URL and sets the XSL path through
    ''' siGlobs.objUtility.
    ''' </summary>
    Public Sub GetRegistrysettings()
        RegsiLockURL = siGlobs.objUtility.GetURLHuman("")
        ' Fallback sender address: ListInstitutions uses it for any institution whose
        ' FormResponseEmail is empty.
        RegFromAddress = RegUtility.GetSILRegValueDef("EmailAddrAutomation")

        RootDir = SystemSettings.FilesBaseDir
        ' When no base directory is configured, a relative path built from two segments with the
        ' platform separator is used instead.
        If RootDir = "" Then RootDir = "ValvoVexDMZ" & IO.Path.DirectorySeparatorChar & "files"

        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot
    End Sub


#End Region


#Region " Delete Messages "

    ''' <summary>
    ''' Processes one institution in three stages. It collects candidate files, optionally writes
    ''' the archive zip, and then deletes whatever is still eligible. Returns "20" only from the
    ''' early exits for a failed query, a missing folder or a failed archive setup, and otherwise
    ''' "40", even when some files were skipped or some deletes failed. The deleteMessages and
    ''' deleteAttachments dictionaries record files kept back from deletion: a False value means the
    ''' file is not in the zip, and True means it is in the zip but its group is only partly
    ''' archived.
    ''' </summary>
    Public Function ListMessages(ByRef InstID As Integer, ByRef InstName As String, ByRef InstBaseURL As String, ByRef InstFromEmail As String, ByRef RawNoteSig As String, ByRef InstStylesheet As String, ByRef DeleteType As String, ByRef DeleteTime As String, ByRef ArchiveMessages As String) As String
        Dim MyPre As String = ModName & ".ListMessages: "
        Dim SQL As String = String.Empty
        Dim TmpRS As ADORecordset = Nothing
        Dim msgRS As ADORecordset = Nothing
        ' Local string named Now holding the database-formatted current time for use inside SQL.
        ' It shadows the built-in Now, which is why the zip code below calls DateAndTime.Now()
        ' explicitly.
        Dim Now As String = siGlobs.objWrap.NiceNow
        Dim Files As SILDictionary(Of String, String)
        Dim ErrStatus As Integer
        Dim TotalMessages As Long = 0
        Dim TotalAttachments As Long = 0
        Dim NumDeleted As Long = 0
        Dim FolderID, FolderPath As String
        Dim MessageID, MessageRS, MessageDeliveryRcpt, MessageSubject, MessageFiletype, UploadUsername, UploadUserLoginName, UploadUserRealname, UploadUserEmail, UploadUserEmailFormat, UploadUserLangUser, ActualUsername, ActualLoginName, ActualRealname, ActualEmail, ActualEmailFormat, ActualLangUser As String
        Dim MessageUploadStamp As Date
        Dim PackagesFolderID, AttUploadStamp, ParentID, ParentFileType As String
        Dim MessageMiscBitField As Boolean
        Dim Messages As New SILDictionary(Of String, SILDictionary(Of String, String))(Nothing)
        Dim Attachments As New SILDictionary(Of String, SILDictionary(Of String, String))(Nothing)
        Dim attList As List(Of String)
        Dim deleteMessages As New SILDictionary(Of String, Boolean)(False)
        Dim deleteAttachments As New SILDictionary(Of String, Boolean)(False)
        Dim deletedMessages As String = String.Empty
        Dim deletedAttachments As String = String.Empty
        ' Becomes False on any zip write failure or on failure to insert the archive's file row.
        ' When False, nothing is deleted for this institution.
        Dim deletesOk As Boolean = True

        MyMsg = String.Empty

#Region "Get Messages to Archive"
        ' Selects expired candidates of file types 7, 9 and 10 (type 10 only when it has no
        ' FolderFile row). A file qualifies when DeleteType equals 2, DeleteTime is positive and
        ' the upload is older than DeleteTime days; e.g. DeleteTime 30 keeps files from the last
        ' 30 days. It also qualifies when its own ExpireAfter hours have passed; e.g. ExpireAfter
        ' 48 expires it 48 hours after upload. The inner GROUP BY removes duplicate IDs caused by
        ' the FolderFile join. Uploader and actual-sender details come from left joins, so missing
        ' users give nulls.
        SQL = String.Format("SELECT f.ID,f.ReadStatus,f.MiscBitField,f.UploadStamp,f.DeliveryRcpt,f.UploadComment AS {6},f.CurrentFileTypeID,f.UploadUsername,upusr.LoginName AS UploadUserLoginName,upusr.Realname AS UploadUserRealname,upusr.Email AS UploadUserEmail,upusr.EmailFormat AS UploadUserEmailFormat,upusr.LangUser AS UploadUserLangUser,actusr.Username AS ActualUsername,actusr.LoginName AS ActualLoginName,actusr.Realname AS ActualRealname,actusr.Email AS ActualEmail,actusr.EmailFormat AS ActualEmailFormat,actusr.LangUser AS ActualLangUser FROM (SELECT Files.ID FROM Files LEFT JOIN FolderFile ON Files.ID=FolderFile.FileID WHERE Files.InstID='{2}' AND (Files.CurrentFileTypeID IN ({3},{4}) OR (Files.CurrentFileTypeID={5} AND FolderFile.InstID IS NULL)) AND (({7}={8} AND {1} > 0 AND Files.UploadStamp < TIMESTAMPADD(DAY,-{1},{0})) OR (Files.ExpireAfter > 0 AND Files.UploadStamp < TIMESTAMPADD(HOUR,-1 * Files.ExpireAfter,{0}))) GROUP BY Files.ID) fids INNER JOIN Files f ON fids.ID = f.ID LEFT JOIN Users upusr ON f.UploadUsername = upusr.Username AND (f.UploadUsername = '{9}' OR upusr.Username IS NOT NULL) LEFT JOIN Users actusr ON f.ActualSender = actusr.Username", _
            Now, _
            DeleteTime, _
            InstID, _
            7, _
            9, _
            10, _
            siGlobs.objWrap.Connection.EscapeName("Subject"), _
            DeleteType, _
            2, _
            "Guest")

        If Not siGlobs.objWrap.DoReadQuery(SQL, TmpRS, True, True) Then
            MyMsg = MyPre & "Error executing message list SQL"
            SignalError(MyMsg) : Return "20"
        ElseIf TmpRS.EOF Then
            ' None
        Else

            ' The folder of type 22 (the "Global Messaging folder" in the error text) is looked up
            ' only once candidates exist; its ID locates both message and attachment files on
            ' disk.
            SQL = "SELECT ID,FolderPath FROM Folders WHERE InstID='" & InstID & "' AND FolderType='" & 22 & "';"
            Files = siGlobs.objWrap.DoReadQueryRow(SQL, True)
            If Files Is Nothing Then
                MyMsg = MyPre & "Error getting Global Messaging folder"
                SignalError(MyMsg) : Return "20"
            Else
                FolderID = Files.Item("ID")
                FolderPath = Files.Item("FolderPath")
            End If

            'Loop through messages
            Do While Not TmpRS.EOF
                MessageID = TmpRS.Item("ID").Value

                ' Child rows of type 31 in the same folder are treated as this message's
                ' attachments; the parent's file type is joined in so later loops can tell
                ' message, draft and template attachments apart.
                SQL = "SELECT Files.ID,Files.OriginalFilename,Files.UploadStamp,Files.ParentID,Files2.CurrentFileTypeID AS ParentFileType" &
                    " FROM Files LEFT JOIN Files AS Files2 ON Files.ParentID=Files2.ID" &
                    " WHERE Files.ParentID='" & MessageID & "' AND Files.FolderID='" & FolderID & "' AND Files.CurrentFileTypeID=" & 31
                If siGlobs.objWrap.DoReadQuery(SQL, msgRS, False, True) Then
                    'Loop through attachments and populate dictionary
                    Do While Not msgRS.EOF
                        ' Attachments are stored before their message is added. If the attachment
                        ' query fails, the message itself is never added, so neither it nor any of
                        ' its attachments is archived or deleted in this run.
                        Attachments.Add(msgRS("ID").Value, siGlobs.objWrap.RSRow2Hashtable(msgRS, True))
                        msgRS.MoveNext()
                    Loop
                    'Populate Messages dictionary
                    Messages.Add(MessageID, siGlobs.objWrap.RSRow2Hashtable(TmpRS, True))
                Else
                    MyMsg = MyPre & "Error executing attachment list SQL. Skipping message file '" & MessageID & "'"
                    SignalError(MyMsg)
                End If
                TmpRS.MoveNext()
            Loop

            ' Only the exact string "1" turns archiving on. Otherwise the zip block is skipped,
            ' deletesOk stays True and every collected file goes straight to deletion.
            If ArchiveMessages = "1" Then
                'Fetch Packages folder (or create a new one if it doesn't already exist)
                SQL = "SELECT ID FROM Folders WHERE InstID='" & InstID & "' AND FolderType='" & 10 & "' AND Name='Packages';"
                PackagesFolderID = siGlobs.objWrap.GetValue(SQL, "ID", False)
                ' An empty lookup result means no Packages folder exists yet, so one is created;
                ' FolderAdd signals failure by returning "0", and that ends this institution with
                ' "20" before any file is touched.
                If PackagesFolderID = "" Then
                    PackagesFolderID = siGlobs.objEngine.folderEngine.FolderAdd("Packages", 1, 10, 31, "", "", False, "0", True, False, False, 2, False)
                    ShowMsg(MyPre & "Creating new message archive folder.", LogLev.DebugVerbose)
                    If PackagesFolderID = "0" Then
                        MyMsg = MyPre & "Error creating new message archive folder: " & siGlobs.objEngine.ErrorDescription
                        SignalError(MyMsg) : Return "20"
                    End If
                End If
                Dim FolderPackgesPath As String = siGlobs.objWrap.GetValue("SELECT FolderPath FROM Folders WHERE ID='" & PackagesFolderID & "'", "FolderPath", False)
                ShowMsg(MyPre & "Archiving enabled. Writing archive to " & FolderPackgesPath & " (" & PackagesFolderID & ")", LogLev.DebugVerbose)
                ' The same new ID names the zip on disk and becomes the primary key of the Files
                ' row inserted after the zip is written.
                Dim NewGUID As String = siGlobs.objEngine.fileEngine.FileMakeNewID
                If NewGUID = "0" Then MyMsg = MyPre & "Error generating new file ID for zip archive" : SignalError(MyMsg) : Return "20"

                Dim pathZip As DataFilePath = New DataFilePath(InstID, CInt(PackagesFolderID), NewGUID)
                Dim now1 As DateTime = DateAndTime.Now()
                ' Prefix is "PckgArch_" followed by today's date in yyyy-MM-dd form. It is reused
                ' for the stored original filename and the display name.
                Dim zipPrefix As String = String.Format("PckgArch_{0}", now1.ToString("yyyy-MM-dd"))
                Dim zipComment As String = ""
                Dim zipMD5 As String
                Dim FileLength As Long

                ' The zip is written straight into an encrypting stream, so no plain copy reaches
                ' storage. The ZipOutputStream is nested inside so that it is disposed, ending the
                ' zip, before lockedFile.Finish computes the hash and plain length.
                Using lockedFile As EncryptedStream = Encryption.OpenFileForEncryption(pathZip, fs)
                    Using zipStream As ZipOutputStream = New ZipOutputStream(lockedFile)

                        ' Keys are copied into a list first because the loop may remove entries
                        ' from Messages, which would break a loop running directly over the
                        ' dictionary.
                        attList = New List(Of String)(Messages.Keys)
                        For Each MessageID In attList
                            MessageRS = Messages(MessageID).Item("ReadStatus")
                            MessageUploadStamp = CDate(Messages(MessageID).Item("UploadStamp"))
                            MessageFiletype = Messages(MessageID).Item("CurrentFileTypeID")
                            ' Bit 3 of MiscBitField selects UTF-8 over ANSI. The same flag is
                            ' passed to MakeArchiveXml for decoding and used again below for
                            ' encoding, so the entry bytes match the encoding declared in the XML
                            ' header.
                            MessageMiscBitField = SILUtility.BitIsSet(CLng(Messages(MessageID).Item("MiscBitField")), 3)

                            ' Only type 7 (messages) gets a zip entry; drafts and templates are
                            ' logged and left in Messages, so they are still deleted later without
                            ' being archived.
                            If MessageFiletype = "7" Then
                                'Do Archiving
                                ShowMsg(MyPre & "Archiving message file '" & MessageID & "'", LogLev.DebugVerbose)
                                Dim strArchiveCoreXML As String = MakeArchiveXml(InstID, CInt(FolderID), MessageID, MessageRS, MessageMiscBitField)
                                If Not String.IsNullOrEmpty(strArchiveCoreXML) Then
                                    Try
                                        ' Each entry is named by the message ID and carries the
                                        ' message's upload time, so a restored entry can be
                                        ' matched back to its file.
                                        Dim entry As New ZipEntry(MessageID) With {
                                            .Comment = String.Empty,
                                            .DateTime = MessageUploadStamp
                                        }
                                        zipStream.PutNextEntry(entry)

                                        Dim bytes() As Byte = DirectCast(IIf(MessageMiscBitField, ValvoVex.DMZ.Core.Constants.Utf8Encoding, ValvoVex.DMZ.Core.Constants.AnsiEncoding), System.Text.Encoding).GetBytes(strArchiveCoreXML)
                                        zipStream.Write(bytes, 0, bytes.Length)
                                        zipStream.CloseEntry()
                                        TotalMessages += 1
                                    Catch ex As Exception
                                        MyMsg = MyPre & String.Format("Error adding zipfile entry for message file '{0}': {1}",
                                            MessageID, ex.Message)
                                        SignalError(MyMsg)
                                        deletesOk = False
                                        ' Leaving the loop on a write error stops further
                                        ' archiving. With deletesOk False, the attachment pass,
                                        ' the file-row insert and all deletions are skipped, but
                                        ' the zip is still closed and an audit entry is written
                                        ' with status 2040.
                                        Exit For
                                    End Try
                                Else
                                    ' False marks a message that is not in the zip at all.
                                    ' Removing it from Messages keeps it from being deleted, and
                                    ' the attachment pass below then skips its attachments too.
                                    deleteMessages.Add(MessageID, False)
                                    Messages.Remove(MessageID)
                                    MyMsg = MyPre & String.Format("Error opening encrypted message file '{0}' (file will be skipped)",
                                        MessageID)
                                    SignalError(MyMsg)
                                End If

                            ElseIf MessageFiletype = "9" Then
                                ShowMsg(MyPre & "Not archiving message draft file '" & MessageID & "'", LogLev.DebugVerbose)
                            ElseIf MessageFiletype = "10" Then
                                ShowMsg(MyPre & "Not archiving message template file '" & MessageID & "'", LogLev.DebugVerbose)
                            End If
                        Next

                        If deletesOk Then
                            attList = New List(Of String)(Attachments.Keys)
                            For Each AttID As String In attList
                                AttUploadStamp = Attachments(AttID).Item("UploadStamp")
                                ParentID = Attachments(AttID).Item("ParentID")
                                ParentFileType = Attachments(AttID).Item("ParentFileType")

                                ' An attachment whose parent is already kept back is neither
                                ' archived nor deleted, so the message and its attachments stay
                                ' together on disk.
                                If deleteMessages.ContainsKey(ParentID) Then
                                    deleteAttachments.Add(AttID, False)
                                    Attachments.Remove(AttID)
                                    MyMsg = MyPre & "Skipping attachment file '" & AttID & "' because parent message file '" & ParentID & "' was skipped"
                                    ShowMsg(MyMsg, LogLev.DebugVerbose)
                                    Continue For
                                ElseIf ParentFileType = "7" Then
                                    ShowMsg(MyPre & "Archiving attachment file '" & AttID & "'", LogLev.DebugVerbose)

                                    Dim attPath As DataFilePath = New DataFilePath(InstID, CInt(FolderID), AttID)
                                    ' The outer catch only sees CryptographicException from
                                    ' opening or disposing the decrypting stream. Any exception
                                    ' raised while writing the entry is caught first by the inner
                                    ' catch, which aborts the whole archive instead.
                                    Try
                                        Using lockedAttachment As EncryptedStream = Encryption.OpenFileForDecryption(attPath, fs)
                                            Try
                                                Dim entry As ZipEntry = New ZipEntry(AttID) With {
                                                    .Comment = String.Format("Attachment to message ID#{0}", ParentID),
                                                    .DateTime = CDate(AttUploadStamp)
                                                }
                                                zipStream.PutNextEntry(entry)

                                                ' Decrypted attachment bytes are copied directly
                                                ' into the current zip entry; the attachment is
                                                ' stored as-is, not wrapped in XML.
                                                lockedAttachment.CopyTo(zipStream)

                                                lockedAttachment.Finish()
                                                zipStream.CloseEntry()
                                                TotalAttachments += 1
                                            Catch ex As Exception
                                                MyMsg = MyPre & String.Format("Error adding zipfile entry for message attachment file '{0}': {1}",
                                                    AttID, ex.Message)
                                                SignalError(MyMsg)
                                                deletesOk = False
                                                Exit For
                                            End Try
                                        End Using
                                    Catch ex As System.Security.Cryptography.CryptographicException
                                        ' True because the parent's XML is already in the zip from
                                        ' the message pass, so it is now a partial archive. The
                                        ' parent and this attachment are both pulled out of the
                                        ' delete lists. A later sibling of the same parent is then
                                        ' skipped by the check above.
                                        deleteMessages.Add(ParentID, True)
                                        deleteAttachments.Add(AttID, False)
                                        Messages.Remove(ParentID)
                                        Attachments.Remove(AttID)
                                        MyMsg = MyPre & "Error opening encrypted attachment file '" & AttID & "' (file will be skipped): " & ex.Message
                                        SignalError(MyMsg)
                                        _logger.Exception(LogLev.Error, MyPre, ex)
                                        Continue For
                                    End Try

                                ElseIf ParentFileType = "9" Then
                                    ShowMsg(MyPre & "Not archiving message draft attachment file '" & AttID & "'", LogLev.DebugVerbose)
                                ElseIf ParentFileType = "10" Then
                                    ShowMsg(MyPre & "Not archiving message template attachment file '" & AttID & "'", LogLev.DebugVerbose)
                                End If
                            Next
                        End If

                        If deletesOk Then
                            ' Attachments that weren't skipped, but whose parent file archive was skipped...
                            attList = New List(Of String)(Attachments.Keys)
                            For Each AttID As String In attList
                                ' This second pass is needed because a parent can be kept back by
                                ' a sibling that failed after this attachment was already zipped.
                                ' True records that this attachment is inside the zip even though
                                ' it will not be deleted.
                                If deleteMessages.ContainsKey(Attachments(AttID).Item("ParentID")) Then
                                    deleteAttachments.Add(AttID, True)  ' Parent archive was skipped, but not this attachment
                                    Attachments.Remove(AttID)
                                End If
                            Next

                            ' Done with archiving. Update zip comments
                            zipComment = String.Format("Package archive for {0}: {1} package(s), {2} attached file(s).", MakeNiceTime(now1), TotalMessages, TotalAttachments)

                            ' Only entries marked True are named in the zip comment, since only
                            ' those have content inside the zip.
                            For Each MessageID In deleteMessages.Keys
                                If deleteMessages(MessageID) Then deletedMessages &= MessageID.ToString() & ", "
                            Next
                            For Each AttID As String In deleteAttachments.Keys
                                If deleteAttachments(AttID) Then deletedAttachments &= AttID.ToString() & ", "
                            Next
                            If deletedMessages <> "" Then
                                Dim partialFiles As String = deletedMessages & deletedAttachments
                                ' Replace last comma with a period
                                zipComment &= " Zip contains partial archives for the following message/attachment files: " & Left(partialFiles, partialFiles.Length - 2) & "."
                            End If

                        End If

                        ' Runs whether or not archiving succeeded; after an aborted archive the
                        ' comment stays empty.
                        zipStream.SetComment(zipComment)
                    End Using
                    ' Finish returns the hash of the finished zip, stored hex-encoded in the Hash
                    ' column, while LengthPlain supplies the unencrypted size for FileSize.
                    Dim hash() As Byte = lockedFile.Finish()
                    FileLength = lockedFile.LengthPlain
                    zipMD5 = ByteArrayUtility.Convert.ToHex(hash)
                End Using

                If deletesOk Then   ' (If deletesOk is True, TotalMessages/TotalAttachments has to actually get saved to DB)

                    ' Records the zip as a type 31 file in the Packages folder, uploaded by
                    ' "Automation". The comment is stored encrypted through DBFieldEncrypt.
                    ' OriginalFilename is the prefix plus ".zip", and Name places "_" and the new
                    ' ID between prefix and extension.
                    SQL = "INSERT INTO Files (ID,InstID,FolderID,FileSize,OriginalFileTypeID,CurrentFileTypeID,UploadStamp,UploadUsername,UploadComment,UploadIP,UploadAgentBrand,UploadAgentVersion,OriginalFilename,UploadIntegrity,Name,Hash) " &
                          String.Format("VALUES ('{0}','{1}','{2}',{3},{4},{5},{6},'{7}',", {NewGUID, InstID, PackagesFolderID, FileLength, 31, 31, siGlobs.objWrap.NiceNow, "Automation"}) &
                          String.Format("'{0}','','','','{1}{2}','1','{3}_{4}{5}','{6}')", {siGlobs.objUtility.DBFieldEncrypt(zipComment), zipPrefix, ".zip", zipPrefix, NewGUID, ".zip", zipMD5})

                    ErrStatus = siGlobs.objWrap.DoUpdateQuery(SQL)

                    ' DoUpdateQuery's result is compared with True. On failure 2040 is kept as the
                    ' audit status and deletesOk is cleared, so a zip without a database row never
                    ' leads to files being deleted.
                    If ErrStatus <> True Then
                        ErrStatus = 2040
                        MyMsg = MyPre & "Error adding archive file record to database"
                        SignalError(MyMsg) : deletesOk = False
                    Else
                        ErrStatus = 0
                        ShowMsg(MyPre & "Archived " & (TotalMessages + TotalAttachments) & " total files.", LogLev.DebugVerbose)
                    End If
                End If

                ' The audit entry is written whether or not the archive was recorded. ErrStatus is
                ' 0 on success and 2040 when the archive was not recorded.
                If Not deletesOk Then ErrStatus = 2040
                ' MyMsg here is the last status text set above, so the audit message reflects the
                ' most recent error or is empty on success.
                siGlobs.objEngine.LogAuditLong(AuditLogActions.File.File_Add, InstID, "Automation", PackagesFolderID, FolderPackgesPath, NewGUID, zipPrefix, "", "", "SCRIPT", ErrStatus, "", "", "y", "", MyMsg, FileLength, "", "", 0, "", "", "", "")

            End If   ' If ArchiveMessages

            ' And...delete the messages
            If deletesOk Then
                ' Only messages still in Messages are deleted; anything kept back by the archive
                ' step was removed from it earlier. Null columns become "" through MakeNonNull.
                For Each MessageID In Messages.Keys
                    MessageRS = SILDBWrap.MakeNonNull(Messages(MessageID).Item("ReadStatus"), "")
                    MessageUploadStamp = CDate(SILDBWrap.MakeNonNull(Messages(MessageID).Item("UploadStamp"), ""))
                    MessageDeliveryRcpt = SILDBWrap.MakeNonNull(Messages(MessageID).Item("DeliveryRcpt"), "")
                    ' The subject comes from the UploadComment column, aliased as Subject in the
                    ' first query, and is stored encrypted, so it is decrypted before going into
                    ' the notification.
                    MessageSubject = SILDBWrap.MakeNonNull(siGlobs.objUtility.DBFieldDecrypt(Messages(MessageID).Item("Subject")), "")
                    MessageFiletype = SILDBWrap.MakeNonNull(Messages(MessageID).Item("CurrentFileTypeID"), "")

                    UploadUsername = SILDBWrap.MakeNonNull(Messages(MessageID).Item("UploadUsername"), "")
                    UploadUserLoginName = SILDBWrap.MakeNonNull(Messages(MessageID).Item("UploadUserLoginName"), "")
                    UploadUserRealname = SILDBWrap.MakeNonNull(Messages(MessageID).Item("UploadUserRealname"), "")
                    UploadUserEmail = SILDBWrap.MakeNonNull(Messages(MessageID).Item("UploadUserEmail"), "")
                    UploadUserEmailFormat = SILDBWrap.MakeNonNull(Messages(MessageID).Item("UploadUserEmailFormat"), "")
                    UploadUserLangUser = SILDBWrap.MakeNonNull(Messages(MessageID).Item("UploadUserLangUser"), "")
                    ActualUsername = SILDBWrap.MakeNonNull(Messages(MessageID).Item("ActualUsername"), "")
                    ActualLoginName = SILDBWrap.MakeNonNull(Messages(MessageID).Item("ActualLoginName"), "")
                    ActualRealname = SILDBWrap.MakeNonNull(Messages(MessageID).Item("ActualRealname"), "")
                    ActualEmail = SILDBWrap.MakeNonNull(Messages(MessageID).Item("ActualEmail"), "")
                    ActualEmailFormat = SILDBWrap.MakeNonNull(Messages(MessageID).Item("ActualEmailFormat"), "")
                    ActualLangUser = SILDBWrap.MakeNonNull(Messages(MessageID).Item("ActualLangUser"), "")

                    Select Case MessageFiletype
                        Case "7" ' message
                            MyMsg = MyPre & "Deleting message file " & MessageID
                        Case "9" ' message draft
                            MyMsg = MyPre & "Deleting message draft file " & MessageID
                        Case "10" ' message template
                            MyMsg = MyPre & "Deleting message template file " & MessageID
                    End Select
                    ShowMsg(MyMsg, LogLev.DebugVerbose)

                    'DeletePhysicalFile
                    Dim docsPath As DataFilePath = New DataFilePath(InstID, CInt(FolderID), MessageID)
                    ' The database row is deleted only after the physical file is removed. If the
                    ' physical delete fails, the row stays, but the audit entry and the NewFiles,
                    ' ParentID, FolderFile and GuestFileAccess cleanup below still run.
                    Dim delRes As Result.IHasErrorResult = fs.Delete(docsPath)

                    If delRes.IsSuccessful Then
                        'DeleteDatabaseRecord
                        ErrStatus = siGlobs.objWrap.DoUpdateQuery("DELETE FROM files WHERE ID='" & MessageID & "';")
                        If ErrStatus <> True Then
                            ErrStatus = 2040
                            MyMsg = MyPre & "Error deleting DB Entry for message file '" & MessageID & "'"
                            SignalError(MyMsg)
                        Else
                            ErrStatus = 0
                            NumDeleted += 1
                        End If
                    Else
                        ErrStatus = 2040
                        MyMsg = MyPre & String.Format("Error deleting message file {0}: {1}", docsPath, delRes.Error.Description)
                        SignalError(MyMsg)
                    End If

                    ' Audit status is 0 only when both the file and its row were removed, and 2040
                    ' when either step failed.
                    siGlobs.objEngine.LogAuditLong(AuditLogActions.File.File_Remove, InstID, "Automation", FolderID, FolderPath, MessageID, "", "", "", "", ErrStatus, "", "Global Messaging", "", "", MyMsg, "", "", "", 0, "", "", "", "")

                    'Clear NewFiles entries
                    SQL = "DELETE FROM NewFiles WHERE FileID='" & MessageID & "';"
                    ErrStatus = siGlobs.objWrap.DoUpdateQuery(SQL)
                    If ErrStatus <> True Then
                        ErrStatus = 2040
                        MyMsg = MyPre & "Error clearing newfile entries for message file '" & MessageID & "'"
                        SignalError(MyMsg)
                    End If

                    'Clear ParentID references before deleting message...FogBugz 20358
                    SQL = "UPDATE Files SET ParentID=0 WHERE ParentID='" & MessageID & "';"
                    ' Children of this message get ParentID 0, so rows left behind never point at
                    ' the removed message. The attachment rows collected earlier are still deleted
                    ' by their own IDs later.
                    ErrStatus = siGlobs.objWrap.DoUpdateQuery(SQL)

                    If ErrStatus <> True Then
                        ErrStatus = 2040
                        MyMsg = MyPre & "Error clearing parentID references for message file '" & MessageID & "'"
                        SignalError(MyMsg)
                    End If

                    ' Receipt mails go out only when the message asked for one and its uploader is
                    ' not the Guest account.
                    If MessageDeliveryRcpt = "1" AndAlso UploadUsername <> "Guest" Then
                        'Send email notification
                        SQL = "SELECT Owner,LoginName,RealName FROM (SELECT FolderFile.Owner,Users.LoginName,Users.RealName,MAX(Viewed) AS Viewed FROM FolderFile LEFT JOIN Users ON FolderFile.Owner=Users.Username WHERE FolderFile.FileID='" & MessageID & "' GROUP BY FolderFile.Owner,Users.LoginName,Users.RealName) AS tmp WHERE Viewed=0 UNION SELECT 'Guest' AS Owner,'Guest' AS LoginName,Email AS RealName FROM guestfileaccess WHERE FileID='" & MessageID & "' AND Viewed=0"
                        siGlobs.objWrap.DoReadQuery(SQL, msgRS, True, True)
                        If Not msgRS.EOF Then
                            'Loop through owners of the message and notify, starting with the uploading user
                            Dim curUsername As String = UploadUsername
                            Dim curLoginName As String = UploadUserLoginName
                            Dim curRealname As String = UploadUserRealname
                            Dim curUserEmail As String = UploadUserEmail
                            Dim curUserEmailFormat As String = UploadUserEmailFormat
                            Dim curLangUser As String = UploadUserLangUser
                            ' At most two passes: the first notifies the uploader, the second the
                            ' actual sender. The exit test at the end skips the second pass when
                            ' there is no actual sender or it is the uploader.
                            For i As Integer = 0 To 1
                                ' The language is switched per recipient, so the subject text from
                                ' GetMsg(70000) and the signature are produced in that recipient's
                                ' language.
                                siGlobs.objI11N.SetLang(siGlobs.objUser.CheckUserLangCode(curLangUser))

                                Dim sMsg As New System.Text.StringBuilder
                                SILUtility.StartTag(sMsg, "root")
                                SILUtility.MakeTag(sMsg, "ID", MessageID)
                                SILUtility.MakeTag(sMsg, "UploadUsername", curUsername)
                                SILUtility.MakeTag(sMsg, "UploadUserLoginName", curLoginName)
                                SILUtility.MakeTag(sMsg, "UploadUserRealname", curRealname)
                                SILUtility.MakeTag(sMsg, "UploadComment", MessageSubject)
                                ' Loop through the file owners, publish each one
                                Do While Not msgRS.EOF
                                    SILUtility.MakeTag(sMsg, "Owner", SILUtility.MakeTag("Username", msgRS("Owner").Value) & _
                                                           SILUtility.MakeTag("LoginName", msgRS("LoginName").Value) & _
                                                           SILUtility.MakeTag("RealName", msgRS("RealName").Value))
                                    msgRS.MoveNext()
                                Loop

                                SILUtility.MakeTag(sMsg, "InstID", InstID)
                                SILUtility.MakeTag(sMsg, "InstitutionName", InstName)
                                SILUtility.MakeTag(sMsg, "TechName", siGlobs.objUser.InstTechName)
                                SILUtility.MakeTag(sMsg, "TechPhone", siGlobs.objUser.InstTechPhone)
                                SILUtility.MakeTag(sMsg, "TechEmail", siGlobs.objUser.InstTechEmail)
                                ' The signature is first narrowed to the current language, then
                                ' its ORGNAME macro is replaced with the institution name.
                                SILUtility.MakeTag(sMsg, "NoteSig", SILUtility.ProcessSingleMacro(siGlobs.objUtility.GetSubstrForLang(RawNoteSig), "ORGNAME", InstName))
                                SILUtility.MakeTag(sMsg, "siLockURL", InstBaseURL)
                                SILUtility.EndTag(sMsg, "root")
                                Dim CL_err As Integer
                                Dim CL_ErrStr As String = Nothing

                                siGlobs.objEngine.SendNotification(sMsg.ToString, _
                                    "9", InstStylesheet, curUsername, curUserEmail, InstFromEmail, siGlobs.objI11N.GetMsg(70000), _
                                    CInt(IIf(curUserEmailFormat = "1", 1, 2)), "", "", "", "", _
                                    CL_err, CL_ErrStr, -1, Nothing, Nothing, "", Nothing, Nothing)

                                ' Result 0 is logged and audited as sent. Result 3510 is logged as
                                ' skipped because no SMTP server is configured. Any other result
                                ' is signalled as an error and audited with status 3500 and the
                                ' returned error text.
                                Select Case CL_err
                                    Case 0
                                        MyMsg = MyPre & "Sent email for user '" & curRealname & "' (" & curUsername & ")"
                                        ShowMsg(MyMsg, LogLev.DebugVerbose)
                                        siGlobs.objEngine.LogAuditLong(AuditLogActions.File.Email_Send, InstID, "Automation", "", "", MessageID, "", curUsername, _
                                            curRealname, "", 0, curUsername, curUserEmail, "sender", "21", siGlobs.objI11N.GetMsg(70001), "", "", "", 0, "", "", "", "")
                                    Case 3510
                                        MyMsg = MyPre & "Skipped sending email for user '" & curRealname & "' (" & curUsername & "): No SMTP server configured"
                                        ShowMsg(MyMsg, LogLev.DebugVerbose)
                                    Case Else
                                        ErrStatus = siGlobs.objUtility.WorseOf(ErrStatus, 20)
                                        MyMsg = MyPre & "Error sending email to: " & curUserEmail & " at Inst: " & InstName
                                        SignalError(MyMsg)
                                        siGlobs.objEngine.LogAuditLong(AuditLogActions.File.Email_Send, InstID, "Automation", "", "", MessageID, "", curUsername, _
                                            curRealname, "", 3500, curUsername, curUserEmail, "sender", "21", CL_ErrStr, "", "", "", 0, "", "", "", "")
                                End Select

                                curUsername = ActualUsername
                                curLoginName = ActualLoginName
                                curRealname = ActualRealname
                                curUserEmail = ActualEmail
                                curUserEmailFormat = ActualEmailFormat
                                curLangUser = ActualLangUser

                                ' Rewinds the owner rows so the second recipient's notification
                                ' lists the same owners again.
                                msgRS.MoveFirst()
                                If curUsername = "" OrElse curUsername = UploadUsername Then Exit For
                            Next i
                        End If
                    End If

                    ' Access rows are removed last, after the notification query that reads them
                    ' has run.
                    SQL = "DELETE FROM FolderFile WHERE FileID='" & MessageID & "';"
                    ErrStatus = siGlobs.objWrap.DoUpdateQuery(SQL)
                    If ErrStatus <> True Then
                        ErrStatus = 2040
                        MyMsg = MyPre & "Error clearing FolderFile entries for message file '" & MessageID & "'"
                        SignalError(MyMsg)
                    End If
                    SQL = "DELETE FROM GuestFileAccess WHERE FileID='" & MessageID & "';"
                    ErrStatus = siGlobs.objWrap.DoUpdateQuery(SQL)
                    If ErrStatus <> True Then
                        ErrStatus = 2040
                        MyMsg = MyPre & "Error clearing GuestFileAccess entries for message file '" & MessageID & "'"
                        SignalError(MyMsg)
                    End If

                Next  ' For Each MessageID In Messages.Keys

                ' Delete attachments that weren't already deleted due to parent message file deletion
                For Each AttID As String In Attachments.Keys
                    ' Attachments removed from the dictionary by the archive step are not reached
                    ' here; every remaining one is deleted whether or not it was archived.
                    AttUploadStamp = Attachments(AttID).Item("UploadStamp")
                    ParentID = Attachments(AttID).Item("ParentID")
                    ParentFileType = Attachments(AttID).Item("ParentFileType")
                    Dim attFilename As String = Attachments(AttID).Item("OriginalFilename")

                    Select Case ParentFileType
                        Case "7" ' message
                            MyMsg = MyPre & "Deleting attachment file " & AttID
                        Case "9" ' message draft
                            MyMsg = MyPre & "Deleting message draft attachment file " & AttID
                        Case "10" ' message template
                            MyMsg = MyPre & "Deleting message template attachment file " & AttID
                    End Select
                    ShowMsg(MyMsg, LogLev.DebugVerbose)

                    'DeletePhysicalFile
                    Dim attPath As DataFilePath = New DataFilePath(InstID, CInt(FolderID), AttID)
                    Dim delRes As Result.IHasErrorResult = fs.Delete(attPath)

                    If delRes.IsSuccessful Then
                        'DeleteDatabaseRecord
                        ErrStatus = siGlobs.objWrap.DoUpdateQuery("DELETE FROM files WHERE ID='" & AttID & "';")
                        If ErrStatus <> True Then
                            ErrStatus = 2040
                            MyMsg = MyPre & "Error deleting DB Entry for attachment file  '" & AttID & "'"
                            SignalError(MyMsg)
                        Else
                            ErrStatus = 0
                            NumDeleted += 1
                        End If
                    Else
                        ErrStatus = 2040
                        MyMsg = MyPre & String.Format("Error deleting attachment file {0}: {1}", attPath, delRes.Error.Description)
                        SignalError(MyMsg)
                    End If

                    siGlobs.objEngine.LogAuditLong(AuditLogActions.File.File_Remove, InstID, "Automation", FolderID, FolderPath, AttID, attFilename, "", "", "", ErrStatus, attFilename, "Global Messaging", "", "", MyMsg, "", "", "", 0, "", "", "", "")

                Next  ' For Each AttID In Attachments.Keys

                ShowMsg(MyPre & "Deleted " & NumDeleted & " total files.", LogLev.DebugVerbose)
            End If  ' If deletesOk
        End If
#End Region

#Region "Cleanup Guestfileaccess entries for which messages were not deleted"
        ' Runs for every institution, including one with no candidates. It removes guest access
        ' rows with FileID 0 that were either viewed or are older than DeleteTime days; e.g.
        ' DeleteTime "30" becomes TIMESTAMPADD(DAY,-30,now).
        SQL = String.Format("DELETE FROM GuestFileAccess WHERE FileID=0 AND (Viewed > 0 OR CreateStamp < TIMESTAMPADD(DAY,{1},{0}));", siGlobs.objWrap.NiceNow, -1 * CDbl(DeleteTime))
        ErrStatus = siGlobs.objWrap.DoUpdateQuery(SQL)

        If ErrStatus <> True Then
            ErrStatus = 2040
            MyMsg = MyPre & "Error clearing used and expired self-provisioned GuestFileAccess entries"
            SignalError(MyMsg)
        End If

        Dim DeletedMsgs As String = String.Empty
        ' Lists every kept-back message whether its flag is True or False, because none of them
        ' was deleted.
        For Each MessageID In deleteMessages.Keys
            DeletedMsgs = DeletedMsgs & MessageID.ToString() & ", "
        Next
        If DeletedMsgs <> String.Empty Then
            MyMsg = MyPre & "Not deleting the following message files due to errors during the archive process: " & Left(DeletedMsgs, DeletedMsgs.Length - 2) & "."
            ShowMsg(MyMsg, LogLev.DebugVerbose)
        End If

        Dim DeletedAtts As String = String.Empty
        For Each AttID As String In deleteAttachments.Keys
            DeletedAtts = DeletedAtts & AttID.ToString() & ", "
        Next
        If DeletedAtts <> String.Empty Then
            MyMsg = MyPre & "Not deleting the following attachment files due to errors during the archive process : " & Left(DeletedAtts, DeletedAtts.Length - 2) & "."
            ShowMsg(MyMsg, LogLev.DebugVerbose)
        End If

        If deletedMessages <> String.Empty Then
            MyMsg = MyPre & "Archive contains partial backups for the following message files: " & Left(deletedMessages, deletedMessages.Length - 2) & "."
            ShowMsg(MyMsg, LogLev.DebugVerbose)
        End If
        If deletedAttachments <> String.Empty Then
            MyMsg = MyPre & "Archive contains partial backups for the following attachment files: " & Left(deletedAttachments, deletedAttachments.Length - 2) & "."
            ShowMsg(MyMsg, LogLev.DebugVerbose)
        End If

        ' Only the archive counters and NumDeleted reach the module totals, so a run with
        ' archiving off adds 0 to TotalArchived.
        TotalArchived += (TotalMessages + TotalAttachments)
        TotalDeleted += NumDeleted

#End Region

        Return "40"
    End Function

    ''' <summary>
    ''' Runs the given institution query and processes each row in order. It stops at the first
    ''' institution whose result is not 40 and returns the worse of that result and 20, so later
    ''' institutions are not processed in that run.
    ''' </summary>
    Public Function ListInstitutions(ByRef SQL As String) As String
        Dim MyPre As String = ModName & ".ListInstitutions: "
        Dim TmpRS As ADORecordset = Nothing
        Dim Row As Integer = 0
        Dim InstID As String
        Dim InstName As String
        Dim InstBaseURL As String
        Dim InstFromEmail As String
        Dim InstNoteSig As String
        Dim InstStylesheet As String
        Dim ArchiveMessages As String
        Dim FolderCleanType As String
        Dim FolderCleanTime As String
        Dim TmpError As Integer

        ' DoReadQuery's result is stored in an Integer and compared with True; any other value
        ' returns "20" before a row is read.
        TmpError = siGlobs.objWrap.DoReadQuery(SQL, TmpRS, True, True)
        If TmpError <> True Then ' error
            Return "20"
        End If
        Do While Not TmpRS.EOF
            InstID = TmpRS("ID").Value
            InstName = TmpRS("Name").Value
            InstBaseURL = siGlobs.objUtility.GetURLHuman(TmpRS("BaseURL").Value)
            InstFromEmail = TmpRS.GetNonNull("FormResponseEmail", "")
            InstNoteSig = TmpRS("NoteSig").Value
            InstStylesheet = TmpRS.GetNonNull("Stylesheet", "")
            ' These three values pass straight through to ListMessages, which uses them as the
            ' archive switch, the DeleteType test and the day count in its SQL.
            ArchiveMessages = TmpRS("ArchiveMessages").Value
            FolderCleanType = TmpRS("CleanType").Value
            FolderCleanTime = TmpRS("CleanTime").Value

            ' An institution without its own FormResponseEmail sends receipts from the address
            ' read in GetRegistrysettings.
            If InstFromEmail = "" Then InstFromEmail = RegFromAddress

            ' Switches the session to an automation user for this institution before any files are
            ' touched or notifications sent, so each institution's work runs under its own
            ' identity.
            siGlobs.objUser.ActAsAutomation(CInt(InstID)) ' Manufacture a dummy user (Automation)

            ' initialize values for use in sendnotification and logging
            MyMsg = "Inst " & InstID & " (" & InstName & ")"
            ShowMsg(MyMsg, LogLev.DebugVerbose)
            siGlobs.objDebug.Log(60, MyPre & MyMsg)

            ' The String result "40" or "20" converts to the Integer TmpError for the comparison
            ' below.
            TmpError = ListMessages(InstID, InstName, InstBaseURL, InstFromEmail, InstNoteSig, InstStylesheet, FolderCleanType, FolderCleanTime, ArchiveMessages)
            If TmpError <> 40 Then
                Return CStr(siGlobs.objUtility.WorseOf(TmpError, 20))
            End If
            TmpRS.MoveNext()
            Row += 1
        Loop
        ShowMsg(Row & " institutions displayed.", LogLev.DebugVerbose)
        TmpRS = Nothing
        Return "40"
    End Function
#End Region

    '==================================================================================
    ' Main
    '==================================================================================
    Sub Main()
        ' The logger must exist first, because InitGlobals takes it and any failure after that is
        ' reported through SignalError.
        InitLogger()
        InitArgs()
        siGlobs = New SILGlobals()
        siGlobs.InitGlobals(_logger)
        siGlobs.InitVariables()

        ModName = "ArchiveMessages"

        ' Without a database connection the job logs the failure and exits before the file system
        ' or any settings are set up.
        If Not siGlobs.DBConnected Then MyMsg = ModName & ": Failed to Open Database." : SignalError(MyMsg) : Exit Sub
        fs = GetFileSystem()
        MyMsg = ModName & " starting. Transfer version 13.0.3.41"
        ShowMsg(MyMsg, LogLev.DebugVerbose)

        ' get reguser settings
        GetRegistrysettings()

        '===== List all institutions that require list cleaning within this module
        SQL = "SELECT Institutions.ID,Institutions.Name,Institutions.BaseURL,Institutions.ArchiveMessages,Institutions.FormResponseEmail,Institutions.NoteSig,Schemes.Stylesheet,Folders.CleanType,Folders.CleanTime" & _
            " FROM Institutions LEFT JOIN Schemes ON Institutions.SchemeID=Schemes.ID LEFT JOIN Folders ON Institutions.ID=Folders.InstID WHERE Folders.FolderType='" & 22 & "' AND Institutions.Messaging > 0"

        errcode = CInt(ListInstitutions(SQL))

        ' Success is written to the .ok file only when every institution returned 40; otherwise
        ' only the error is logged.
        If errcode = 40 Then
            MyMsg = ModName & " archived " & TotalArchived & " messages; deleted " & TotalDeleted & " messages."
            ShowMsg(MyMsg, LogLev.DebugVerbose)
            SignalSuccess(MyMsg)
        Else
            MyMsg = ModName & " had errors."
            SignalError(MyMsg)
        End If

        ' cleanup
        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()

    End Sub

    ' This function returns an XML string containing the XML from an archived message and the datetime log for that message
    Public Function MakeArchiveXml(ByVal InstID As Integer, ByVal FolderID As Integer, ByVal MessageID As String, ByVal ReadStatus As String, Utf8Encoded As Boolean) As String

        Dim objFilePath As DataFilePath = New DataFilePath(InstID, FolderID, MessageID)
        Dim strAchiveCore As String
        Dim myEncodingName As String  ' Same for the core XML and read-history XML

        Try
            Dim Bytes() As Byte = Encryption.DecryptFromFile(objFilePath, fs)
            Dim encoding As System.Text.Encoding = CType(IIf(Utf8Encoded, ValvoVex.DMZ.Core.Constants.Utf8Encoding, ValvoVex.DMZ.Core.Constants.AnsiEncoding), System.Text.Encoding)

            strAchiveCore = encoding.GetString(Bytes)
            myEncodingName = encoding.WebName
        Catch ex As System.Exception
            MyMsg = String.Format("{0}.{1}: Error decrypting file '{2}'", ModName, "MakeArchiveXml", objFilePath)
            SignalError(MyMsg)
            _logger.Exception(LogLev.Error, "MakeArchiveXml", ex)
            Return String.Empty ' Error
        End Try

        ' Selects all columns of the log rows for this file ID as XML under a Log element; these
        ' rows become the history section of the archive entry.
        Dim ArchiveHistoryXML As String = New SQLBasicBuilder(siGlobs.objWrap, "log", True).AddAllColumnsToSelect.AddAndToWhere(String.Format("FileID='{0}'", MessageID)).SelectQueryXML("Log")

        Return String.Format("<?xml version='1.0' encoding='{0}'?>", myEncodingName) & ControlChars.NewLine & SILUtility.MakeTag("msgarchive",
            strAchiveCore,
            SILUtility.MakeTag("readstatus", ReadStatus),
            SILUtility.MakeTag("history", ArchiveHistoryXML))
    End Function

    ' Return a time/date string in the format YYYY-MM-DD HH:MM:SS
    Public Function MakeNiceTime(ByVal Stamp As Date) As String
        ' Pads each part to two digits by prefixing "0" and keeping the last two characters: month
        ' 3 gives "03", month 12 gives "12". The year is not padded.
        Return Stamp.Year & "-" & Right("0" & Stamp.Month, 2) & "-" & Right("0" & Stamp.Day, 2) & " " & Right("0" & Stamp.Hour, 2) & ":" & Right("0" & Stamp.Minute, 2) & ":" & Right("0" & Stamp.Second, 2)
    End Function

#Region " Logging and startup functions "
    ' A trivial logger that just writes error messages to STDOUT or STDERR
    Public Sub InitLogger()
        SILUtility.SetConsoleToUTF8()
        Dim DebugConfig = (New DefaultConfigurationProvider).GetConfiguration(Of DebugLogSettings)()
        ' Level never goes below 30: a configured DebugLevel of 10 yields 30, while 50 stays 50.
        Dim logger As New SimpleLogger(Console.Out, Console.Error, New DefaultDateTimeProvider) With {
            .Level = IIf(DebugConfig.DebugLevel > 30, DebugConfig.DebugLevel, 30)
        }
        logger.SetStandardPrefixes()
        _logger = logger
    End Sub

    Public Sub InitArgs()
    End Sub

    ''' <summary>
    ''' Messages default to DebugVerbose level, so whether they appear depends on the level set in
    ''' InitLogger.
    ''' </summary>
    Public Sub ShowMsg(ByVal message As String, Optional logLevel As LogLev = LogLev.DebugVerbose)
        _logger.LogMessage(logLevel, message)
    End Sub
    ''' <summary>
    ''' Each error is written twice, once as a warning and once as an error.
    ''' </summary>
    Public Sub SignalError(ByVal message As String)
        _logger.Warning(message)
        _logger.[Error](message)
    End Sub

    Public Sub SignalSuccess(ByVal message As String)
        ' Appends to a file named from ModName plus ".ok", so ModName must be set before this is
        ' called.
        TechBase.AppendStringToFile(ModName & ".ok", message)
    End Sub

#End Region

    Public Function GetFileSystem() As IFileSystem
        ' Builds a fresh file system instance from the factory on siGlobs, so InitGlobals must
        ' have run first.
        Return siGlobs.FileSystemFactory.Create()
    End Function
End Module

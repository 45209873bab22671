' Serves HTTP downloads: one file goes out as a raw octet stream, and several files or any folders
' go out as a zip archive built while it is sent. ProcessRequest first settles who the caller acts
' as (session user, anonymous, guest through package info, or a public link). It then turns the
' request arguments or the path info into lists of file and folder IDs and hands them to
' DownloadSingleFile or DownloadMultipleFiles. Each file is fetched through a FileDownloadHandler
' and copied in chunks by DoTransfer, while the transfer helpers report progress through the
' per-request _activeTransferUpdateService. When Arg03 carries a download ID, a hash and per-file
' log IDs are also written to two tables.
Imports System.IO
Imports System.Web

Imports ClassLib = ValvoVex.DMZ.ClassLib

Imports ValvoVex.DMZ.Application
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.Application.Contracts.Common
Imports ValvoVex.DMZ.Application.Contracts.Files
Imports ValvoVex.DMZ.Application.Contracts.Folders
Imports ValvoVex.DMZ.Application.Contracts.Folders.Content
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS
Imports ValvoVex.DMZ.Application.Contracts.TransferStatus
Imports ValvoVex.DMZ.Application.Contracts.TransferStatus.Service
Imports ValvoVex.DMZ.Application.Files
Imports ValvoVex.DMZ.Application.Folders
Imports ValvoVex.DMZ.Application.TransferStatus.Service
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.Cryptography
Imports ValvoVex.DMZ.Core.Cryptography.Hashing
Imports ValvoVex.DMZ.Core.Data
Imports ValvoVex.DMZ.Crosscutting
Imports ValvoVex.DMZ.Crosscutting.Features
Imports ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService
Imports ICSharpCode.SharpZipLib.Zip

Public Class DownloadHandler
    Inherits OrgUrlHttpHandler

    'Multi or single file download handler

    Private _features As IFeatureDiscoveryService = New ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService.FeatureDiscoveryService()
    ''' <summary>
    ''' Created near the start of each ProcessRequest and closed in its Finally block; InitTransfer,
    ''' UpdateTransfers, CompleteTransfer and EndTransfer all use it, so they only work after that
    ''' point.
    ''' </summary>
    Private _activeTransferUpdateService As MultiFileActiveTransfersUpdateService
    ''' <summary>
    ''' Taken from Arg03; when empty, StoreDownloadHash and StoreFileDownloadInfo write nothing.
    ''' </summary>
    Private _downloadId As String

    ''' <summary>
    ''' Only SILException is turned into an error page here; any other exception leaves the handler
    ''' after the Finally block has cleaned up.
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        Try
            MyBase.ProcessRequest(context)
            Globals.InitVariables(True)
            Globals.objUtility.XSLPath = SystemSettings.XSLPathRoot
            Globals.objDebug.Log(50, "-------------------- Download Handler starting --------------------")
            ' Built before any step that can throw on bad input, and closed with ?. in Finally
            ' because an exception before this line leaves the field Nothing.
            _activeTransferUpdateService = New MultiFileActiveTransfersUpdateService(Globals.objI11N, Globals.objDebug)

            'calculate the HTTP path back here. it's sort of like custom 404 mod
            Dim strScriptName As String = Globals.MyRequest.CurrentExecutionFilePath 'of form /http2/download.aspx
            Dim strPathInfo As String = Globals.MyRequest.PathInfo 'to load a specific file of form /myfolder/sub/file.txt 
            If strPathInfo = "/" Then strPathInfo = String.Empty 'sometimes we get a / when we don't want one here
            ' Keeps everything up to and including the last slash, e.g. "/http2/download.aspx"
            ' gives "/http2/", the prefix for the human.aspx and publiclinks.aspx redirects.
            Dim strWebAppPath As String = strScriptName.Substring(0, strScriptName.LastIndexOf("/"c) + 1)

            'Get the org ID from URL or Specify query string (e.g. Org1, Org2, Org3 etc.)
            Call Globals.GetOrgID(UrlOrgID)

            'Initialize incoming request variables (if any) from cookie or URL (GET/POST methods)
            'Dont initialize request variables via cookie as Publiclink required params via URL
            Call Globals.GetIncomingVariables(False)

            'Determine if feature is enabled
            If (Not _features.IsFeatureEnabled(MultipleDownloadAsZipFeature.Name)) Then
                Globals.objDebug.Log(30, "Multiple download as zip feature disabled")
                Throw New ClassLib.SILException(3980, Globals.objI11N.GetMsg(10001))
            End If

            Dim sid As String = String.Empty
            Dim cn As String = String.Empty
            ' The Guest branch below reads sid and cn after this lookup.
            Dim user As String = Globals.objUser.LookupActiveSession(Globals.objSession.GetValue("MyUsername"), Globals.objSession.SessionId, sid, cn)

            ' Arg01 is split into file and folder IDs, Arg02 names the folder they live in, and
            ' Arg04 is a public link ID that overrides both.
            Dim fname As String = Globals.Arg01
            Dim fpath As String = Globals.Arg02
            Dim pubLink As String = Globals.Arg04

            ' Branch order matters: without a public link, an empty or Anonymous user is sent to
            ' log in. With a link, an empty user falls through to the public link block, while
            ' Anonymous still reaches its own branch.
            If (String.IsNullOrEmpty(pubLink) AndAlso (user = String.Empty Or user = "Anonymous")) Then
                'send them to Human.aspx instead to log in
                RedirectToHuman(strWebAppPath)
            ElseIf (user = String.Empty AndAlso Not String.IsNullOrWhiteSpace(pubLink)) Then
                ' No session user: the public link block below acts as anonymous in the link's org.
            ElseIf (user = "Anonymous") Then
                ' With a public link present, this acts in the URL's org first; the link block
                ' then switches to the link's org.
                Globals.objUser.ActAsAnonymousInInst(CInt(Globals.OrgID))
            ElseIf (user = "Guest") Then
                Dim gpi As New ClassLib.SILGuestPackageInfo(Globals)
                If String.IsNullOrEmpty(sid) Then
                    'no session ID (which could happen for the download link from the standard ready-to-pickup email)
                    gpi.LoadFromSession()
                Else
                    'we have the current session ID, look to the session table using the access code that came from the URL
                    If String.IsNullOrEmpty(cn) Then
                        Globals.objDebug.Log(30, String.Format("{0}: No guest access code found in session", GetType(DownloadHandler).Name))
                        Throw New ClassLib.SILException(2050, Globals.objI11N.GetMsg(42000))
                    Else
                        gpi.LoadPackageInfoFromAccessCode(cn)
                    End If
                End If
                ' Both loading paths end here, so a missing package gives the same 2050 error as a
                ' missing access code.
                If String.IsNullOrEmpty(gpi.PkgID) Then
                    'no package ID in the session
                    Globals.objDebug.Log(30, String.Format("{0}: No guest package ID found in session", GetType(DownloadHandler).Name))
                    Throw New ClassLib.SILException(2050, Globals.objI11N.GetMsg(42000))
                Else
                    'create a fake session as the guest user so they can download this file
                    Globals.objUser.ActAsGuestInInst(CInt(gpi.InstID), gpi.EmailAddr, False)
                    Globals.objUser.UpdateSession()
                    gpi.SaveToSession()
                End If
            ElseIf (Not Globals.objUser.ActAs(user, "", 0, -1)) Then
                Throw New ClassLib.SILException(2050, Globals.objI11N.GetMsg(42000)) 'unknown user error from ActAs()
            End If

            ' Rewrites fname and fpath so the same selection code below handles the link, e.g. a
            ' link to file 57 gives fname "file57" and the file's own folder as fpath.
            If (Not String.IsNullOrWhiteSpace(pubLink)) Then
                Dim linkDto As ValvoVex.DMZ.Application.Contracts.PublicLink.FilePublicLinkDto = Globals.objEngine.publicLinkEngine.GetFilePublicLinkAsAnonym(pubLink)
                ' An unknown link sends the caller to publiclinks.aspx with the link ID as Arg01.
                If linkDto Is Nothing Then
                    Globals.MyResponse.Redirect(String.Format("{0}{1}?Arg01={2}", strWebAppPath, "publiclinks.aspx", pubLink))
                End If
                Globals.OrgID = CStr(linkDto.OrgId)
                Globals.objUser.ActAsAnonymousInInst(CInt(Globals.OrgID))
                fname = String.Format("file{0}", linkDto.File.Id)
                fpath = linkDto.File.FolderID
            End If

            Dim parentFolder As ClassLib.SILFolder = Nothing
            Dim fileIds As New List(Of String)()
            Dim folderIds As New List(Of String)()

            ' Files are named either as a selection list in fname plus a folder spec, or as a path
            ' after the script name, such as /myfolder/sub/file.txt.
            If (Not String.IsNullOrEmpty(fname)) Then
                Globals.objUtility.MakeFileFolderCollections(fname, fileIds, folderIds)

                If (String.IsNullOrEmpty(fpath)) Then
                    Globals.objDebug.Log(20, String.Format("{0}: No download folder specified", GetType(DownloadHandler).Name))
                    Throw New ClassLib.SILException(2850, Globals.objI11N.GetMsg(50014))
                End If

                ' Check the access to folder.
                Dim folder_id As String = String.Empty
                Dim folder_path_hash As String = String.Empty
                ' The literal "attachments" maps to the user's institution messages folder with no
                ' path hash; any other value carries a folder ID and a path hash together.
                If (fpath = "attachments") Then
                    folder_id = Globals.objUser.InstMessagesFolderID
                Else
                    ClassLib.SILUtility.SplitFolderIDAndPathHash(fpath, folder_id, folder_path_hash)
                End If
                ' A folder that FromID cannot resolve is treated the same as a missing one, error
                ' 2850.
                parentFolder = ClassLib.SILFolder.FromID(Globals, folder_id, folder_path_hash, -1)
                If parentFolder Is Nothing Then
                    Globals.objDebug.Log(20, String.Format("{0}: Invalid download folder", GetType(DownloadHandler).Name))
                    Throw New ClassLib.SILException(2850, Globals.objI11N.GetMsg(50014))
                End If
            Else
                'deal with download links directly linked to files
                If (Not String.IsNullOrEmpty(strPathInfo)) Then
                    ' The path is XHTML-cleaned before lookup, and parentFolder is passed in as
                    ' Nothing; a failed lookup rethrows the engine's own error code and
                    ' description.
                    Dim fileid As String = Globals.objEngine.fileEngine.FilePathToID(ClassLib.SILUtility.XHTMLClean(strPathInfo, True), parentFolder)
                    If String.IsNullOrEmpty(fileid) Then Throw New ClassLib.SILException(Globals.objEngine.ErrorCode, Globals.objEngine.ErrorDescription)
                    Globals.objDebug.Log(60, String.Format("{0}: Found file ID {1} from path", GetType(DownloadHandler).Name, fileid))
                    fileIds.Add(fileid)
                Else
                    'otherwise, nothing to do
                End If
            End If

            _downloadId = Globals.Arg03

            ' Zero items is an error; exactly one file with no folders is streamed raw; anything
            ' else, e.g. one file plus one folder, or two files, becomes a zip.
            If (fileIds.Count = 0 And folderIds.Count = 0) Then
                Throw New ClassLib.SILException(2850, "Nothing to download")
            ElseIf (fileIds.Count = 1 And folderIds.Count = 0) Then
                Dim fileid = fileIds.First()
                Globals.objDebug.Log(60, String.Format("{0}: Downloading file {1}", GetType(DownloadHandler).Name, fileid))
                DownloadSingleFile(fileid, parentFolder, pubLink)
            Else
                Globals.objDebug.Log(60, String.Format("{0}: Downloading {1} file(s); {2} folder(s)", GetType(DownloadHandler).Name, fileIds.Count, folderIds.Count))
                DownloadMultipleFiles(fileIds, folderIds, parentFolder)
            End If

        Catch s As ClassLib.SILException
            Globals.objDebug.LogException(20, GetType(DownloadHandler).Name, s)
            ' Prefixes message 50012 to the original text and writes a generated exception page
            ' into the response.
            Dim e As Exception = New Exception((Globals.objI11N.GetMsg(50012) & s.Message))
            Dim genPageNoRet As String = Globals.objUtility.MakeExceptionPage(e, "")
            Globals.MyResponse.Write(genPageNoRet)
        Finally
            Globals.objDebug.Log(60, String.Format("{0}: Finished", GetType(DownloadHandler).Name))
            ' Runs on success, on SILException and on any other exception alike.
            Globals.CleanupVariables()
            _activeTransferUpdateService?.Close()
        End Try
    End Sub

    Private Sub RedirectToHuman(webAppPath As String)
        Globals.MyResponse.Redirect(String.Format("{0}human.aspx", webAppPath))
    End Sub

    ''' <summary>
    ''' A fresh handler is built per file and given a NullActiveTransfersUpdateService rather than
    ''' the shared field, because this class does its own reporting through InitTransfer and the
    ''' related helpers.
    ''' </summary>
    Private Function GetFileDownloadHandler() As IFileDownloadRequestHandler(Of FileDownloadRequest, DownloadFileResult)
        Dim ls As New ClassLib.SILLargeXfer(Globals)
        Dim activeTransferService As IActiveTransfersUpdateService = New NullActiveTransfersUpdateService()
        Return New FileDownloadHandler(Globals, Globals.objUser, ls, Globals.objEngine.fileEngine, Globals.objEngine, activeTransferService, Globals.FileSystemFactory, Globals.objDebug)
    End Function


    ''' <summary>
    ''' Sends both a quoted filename and a UTF-8 filename* form, e.g. "report 1;2.txt" gives
    ''' filename="report 1;2.txt"; filename*=UTF-8''report%201%3B2.txt.
    ''' </summary>
    Private Shared Function MakeContentDispositionValue(fileName As String) As String
        Return String.Format("attachment; filename=""{0}""; filename*=UTF-8''{1}",
                             EncodeContentDispositionFilename(fileName),
                             EncodeContentDispositionFilenameStar(fileName))
    End Function

    ''' <summary>
    ''' Only double quotes are escaped with a backslash; other characters pass through as they are.
    ''' </summary>
    Private Shared Function EncodeContentDispositionFilename(fileName As String) As String
        Return fileName.Replace("""", "\""")
    End Function

    Private Shared Function EncodeContentDispositionFilenameStar(fileName As String) As String
        ' "%" is escaped first so the later "%3F" is not turned into "%253F". "?" is escaped
        ' before UrlPathEncode because that method encodes only the part before a "?". "," and ";"
        ' are escaped afterwards because UrlPathEncode leaves them alone.
        Return HttpUtility.UrlPathEncode(fileName.Replace("%", "%25").Replace("?", "%3F")).Replace(",", "%2C").Replace(";", "%3B")
    End Function

    Private Sub DownloadSingleFile(fileId As String, parentFolder As ClassLib.SILFolder, publicLinkId As String)
        Dim handler = GetFileDownloadHandler()
        ' Carries the public link ID; the zip path builds its requests with True as the second
        ' argument instead.
        Dim request = New FileDownloadRequest(fileId, False) With {.PublicLinkId = publicLinkId}
        Dim result As DownloadFileResult = handler.Handle(request)
        If result.IsSuccessful Then
            Dim originalFilename As String = result.OriginalFilename
            ' The header uses the un-cleaned name, while the transfer record gets the stored
            ' original name.
            Dim safeDownloadFilename As String = ClassLib.SILUtility.XHTMLUnClean(originalFilename)

            Dim xferId As Long = InitTransfer(fileId, originalFilename, result.FileSize, parentFolder)

            Globals.MyResponse.ContentType = "application/octet-stream"
            Globals.MyResponse.AddHeader("Content-Disposition", MakeContentDispositionValue(safeDownloadFilename))
            ' The size is known up front here, unlike the zip path, so Content-Length can be sent;
            ' BufferOutput off lets bytes reach the client as they are written.
            Globals.MyResponse.AddHeader("Content-Length", CStr(result.FileSize))
            Globals.MyResponse.BufferOutput = False

            ' write the data to the output stream
            Globals.objDebug.Log(60, String.Format("{0}: Writing file data to output stream", "DownloadSingleFile"))
            ' DoTransfer closes result.FileStream; if it throws, EndTransfer and the records below
            ' are skipped.
            DoTransfer(xferId, result.FileStream, Globals.MyResponse.OutputStream)
            EndTransfer(xferId)

            ' For a single file the hash comes from the download result, not from the bytes just
            ' sent.
            StoreDownloadHash(result.Hash, parentFolder)

            ' The log ID returned here ties the download record to the file row.
            Dim logId As String = handler.LogResult(Nothing)
            StoreFileDownloadInfo(logId, fileId, result.OriginalFilename)
        Else
            ' Surfaces the handler's failure as the error page built in ProcessRequest.
            Throw New ClassLib.SILException(result.Error.ErrorCode, result.Error.Description)
        End If
    End Sub
    Private Sub DownloadMultipleFiles(fileIds As IReadOnlyCollection(Of String), folderIds As IReadOnlyCollection(Of String), parentFolder As ClassLib.SILFolder)
        ' Only checked for two or more loose files; when true, top-level entries use
        ' result.Filename instead of OriginalFilename.
        Dim hasDuplicates = fileIds.Count > 1 AndAlso Globals.objEngine.fileEngine.FileListHasDuplicateFilenames(fileIds)

        Globals.MyResponse.ContentType = "application/zip"
        Globals.MyResponse.AddHeader("Content-Disposition", MakeContentDispositionValue("files.zip"))
        Globals.MyResponse.BufferOutput = False

        ' Chain is zip, then MD5 hash stream, then a 16 KB buffer, then the response, so the hash
        ' covers exactly the archive bytes sent. No Content-Length is set because the archive size
        ' is unknown until it is finished.
        Using outputStream = New BufferedStream(Globals.MyResponse.OutputStream, 16384), md5Stream = New HashOutputStream(outputStream, HashAlgorithms.MD5)
            Using zipStream As ZipOutputStream = New ZipOutputStream(md5Stream)
                ' ToList forces every loose file to be written now, in order, before any folder; a
                ' failed file yields 0.
                Dim fileXferIds = fileIds.Select(Function(fileId) AddFileToZipStream(fileId, String.Empty, parentFolder, hasDuplicates, zipStream)).ToList()

                For Each folderId As String In folderIds
                    ' Folder results are filtered to positive IDs here; the loose-file IDs are
                    ' filtered at the end.
                    fileXferIds.AddRange(AddFolderToZipStream(folderId, String.Empty, parentFolder, zipStream).Where(Function(xferId) xferId > 0))
                Next

                ' Finish writes the archive trailer, which must happen before the hash is read so
                ' the hash covers the whole zip.
                zipStream.Finish()
                outputStream.Flush()

                Dim hash As String = ByteArrayUtility.Convert.ToHex(md5Stream.Finish())
                Globals.objDebug.Log(60, String.Format("*** Hash: {0}", hash))

                StoreDownloadHash(hash, parentFolder)

                'Will only be called if a successful file added to the zip stream
                fileXferIds.FindAll(Function(xferId) xferId > 0).ForEach(AddressOf EndTransfer)
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Returns 0 when the handler fails, so one unreadable file is skipped rather than aborting the
    ''' archive.
    ''' </summary>
    Private Function AddFileToZipStream(fileId As String, relativePath As String, parentFolder As ClassLib.SILFolder, hasDuplicates As Boolean, zipStream As ZipOutputStream) As Long
        Globals.objDebug.Log(60, String.Format("{0}: Downloading file {1}", "AddFileToZipStream", fileId))

        Dim handler = GetFileDownloadHandler()
        Dim request = New FileDownloadRequest(fileId, True)
        Dim result As DownloadFileResult = handler.Handle(request)

        If Not result.IsSuccessful Then
            Return 0
        End If

        ' relativePath is the folder prefix built by AddFolderToZipStream, empty for loose files,
        ' e.g. "Docs/" plus "a.txt" gives "Docs/a.txt". The entry name is sanitized, but the
        ' transfer record keeps this raw path.
        Dim relativeFilePath As String = String.Concat(relativePath, If(hasDuplicates, result.Filename, result.OriginalFilename))
        Dim safeFilename As String = ClassLib.SILUtility.ReplaceInvalidCharsInFilename(ClassLib.SILUtility.XHTMLUnClean(relativeFilePath))

        Dim xferId As Long = InitTransfer(fileId, relativeFilePath, result.FileSize, parentFolder)

        Globals.objDebug.Log(60, String.Format("{0}: Writing '{1}' size {2} to zip stream", "AddFileToZipStream", safeFilename, result.FileSize))

        ' The size is set before writing; IsUnicodeText makes SharpZipLib store the entry name as
        ' UTF-8.
        Dim zipEntry As ZipEntry = New ZipEntry(safeFilename) With {.Size = result.FileSize, .IsUnicodeText = True}
        zipStream.PutNextEntry(zipEntry)
        DoTransfer(xferId, result.FileStream, zipStream)
        ' Marks this file complete; EndTransfer is only called after the whole archive is
        ' finished.
        CompleteTransfer(xferId)

        Dim logId As String = handler.LogResult(Nothing)
        StoreFileDownloadInfo(logId, fileId, result.OriginalFilename)

        Return xferId
    End Function

    ''' <summary>
    ''' Recurses through subfolders and returns every transfer ID, including 0 for failed files. A
    ''' folder whose details or contents cannot be read, or that is empty, adds nothing to the zip.
    ''' </summary>
    Private Function AddFolderToZipStream(folderId As String, relativePath As String, parentFolder As ClassLib.SILFolder, zipStream As ZipOutputStream) As IEnumerable(Of Long)
        Dim xferIds As New List(Of Long)()
        Globals.objDebug.Log(60, String.Format("{0}: Downloading folder {1}", "AddFolderToZipStream", folderId))

        'Get the details of the current folder
        Dim folderDetailsHandler = New GetFolderDetailsHandler(Globals.objEngine.folderEngine, Globals.objEngine)
        Dim folderDetailsRequest = New FolderRequest(CInt(folderId))
        Dim folderDetailResult As FolderDetailsResult = folderDetailsHandler.Handle(folderDetailsRequest)

        If (folderDetailResult.IsSuccessful) Then
            'Get folder content for the current folder
            Dim contentHandler As New FolderContentHandler(New RecordSetFactory(Globals.objWrap.Connection),
                                         Globals.objWrap.Connection,
                                         Globals.objEngine.folderEngine,
                                         Globals.objUser,
                                         Globals.objI11N,
                                         Globals.objDebug) With {.AllowNoPaging = True}
            ' Asks for page 1 with size 0, sorted by name ascending, together with AllowNoPaging
            ' set above.
            Dim contentRequest As New FolderContentRequest(CInt(folderId), 1, 0, "name", "asc")
            Dim contentResult As GetFolderContentResult = contentHandler.Handle(contentRequest)
            If contentResult.IsSuccessful AndAlso contentResult.Content.Count > 0 Then
                ' The duplicate check is per folder, so names that repeat only across different
                ' folders do not switch those files to result.Filename.
                Dim hasDuplicates As Boolean = Globals.objEngine.folderEngine.FolderHasDuplicateFilenames(CInt(folderId))
                ' relativePath is ByVal, so the appended folder name only affects this call and
                ' its children, e.g. "Docs/Sub/b.txt".
                relativePath = String.Concat(relativePath, ClassLib.SILUtility.ReplaceInvalidCharsInFoldername(folderDetailResult.Folder.Name), "/")
                For Each content As FolderContentItemDto In contentResult.Content
                    ' Content types other than Folder and File are ignored.
                    Select Case content.Type
                        Case ContentItemTypeEnum.Folder
                            'content is a subfolder
                            xferIds.AddRange(AddFolderToZipStream(CStr(content.Id), relativePath, parentFolder, zipStream))
                        Case ContentItemTypeEnum.File
                            'content is a file
                            xferIds.Add(AddFileToZipStream(CStr(content.Id), relativePath, parentFolder, hasDuplicates, zipStream))
                    End Select
                Next
            Else
                Globals.objDebug.Log(60, String.Format("{0}: Unable to list contents, or folder is empty, skipping...", "AddFolderToZipStream"))
            End If
        Else
            Globals.objDebug.Log(60, String.Format("{0}: Unable to get details for this folder, skipping...", "AddFolderToZipStream"))
        End If

        Return xferIds
    End Function

    'Initialize a transfer for this file and return the transfer ID
    Private Function InitTransfer(fileId As String, fileName As String, fileSize As Long, parentFolder As ClassLib.SILFolder) As Long
        Dim xferId As Long
        ' Records a download at 0 bytes with the user, agent, file and folder details; the ID is
        ' whatever Init leaves in xferId.
        Dim result As ActiveTransferStatusUpdateResult = _activeTransferUpdateService.Init(xferId, SystemSettings.NodeID, TransferDirectionEnum.Download, Globals.objUser.InstID, Globals.objUser.ID, Globals.objUser.LoginName, Globals.objUser.Realname, Globals.objUser.IPAddress, Now(), 0, fileSize, fileId, fileName, CStr(parentFolder.ID), parentFolder.Path, parentFolder.FolderType, Globals.AgentBrand, Globals.AgentVersion, TransferModuleEnum.FileLibrary)

        ' A failed init is only logged; the file is still sent.
        If result.IsSuccessful Then
            Globals.objDebug.Log(60, String.Format("{0}: initialized transfer reporting with xferId {1}", "DownloadHandler", xferId))
        Else
            Globals.objDebug.Log(20, String.Format("{0}: error initializing transfer: ${1}", "DownloadHandler", result.Error))
        End If

        Return xferId
    End Function

    'Do the actual file transfer for the current file between input and output streams
    Private Sub DoTransfer(xferId As Long, inputStream As Stream, outputStream As Stream)
        ' A VB upper bound of 16384 makes this 16385 bytes.
        Dim buffer As Byte() = New Byte(16384) {}
        Dim bytesRead As Integer
        Dim totBytes As Long = 0

        Try
        Do
            bytesRead = inputStream.Read(buffer, 0, buffer.Length)

            If (bytesRead > 0) Then
                totBytes += bytesRead
                outputStream.Write(buffer, 0, bytesRead)
                ' Reports the running total after every chunk, e.g. a 40,000-byte file read in
                ' full chunks reports 16385, 32770 and then 40000.
                UpdateTransfers(xferId, totBytes)
            End If
        Loop While (bytesRead > 0)

        Finally
        ' Only the input is closed, even if a write fails; the output stays open because the zip
        ' path keeps writing further entries to it.
        inputStream.Close()
        End Try
    End Sub

    Private Sub UpdateTransfers(xferId As Long, currentBytes As Long)
        'Update current total bytes for this transfer
        _activeTransferUpdateService.Update(xferId, currentBytes)
    End Sub

    Private Sub CompleteTransfer(xferId As Long)
        _activeTransferUpdateService.Complete(xferId)
    End Sub

    '  log the end of a large transfer and remove it from the active transfers tables
    Private Sub EndTransfer(xferId As Long)
        ' Called once per transfer after its data has been fully written: directly for a single
        ' file, and only at the very end for a zip.
        _activeTransferUpdateService.End(xferId, Now, 0, String.Empty, False)
    End Sub

    Private Sub StoreDownloadHash(hash As String, folder As ClassLib.SILFolder)
        ' Writes one row per download when a download ID was supplied; a failed insert is only
        ' logged and does not stop the download.
        If (Not String.IsNullOrEmpty(_downloadId)) Then
            Dim dmlRec As New ClassLib.DMLRecord(Globals, ClassLib.SqlTable.MultipleDownload)
            dmlRec.AddColumn("DownloadID", _downloadId, False)
            dmlRec.AddColumn("DownloadHash", hash, False)
            dmlRec.AddColumn("InstID", Globals.objUser.InstID, False)
            dmlRec.AddColumn("Username", Globals.objUser.Username, False)
            dmlRec.AddColumn("FolderID", folder.ID, False)
            dmlRec.AddColumn("FolderPath", folder.Path, False)
            dmlRec.AddColumn("Timestamp", Globals.objWrap.NiceNow(True), False)

            If (Not dmlRec.DoInsert()) Then
                Globals.objDebug.Log(60, String.Format("{0}: Unable to store multiple download hash.", "StoreDownloadHash"))
            End If
        End If
    End Sub

    Private Sub StoreFileDownloadInfo(logId As String, fileId As String, fileName As String)
        If (Not String.IsNullOrEmpty(_downloadId)) Then
            ' Adds one row per file, linking the download ID to the file and its log ID; a failed
            ' insert is only logged.
            Dim dmlRec As New ClassLib.DMLRecord(Globals, ClassLib.SqlTable.MultipleDownloadFile)
            dmlRec.AddColumn("DownloadID", _downloadId, False)
            dmlRec.AddColumn("FileId", fileId, False)
            dmlRec.AddColumn("FileName", fileName, False)
            dmlRec.AddColumn("LogID", logId, False)

            If (Not dmlRec.DoInsert()) Then
                Globals.objDebug.Log(60, String.Format("{0}: Unable to store download information.", "StoreFileDownloadInfo"))
            End If
        End If
    End Sub

    Public Overrides ReadOnly Property IsReusable() As Boolean
        Get
            ' Each request gets a new handler instance, so the instance fields above are never
            ' shared between requests.
            Return False
        End Get
    End Property
End Class

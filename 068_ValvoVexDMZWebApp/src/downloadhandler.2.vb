' Serves file downloads over HTTP: one file is streamed raw, while several files or any folders
' are streamed as a single zip archive. ProcessRequest sets up the request globals, checks the
' multiple-download-as-zip feature, and establishes an identity: session user, guest package,
' anonymous user or public link. It then resolves the file and folder selection from request
' arguments or path info and hands it to DownloadSingleFile or DownloadMultipleFiles. Each file
' goes through InitTransfer, DoTransfer and CompleteTransfer or EndTransfer on the per-request
' _activeTransferUpdateService. When a download id is supplied, the hash and one row per file are
' also recorded.
Imports System.IO
Imports System.Web
Imports ICSharpCode.SharpZipLib.Zip
Imports ValvoVex.DMZ.Application.Contracts.Common
Imports ValvoVex.DMZ.Application.Contracts.PublicLink
Imports ValvoVex.DMZ.Application.Contracts.TransferStatus
Imports ValvoVex.DMZ.Application.Contracts.TransferStatus.Service
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS
Imports ValvoVex.DMZ.Application.Files
Imports ValvoVex.DMZ.Core.Cryptography.Hashing
Imports ValvoVex.DMZ.Core.Cryptography
Imports ValvoVex.DMZ.Core.Files
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Application.TransferStatus.Service
Imports ValvoVex.DMZ.Application.Contracts.Files
Imports ValvoVex.DMZ.Application.Contracts.Folders
Imports ValvoVex.DMZ.Crosscutting
Imports ValvoVex.DMZ.Application.Folders

Public Class DownloadHandler
    Inherits OrgUrlHttpHandler

    Private _features As ValvoVex.DMZ.Crosscutting.IFeatureDiscoveryService
    ''' <summary>
    ''' Created inside ProcessRequest for each request and closed in its Finally block, so the
    ''' transfer helpers below only work while a request is being processed.
    ''' </summary>
    Private _activeTransferUpdateService As MultiFileActiveTransfersUpdateService
    ''' <summary>
    ''' Taken from Arg03 before any download method runs; while it is empty, StoreDownloadHash and
    ''' StoreFileDownloadInfo insert nothing.
    ''' </summary>
    Private _downloadId As String

#Region "Constructors and Destructors"
    Sub New()
        MyBase.New()

        _features = New Crosscutting.FeatureDiscoveryService.FeatureDiscoveryService
    End Sub

#End Region

#Region "IHttpHandler Members"
    Public Overrides ReadOnly Property IsReusable() As Boolean
        Get
            ' The instance holds per-request state in its fields, so ASP.NET must not hand one
            ' instance to several requests.
            Return False
        End Get
    End Property
#End Region

#Region "Privates"

    ''' <summary>
    ''' Steps run in a fixed order: base processing, globals, feature gate, identity, target
    ''' resolution, then dispatch. Only SILException is turned into an error page; other exceptions
    ''' propagate, though the Finally block still runs.
    ''' </summary>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        Try
            MyBase.ProcessRequest(context)

            Globals.InitVariables(True)

            Globals.objUtility.XSLPath = SystemSettings.XSLPathRoot

            Globals.objDebug.Log(50, "-------------------- Download Handler starting --------------------")
            ' Needs the globals initialised just above, because its constructor takes the
            ' request's i18n and debug objects.
            _activeTransferUpdateService = New MultiFileActiveTransfersUpdateService(Globals.objI11N, Globals.objDebug)

            ' sniff out base path to this web app from the script 
            Dim scriptName As String = Globals.MyRequest.CurrentExecutionFilePath
            ' as long as this handler is in the same folder as the pages we want to send it to
            Dim pathInfo As String = Globals.MyRequest.PathInfo

            ' A bare slash counts as no path info, so the path-based lookup below is not attempted
            ' for it.
            If pathInfo = "/" Then pathInfo = String.Empty

            ' Keeps everything up to and including the last slash, e.g. "/dmz/dl.ashx" gives
            ' "/dmz/", the prefix used for the redirect targets.
            Dim webAppPath As String = scriptName.Substring(0, scriptName.LastIndexOf("/"c) + 1)

            Globals.GetOrgID(UrlOrgID)

            ' grab incoming vars
            Globals.GetIncomingVariables(False)

            ' The gate comes before any branching, so with the feature off even a single-file
            ' download fails with the generic message.
            If Not (_features.IsFeatureEnabled(Crosscutting.Features.MultipleDownloadAsZipFeature.Name)) Then
                Globals.objDebug.Log(30, "Multiple download as zip feature disabled")
                Throw New SILException(3980, Globals.objI11N.GetMsg(10001)) 'intentionally using a generic error
            End If

            'Check for Active Session
            Dim packageID As String = String.Empty
            Dim accessCode As String = String.Empty
            Dim username As String
            username = Globals.objUser.LookupActiveSession(Globals.objSession.GetValue("MyUsername"), Globals.objSession.SessionId, packageID, accessCode)

            ' Arg01 carries the selection, Arg02 its parent folder and Arg04 an optional public
            ' link id.
            Dim fileID As String = Globals.Arg01
            Dim folderID As String = Globals.Arg02
            Dim publicLinkId As String = Globals.Arg04

            ' Branch order matters: an empty or "Anonymous" session without a public link is
            ' redirected before the anonymous case below is reached. Response.Redirect ends the
            ' response by aborting the thread, which this Catch does not handle, but Finally still
            ' runs.
            If String.IsNullOrEmpty(publicLinkId) AndAlso (username = String.Empty Or username = "Anonymous") Then
                RedirectToHuman(webAppPath)
            ElseIf username = String.Empty AndAlso Not String.IsNullOrWhiteSpace(publicLinkId) Then
                ' No session user: the public link block below sets the anonymous identity.
            ElseIf username = "Anonymous" Then
                Globals.objUser.ActAsAnonymousInInst(CInt(Globals.OrgID))
            ElseIf username = "Guest" Then
                ' A guest's package is loaded from the session when no package id came back from
                ' the lookup; otherwise it is loaded from the access code, which must then be
                ' present.
                Dim guestPackageInfo As New SILGuestPackageInfo(Globals)
                If String.IsNullOrEmpty(packageID) Then
                    ' try to get package info from session
                    guestPackageInfo.LoadFromSession()
                Else
                    If String.IsNullOrEmpty(accessCode) Then
                        Globals.objDebug.Log(30, String.Format("{0}: No guest access code found in session", "DownloadHandler"))
                        Throw New SILException(2050, Globals.objI11N.GetMsg(42000)) ' Invalid username or password
                    End If

                    guestPackageInfo.LoadPackageInfoFromAccessCode(accessCode)
                End If

                ' Whichever path loaded the package, it must yield a package id, or the request
                ' fails with the generic invalid-credentials message.
                If (String.IsNullOrEmpty(guestPackageInfo.PkgID)) Then
                    Globals.objDebug.Log(30, String.Format("{0}: No guest package ID found in session", "DownloadHandler"))
                    Throw New SILException(2050, Globals.objI11N.GetMsg(42000)) ' Invalid username or password
                End If

                ' Runs as the guest inside the package's institution, then writes the session and
                ' package info back so a later request can take the LoadFromSession path.
                Globals.objUser.ActAsGuestInInst(CInt(guestPackageInfo.InstID), guestPackageInfo.EmailAddr, False)
                Globals.objUser.UpdateSession()
                guestPackageInfo.SaveToSession()
            ElseIf Not Globals.objUser.ActAs(username, "", 0, -1) Then
                Throw New SILException(2050, Globals.objI11N.GetMsg(42000))
            End If

            ' A valid public link overrides the request's organisation, identity, file and folder.
            ' The file id is formatted as "file" plus the link's file id and then parsed by
            ' MakeFileFolderCollections like any other selection.
            If Not String.IsNullOrWhiteSpace(publicLinkId) Then
                Dim publicLink As FilePublicLinkDto = Globals.objEngine.publicLinkEngine.GetFilePublicLinkAsAnonym(publicLinkId)
                If publicLink Is Nothing Then
                    ' Redirect ends the response, so execution does not continue to read a Nothing
                    ' link.
                    Globals.MyResponse.Redirect(String.Format("{0}{1}?Arg01={2}", webAppPath, "publiclinks.aspx", publicLinkId))
                End If
                Globals.OrgID = publicLink.OrgId
                Globals.objUser.ActAsAnonymousInInst(CInt(Globals.OrgID))
                fileID = String.Format("file{0}", publicLink.File.Id)
                folderID = publicLink.File.FolderID
            End If

            'Assume Single file download (original behavior)
            Dim parentFolder As SILFolder = Nothing
            ' Filled either from the selection in fileID or from the single file found through
            ' path info; the counts decide the download mode below.
            Dim fileIds As New List(Of String)
            Dim folderIds As New List(Of String)

            'Check if it download multiple files
            If Not String.IsNullOrEmpty(fileID) Then
                '(First figure out if file or folder selected then handle accordingly)
                Globals.objUtility.MakeFileFolderCollections(fileID, fileIds, folderIds)
                'Handle the case we have a file view and file/folder in the view is selected
                'folderID is the parent folder

                If String.IsNullOrEmpty(folderID) Then
                    Globals.objDebug.Log(20, String.Format("{0}: No download folder specified", "DownloadHandler"))
                    Throw New SILException(2850, Globals.objI11N.GetMsg(50014))
                End If
                Dim forderId As String = String.Empty
                Dim folderPathHash As String = String.Empty

                ' The literal "attachments" maps to the user's institution messages folder. Any
                ' other value carries a folder id and a path hash, which are split apart here.
                If folderID = "attachments" Then
                    forderId = Globals.objUser.InstMessagesFolderID
                Else
                    SILUtility.SplitFolderIDAndPathHash(folderID, forderId, folderPathHash)
                End If

                parentFolder = SILFolder.FromID(Globals, forderId, folderPathHash, -1)
                If parentFolder Is Nothing Then
                    Globals.objDebug.Log(20, String.Format("{0}: Invalid download folder", "DownloadHandler"))
                    Throw New SILException(2850, Globals.objI11N.GetMsg(50014))
                End If
            ElseIf Not String.IsNullOrEmpty(pathInfo) Then
                ' given a path info, e.g., :theFilePath
                Dim downloadFileID As String = Globals.objEngine.fileEngine.FilePathToID(SILUtility.XHTMLClean(pathInfo, True), parentFolder)
                If String.IsNullOrEmpty(downloadFileID) Then
                    Throw New SILException(Globals.objEngine.ErrorCode, Globals.objEngine.ErrorDescription)
                End If
                Globals.objDebug.Log(60, String.Format("{0}: Found file ID {1} from path", "DownloadHandler", downloadFileID))

                fileIds.Add(downloadFileID)
            End If

            _downloadId = Globals.Arg03

            ' An empty selection is an error. Exactly one file and no folders is sent raw.
            ' Anything else is zipped, so a single folder or two files both produce files.zip.
            If fileIds.Count = 0 And folderIds.Count = 0 Then
                ' if file ID missing, throw error
                Throw New SILException(2850, "Nothing to download")
            ElseIf fileIds.Count = 1 And folderIds.Count = 0 Then 'Single file request
                Dim singleFileId As String = fileIds.First
                Globals.objDebug.Log(60, String.Format("{0}: Downloading file {1}", "DownloadHandler", singleFileId))
                DownloadSingleFile(singleFileId, parentFolder, publicLinkId)
            Else 'Multiple files request
                Globals.objDebug.Log(60, String.Format("{0}: Downloading {1} file(s); {2} folder(s)", "DownloadHandler", fileIds.Count, folderIds.Count))
                DownloadMultipleFiles(fileIds, folderIds, parentFolder)
            End If

        Catch ex As SILException
            Globals.objDebug.LogException(20, "DownloadHandler", ex)
            ' The user sees the localized message 50012 followed by the exception text, rendered
            ' as an exception page in the response body.
            Dim se As New Exception(Globals.objI11N.GetMsg(50012) & ex.Message)
            Dim sMsg As String = Globals.objUtility.MakeExceptionPage(se, "")
            Globals.MyResponse.Write(sMsg)
        Finally
            Globals.objDebug.Log(60, String.Format("{0}: Finished", "DownloadHandler"))
            ' Cleanup and closing the transfer service run on every exit, including the thread
            ' abort caused by a redirect.
            Globals.CleanupVariables()
            If Me._activeTransferUpdateService IsNot Nothing Then
                Me._activeTransferUpdateService.Close()
            End If
        End Try
    End Sub

    Private Sub RedirectToHuman(ByVal webAppPath As String)
        Globals.MyResponse.Redirect(String.Format("{0}human.aspx", webAppPath))
    End Sub

    ''' <summary>
    ''' A new handler is built per file. It gets a NullActiveTransfersUpdateService rather than
    ''' _activeTransferUpdateService; progress is reported through this class's own InitTransfer,
    ''' DoTransfer and end calls instead.
    ''' </summary>
    Private Function GetFileDownloadHandler() As IFileDownloadRequestHandler(Of FileDownloadRequest, DownloadFileResult)
        Return New FileDownloadHandler(Globals, Globals.objUser, _
                                                        New SILLargeXfer(Globals), Globals.objEngine.fileEngine, _
                                                        Globals.objEngine, _
                                                        New NullActiveTransfersUpdateService(), _
                                                        Globals.FileSystemFactory, Globals.objDebug)
    End Function

    ''' <summary>
    ''' Emits both a quoted filename and a UTF-8 filename* parameter. For "my file;1.txt" this gives
    ''' filename="my file;1.txt"; filename*=UTF-8''my%20file%3B1.txt.
    ''' </summary>
    Private Shared Function MakeContentDispositionValue(ByVal fileName As String) As String
        Return String.Format("attachment; filename=""{0}""; filename*=UTF-8''{1}", EncodeContentDispositionFilename(fileName), EncodeContentDispositionFilenameStar(fileName))
    End Function

    Private Shared Function EncodeContentDispositionFilename(fileName As String) As String
        ' Backslash-escapes double quotes so the name cannot close the quoted string early.
        Return fileName.Replace("""", "\""")
    End Function

    Private Shared Function EncodeContentDispositionFilenameStar(fileName As String) As String
        ' "%" is escaped first so that the "%3F" added for "?" is not escaped again. "?" is
        ' escaped before UrlPathEncode because UrlPathEncode leaves everything after a "?"
        ' unencoded. Commas and semicolons are escaped afterwards because UrlPathEncode leaves
        ' them in place.
        Return HttpUtility.UrlPathEncode(fileName.Replace("%", "%25").Replace("?", "%3F")).Replace(",", "%2C").Replace(";", "%3B")
    End Function

    Private Sub DownloadSingleFile(ByVal fileId As String, ByVal parentFolder As SILFolder, ByVal publicLinkId As String)
        Dim requestHandler As IFileDownloadRequestHandler(Of FileDownloadRequest, DownloadFileResult) = GetFileDownloadHandler()

        ' The public link id travels with the request so the download handler can authorise access
        ' through the link.
        Dim result As DownloadFileResult = requestHandler.Handle(New FileDownloadRequest(fileId, False) With {.PublicLinkId = publicLinkId})

        If result.IsSuccessful Then
            Dim originalFilename As String = result.OriginalFilename
            Dim decodedFilename As String = SILUtility.XHTMLUnClean(originalFilename)

            ' The transfer record gets the stored original name, while the header below uses the
            ' decoded form.
            Dim xferId As Long = InitTransfer(fileId, originalFilename, result.FileSize, parentFolder)

            Globals.MyResponse.ContentType = "application/octet-stream"
            Globals.MyResponse.AddHeader("Content-Disposition", MakeContentDispositionValue(decodedFilename))
            ' The length is known in advance here, unlike the zip path; turning buffering off
            ' streams the file straight to the client.
            Globals.MyResponse.AddHeader("Content-Length", result.FileSize)
            Globals.MyResponse.BufferOutput = False

            Globals.objDebug.Log(60, String.Format("{0}: Writing file data to output stream", "fileDownloadHandler"))

            DoTransfer(xferId, result.FileStream, Globals.MyResponse.OutputStream)

            ' A single file only gets EndTransfer once the whole body is written.
            EndTransfer(xferId)

            ' The hash comes from the download handler's result rather than being computed over
            ' the response.
            StoreDownloadHash(result.Hash, parentFolder)

            Dim logId = requestHandler.LogResult(Nothing)
            StoreFileDownloadInfo(logId, fileId, result.OriginalFilename)
        Else
            ' Turns a failed result into a SILException, which ProcessRequest renders as an error
            ' page.
            Throw New SILException(result.Error.ErrorCode, result.Error.Description)
        End If
    End Sub

    Private Sub DownloadMultipleFiles(ByVal fileIds As IReadOnlyCollection(Of String), ByVal folderIds As IReadOnlyCollection(Of String), ByVal parentFolder As SILFolder)
        ' Duplicate names are only checked with more than one file. When duplicates exist, entries
        ' use result.Filename instead of OriginalFilename.
        Dim hasDuplicateFilenames As Boolean = (fileIds.Count > 1) AndAlso Globals.objEngine.fileEngine.FileListHasDuplicateFilenames(fileIds)

        'Indicate that the response will contains the zip file
        Globals.MyResponse.ContentType = "application/zip"

        'Ensure ValvoVex uses the correct filename in the response
        Globals.MyResponse.AddHeader("Content-Disposition", MakeContentDispositionValue("files.zip"))

        'Make sure the paging of IIS/ASP (bufferOutput) is turned off.
        ' Since the contents of the file can be large, we don't want 
        ' to hold the contents of the download in the server's memory
        Globals.MyResponse.BufferOutput = False

        ' Writers are chained zip → hash → buffer → response, so the SHA-1 covers exactly the
        ' archive bytes sent to the client.
        Using responseStreamBuffer As New BufferedStream(Globals.MyResponse.OutputStream, bufferSize:=16384) ' 2^14
            Using filehashStream As New HashOutputStream(responseStreamBuffer, HashAlgorithms.Sha1)

                Using zipStream As New ZipOutputStream(filehashStream)
                    'Add each file to the stream
                    Dim xferIds As List(Of Long) = fileIds.
                        Select(Function(fileId) AddFileToZipStream(fileId, String.Empty, parentFolder, hasDuplicateFilenames, zipStream)).ToList

                    For Each folderId As String In folderIds
                        Dim childXferIds = AddFolderToZipStream(folderId, String.Empty, parentFolder, zipStream)
                        ' Zero ids from failed files inside folders are dropped here; top-level
                        ' zeros are filtered just before EndTransfer.
                        xferIds.AddRange(childXferIds.Where(Function(xferId) xferId > 0))
                    Next

                    'Finalize the contents of the zip file and write the end tags
                    zipStream.Finish()

                    'Now that we are done writing to the response ensure everything has been 
                    'written into the stream.
                    responseStreamBuffer.Flush()

                    'Get hash value
                    Dim fileHash = ByteArrayUtility.Convert.ToHex(filehashStream.Finish())
                    Globals.objDebug.Log(60, String.Format("*** Hash: {0}", fileHash))

                    StoreDownloadHash(fileHash, parentFolder)
                    ' Each file was already marked complete while being added; ending the
                    ' transfers is deferred until the whole archive has been sent.
                    xferIds.FindAll(Function(xferId) xferId > 0).ForEach(AddressOf EndTransfer)

                    ' End using stream
                End Using
                ' End using stream
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Adds one file as a zip entry whose path is relativePath plus its name, e.g. "Docs/" and
    ''' "q1.pdf" give "Docs/q1.pdf". Returns the transfer id, or 0 when the download request fails,
    ''' in which case no entry is written.
    ''' </summary>
    Private Function AddFileToZipStream(ByVal fileId As String, ByVal relativePath As String, ByVal parentFolder As SILFolder, _
                                       ByVal hasDuplicates As Boolean, ByVal zipStream As ZipOutputStream) As Long
        Globals.objDebug.Log(60, String.Format("{0}: Downloading file {1}", "AddFileToZipStream", fileId))

        Dim requestHandler = GetFileDownloadHandler()
        Dim request As New FileDownloadRequest(fileId, True)
        Dim result As DownloadFileResult = requestHandler.Handle(request)

        If result.IsSuccessful Then
            Dim filename As String = relativePath & If(hasDuplicates, result.Filename, result.OriginalFilename)
            Dim encodedFilename = SILUtility.XHTMLUnClean(filename)
            ' Name cleanup is applied only to the entry name; the transfer record keeps the
            ' unmodified name.
            encodedFilename = SILUtility.ReplaceInvalidCharsInFilename(encodedFilename)

            Dim xferId As Long = InitTransfer(fileId, filename, result.FileSize, parentFolder)

            Globals.objDebug.Log(60, String.Format("{0}: Writing '{1}' size {2} to zip stream", "AddFileToZipStream", encodedFilename, result.FileSize))

            Dim ze As New ZipEntry(encodedFilename)
            ze.Size = result.FileSize
            ' Marks the entry name as Unicode so SharpZipLib stores it as UTF-8.
            ze.IsUnicodeText = True
            zipStream.PutNextEntry(ze)

            DoTransfer(xferId, result.FileStream, zipStream)

            ' Only marks the file complete; EndTransfer runs later in DownloadMultipleFiles once
            ' the archive is finished.
            CompleteTransfer(xferId)

            Dim logId = requestHandler.LogResult(Nothing)
            StoreFileDownloadInfo(logId, fileId, result.OriginalFilename)

            Return xferId
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Recursively adds a folder's contents under relativePath extended by the folder's cleaned
    ''' name, e.g. "" then "Docs/" then "Docs/Old/". Folders whose details or contents cannot be
    ''' read, or that are empty, are skipped and leave no entry in the archive. The returned ids may
    ''' include zeros from failed files.
    ''' </summary>
    Private Function AddFolderToZipStream(ByVal folderId As String, ByVal relativePath As String, ByVal parentFolder As SILFolder, _
                                       ByVal zipStream As ZipOutputStream) As IEnumerable(Of Long)
        Dim xferIds = New List(Of Long)

        Globals.objDebug.Log(60, String.Format("{0}: Downloading folder {1}", "AddFolderToZipStream", folderId))

        Dim folderDetailsHandler As New GetFolderDetailsHandler(Globals.objEngine.folderEngine, Globals.objEngine, Globals.objI11N)
        Dim folderRequest As New FolderRequest(folderId)
        Dim folderResult As FolderDetailsResult = folderDetailsHandler.Handle(folderRequest)

        If folderResult.IsSuccessful Then
            Dim folderContentHandler As New FolderContentHandler(Globals.objWrap.Connection, Globals.objWrap.Connection, Globals.objEngine.folderEngine, Globals.objUser, Globals.objI11N)
            ' allow get folder content to return all items
            folderContentHandler.AllowNoPaging = True
            Dim folderContentRequest As New FolderContentRequest(folderId, 1, 0, "name", "asc")
            Dim folderContentResult As GetFolderContentResult = folderContentHandler.Handle(folderContentRequest)

            If folderContentResult.IsSuccessful AndAlso folderContentResult.Content.Count > 0 Then
                ' folderId must convert to an integer here. Duplicate detection is per folder, so
                ' one folder's duplicates do not rename files elsewhere.
                Dim hasDuplicates = Globals.objEngine.folderEngine.FolderHasDuplicateFilenames(CInt(folderId))

                ' relativePath is passed by value, so extending it here affects only this folder's
                ' children, not its siblings.
                relativePath = relativePath & SILUtility.ReplaceInvalidCharsInFoldername(folderResult.Folder.Name) & "/"

                For Each contentItem As FolderContentItemDto In folderContentResult.Content
                    Select Case contentItem.Type
                        Case ContentItemTypeEnum.Doc
                            xferIds.Add(AddFileToZipStream(contentItem.Id, relativePath, parentFolder, hasDuplicates, zipStream))
                        Case ContentItemTypeEnum.Folder
                            xferIds.AddRange(AddFolderToZipStream(contentItem.Id, relativePath, parentFolder, zipStream))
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

    ''' <summary>
    ''' Registers a download transfer for one file using the current user, node and parent folder;
    ''' parentFolder must not be Nothing. A failure to initialise is only logged, and the id left in
    ''' xferID is returned either way.
    ''' </summary>
    Private Function InitTransfer(ByVal fileId As String, ByVal fileName As String, ByVal fileSize As Long, ByVal parentFolder As SILFolder) As Long
        Dim xferID As Long
        Dim result As ActiveTransferStatusUpdateResult = _activeTransferUpdateService.Init(xferID, _
                                             SystemSettings.NodeID, _
                                              TransferDirectionEnum.Download, _
                                              Globals.objUser.InstID, _
                                              Globals.objUser.ID, Globals.objUser.LoginName, Globals.objUser.RealName, _
                                              Globals.objUser.IPAddress, Now, 0, _
                                              fileSize, fileId, _
                                              fileName, _
                                              CStr(parentFolder.ID), _
                                              parentFolder.Path, parentFolder.FolderType, Globals.AgentBrand, Globals.AgentVersion, TransferModuleEnum.HTTP)

        If result.IsSuccessful Then
            Globals.objDebug.Log(60, String.Format("{0}: initialized transfer reporting with xferId {1}", "DownloadHandler", xferID))
        Else
            Globals.objDebug.Log(20, String.Format("{0}: error initializing transfer: ${1}", "DownloadHandler", result.Error))
        End If

        Return xferID
    End Function

    Private Sub DoTransfer(ByVal xferId As Long, ByVal inputStream As Stream, ByVal outputStream As Stream)
        ' A VB array bound of 16384 allocates 16385 bytes.
        Dim buf(16384) As Byte

        Dim n As Integer
        Dim totalBytes As Long = 0
        Try
        ' Copies until Read returns 0, reporting the running total after each chunk. If every read
        ' filled the buffer, a 40000-byte file would report 16385, 32770, then 40000.
        Do
            n = inputStream.Read(buf, 0, buf.Length)
            If n > 0 Then
                totalBytes += n
                outputStream.Write(buf, 0, n)
                UpdateTransfers(xferId, totalBytes)
            End If
        Loop While n > 0

        Finally
            ' Only the input is closed; the output is the response or the zip stream, which the
            ' caller still needs.
            inputStream.Close()
        End Try
    End Sub

    Private Sub UpdateTransfers(ByVal xferId As Long, ByVal currentBytes As Long)
        _activeTransferUpdateService.Update(xferId, currentBytes)
    End Sub

    Private Sub CompleteTransfer(ByVal xferId As Long)
        _activeTransferUpdateService.Complete(xferId)
    End Sub

    Private Sub EndTransfer(ByVal xferId As Long)
        ' Final step for a transfer record; for zips it runs only after the whole archive has been
        ' sent.
        _activeTransferUpdateService.End(xferId, Now, 0, String.Empty, False)
    End Sub

    ''' <summary>
    ''' Records one hash row per download id, together with user and folder details. A failed insert
    ''' is only logged and does not fail the download.
    ''' </summary>
    Private Sub StoreDownloadHash(hash As String, folder As SILFolder)
        If Not String.IsNullOrEmpty(_downloadId) Then
            Dim oRec As DMLRecord
            oRec = New DMLRecord(Globals, SqlTable.DownloadHashes)
            oRec.AddColumn("DownloadID", _downloadId, False)
            oRec.AddColumn("DownloadHash", hash, False)
            oRec.AddColumn("InstID", Globals.objUser.InstID, False)
            oRec.AddColumn("Username", Globals.objUser.Username, False)
            oRec.AddColumn("FolderID", folder.ID, False)
            oRec.AddColumn("FolderPath", folder.Path, False)
            oRec.AddColumn("Timestamp", Globals.objWrap.NiceNow(True), False)
            If Not oRec.DoInsert() Then
                Globals.objDebug.Log(60, String.Format("{0}: Unable to store multiple download hash.", "StoreDownloadHash"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Links each downloaded file to the download id and to the log id returned by LogResult; a
    ''' failed insert is only logged.
    ''' </summary>
    Private Sub StoreFileDownloadInfo(logId As String, fileId As String, fileName As String)
        If Not String.IsNullOrEmpty(_downloadId) Then
            Dim oRec As DMLRecord
            oRec = New DMLRecord(Globals, SqlTable.DownloadIDFiles)
            oRec.AddColumn("DownloadID", _downloadId, False)
            oRec.AddColumn("FileId", fileId, False)
            oRec.AddColumn("FileName", fileName, False)
            oRec.AddColumn("LogID", logId, False)
            If Not oRec.DoInsert() Then
                Globals.objDebug.Log(60, String.Format("{0}: Unable to store download information.", "StoreFileDownloadInfo"))
            End If
        End If
    End Sub

#End Region

End Class

' Serves file downloads over HTTP. A single file is streamed raw; several files, and whole folder
' trees, are packed into one zip written straight to the response. ProcessRequest sets up the
' shared Globals state, checks the zip download feature and establishes the user or guest
' identity. It then resolves the requested IDs and hands off to DownloadSingleFile or
' DownloadMultipleFiles. Each file comes from a FileDownloadHandler, is copied chunk by chunk by
' DoTransfer, and is tracked as an active transfer from InitTransfer through UpdateTransfers to
' CompleteTransfer. When a download ID is present, the content hash and per-file log IDs are then
' stored in the database.
Option Explicit On

Imports System.IO
Imports System.Web
Imports ICSharpCode.SharpZipLib.Zip
Imports ValvoVex.DMZ.Application.Contracts.Folders
Imports ValvoVex.DMZ.Application.Folders
Imports ValvoVex.DMZ.Application.Files
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.ByteArrayUtility
Imports ValvoVex.DMZ.Core.Cryptography
Imports ValvoVex.DMZ.Crosscutting
Imports ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService
Imports ValvoVex.DMZ.Application
Imports ValvoVex.DMZ.Application.Contracts.Common
Imports ValvoVex.DMZ.Application.Contracts.Files
Imports ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS
Imports ValvoVex.DMZ.Application.Contracts.TransferStatus
Imports ValvoVex.DMZ.Application.Contracts.TransferStatus.Service
Imports ValvoVex.DMZ.Application.TransferStatus.Service
Imports ValvoVex.DMZ.Crosscutting.Features

''' <summary>Handles single and multiple file download.</summary>
Public Class DownloadHandler
  Inherits OrgUrlHttpHandler

  ''' <summary>
  ''' Consulted once per request, before any authentication, to decide whether downloads may proceed
  ''' at all.
  ''' </summary>
  Private ReadOnly _features As FeatureDiscoveryService = New FeatureDiscoveryService()
  ''' <summary>
  ''' Created anew in ProcessRequest for every request and closed in its Finally block; every
  ''' InitTransfer, Update and End call goes through it.
  ''' </summary>
  Private _activeTransferUpdateService As MultiFileActiveTransfersUpdateService
  ''' <summary>
  ''' Holds zip entries that have already been fully written, keyed by transfer ID with the file
  ''' size as value. UpdateTransfers re-reports each of them at its full size on every chunk of
  ''' later entries.
  ''' </summary>
  Private ReadOnly _activeTransfersToUpdate As New Dictionary(Of Long, Long)

  Public Overrides ReadOnly Property IsReusable As Boolean
    Get
      ' Instances keep per-request state in their fields (the transfer service and the
      ' finished-transfer dictionary), so a handler instance cannot be shared between requests.
      Return False
    End Get
  End Property

  ''' <summary>Entry point for the download handler.</summary>
  Public Overrides Sub ProcessRequest(context As HttpContext)

    ' Only SILException is caught below and turned into an error page. Any other exception
    ' propagates, but the Finally block still cleans up in every case.
    Try

      ' The base class runs first, ahead of InitVariables and GetOrgID, which receives UrlOrgID.
      MyBase.ProcessRequest(context)

      'Ensure variables are set up:
      Globals.InitVariables(True)
      Globals.objUtility.XSLPath = SystemSettings.XSLPathRoot

      Globals.objDebug.Log(50, "-------------------- Download Handler starting --------------------")

      ' Must exist before any download path runs, because InitTransfer, UpdateTransfers and
      ' CompleteTransfer all use it without a null check.
      _activeTransferUpdateService = New MultiFileActiveTransfersUpdateService(Globals.objI11N, Globals.objDebug)

      'Save currently requested iRequest variables into local globals.
      Dim ApplicationPath As String = Globals.MyRequest.CurrentExecutionFilePath
      Dim PathInfo As String = Globals.MyRequest.PathInfo
      If PathInfo = "/" Then PathInfo = String.Empty
      ' Keeps everything up to and including the last slash, e.g. "/webapp/download.ashx" gives
      ' "/webapp/"; RedirectToHuman appends its page name to this.
      Dim WebappPath As String = ApplicationPath.Substring(0, ApplicationPath.LastIndexOf("/"c) + 1)

      'GetOrgID
      Globals.GetOrgID(UrlOrgID)

      'Get variables from request
      Globals.GetIncomingVariables(False)

      'Checking if download as zip is licensed.
      If _features.IsFeatureEnabled(MultipleDownloadAsZipFeature.Name) = False Then
        Globals.objDebug.Log(30, "Multiple download as zip feature disabled")
        ' The check comes before the session lookup and before fileIds is counted, so single-file
        ' downloads are refused too while the feature is disabled.
        Throw New SILException(3980, Globals.objI11N.GetMsg(10001))
      End If

      'Handle new sessions
      Dim Username As String
      Dim GuestArgument As String = String.Empty
      Dim GuestPackageId As String = String.Empty
      ' GuestArgument and GuestPackageId are filled in by this lookup alongside the returned user
      ' name; the guest branch below depends on both.
      Username = Globals.objUser.LookupActiveSession(Globals.objSession.GetValue("MyUsername"), Globals.objSession.SessionId, GuestArgument, GuestPackageId)

      'if failed
      If Username = String.Empty Or Username = "Anonymous" Then
        ' Response.Redirect with only a URL ends the response by aborting the thread. That is not
        ' a SILException, so nothing below runs for these users, though the Finally block still
        ' does.
        RedirectToHuman(WebappPath)
      ElseIf Username = "Guest" Then
        Dim guestInfo As New SILGuestPackageInfo(Globals)
        ' Without a guest argument the package comes from the session. With one, a package access
        ' code is required and the package is loaded from it.
        If String.IsNullOrEmpty(GuestArgument) Then
          guestInfo.LoadFromSession()
        Else
          If String.IsNullOrEmpty(GuestPackageId) Then
            Globals.objDebug.Log(30, $"{NameOf(DownloadHandler)}: No guest access code found in session")
            Throw New SILException(2050, Globals.objI11N.GetMsg(42000))
          End If
          guestInfo.LoadPackageInfoFromAccessCode(GuestPackageId)
        End If

        ' Both loading routes end here. A guest may only continue once a package ID has been
        ' resolved.
        If String.IsNullOrEmpty(guestInfo.PkgID) Then
          Globals.objDebug.Log(30, $"{NameOf(DownloadHandler)}: No guest package ID found in session")
          Throw New SILException(2050, Globals.objI11N.GetMsg(42000))
        End If

        ' The session is updated only after the guest identity is assumed, so it reflects the
        ' guest user.
        Globals.objUser.ActAsGuestInInst(CInt(guestInfo.InstID), guestInfo.EmailAddr, False)
        Globals.objUser.UpdateSession()

        ' Save to session so guest info is available for other webapp pages.
        guestInfo.SaveToSession()
      Else
        'Try to load login credentials
        If Not Globals.objUser.ActAs(Username, "", 0, -1) Then
          ' The same error message as the guest failures, so the response does not reveal which
          ' check failed.
          Throw New SILException(2050, Globals.objI11N.GetMsg(42000))
        End If

      End If

      ' Resolve requested folder or file:

      Dim downloadFolder As SILFolder = Nothing
      Dim fileIds As New List(Of String)
      Dim folderIds As New List(Of String)

      ' First GUI configuration supplies folder(s) and file(s), and a named download folder:
      If Not String.IsNullOrEmpty(Globals.Arg01) Then
        ' Splits Arg01 into separate file and folder ID lists. Both lists are filled through the
        ' reference parameters.
        Globals.objUtility.MakeFileFolderCollections(Globals.Arg01, fileIds, folderIds)

        ' A download folder is mandatory whenever Arg01 is given, since every transfer record and
        ' stored hash is tied to it.
        If String.IsNullOrEmpty(Globals.Arg02) Then
          Globals.objDebug.Log(DebugLogValues.warning, $"{NameOf(DownloadHandler)}: No download folder specified")
          Throw New SILException(2850, Globals.objI11N.GetMsg(50014))
        End If

        Dim folderId As String = String.Empty
        Dim pathHash As String = String.Empty
        ' The literal "attachments" maps to the user's messages folder. Any other value is treated
        ' as a folder ID combined with a path hash.
        If Globals.Arg02 = "attachments" Then
          folderId = Globals.objUser.InstMessagesFolderID
        Else
          SILUtility.SplitFolderIDAndPathHash(Globals.Arg02, folderId, pathHash)
        End If

        downloadFolder = SILFolder.FromID(Globals, folderId, pathHash, -1)

        If downloadFolder Is Nothing Then
          Globals.objDebug.Log(DebugLogValues.warning, $"{NameOf(DownloadHandler)}: Invalid download folder")
          Throw New SILException(2850, Globals.objI11N.GetMsg(50014))
        End If

      ElseIf Not String.IsNullOrEmpty(PathInfo) Then

        'We came from a package logon.aspx. Need to look for the file by path, that was given to us in pathinfo.
        Dim FileID As String = Globals.objEngine.fileEngine.FilePathToID(SILUtility.XHTMLClean(PathInfo, True), downloadFolder)
        ' An empty result means the path lookup failed; the engine's own error code and
        ' description are passed on as the exception.
        If String.IsNullOrEmpty(FileID) Then
          Throw New SILException(Globals.objEngine.ErrorCode, Globals.objEngine.ErrorDescription)
        End If
        Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(DownloadHandler)}: Found file ID {FileID} from path")

        fileIds.Add(FileID)
      End If

      ' Arg03 becomes the download ID. When it is empty, StoreDownloadHash and
      ' StoreFileDownloadInfo write nothing.
      DownloadID = Globals.Arg03

      ' Dispatch depends on the file count alone. With no files the request fails even if folders
      ' were given. With exactly one file, any folder IDs are ignored and the file is sent raw.
      ' Only two or more files produce a zip containing both lists.
      If fileIds.Count = 0 Then
        Throw New SILException(2850, "Nothing to download")
      ElseIf fileIds.Count = 1 Then
        Dim fileId As String = fileIds.First
        Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(DownloadHandler)}: Downloading file {fileId}")
        DownloadSingleFile(fileId, downloadFolder)
      Else
        Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(DownloadHandler)}: Downloading {fileIds.Count} file(s)")
        DownloadMultipleFiles(fileIds, folderIds, downloadFolder)
      End If

    Catch ex As SILException
      Globals.objDebug.LogException(DebugLogValues.warning, NameOf(DownloadHandler), ex)

      ' The localized prefix is prepended to the original message. The result is wrapped in a
      ' plain Exception just so MakeExceptionPage can render it into the response.
      Dim InnerMessage As String = Globals.objI11N.GetMsg(50012) & ex.Message

      Dim NewException As New Exception(InnerMessage)

      Dim ExceptionPage As String = Globals.objUtility.MakeExceptionPage(NewException, "")

      Globals.MyResponse.Write(ExceptionPage)

    Finally
      Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(DownloadHandler)}: Finished")
      Globals.CleanupVariables()
      ' The null-conditional call covers failures that occur before the service was created.
      _activeTransferUpdateService?.Close()
    End Try
  End Sub

  ''' <summary>Sends user back to human.aspx.</summary>
  Private Sub RedirectToHuman(webAppPath As String)
    'Ask the human to verify itself.
    Globals.MyResponse.Redirect($"{webAppPath}human.aspx")
  End Sub


  ''' <summary>
  ''' A fresh handler is built for each file. It gets NullActiveTransfersUpdateService, so transfer
  ''' progress is reported only by this class through _activeTransferUpdateService.
  ''' </summary>
  Private Function GetFileDownloadHandler() As IFileDownloadRequestHandler(Of FileDownloadRequest, DownloadFileResult)
    Dim largeXfer As New SILLargeXfer(Globals)
    Dim fileDetailsHandler As New GetFileDetailsHandler(Globals.objEngine.fileEngine, Globals.objEngine, Globals.objUser)
    Dim activeTransfersUpdateService As IActiveTransfersUpdateService = New NullActiveTransfersUpdateService()
    Return New FileDownloadHandler(Globals, Globals.objUser, largeXfer, fileDetailsHandler, activeTransfersUpdateService, Globals.FileSystemFactory, Globals.objDebug)
  End Function

  ''' <summary>
  ''' Produces both header parameters. For "files.zip" the value is: attachment;
  ''' filename="files.zip"; filename*=UTF-8''files.zip.
  ''' </summary>
  Private Shared Function MakeContentDispositionValue(fileName As String) As String
    Return $"attachment; filename=""{EncodeContentDispositionFilename(fileName)}""; filename*=UTF-8''{EncodeContentDispositionFilenameStar(fileName)}"
  End Function

  ''' <summary>
  ''' Encodes a file name so that it can be used as the fallback in a <c>filename</c> field of a Content-Disposition HTTP header.
  ''' </summary>
  ''' <param name="fileName">The file name to encode.</param>
  Private Shared Function EncodeContentDispositionFilename(fileName As String) As String
    ' Example: a"b.txt becomes a\"b.txt, so the quote cannot end the quoted-string early.
    Return fileName.Replace("""", "\""")  ' Escape double quotes
  End Function

  ''' <summary>
  ''' Encodes a file name so that it can be safely used as the UTF-8 value in a <c>filename*</c> field of a Content-Disposition HTTP header.
  ''' </summary>
  ''' <param name="fileName">The file name to encode.</param>
  Private Shared Function EncodeContentDispositionFilenameStar(fileName As String) As String
    '                                                                 Path encoding is "%" + hex, allowed in filename* value
    '      Path encoding preserves "comma", "slash", "semicolon"      Convert "comma" to "%2C"
    '                          |-----------------|                     |  Convert "semicolon" to "%3B"
    Return HttpUtility.UrlPathEncode(fileName.Replace("%", "%25").Replace("?", "%3F")).Replace(",", "%2C").Replace(";", "%3B")
  End Function

  ''' <summary>
  ''' Streams one file unbuffered as application/octet-stream. The transfer is registered before the
  ''' bytes are written and completed after them, and the hash and log records follow the transfer.
  ''' A failed handler reply is turned into a SILException.
  ''' </summary>
  Private Sub DownloadSingleFile(fileId As String, parentFolder As SILFolder)

    Dim fileDownloadHandler = GetFileDownloadHandler()
    Dim fileDownloadRequest = New FileDownloadRequest(fileId, False)
    Dim fileDownloadReply As DownloadFileResult = fileDownloadHandler.Handle(fileDownloadRequest)

    If fileDownloadReply.IsSuccessful Then
      Dim filename = fileDownloadReply.OriginalFilename
      ' The handler returns the name in its escaped form. The transfer record gets that form,
      ' while the header gets the unescaped one.
      Dim unescapedFilename = SILUtility.XHTMLUnClean(filename)
      Dim xferId As Long = InitTransfer(fileId, filename, fileDownloadReply.FileSize, parentFolder)

      Globals.MyResponse.ContentType = "application/octet-stream"
      ' To support IE<10, we need to specify an alternate ASCII filename as fallback for non-ASCII file names. Modern browsers will prefer the "filename*" value.
      ' https://www.ietf.org/rfc/rfc2183.txt section 2.3
      ' https://www.ietf.org/rfc/rfc6266.txt section 4.1
      Globals.MyResponse.AddHeader("Content-Disposition", MakeContentDispositionValue(unescapedFilename))
      ' The size comes from the handler reply, not from the bytes actually copied.
      Globals.MyResponse.AddHeader("Content-Length", CStr(fileDownloadReply.FileSize))
      ' With buffering off, the headers go out with the first write, so they must all be set
      ' before DoTransfer is called.
      Globals.MyResponse.BufferOutput = False

      Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(fileDownloadHandler)}: Writing file data to output stream")
      DoTransfer(xferId, fileDownloadReply.FileStream, Globals.MyResponse.OutputStream)

      CompleteTransfer(xferId)
      StoreDownloadHash(fileDownloadReply.Hash, parentFolder)

      ' The log ID returned here links the tblDownloadFileInfo row to the download log entry.
      Dim logId = fileDownloadHandler.LogResult(Nothing)
      StoreFileDownloadInfo(logId, fileId, fileDownloadReply.OriginalFilename)

    Else
      ' If the file download failed, throw an exception
      Throw New SILException(fileDownloadReply.Error.ErrorCode, fileDownloadReply.Error.Description)
    End If

  End Sub

  ''' <summary>
  ''' Writes a zip of all requested files and folder trees to the response. The stream chain is zip,
  ''' then SHA-256 hashing, then a 16 KB buffer, then the response output. The hash therefore covers
  ''' exactly the zip bytes the client receives.
  ''' </summary>
  Private Sub DownloadMultipleFiles(fileIds As IReadOnlyCollection(Of String), folderIds As IReadOnlyCollection(Of String), parentFolder As SILFolder)
    ' This checks duplicates across the top-level files only. Folders run their own check in
    ' AddFolderToZipStream.
    Dim hasDuplicates As Boolean = Globals.objEngine.fileEngine.FileListHasDuplicateFilenames(fileIds)
    Globals.MyResponse.ContentType = "application/zip"
    Globals.MyResponse.AddHeader("Content-Disposition", MakeContentDispositionValue("files.zip"))
    Globals.MyResponse.BufferOutput = False

    Using rawOutputStream = New BufferedStream(Globals.MyResponse.OutputStream, 16384)
      '         http://community.devexpress.com/forums/p/214262/504918.aspx
      Using outputStream = New HashOutputStream(rawOutputStream, Hashing.HashAlgorithms.SHA256)
        Using zipStream = New ZipOutputStream(outputStream)
          ' ToList forces every top-level file to be written before the folders, in list order.
          ' Each entry yields a transfer ID, or 0 if it failed.
          Dim usedXferIds = fileIds.Select(Function(fileId) AddFileToZipStream(fileId, String.Empty, parentFolder, hasDuplicates, zipStream)).ToList()
          usedXferIds.AddRange(folderIds.SelectMany(Function(folderId) AddFolderToZipStream(folderId, String.Empty, parentFolder, zipStream)))
          ' Finish writes the zip central directory. It must run before the buffer is flushed and
          ' the hash is finalized, or the hash and the client's bytes would be incomplete.
          zipStream.Finish()
          rawOutputStream.Flush()

          ' Print the Base16 hash of the output for purposes of ensuring that the requested file was full downloaded.
          Dim hash = ByteArrayUtility.Convert.ToHex(outputStream.Finish())
          Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"*** Hash: {hash}")
          Call StoreDownloadHash(hash, parentFolder)
          ' IDs of 0 belong to failed entries and are skipped. Transfers are only ended once the
          ' whole archive has been sent.
          usedXferIds.FindAll(Function(xferId) xferId > 0).ForEach(AddressOf CompleteTransfer)
        End Using
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Adds one zip entry and returns its transfer ID, or 0 when the handler fails. A failed file is
  ''' left out of the archive without raising an error. The entry name is relativePath plus the file
  ''' name, e.g. "Docs/Q1/" and "a.txt" give "Docs/Q1/a.txt".
  ''' </summary>
  Private Function AddFileToZipStream(fileId As String, relativePath As String, parentFolder As SILFolder, hasDuplicates As Boolean, zipStream As ZipOutputStream) As Long

    Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(AddFileToZipStream)}: Downloading file {fileId}")

    Dim fileDownloadHandler = GetFileDownloadHandler()
    Dim fileDownloadRequest = New FileDownloadRequest(fileId, True)
    Dim fileDownloadReply As DownloadFileResult = fileDownloadHandler.Handle(fileDownloadRequest)

    Dim xferId As Long
    If fileDownloadReply.IsSuccessful Then
      ' Add the zip file entry path to the given relative path
      Dim zipFileEntryPath = $"{relativePath}{If(hasDuplicates, fileDownloadReply.Filename, fileDownloadReply.OriginalFilename)}"
      Dim unescapedFilename = SILUtility.XHTMLUnClean(zipFileEntryPath)

      xferId = InitTransfer(fileId, zipFileEntryPath, fileDownloadReply.FileSize, parentFolder)

      Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(AddFileToZipStream)}: Writing '{unescapedFilename}' size {fileDownloadReply.FileSize} to zip stream")

      ' The entry size is set before PutNextEntry, from the handler-reported size.
      Dim fileEntry As New ZipEntry(unescapedFilename) With {.Size = fileDownloadReply.FileSize}
      zipStream.PutNextEntry(fileEntry)

      DoTransfer(xferId, fileDownloadReply.FileStream, zipStream)

      ' Added only after the entry is fully written. From then on, every chunk of a later entry
      ' also re-reports this transfer at full size.
      If xferId > 0 Then _activeTransfersToUpdate.Add(xferId, fileDownloadReply.FileSize)

      ' Log file as downloaded
      Dim logId = fileDownloadHandler.LogResult(Nothing)
      StoreFileDownloadInfo(logId, fileId, fileDownloadReply.OriginalFilename)
    Else
      xferId = 0
    End If

    Return xferId
  End Function

  ''' <summary>
  ''' Recursively adds a folder's contents beneath relativePath plus the folder's name and returns
  ''' all transfer IDs used. Folders whose details or contents cannot be read, and empty ones, are
  ''' logged and produce no entries.
  ''' </summary>
  Private Function AddFolderToZipStream(folderId As String, relativePath As String, parentFolder As SILFolder, zipStream As ZipOutputStream) As IEnumerable(Of Long)
    Dim usedXferIds As New List(Of Long)

    Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(AddFolderToZipStream)}: Downloading folder {folderId}")

    ' Get details of the folder to be downloaded
    Dim folderDetailsHandler = New GetFolderDetailsHandler(Globals.objEngine.folderEngine, Globals.objEngine, Globals.objI11N)
    Dim folderContentRequest = New FolderRequest(folderId)
    Dim folderDetailsReply = folderDetailsHandler.Handle(folderContentRequest)

    If folderDetailsReply.IsSuccessful Then

      ' Retrieve the folder content
      Dim folderContentHandler = New FolderContentSqlHandler(Globals.objWrap, Globals.objUtility, Globals.objUser, Globals.objI11N) With {.AllowNoPaging = True}
      ' The contents are requested sorted by name ascending; AllowNoPaging is set on the handler
      ' above.
      Dim request = New FolderContentSqlRequest(folderId, 1, 0, "name", "asc")
      Dim pagedFolderContent = folderContentHandler.Handle(request)
      If pagedFolderContent.IsSuccessful AndAlso pagedFolderContent.Content.Count > 0 Then
        ' Add folder to the relative path
        Dim hasDuplicates As Boolean = Globals.objEngine.folderEngine.FolderHasDuplicateFilenames(CInt(folderId))
        ' relativePath is passed by value, so appending here affects only this folder and its
        ' descendants. For a top folder named "Docs" holding "Q1", the children of Q1 get
        ' "Docs/Q1/".
        relativePath &= $"{folderDetailsReply.Folder.Name}/"
        ' Iterate over the folder content items
        For Each item As FolderContentItemDto In pagedFolderContent.Content
          Select Case item.Type
            Case ContentItemTypeEnum.file
              usedXferIds.Add(AddFileToZipStream(item.Id, relativePath, parentFolder, hasDuplicates, zipStream))
            Case ContentItemTypeEnum.folder
              usedXferIds.AddRange(AddFolderToZipStream(item.Id, relativePath, parentFolder, zipStream))
          End Select
        Next
      Else
        Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(AddFolderToZipStream)}: Unable to list contents, or folder is empty, skipping...")
      End If
    Else
      Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(AddFolderToZipStream)}: Unable to get details for this folder, skipping...")
    End If

    Return usedXferIds
  End Function


  ''' <summary>
  ''' Registers a download with the transfer service and returns the transfer ID from Init. A
  ''' failure is only logged, and the ID is returned either way.
  ''' </summary>
  Private Function InitTransfer(fileId As String, fileName As String, fileSize As Long, parentFolder As SILFolder) As Long
    Dim xferId As Long
    Dim anActiveTransferStatusUpdateResult As ActiveTransferStatusUpdateResult = _activeTransferUpdateService.Init(xferId, SystemSettings.NodeID, TransferDirectionEnum.download, CType(Globals.objUser, ClassLib.SILUser).InstID, Globals.objUser.ID, Globals.objUser.LoginName, Globals.objUser.Realname, Globals.objUser.IPAddress, Now, 0L, fileSize, fileId, fileName, CStr(parentFolder.ID), parentFolder.Path, parentFolder.FolderType, Globals.AgentBrand, Globals.AgentVersion, TransferModuleEnum.webapp)

    If anActiveTransferStatusUpdateResult.IsSuccessful Then
      Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(DownloadHandler)}: initialized transfer reporting with xferId {xferId}")
    Else
      Globals.objDebug.Log(DebugLogValues.warning, $"{NameOf(DownloadHandler)}: error initializing transfer: ${anActiveTransferStatusUpdateResult.Error}")
    End If

    Return xferId
  End Function

  Private Sub DoTransfer(xferId As Long, inputStream As Stream, outputStream As Stream)
    ' Size of each read, and the most bytes written per loop pass.
    Const chunkSize = 16385
    Dim buffer(chunkSize - 1) As Byte
    Dim longNowBytesTransferred As Long = 0
    Dim nextChunk As Integer
    Try
      Do
        ' A Read result of 0 ends the loop. For an empty input the loop runs once and no progress
        ' is reported.
        nextChunk = inputStream.Read(buffer, 0, buffer.Length)
        If nextChunk > 0 Then
          ' The total is cumulative, so each update reports bytes sent so far, e.g. 16385 and then
          ' 32770.
          longNowBytesTransferred += CType(nextChunk, Long)
          outputStream.Write(buffer, 0, nextChunk)
          ' Called once per chunk written, reporting this transfer and every finished zip entry.
          UpdateTransfers(xferId, longNowBytesTransferred)
        End If
      Loop While nextChunk > 0
    Finally
      ' The input is closed whether or not copying completes.
      inputStream.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Besides the current transfer, every finished entry is re-sent at its full size on each chunk.
  ''' </summary>
  Private Sub UpdateTransfers(xferId As Long, currentBytes As Long)
    _activeTransferUpdateService.Update(xferId, currentBytes)
    For Each kvp In _activeTransfersToUpdate
      _activeTransferUpdateService.Update(kvp.Key, kvp.Value)
    Next
  End Sub

  Private Sub CompleteTransfer(xferId As Long)
    ' Ends the transfer with the current time, zero for the numeric argument, an empty string and
    ' False.
    _activeTransferUpdateService.[End](xferId, Now, 0, String.Empty, False)
  End Sub

  ''' <summary>
  ''' Records the hash of the content sent under the current download ID. Single downloads pass the
  ''' handler's hash; zip downloads pass the hex SHA-256 of the archive. A failed insert is only
  ''' logged.
  ''' </summary>
  Private Sub StoreDownloadHash(hash As String, folder As SILFolder)
    If Not String.IsNullOrEmpty(DownloadID) Then
      Dim dmlRecord = New DMLRecord(Globals, SqlTable.tblDownloadHash)
      dmlRecord.AddColumn("DownloadID", DownloadID, False)
      dmlRecord.AddColumn("DownloadHash", hash, False)
      dmlRecord.AddColumn("InstID", CType(Globals.objUser, ClassLib.SILUser).InstID, False)
      dmlRecord.AddColumn("Username", Globals.objUser.Username, False)
      dmlRecord.AddColumn("FolderID", folder.ID, False)
      dmlRecord.AddColumn("FolderPath", folder.Path, False)
      dmlRecord.AddColumn("Timestamp", Globals.objWrap.NiceNow(True), False)
      Dim inserted As Boolean = dmlRecord.DoInsert()
      If Not inserted Then
        Call Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(StoreDownloadHash)}: Unable to store multiple download hash.")
      End If
    End If
  End Sub

  ''' <summary>
  ''' Adds one row per delivered file, linking the download ID to the file ID, name and log entry.
  ''' Nothing is written without a download ID, and a failed insert is only logged.
  ''' </summary>
  Private Sub StoreFileDownloadInfo(logId As String, fileId As String, fileName As String)
    If Not String.IsNullOrEmpty(DownloadID) Then
      Dim dmlRecord = New DMLRecord(Globals, SqlTable.tblDownloadFileInfo)
      dmlRecord.AddColumn("DownloadID", DownloadID, False)
      dmlRecord.AddColumn("FileId", fileId, False)
      dmlRecord.AddColumn("FileName", fileName, False)
      dmlRecord.AddColumn("LogID", logId, False)
      Dim inserted As Boolean = dmlRecord.DoInsert()
      If Not inserted Then
        Call Globals.objDebug.Log(DebugLogValues.DMZunexpected, $"{NameOf(StoreFileDownloadInfo)}: Unable to store download information.")
      End If
    End If
  End Sub

End Class

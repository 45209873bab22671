' Builds the response body and header values for a single binary download: either a client
' certificate made by the user engine, or a stored image file or its thumbnail, decrypted into an
' in-memory stream. Main does all the work, using a SILGlobals instance it creates for the request
' to reach the session, user, engines and parsed arguments. The read-only properties expose the
' content type, disposition and bytes once Main returns. When ErrorCode ends nonzero, Main has
' already written an exception page to the response.
Imports System.ComponentModel
Imports System.IO
Imports System.Web.UI

Public Class SILView

  ''' <summary>
  ''' Created anew at the start of each Main call and cleaned up at its end; every step reaches
  ''' request arguments, user, engines and logging through it.
  ''' </summary>
  Dim siGlobs As ValvoVex.DMZ.ClassLib.SILGlobals

  ''' <summary>
  ''' Zero means no failure so far. The transaction branch and the decryption step run only while it
  ''' is zero, and a nonzero value at the end makes Main write an exception page.
  ''' </summary>
  Public ErrorCode As Integer
  Public ErrorDescription As String
  ''' <summary>
  ''' The full-view extension mapping below has no Case Else, so an extension it does not list
  ''' leaves this JPEG default in place.
  ''' </summary>
  Private _ContentType As String = "image/jpeg"
  Private _HeaderContentLength As String
  Private _HeaderContentDisposition As String
  Private _MemStream As New IO.MemoryStream
  Public ReadOnly Property ContentType As String
    Get
      Return _ContentType
    End Get
  End Property
  Public ReadOnly Property HeaderContentLength As String
    Get
      Return _HeaderContentLength
    End Get
  End Property
  Public ReadOnly Property HeaderContentDisposition As String
    Get
      Return _HeaderContentDisposition
    End Get
  End Property

  Public ReadOnly Property MemStream As MemoryStream
    Get
      Return _MemStream
    End Get
  End Property
  ''' <summary>
  ''' Runs in this order: set up globals, resolve the user, normalise the arguments, produce the
  ''' bytes for the transaction, audit a full-image preview, and finally report any error.
  ''' </summary>
  Public Sub Main(ByRef parmRequest As System.Web.HttpRequest, ByRef parmResponse As System.Web.HttpResponse, ByRef parmSession As System.Web.SessionState.HttpSessionState, ByRef parmApplicationState As System.Web.HttpApplicationState, ByRef parmPage As System.Web.UI.Page)

    siGlobs = New ClassLib.SILGlobals
    siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)

    siGlobs.InitVariables(True)

    Dim ProcName As String = "ViewFile.aspx:Main:"
    Dim msg As String
    Dim MyUsername As String = ""
    Dim BrowserBrand As String = String.Empty
    Dim BrowserVersion As String = String.Empty
    Dim Platform As String = String.Empty
    Dim JavaEnabled As String = String.Empty
    Dim arg01 As String
    Dim pfn As String = String.Empty
    Dim oFilePath As ValvoVex.DMZ.Application.Contracts.FileSystem.DataFilePath = Nothing
    Dim TheFileRecord As ClassLib.SILFile
    Dim FileExt As String
    Dim TypeOfView As String
    Dim TheFileData As Byte() = Nothing
    Dim ChunkSize As Integer = 8192

    siGlobs.objDebug.Log(50, "---------------------- ViewFile.aspx starting ------------------------")

    siGlobs.GetIncomingVariables()

    MyUsername = siGlobs.objSession.GetValue("MyUsername")

    ' When the session has no user, Main acts as anonymous in the institution taken from the
    ' long-term cookie, or in institution 0 when the cookie is missing or not numeric.
    If MyUsername = "" Then
      Dim sLTInstID As String = String.Empty

      ' A missing cookie makes the indexer return Nothing, so reading Value throws. The empty
      ' Catch leaves sLTInstID empty, and the next check turns it into 0.
      Try
        sLTInstID = siGlobs.MyRequest.Cookies("siLockLongTermInstID").Value
      Catch
      End Try

      If (Not IsNumeric(sLTInstID) Or sLTInstID = "") Then
        sLTInstID = 0
      End If

      siGlobs.objUser.ActAsAnonymousInInst(CInt(sLTInstID))
    End If

    ' Arg01 is the ID handed to SILFile.FromID and the file engines; a non-numeric value becomes
    ' -1.
    If IsNumeric(siGlobs.Arg01) = True Then
      arg01 = siGlobs.Arg01
    Else
      arg01 = -1
    End If

    ' TypeOfView 1 serves the thumbnail file and 2 the full image; a non-numeric value, or any
    ' other number such as 3, falls back to 1.
    If IsNumeric(siGlobs.Arg02) = True Then
      TypeOfView = siGlobs.Arg02
    Else
      TypeOfView = 1
    End If

    If Not (TypeOfView = 1 Or TypeOfView = 2) Then
      TypeOfView = 1
    End If

    ' detect browser and save the brand and version to for future reference.
    siGlobs.objUtility.DetectBrowser(siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT"), BrowserBrand, BrowserVersion, Platform, JavaEnabled, False)

    Dim msgpfx As String = ProcName & "Filling In User Object for Username '" & MyUsername & "':"
    ' An empty username sets ErrorCode 2050. This includes the anonymous fallback above, which
    ' leaves MyUsername empty. Every later step guarded by ErrorCode = 0 is then skipped.
    If Trim(MyUsername) <> "" Then
      If siGlobs.objUser.fillInfo(MyUsername) = ClassLib.SILError.e_NoError Then
        siGlobs.objDebug.Log(60, msgpfx & "OK: Username:" & siGlobs.objUser.Username & " InstID:" & siGlobs.objUser.InstID)
      Else
        ErrorDescription = siGlobs.objI11N.GetMsg(42000)
        ErrorCode = 2050
        siGlobs.objDebug.Log(20, msgpfx & "ERROR: " & ErrorDescription)
      End If
    Else
      ErrorDescription = siGlobs.objI11N.GetMsg(42001)
      ErrorCode = 2050
    End If

    If ErrorCode = 0 Then
      Select Case siGlobs.Transaction
        ' Setting TypeOfView to 0 below keeps the preview audit at the end of Main from running
        ' for this transaction.
        Case "usercreateclientcertreally"
          ' generate a client certificate and send it back to the Responsewrite stream

          TypeOfView = 0

          ' These six arguments are re-read from the posted form and XHTML-cleaned, replacing the
          ' values GetIncomingVariables set. Arg06, Arg07 and Arg09 are passed as already parsed.
          siGlobs.Arg02 = siGlobs.objUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg02"))
          siGlobs.Arg05 = siGlobs.objUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg05"))
          siGlobs.Arg10 = siGlobs.objUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg10"))
          siGlobs.Arg11 = siGlobs.objUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg11"))
          siGlobs.Arg13 = siGlobs.objUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg13"))
          siGlobs.Arg14 = siGlobs.objUtility.XHTMLClean(siGlobs.MyRequest.Form.Get("arg14"))

          ' On success, TheFileData holds the certificate bytes copied into MemStream; on failure,
          ' the engine's error code and text are taken over.
          If siGlobs.objEngine.userEngine.UserCertCreate(siGlobs.Arg06, siGlobs.Arg02, siGlobs.Arg05, siGlobs.Arg07, siGlobs.Arg10, siGlobs.Arg11, siGlobs.Arg13, siGlobs.Arg14, siGlobs.Arg09, TheFileData, ChunkSize) Then
            ' display the certificate in the browser
            _ContentType = "cert"
            ' The attachment name is Arg02 with XHTML cleaning undone and .PFX appended, passed
            ' through CRLFClean before it becomes the inline disposition value.
            _HeaderContentDisposition = siGlobs.objUtility.MakeContentDispositionAttachmentValue(siGlobs.objUtility.CRLFClean(siGlobs.objUtility.XHTMLUnClean(siGlobs.Arg02) & ".PFX", True), "inline")

            If TheFileData.Length > 0 Then

              siGlobs.objDebug.Log(60, "SILView MemStream.Write'ing Bytes:" & TheFileData.Length)
              _MemStream.Write(TheFileData, 0, TheFileData.Length)

            End If
          Else
            ErrorCode = siGlobs.objEngine.ErrorCode
            ErrorDescription = siGlobs.objEngine.ErrorDescription
          End If

        Case Else
          ' anything else is a "view file or thumbnail" request.
          TheFileRecord = ClassLib.SILFile.FromID(siGlobs, arg01)
          ' When no record exists for the ID, nothing is written and ErrorCode stays 0, so
          ' MemStream stays empty and no error page is produced.
          If Not TheFileRecord Is Nothing Then
            siGlobs.objEngine.fileUploadDownloadEngine.FileLocalPath(arg01, "", "[OriginalFilename]", TheFileRecord)
            ' Lower-casing lets the checks below treat JPG and jpg alike.
            FileExt = LCase(siGlobs.objUtility.GetFileExtension(TheFileRecord.OriginalFilename))
            ' Extensions the file engine rejects end with ErrorCode 2060 and no download check.
            If siGlobs.objEngine.fileEngine.FileIsValidThumbnailExt(FileExt) = True Then

              ' TF707839
              If siGlobs.objEngine.fileUploadDownloadEngine.CheckOKToDownload(arg01, siGlobs.objUser.FolderState.GetCurrent(), pfn, oFilePath, "") Then

                ' Thumbnail view reads the sibling file whose name has "t" appended; for example,
                ' a stored name abc becomes abct in the same folder CheckOKToDownload returned. A
                ' record without the Thumbnail flag is refused with 4200.
                If TypeOfView = 1 Then
                  ' if on view and "Thumbnail" attrib is set, view thumbnail
                  If TheFileRecord.Thumbnail = "1" Then
                    oFilePath = New ValvoVex.DMZ.Application.Contracts.FileSystem.DataFilePath(oFilePath.Folder, oFilePath.FileName & "t")
                  Else
                    ' if button clicked to view and "Thumbnail" attrib is not set, give error and log it.
                    ErrorCode = 4200
                    ErrorDescription = siGlobs.objI11N.GetMsg(42002)
                  End If
                End If

                ' Checked again because the thumbnail branch above can set ErrorCode after the
                ' download check passed.
                If ErrorCode = 0 Then
                  ' Only fixed literal values are assigned as the content type, so nothing read
                  ' from the stored extension goes into that header. The pairs jpg/jpeg and
                  ' tif/tiff each map to one type.
                  If TypeOfView = 2 Then

                    ' inspired by Qualys, 2013JULY - Checkmarx reported a "Reflected XSS" concern on the
                    ' FileExt var, so, creating a new var derived from the original var will hopefully affect the taint chain

                    ' bug 53827
                    ' file ext had already been validated, but was derived from data from the DB.
                    ' rewriting the IF statement to use a Select...Case function so that web-based cleansing can be employed
                    Select Case FileExt
                      Case "gif"
                        _ContentType = "image/gif"
                      Case "jpeg"
                        _ContentType = "image/jpeg"
                      Case "jpg"
                        _ContentType = "image/jpeg"
                      Case "png"
                        _ContentType = "image/png"
                      Case "tif"
                        _ContentType = "image/tiff"
                      Case "tiff"
                        _ContentType = "image/tiff"
                      Case "bmp"
                        _ContentType = "image/bmp"
                    End Select


                    ' The stored original filename goes through CRLFClean before it is placed in
                    ' the inline disposition value.
                    _HeaderContentDisposition = siGlobs.objUtility.MakeContentDispositionAttachmentValue(siGlobs.objUtility.CRLFClean(TheFileRecord.OriginalFilename, True), "inline")
                    siGlobs.objDebug.Log(60, "SILView ContentLength:" & TheFileRecord.FileSize)
                    siGlobs.objDebug.Log(60, "SILView ContentDisposition:inline; filename=""" & TheFileRecord.OriginalFilename & """")
                  Else
                    ' Everything else is assumed as a thumbnail ... hey, at least that was the previous behavior ;-)
                    _ContentType = "image/jpeg"
                  End If
                  siGlobs.objDebug.Log(60, "SILView ContentType:" & _ContentType)

                  'bug 95347 - Add using statement to properly release the EncryptedStream
                  Using ClearTextStream As Cryptography.Contracts.EncryptedStream = Core.Cryptography.Encryption.OpenFileForDecryption(oFilePath, siGlobs.FileSystemFactory.Create())

                    ' The Using block disposes the decrypting stream after its whole content is
                    ' copied. For a thumbnail, oFilePath already points at the "t" file here.
                    ClearTextStream.CopyTo(_MemStream)

                  End Using
                End If
              Else
                ' A refused download check takes over the engine's error code and text.
                ErrorCode = siGlobs.objEngine.ErrorCode
                ErrorDescription = siGlobs.objEngine.ErrorDescription
              End If
            Else
              ' Not a valid thumbnail extension. Call it out in the log and provide
              ' an appropriate error response
              ErrorCode = 2060
              ErrorDescription = siGlobs.objI11N.GetMsg(42003)
            End If
          End If
      End Select
    End If

    ' This block depends only on TypeOfView, not on ErrorCode, so a missing, refused or failed
    ' file is still audited as a preview, and FileDeleteNewFileTokens is still called for it.
    If TypeOfView = 2 Then

      Dim oFolderLogical As ClassLib.SILFolder = siGlobs.objUser.FolderState.GetCurrent()

      Dim oFolderFunctional As ClassLib.SILFolder = siGlobs.objEngine.folderEngine.FolderGetFunctional(oFolderLogical)

      Dim strPath As String = String.Empty
      Dim strName As String = String.Empty
      Dim strFolderID As String = String.Empty
      Dim sOriginalFilename As String = String.Empty
      Dim sUserOwnerInstID As String = String.Empty
      Dim sFileFolderID As String = String.Empty
      Dim sUserOwnerFolderID As String = String.Empty

      siGlobs.objEngine.fileEngine.FileGetFields(arg01, "OriginalFilename", sOriginalFilename, "InstID", sUserOwnerInstID)

      ' Folder IDs enter the audit only when both folders resolve. Folder paths and the filename
      ' are added only when the user's InstID matches the file's; otherwise those audit fields
      ' stay empty.
      If Not (oFolderLogical Is Nothing Or oFolderFunctional Is Nothing) Then

        sFileFolderID = oFolderFunctional.ID.ToString
        sUserOwnerFolderID = oFolderLogical.ID.ToString

        If siGlobs.objUser.InstID = sUserOwnerInstID Then
          strName = oFolderFunctional.Path
          strPath = sOriginalFilename
          strFolderID = oFolderLogical.Path
        End If

      End If

      siGlobs.objEngine.LogAuditNormal(Core.AuditLogActions.File.Preview, sFileFolderID, strName, arg01, strPath, "", "", "", "", "", "", "", 0, sUserOwnerFolderID, strFolderID)

      siGlobs.objEngine.fileEngine.FileDeleteNewFileTokens(arg01, "", siGlobs.objUser.Username)

    End If


    ' The localized message 42005 is prefixed to the description, and the text is wrapped in an
    ' Exception only so MakeExceptionPage can build the page written straight to the response.
    If ErrorCode <> 0 Then
      msg = siGlobs.objI11N.GetMsg(42005) & " " & ErrorDescription
      siGlobs.objDebug.Log(20, "SILView Error:" & msg)
      Dim myException As New Exception(msg)
      Dim myExceptionPage As String
      myExceptionPage = siGlobs.objUtility.MakeExceptionPage(myException, "..")
      siGlobs.MyResponse.Write(myExceptionPage)
    End If


    ' Reached on every normal exit from Main, whether or not an error page was written.
    siGlobs.CleanupVariables()

  End Sub ' Main


End Class

' Handles a download request for one file, a bundle of files or a debug log. It returns text
' content through ByRef outputs, or redirects large files to a separate handler. Main builds the
' request globals and session wrapper, then resolves who the caller is (session user, guest or
' anonymous). It turns the request arguments into a download mode and a format, and dispatches:
' CSV and XML listings are read into a buffer and handed to PushTextFile, large files go through
' SendLargeFile, and mode 10 reads a debug log for system administrators. Each stage checks the
' shared ErrorCode first, so the first failure stops the later work, and a final block logs the
' outcome and writes an error page.
Imports System.IO
Imports System.Text.RegularExpressions
Imports ValvoVex.DMZ.Core
Public Class SILDownload
    ''' <summary>
    ''' Sentinel put into FileID when the request names no usable file or the folder is empty; mode
    ''' 0 compares against it and reports error 2058.
    ''' </summary>
    Const BAD_FILE_ID As String = "!BadFileID!"
    ''' <summary>
    ''' Set only in Main; every other method dereferences it, so they work only after Main has
    ''' created it.
    ''' </summary>
    Dim siGlobs As ValvoVex.DMZ.ClassLib.SILGlobals
    ''' <summary>
    ''' Wraps the ASP.NET session; Main lengthens its timeout for the download, and Cleanup can
    ''' restore the standard one.
    ''' </summary>
    Dim httpSession As ValvoVex.DMZ.ClassLib.SILHttpSessionWrapper
    ''' <summary>
    ''' Zero means no error so far; Main tests it before each stage, and SendLargeFile copies engine
    ''' errors into it.
    ''' </summary>
    Public ErrorCode As Integer
    Public ErrorDescription As String

    ''' <summary>
    ''' Resolves the folder for FileID and asks the upload/download engine whether the download is
    ''' allowed. If it is, the method writes an encrypted parameter file and redirects the response
    ''' to the ISAPI handler, which receives only a pointer to that file. If not, it copies the
    ''' engine's error into ErrorCode and ErrorDescription, writes an audit entry when bAudit is
    ''' set, and returns 30.
    ''' </summary>
    Function SendLargeFile(ByRef parmResponse As System.Web.HttpResponse, ByRef parmPage As System.Web.UI.Page,
                           ByVal FileID As String, ByVal UserFilename As String,
                           ByVal MyAgentBrand As String, ByVal MyAgentVersion As String,
                           ByVal RemoteIP As String,
                           ByVal Hash As String, ByVal Comment As String,
                           ByVal bAudit As Boolean, ByVal MailboxOwner As String) As Integer
        Dim rc As Integer
        Dim cwStr As String
        Dim FilePath As String = String.Empty
        Dim outPath As Application.Contracts.FileSystem.DataFilePath = Nothing
        Dim objFolder As ClassLib.SILFolder = Nothing
        Dim objFolderFunc As ClassLib.SILFolder = Nothing

        ' 30 means pending; it is changed only after the redirect, so a refused download returns
        ' 30 with the engine error recorded.
        rc = 30 ' pending
        cwStr = siGlobs.AspName & ":SendLargeFile:"

        ' The user's current folder is used only when the file is really in it; otherwise the
        ' folder is derived from the file ID, so a stale current folder cannot mislabel the path.
        If siGlobs.objUser.FolderState.HasCurrent Then
            objFolder = siGlobs.objUser.FolderState.GetCurrent
            If Not siGlobs.objEngine.fileEngine.FileIsInFolder(FileID, objFolder) Then objFolder = ClassLib.SILFolder.FromFileID(siGlobs.objWrap, FileID)
        Else
            objFolder = ClassLib.SILFolder.FromFileID(siGlobs.objWrap, FileID)
        End If
        ' Permission is checked against the functional folder, while objFolder keeps the resolved
        ' one; both end up in the parameter file and the audit entry. FilePath starts empty and is
        ' passed to CheckOKToDownload before it is written into the parameter buffer.
        objFolderFunc = siGlobs.objEngine.folderEngine.FolderGetFunctional(objFolder)
        If siGlobs.objEngine.fileUploadDownloadEngine.CheckOKToDownload(FileID, objFolderFunc, FilePath, outPath, "") Then

            'Make an 'icebox' file to store CGI parameters securely
            Dim r1 As Integer = siGlobs.objCrypt.MakeRandomInt(Integer.MaxValue)
            ' "e" plus both random numbers forms the only identifier the redirect carries; r1=123
            ' and r2=45 give parmStr "e12345" and the file name "parme12345.tmp".
            Dim r2 As Integer = siGlobs.objCrypt.MakeRandomInt(Integer.MaxValue)
            Dim parmStr As String = "e" & r1 & r2
            Dim iceboxFilename As String = "parm" & parmStr & ".tmp"
            ' The file goes in the Logs directory under NonWebRoot; the handler has only parmStr
            ' from the URL to find it by.
            Dim iceboxFilepath As String = FileUtility.ConcatDirs(SystemSettings.NonWebRoot, "Logs", iceboxFilename)
            ' The buffer is a series of "Name: value" lines joined by CRLF, starting with the
            ' request's raw cookie header.
            Dim parmBuffer As String = "Cookie: " & siGlobs.MyRequest.ServerVariables("HTTP_COOKIE") & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-FileID: " & FileID & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-FolderID: " & objFolderFunc.ID.ToString & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-InstID: " & CType(siGlobs.objUser, ClassLib.SILUser).InstID & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-AgentBrand: " & MyAgentBrand & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-AgentVersion: " & MyAgentVersion & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-FilePath: " & FilePath & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-FolderPath: " & objFolder.Path & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-FolderType: " & objFolder.FolderType & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-UserFilename: " & UserFilename & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-Username: " & siGlobs.objUser.Username & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-LoginName: " & siGlobs.objUser.LoginName & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-RealName: " & siGlobs.objUser.Realname & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-IPAddress: " & RemoteIP & vbCrLf
            parmBuffer = parmBuffer & "X-siLock-Hash: " & Hash & vbCrLf
            ' The download token is whatever arrived in Arg05 of this request.
            parmBuffer = parmBuffer & "X-siLock-DownloadToken: " & siGlobs.Arg05 & vbCrLf
            ' The session ID line has no trailing CRLF, so the optional mailbox owner line below
            ' supplies its own leading CRLF.
            parmBuffer = parmBuffer & "X-siLock-SessionID: " & siGlobs.objSession.SessionId
            If MailboxOwner <> "" Then
                parmBuffer = parmBuffer & vbCrLf & "X-siLock-MailboxOwner: " & MailboxOwner
            End If

            'Encrypt and write to file
            parmBuffer = siGlobs.objSNIEncryption.EncryptString(parmBuffer, String.Concat(
                CGKI.GKIS(4825681249238423587, 5131346618354585029, 5139431328723382560, 3237235242622511387, 4522341524173084037),
                CGKI.GKIS(4679528261516494387, 8206628575783121552, 8589480463112927746, 8096715249411280765, 1693418879360332672)))
            ' CreateText overwrites any file of the same name; it is closed before the redirect
            ' because the redirect ends the request.
            Dim parmFile As StreamWriter = File.CreateText(iceboxFilepath)
            parmFile.Write(parmBuffer)
            parmFile.Close()

            'Make the redirecting URL that has only an 'icebox' pointer in it 
            Dim redirectURL As String
            ' The user's filename is passed through CleanForURL before it is placed in either URL
            ' form.
            Dim cleanUserFilename As String = siGlobs.objUtility.CleanForURL(UserFilename)
            ' With insecure query strings allowed, the parameters go in a path segment separated
            ' by "!" and the filename becomes the last path segment. Otherwise a normal query
            ' string is built, which passes through MakeEncryptedURLIfNec. For example, parmStr
            ' "e12345", NoAttch "0" and "a.txt" give
            ' "?action=hu_downld&parm=e12345&NoAttach=0&fn=a.txt" after the dll path.
            If siGlobs.AllowInsecureQueryStrings Then
                redirectURL = "/ValvoVexISAPI/ValvoVexISAPI.310" & "/" & "action=hu_downld" & "!" &
                    "parm=" & parmStr & "!" & "NoAttach=" & siGlobs.NoAttch & "/" & cleanUserFilename
            Else
                redirectURL = "/ValvoVexISAPI/ValvoVexISAPI.dll?" & "action=hu_downld" & "&" &
                    "parm=" & parmStr & "&" & "NoAttach=" & siGlobs.NoAttch & "&" & "fn=" & cleanUserFilename
                redirectURL = siGlobs.MakeEncryptedURLIfNec(redirectURL)
            End If

            ' In ASP.NET, Redirect with one argument ends the response, which surfaces as the
            ' ThreadAbortException that Main catches.
            parmResponse.Redirect(redirectURL)
            rc = 40 ' success
        Else
            ' Refused download: the engine's error becomes this object's error, which Main then
            ' reports.
            ErrorCode = siGlobs.objEngine.ErrorCode
            ErrorDescription = siGlobs.objEngine.ErrorDescription
            If bAudit Then
                Dim csDict As SILDictionary(Of String, String)
                Dim friendBuffer As String = String.Empty
                Dim douBuffer As String = String.Empty
                Dim MailboxOwnerAdminFlag As String = String.Empty
                ' Reads the file's ParentID and OriginalFilename within the user's InstID for the
                ' audit entry, with single quotes doubled. If no row is found, both stay empty.
                csDict = siGlobs.objWrap.DoReadQueryRow("SELECT ParentID,OriginalFilename FROM Files WHERE ID='" &
                                                                 Replace(FileID, "'", "''") & "' and InstID=" &
                                                                 CType(siGlobs.objUser, ClassLib.SILUser).InstID & ";", True)
                If Not csDict Is Nothing Then
                    friendBuffer = csDict("ParentID")
                    douBuffer = csDict("OriginalFilename")
                End If

                Dim mailfromBuffer As String = ""
                Dim fromNameBuffer As String = ""
                ' The sender fields are filled only when acting on another user's mailbox. The
                ' real name comes from the session when it matches the send-as user, and is looked
                ' up otherwise. The admin flag becomes "y" when the user has admin message access
                ' to that owner.
                If MailboxOwner <> "" Then
                    If Not siGlobs.objUser.IsCurrentUser(MailboxOwner) Then
                        mailfromBuffer = MailboxOwner
                        If siGlobs.objSession.GetValue("SendAsUserUsername") = MailboxOwner Then
                            fromNameBuffer = siGlobs.objSession.GetValue("SendAsUserRealName")
                        Else
                            fromNameBuffer = siGlobs.objEngine.userEngine.UserGetName(MailboxOwner, False)
                        End If
                        If siGlobs.objUser.HasAdminMsgAccessToUser(MailboxOwner, True) Then MailboxOwnerAdminFlag = "y"
                    End If
                End If

                siGlobs.objEngine.LogAuditLong(AuditLogActions.File.Download, CType(siGlobs.objUser, ClassLib.SILUser).InstID.ToString, siGlobs.objUser.Username, objFolderFunc.ID.ToString, objFolderFunc.Path, FileID, douBuffer, mailfromBuffer, fromNameBuffer, CStr(IIf(RemoteIP = "::1", "127.0.0.1", RemoteIP)), ErrorCode,
                                           "", friendBuffer, MailboxOwnerAdminFlag, "", ErrorDescription, "", "", "", 0, objFolder.ID, objFolder.Path, "", "")
            End If
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Writes nothing to the response. The contents come back unchanged through outputContents, and
    ''' the filename passes through CRLFClean into outputFilename. The method always returns 40, the
    ''' success code Main tests for.
    ''' </summary>
    Function PushTextFile(ByVal Contents As String,
                          ByVal Filename As String,
                          ByRef outputContents As String,
                          ByRef outputFilename As String) As Integer

        outputFilename = siGlobs.objUtility.CRLFClean(Filename, True)
        outputContents = Contents
        Return 40
    End Function

    ''' <summary>
    ''' Accepts only a whole name of "WebPost_" or "Log_" followed by zero or more digits, in any
    ''' letter case. "Log_123" and "webpost_" pass; "Log_12.txt" and "../Log_1" fail.
    ''' </summary>
    Function SpecialFilenameIsOKToDownload(ByVal Filename As String) As Boolean
        Return Regex.Match(Filename, "^(WebPost_|Log_)\d*$", RegexOptions.IgnoreCase).Success
    End Function

    ''' <summary>
    ''' Entry point for the page: it answers through the three ByRef outputs, a redirect, or an
    ''' error page written straight to the response.
    ''' </summary>
    Sub Main(ByRef parmRequest As System.Web.HttpRequest, ByRef parmResponse As System.Web.HttpResponse, ByRef parmSession As System.Web.SessionState.HttpSessionState, ByRef parmApplicationState As System.Web.HttpApplicationState,
             ByRef parmPage As System.Web.UI.Page,
             ByRef outputContents As String, ByRef outputFilename As String, ByRef outputType As String)
        ' The order matters: the session wrapper needs siGlobs, and InitGlobals needs the wrapper.
        siGlobs = New ValvoVex.DMZ.ClassLib.SILGlobals
        httpSession = New ValvoVex.DMZ.ClassLib.SILHttpSessionWrapper(siGlobs, parmSession)
        siGlobs.InitGlobals(parmRequest, parmResponse, httpSession, parmApplicationState)
        siGlobs.objDebug.Log(50, "------------- DownloadFile.aspx starting -------------")
        Dim desiredErrorPriority As Integer
        Dim DownloadMode As Integer
        ' Starts with two slots; both bundle paths ReDim it to exactly the number of IDs found,
        ' which paramTotUsers then holds.
        Dim FileIDList(0 To 1) As String
        Dim FileID As String = String.Empty
        Dim FileToSend As String = String.Empty
        Dim cwStr, FS, MyIPAddress As String
        Dim Filepointer As String = String.Empty
        Dim GetFilesInFolder As Integer
        Dim MyAgentBrand As String = String.Empty
        Dim MyAgentVersion As String = String.Empty
        Dim MyBrowserName As String = String.Empty
        Dim MyBrowserVersion As String = String.Empty
        ' The single-file formats put the one ID in slot 0 and pass a count of 1.
        Dim whichFileIDs(0 To 1) As String
        Dim ErrorString As String = String.Empty
        Dim DownloadedUsername As String
        Dim ReqMailboxOwner As String = ""
        Dim InstID As String = String.Empty
        Dim AccessCode As String = String.Empty
        Dim GuestEmail As String = String.Empty
        Dim consultantOK As Boolean = False
        Dim paramTotUsers As Integer
        Dim V As String
        Dim showContentsInline As Boolean
        Dim revalctr As Integer

        siGlobs.InitVariables(True)

        outputContents = ""
        outputFilename = ""
        outputType = ""

        ' The longer timeout is restored only by Cleanup with its default argument; the
        ' thread-abort path passes False and keeps it long.
        httpSession.SetSessionTimeoutToLong()

        ' Stays true unless the large-file path hands the download over to the redirect.
        showContentsInline = True

        Try
            siGlobs.GetIncomingVariables(False)

            ' InstID and AccessCode are passed by reference and used later for guest users. An
            ' empty result means there is no active session, so the caller acts as anonymous in
            ' the instance named by the long-term cookie. A missing or non-numeric cookie raises
            ' an exception that is swallowed, which leaves 0.
            DownloadedUsername = siGlobs.objUser.LookupActiveSession(siGlobs.objSession.GetValue("MyUsername"), siGlobs.objSession.SessionId, InstID, AccessCode)
            If DownloadedUsername = "" Then
                Dim anonInstID As Integer = 0
                Try
                    anonInstID = Convert.ToInt32(siGlobs.MyRequest.Cookies("siLockLongTermInstID").Value)
                Catch ex As Exception
                End Try
                siGlobs.objUser.ActAsAnonymousInInst(anonInstID)
            End If

            cwStr = siGlobs.AspName & ":Main:"

            ' Arg02 selects the format: 3 is CSV, 4 is XML and 31 is a large file. Non-numeric
            ' input defaults to 32, which no format case handles, so modes 0 and 1 end with error
            ' 2060.
            If IsNumeric(siGlobs.Arg02) Then
                GetFilesInFolder = CInt(siGlobs.Arg02)
            Else
                GetFilesInFolder = 32
            End If
            ' FS is the requested filename, which mode 0 keeps only under the rules below.
            FS = siGlobs.Arg03

            ' Arg04 selects the mode: 0 is a single file, 1 a list from Arg01, 2 a whole folder
            ' from Arg06, and 10 a debug log. Non-numeric input gives -1, which ends in error
            ' 2958.
            If IsNumeric(siGlobs.Arg04) Then
                DownloadMode = CInt(siGlobs.Arg04)
            Else
                DownloadMode = -1
            End If

            ' Mode 2 is rewritten to 1 so the folder's file IDs follow the bundle path.
            If DownloadMode = 2 Then
                ' All files in a folder, sent as a bundle
                DownloadMode = 1
                Dim cs As ADORecordset = Nothing
                siGlobs.objWrap.DoReadQuery("SELECT ID FROM Files WHERE FolderID='" & Replace(siGlobs.Arg06, "'", "''") & "'", cs, True, True)
                ' For an empty folder paramTotUsers stays 0, so the mode 1 branch reports 2058
                ' with message 50007.
                If Not cs.EOF Then
                    paramTotUsers = cs.RecordCount
                    ' RecordCount sizes the array exactly: three rows give indices 0 to 2, filled
                    ' in row order.
                    ReDim FileIDList(0 To paramTotUsers - 1)
                    revalctr = 0
                    Do Until cs.EOF
                        FileIDList(revalctr) = CType(cs("ID").Value, String)
                        cs.MoveNext()
                        revalctr = revalctr + 1
                    Loop
                Else
                    ' Send this to the server
                    ' As a file ID that will fail the fallthrough tests :-)
                    siGlobs.objDebug.Log(60, cwStr & "Found no files in folder " & siGlobs.Arg06)
                    FileID = BAD_FILE_ID
                End If
            ElseIf DownloadMode = 1 Then
                ' Decode bundled fileID list
                Dim FileList As ArrayList = Nothing
                Dim FolderList As ArrayList = Nothing
                ' Arg01 is decoded into file and folder lists; only the file list is used here.
                siGlobs.objUtility.MakeFileFolderArrayLists(siGlobs.Arg01, FileList, FolderList)
                paramTotUsers = FileList.Count
                siGlobs.objDebug.Log(60, cwStr & "Found " & paramTotUsers & " files to bundle")
                If paramTotUsers > 0 Then
                    ReDim FileIDList(paramTotUsers - 1)
                    For revalctr = 0 To paramTotUsers - 1
                        FileIDList(revalctr) = FileList(revalctr)
                        siGlobs.objDebug.Log(60, cwStr & "FileID=" & FileIDList(revalctr))
                    Next
                    siGlobs.objDebug.Log(60, cwStr & "Converted list of file ID's okay!")
                Else
                    ' Send this to the server
                    ' As a file ID that will fail the fallthrough tests :-)
                    siGlobs.objDebug.Log(60, cwStr & "Could not convert list of file IDs: no file IDs provided")
                    FileID = BAD_FILE_ID
                End If
            Else
                ' Single file
                ' Check to see if the FileID is bogus or not...
                If Not siGlobs.objUtility.IsValidFileID(siGlobs.Arg01) Then
                    ' Send this to the server
                    ' As a file ID that will fail the fallthrough tests :-)
                    FileID = BAD_FILE_ID
                Else
                    FileID = siGlobs.Arg01
                End If
            End If

            ' The IP address and agent details are gathered for every mode and are passed on to
            ' the buffer reads and SendLargeFile.
            MyIPAddress = siGlobs.objUser.IPAddress
            siGlobs.objUtility.DetectBrowser(siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT"), MyAgentBrand, MyAgentVersion, MyBrowserName, MyBrowserVersion, False)

            ' 40 is the log priority for the final outcome line; a failed user lookup combines it
            ' with 20 through WorseOf.
            desiredErrorPriority = 40
            If ErrorCode = 0 Then
                Dim UserInfoLog As String = cwStr & "Filling In User Object for Username '" & DownloadedUsername & "':"

                ' A guest with no InstID from the lookup takes instance and email from the
                ' session. Otherwise the access code must load package info whose InstID matches,
                ' which marks a consultant; any other case gives 2020. The guest identity is
                ' applied only once an email is known.
                If Trim(DownloadedUsername) <> "" Then
                    If DownloadedUsername = "Guest" Then
                        If InstID = String.Empty Then
                            InstID = siGlobs.objSession.GetValue("MyInstID")
                            GuestEmail = siGlobs.objSession.GetValue("MyEmail")
                        Else
                            Dim myGPI As New ClassLib.SILGuestPackageInfo(siGlobs)
                            If myGPI.LoadPackageInfoFromAccessCode(AccessCode) AndAlso myGPI.InstID = InstID Then
                                ' user must have been a consultant to get here
                                consultantOK = True
                                GuestEmail = myGPI.EmailAddr
                                myGPI.SaveToSession()
                            Else
                                ErrorCode = 2020
                                ErrorDescription = siGlobs.objI11N.GetMsg(30094)
                                siGlobs.objDebug.Log(30, cwStr & "Invalid guest access code")
                            End If
                        End If
                        If GuestEmail <> String.Empty Then
                            siGlobs.objDebug.Log(60, UserInfoLog & "OK: Guest user in org " & InstID)
                            siGlobs.objUser.ActAsGuestInInst(InstID, GuestEmail, consultantOK)
                            siGlobs.objUser.UpdateSession()
                        End If
                    Else
                        ' A named user must load with FillInfo returning 40, or error 2050
                        ' follows.
                        If siGlobs.objUser.FillInfo(DownloadedUsername, False, "", False) = 40 Then
                            siGlobs.objDebug.Log(60, UserInfoLog & "OK: Username:" & siGlobs.objUser.Username & " InstID:" & CType(siGlobs.objUser, ClassLib.SILUser).InstID)
                            siGlobs.objUser.UpdateSession()
                        Else
                            ErrorDescription = siGlobs.objI11N.GetMsg(50000)
                            ErrorCode = 2050
                            siGlobs.objDebug.Log(20, UserInfoLog & ErrorDescription)
                            desiredErrorPriority = siGlobs.objUtility.WorseOf(desiredErrorPriority, 20)
                        End If
                    End If
                Else
                    ' An empty username was already turned into an anonymous identity above, but
                    ' it still ends here with error 2050.
                    ErrorDescription = siGlobs.objI11N.GetMsg(50001)
                    ErrorCode = 2050
                End If
            End If

            If ErrorCode = 0 Then
                ' Arg08 names a mailbox owner; without "viewmsgs" rights over that user, the
                ' request falls back to the caller's own username.
                ReqMailboxOwner = siGlobs.Arg08
                If ReqMailboxOwner <> "" Then
                    If Not siGlobs.objUser.MayXUser(ReqMailboxOwner, CType(siGlobs.objUser, ClassLib.SILUser).InstID, "viewmsgs", 10) Then
                        ReqMailboxOwner = siGlobs.objUser.Username
                    End If
                End If

                Select Case DownloadMode
                    Case 0
                        Dim myLargeFile As New ClassLib.SILFile
                        Dim okToDownloadSingleFile As Boolean = False
                        If FileID = BAD_FILE_ID Then
                            ErrorCode = 2058
                            ErrorDescription = siGlobs.objI11N.GetMsg(50006, FileID)
                        ElseIf myLargeFile.RepopGivenFile(siGlobs, FileID) AndAlso
                               siGlobs.objUser.InSameInst(myLargeFile) Then

                            FileToSend = FS
                            ' Name choice: stored large files (type 31) use their original name,
                            ' and FS is kept only when it is empty or passes
                            ' SpecialFilenameIsOKToDownload. Any other FS is discarded, so
                            ' "report.csv" for file 123 with format 3 becomes "File123.csv".
                            If myLargeFile.OriginalFileTypeID = 31 Then
                                ' 31 is a filetype for a large file
                                FileToSend = myLargeFile.OriginalFilename
                                okToDownloadSingleFile = True
                            ElseIf FileToSend.Length = 0 OrElse SpecialFilenameIsOKToDownload(FileToSend) Then
                                okToDownloadSingleFile = True
                            Else
                                ' Detected possible injection of an arbitrary filename.
                                siGlobs.objDebug.Log(30, "Attempted download with suspicious filename: " & FileToSend & "; I changed the name")
                                FileToSend = String.Empty
                                okToDownloadSingleFile = True
                            End If
                            If okToDownloadSingleFile Then
                                ' Un-escaping happens before the empty-name fallback, so the
                                ' fallback applies to the final value.
                                FileToSend = ClassLib.SILUtility.XHTMLUnClean(FileToSend)
                                If FileToSend = "" Then
                                    FileToSend = "File" & FileID
                                End If

                                siGlobs.objDebug.Log(60, "SILDownload.Main: FFormat is " & GetFilesInFolder & ", FileID = " & FileID)

                                ' This is an interal download of a file.
                                Select Case GetFilesInFolder
                                    ' Formats 3 and 4 append an extension, set outputType, and
                                    ' read the engine's buffer into Filepointer for PushTextFile.
                                    Case 3
                                        FileToSend = FileToSend & ".csv"
                                        outputType = "csv"
                                        whichFileIDs(0) = FileID
                                        If siGlobs.objEngine.fileEngine.FileINLISTReadBuffer(whichFileIDs, 1, GetFilesInFolder, MyAgentBrand, MyAgentVersion, MyIPAddress, Filepointer) Then
                                            ' great
                                        Else
                                            ErrorCode = siGlobs.objEngine.ErrorCode
                                            ErrorDescription = siGlobs.objEngine.ErrorDescription
                                        End If
                                    Case 4
                                        FileToSend = FileToSend & ".xml"
                                        outputType = "xml"
                                        whichFileIDs(0) = FileID
                                        If siGlobs.objEngine.fileEngine.FileINLISTReadBuffer(whichFileIDs, 1, GetFilesInFolder, MyAgentBrand, MyAgentVersion, MyIPAddress, Filepointer) Then
                                            ' great
                                        Else
                                            ErrorCode = siGlobs.objEngine.ErrorCode
                                            ErrorDescription = siGlobs.objEngine.ErrorDescription
                                        End If
                                    ' Format 31 comes from Arg02, apart from the stored type check
                                    ' above. The file's hash, base filename and mailbox owner go
                                    ' to SendLargeFile with auditing on, and inline output is
                                    ' turned off.
                                    Case 31
                                        ' page needs downloading in chunks
                                        showContentsInline = False
                                        SendLargeFile(parmResponse, parmPage, FileID, siGlobs.objUtility.GetBaseFilename(FileToSend), MyAgentBrand, MyAgentVersion, MyIPAddress, myLargeFile.Hash, "", True, ReqMailboxOwner)
                                    Case Else
                                        ErrorCode = 2060
                                        ErrorDescription = siGlobs.objI11N.GetMsg(50005, GetFilesInFolder, DownloadMode)
                                        siGlobs.objDebug.Log(20, cwStr & ErrorDescription)
                                End Select
                            End If
                        Else
                            ' No folder is known at this point, so the audit entry leaves the
                            ' folder fields empty.
                            ErrorCode = 2058
                            ErrorDescription = siGlobs.objI11N.GetMsg(50006, FileID)
                            siGlobs.objEngine.LogAuditLong(AuditLogActions.File.Download, CStr(CType(siGlobs.objUser, ClassLib.SILUser).InstID), siGlobs.objUser.Username, String.Empty, String.Empty, FileID, String.Empty, String.Empty, String.Empty, siGlobs.objUser.IPAddress, ErrorCode,
                                                           String.Empty, String.Empty, String.Empty, String.Empty, ErrorDescription, "", "", "", 0, "", "", "", "")
                        End If
                        ' Only after a successful push are the user's new-file tokens for this
                        ' file deleted.
                        If ErrorCode = 0 And showContentsInline Then
                            cwStr = cwStr & "Pushing File " & FileID & ":"
                            If PushTextFile(Filepointer, FileToSend, outputContents, outputFilename) = 40 Then
                                siGlobs.objEngine.fileEngine.FileDeleteNewFileTokens(FileID, "", siGlobs.objUser.Username)
                                siGlobs.objDebug.Log(60, cwStr & "OK")
                            Else
                                ErrorCode = 2954
                                ErrorDescription = siGlobs.objI11N.GetMsg(50002)
                                siGlobs.objDebug.Log(20, cwStr & ErrorDescription)
                            End If
                        End If

                    Case 1
                        If paramTotUsers > 0 Then
                            ' The bundle's output name comes from the first file ID's local path,
                            ' and no extension is appended here.
                            FileToSend = siGlobs.objEngine.fileUploadDownloadEngine.FileLocalPath(FileIDList(0), GetFilesInFolder, FS, Nothing)
                            FileToSend = ClassLib.SILUtility.XHTMLUnClean(FileToSend)

                            Select Case GetFilesInFolder
                                Case 3
                                    outputType = "csv"
                                    If siGlobs.objEngine.fileEngine.FileINLISTReadBuffer(FileIDList, paramTotUsers, GetFilesInFolder, MyAgentBrand, MyAgentVersion, MyIPAddress, Filepointer) Then
                                        ' great
                                    Else
                                        ErrorCode = siGlobs.objEngine.ErrorCode
                                        ErrorDescription = siGlobs.objEngine.ErrorDescription
                                    End If
                                Case 4
                                    outputType = "xml"
                                    If siGlobs.objEngine.fileEngine.FileINLISTReadBuffer(FileIDList, paramTotUsers, GetFilesInFolder, MyAgentBrand, MyAgentVersion, MyIPAddress, Filepointer) Then
                                        ' great
                                    Else
                                        ErrorCode = siGlobs.objEngine.ErrorCode
                                        ErrorDescription = siGlobs.objEngine.ErrorDescription
                                    End If
                                Case Else
                                    ErrorCode = 2060
                                    ErrorDescription = siGlobs.objI11N.GetMsg(50005, GetFilesInFolder, DownloadMode)
                                    siGlobs.objDebug.Log(20, cwStr & "Unsupported bundle type:" & GetFilesInFolder)
                            End Select
                            If ErrorCode = 0 Then
                                cwStr = cwStr & "Pushing BUNDLED File"
                                If PushTextFile(Filepointer, FileToSend, outputContents, outputFilename) = 40 Then
                                    siGlobs.objDebug.Log(60, cwStr & "OK")
                                Else
                                    ErrorCode = 2954
                                    ErrorDescription = siGlobs.objI11N.GetMsg(50002)
                                    siGlobs.objDebug.Log(20, cwStr & ErrorDescription)
                                End If
                            End If

                        Else
                            ErrorCode = 2058
                            ErrorDescription = siGlobs.objI11N.GetMsg(50007)
                        End If
                    ' Arg05 must be a bare file name: GetFileName turns "..\x.log" into "x.log",
                    ' which differs from the input, so it is refused with 2954. Non-admins get
                    ' 2020. The audit entry is written whether or not the read succeeded.
                    Case 10
                        outputType = "log"
                        If ErrorCode = 0 Then
                            If siGlobs.objUser.SysAdmin Then
                                cwStr = cwStr & "Pushing Debug File:"
                                Try
                                    FileToSend = Path.GetFileName(siGlobs.Arg05)
                                    If FileToSend <> siGlobs.Arg05 Then
                                        ErrorCode = 2954
                                        ErrorDescription = siGlobs.objI11N.GetMsg(50014)
                                        siGlobs.objDebug.Log(20, cwStr & ErrorDescription)
                                    Else
                                        Filepointer = siGlobs.objDebug.ReadDebugLog(FileToSend)
                                        If PushTextFile(Filepointer, FileToSend, outputContents, outputFilename) = 40 Then
                                            siGlobs.objDebug.Log(60, cwStr & "OK")
                                        Else
                                            ErrorCode = 2954
                                            ErrorDescription = siGlobs.objI11N.GetMsg(50002)
                                            siGlobs.objDebug.Log(20, cwStr & ErrorDescription)
                                        End If
                                    End If
                                Catch ex As Exception
                                    ErrorCode = 100
                                    ErrorDescription = siGlobs.objI11N.GetMsg(50013)
                                    siGlobs.objDebug.Log(20, cwStr & "Caught exception trying to read debug log '" & siGlobs.Arg05 & "': " & ex.Message)
                                    siGlobs.objDebug.Log(20, ex.StackTrace)
                                End Try
                            Else
                                ErrorCode = 2020
                                ErrorDescription = siGlobs.objI11N.GetMsg(50003)
                            End If
                            siGlobs.objEngine.LogAuditShort(AuditLogActions.Sys.ViewDebugLog, "", "", "", "", "", "", "", "", "0")
                        End If
                    Case Else
                        ErrorCode = 2958
                        ErrorDescription = siGlobs.objI11N.GetMsg(50008, GetFilesInFolder)
                        siGlobs.objDebug.Log(20, cwStr & ErrorDescription)
                End Select
            End If

        Catch ex1 As System.Threading.ThreadAbortException
            Cleanup(False)

        Catch ex As Exception
            ' Exception detail is shown only when ShowSystemErrorMessages is "1"; otherwise a
            ' fixed message is used.
            ErrorCode = 100
            If siGlobs.ShowSystemErrorMessages = "1" Then
                ErrorDescription = ex.Message & ": " & ex.StackTrace
            Else
                ErrorDescription = "An exception has occurred."
            End If
            siGlobs.objDebug.Log(10, "SILDownload: Caught exception: " & ex.Message)
            siGlobs.objDebug.Log(10, "SILDownload: Exception stack trace: " & vbCrLf & ex.StackTrace)
        End Try

        ' The outcome is logged at desiredErrorPriority, separately for single-file and multi-file
        ' modes.
        If ErrorCode = 0 Then
            If DownloadMode = 0 Then
                siGlobs.objDebug.Log(desiredErrorPriority, siGlobs.AspName & ":User " & siGlobs.objUser.Username & " downloaded file " & FileID & " OK ")
            Else
                siGlobs.objDebug.Log(desiredErrorPriority, siGlobs.AspName & ":User " & siGlobs.objUser.Username & " downloaded files OK ")
            End If
        Else
            ' Report the error condition to the Launcher
            ErrorString = siGlobs.objI11N.GetMsg(50009)
            If DownloadMode = 0 Then
                ErrorString = siGlobs.objI11N.GetMsg(50010, FileID)
            Else
                ErrorString = siGlobs.objI11N.GetMsg(50011)
            End If

            ' For codes 2020, 2025 and 2058 the detail is replaced by the generic message 50014,
            ' so refused and unknown files read the same; other codes append ErrorDescription.
            If ClassLib.SILUtility.InList(ErrorCode, 2020, 2025, 2058) Then
                ErrorString = ErrorString & " " & siGlobs.objI11N.GetMsg(50014)
            Else
                ErrorString = ErrorString & " " & ErrorDescription
            End If
            If DownloadMode = 0 Then
                siGlobs.objDebug.Log(desiredErrorPriority, siGlobs.AspName & ":User " & siGlobs.objUser.Username & " could not download file " & FileID & ": " & ErrorDescription & "(" & ErrorCode & ")")
            Else
                siGlobs.objDebug.Log(desiredErrorPriority, siGlobs.AspName & ":User " & siGlobs.objUser.Username & " could not download selected files: " & ErrorDescription & "(" & ErrorCode & ")")
            End If
        End If

        ' ErrorString is set only on the error path; the exception object exists only to feed
        ' MakeExceptionPage, whose page is written directly to the response.
        If ErrorString <> "" Then
            V = siGlobs.objI11N.GetMsg(50012) & " " & ErrorString
            siGlobs.objDebug.Log(20, "SILDownload Error:" & V)
            Dim ex As Exception = New Exception(V)

            Dim S As String = siGlobs.objUtility.MakeExceptionPage(ex, "../..")
            siGlobs.MyResponse.Write(S)
        End If
    End Sub

    ''' <summary>
    ''' Restores the standard timeout only when asked to and when it is currently long; the globals
    ''' are cleaned up in every case.
    ''' </summary>
    Sub Cleanup(Optional resetSessionTimeout As Boolean = True)
        If resetSessionTimeout AndAlso httpSession.IsSessionTimeoutLong Then
            httpSession.SetSessionTimeoutToStandard()
        End If
        siGlobs.CleanupVariables()
    End Sub
End Class

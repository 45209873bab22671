' Receives AS2 transmissions over HTTP and returns the synchronous MDN receipt for them, using two
' kinds of POST to the same page. A plain POST runs ProcessPost. ProcessPost stores the raw
' headers and body as an encrypted upload in a folder named after the sender. When the sender asks
' for a synchronous receipt, it marks the new FileID as pending and polls once a second for an
' MDN. A POST whose URL contains MDNResponse carries that MDN as XML for a given FileID, and Main
' stores it where the waiting ProcessPost will find it. Pending and delivered MDNs live either in
' a synchronized Hashtable in application state or, when bUseFSForMDNs is set, as .mdn.tmp marker
' files and encrypted .mdn files under an AS2MDN folder shared between web nodes; Main must run
' first to build siGlobs, pick the mode and create the table.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Crosscutting
Imports ValvoVex.DMZ.Application
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.Crosscutting.Contracts
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Cryptography.Contracts
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' ProcessPost and the MDN helpers share state through instance fields such as FuncName, ErrorCode
''' and ErrorString, and every helper reads siGlobs, which only Main assigns, so Main is the entry
''' point for each request.
''' </summary>
Public Class SILAS2Receiver
    ''' <summary>
    ''' Number of one-second polling rounds ProcessPost waits for an MDN, so a synchronous sender
    ''' can be held for about 100 seconds before error 4500 is reported.
    ''' </summary>
    Private Const AS2_MDN_TIMEOUT_SECS As Integer = 100
    Private siGlobs As SILGlobals
    Dim objTran As T_Webpost2XML
    Private MyXML As String
    Private MyPath As String
    Private TempName As String
    Private TempValue As String
    Private TempInstID As String, TempFolderID As String, TempFolderName As String, TempAddFolderIDs As String, TempAddFolderNames As String, RootFolder As String, TempEmail As String, TempLanguage As String
    Private PrimaryFolderID As String, DestFolderIDs As New ArrayList
    Private UserName As String, TrackingID As Integer, MySQL As String, ReferURL As String, ReferIP As String, PostIP As String, PostAgent As String
    Private AppName As String, FuncName As String, FuncFrag As String, FuncError As String, ErrorString As String, ErrorCode As Integer
    Private boolTemp As Boolean
    Private MyHTML As String, errcode As Integer
    Private AgentBrand As String, AgentVersion As String
    Private Comment As String, FileSize As String, OrigFileName As String
    Private MySubject As String, MyMessage As String
    Private MyFileText As String, MyResponseTime As String, MyResponsePath As String
    Private RequestMessageID As String
    ''' <summary>
    ''' False keeps MDNs in the FileToMDN application table; True exchanges them as files under
    ''' FilesBaseDir\AS2MDN. Main sets it before either request path runs.
    ''' </summary>
    Private bUseFSForMDNs As Boolean = False

    ''' <summary>
    ''' Each call builds a new file system object from the factory; ProcessPost uses it to open the
    ''' encrypted data file.
    ''' </summary>
    Private Function GetFileSystem() As IFileSystem
        Return siGlobs.FileSystemFactory.Create()
    End Function

    Private Function IsInMDNFolder(ByVal FilePath As String) As Boolean
        Try
            ' Both sides are made absolute and stripped of trailing separators before a
            ' case-insensitive compare. For example, a FileID of ..\x gives AS2MDN\..\x.mdn, which
            ' resolves into the base folder, so its parent does not match and the result is False.
            Dim sFolder As String = Path.GetFullPath(FileUtility.ConcatDirs(SystemSettings.FilesBaseDir, "AS2MDN")).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim sParent As String = Path.GetDirectoryName(Path.GetFullPath(FilePath))
            ' GetDirectoryName returns Nothing for a root path, which can never be the MDN folder.
            If sParent Is Nothing Then Return False
            Return String.Equals(sParent.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar), sFolder, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Paths that make GetFullPath throw are treated as outside the folder, so Main reports
            ' the FileID as not pending.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ProcessPost stores "0" here to mean "waiting for an MDN". Hashtable.Add throws on a
    ''' duplicate key, so a FileID can be added only once until MDNRemove drops it.
    ''' </summary>
    Sub MDNAdd(ByVal FileID As String, ByVal MDN As String)
        Dim t As DateTime = DateTime.Now
        siGlobs.MyApplicationState("FileToMDN").Add(FileID, MDN)
        Dim fSecs As Double = DateTime.Now.Subtract(t).TotalSeconds
        ' Calls slower than a second are logged at level 30, which shows contention on the
        ' synchronized table.
        If fSecs > 1 Then siGlobs.objDebug.Log(30, "MDNAdd took " & fSecs & " secs")
        siGlobs.objDebug.Log(50, "For AS2 FileID " & FileID & " added MDN of length " & Len(MDN) & "; tablesize now=" & siGlobs.MyApplicationState("FileToMDN").Keys.Count)
    End Sub

    ''' <summary>
    ''' File-system counterpart of MDNAdd. FilePath is the .mdn path, and the empty FilePath.tmp
    ''' created here is the pending marker that MDNContainsFS tests and MDNSetFS later fills.
    ''' Returns False, after logging, when a stale file cannot be removed or the marker cannot be
    ''' created.
    ''' </summary>
    Function MDNAddFS(ByVal FilePath As String) As Boolean
        Dim TempFilePath As String = FilePath & ".tmp"
        ' A leftover .mdn for the same path is removed first so MDNGetFS cannot return an older
        ' receipt as this transfer's.
        If File.Exists(FilePath) Then
            siGlobs.objDebug.Log(50, FuncName & "MDNAddFS: Deleting existing MDN file " & FilePath)
            ' 40 is the success code of DeleteFileSecure, as in each call in this class; its error
            ' details land in the shared ErrorCode and ErrorString fields.
            If 40 <> siGlobs.objUtility.DeleteFileSecure(FilePath, ErrorCode, ErrorString) Then
                siGlobs.objDebug.Log(10, FuncName & "MDNAddFS: Error deleting existing MDN file: " & ErrorCode & ": " & ErrorString)
                Return False
            End If
        End If
        Try
            siGlobs.objDebug.Log(60, FuncName & "MDNAddFS: Creating MDN temp file " & TempFilePath)
            ' Close releases the handle at once, leaving a zero-length file that MDNSetFS can
            ' later open for writing.
            File.Create(TempFilePath).Close()
            siGlobs.objDebug.Log(60, FuncName & "MDNAddFS: Successfully created MDN temp file")
        Catch ex As Exception
            siGlobs.objDebug.Log(10, FuncName & "MDNAddFS: Error creating MDN temp file: " & ex.ToString)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Overwrites the pending "0" with the received Receipt text; unlike Add, the indexer would
    ''' also create a missing key, but Main calls this only after MDNContains returned True.
    ''' </summary>
    Sub MDNSet(ByVal FileID As String, ByVal MDN As String)
        Dim t As DateTime = DateTime.Now
        siGlobs.MyApplicationState("FileToMDN")(FileID) = MDN
        Dim fSecs As Double = DateTime.Now.Subtract(t).TotalSeconds
        If fSecs > 1 Then siGlobs.objDebug.Log(30, "MDNSet took " & fSecs & " secs")
    End Sub

    ''' <summary>
    ''' Encrypts the MDN, writes it into the FilePath.tmp marker and renames the marker to FilePath.
    ''' Because the .mdn appears only through the rename, the poller never reads a half-written
    ''' file. Because the marker disappears, a second response for the same FileID is refused as not
    ''' pending. Returns False for an empty FileID or any failed step.
    ''' </summary>
    Function MDNSetFS(ByVal FileID As String, ByVal FilePath As String, ByVal MDN As String) As Boolean
        Dim TempFilePath As String
        Dim tfs As FileStream = Nothing
        Dim EncryptedMDN As String
        Dim bResult As Boolean = True

        If FileID <> "" Then
            TempFilePath = FilePath & ".tmp"
            ' Open the temp file
            Try
                siGlobs.objDebug.Log(60, FuncName & "MDNSetFS: Opening MDN temp file " & TempFilePath)
                ' OpenWrite opens the existing marker, or creates it, without truncating; the
                ' marker is normally empty, so the encrypted bytes fill it from the start.
                tfs = File.OpenWrite(TempFilePath)
            Catch ex As Exception
                bResult = False
                siGlobs.objDebug.Log(10, FuncName & "MDNSetFS: Error opening MDN temp file for writing: " & ex.ToString)
            End Try
            ' Write the MDN to the temp file
            If bResult AndAlso tfs IsNot Nothing Then
                Try
                    siGlobs.objDebug.Log(60, FuncName & "MDNSetFS: Writing MDN to temp file " & TempFilePath)
                    ' The key is the application constant joined with the org hash; MDNGetFS
                    ' decrypts with the same pair, so the two must stay in step.
                    EncryptedMDN = siGlobs.objSNIEncryption.EncryptString(MDN, Crypt.aiApplication & siGlobs.GetOrg0Hash())
                    ' ISO-8859-1 maps each character 0-255 to one byte, so the byte count equals
                    ' the string length and MDNGetFS can rebuild the exact string.
                    tfs.Write(Encoding.GetEncoding("iso-8859-1").GetBytes(EncryptedMDN), 0, Encoding.GetEncoding("iso-8859-1").GetByteCount(EncryptedMDN))
                Catch ex As Exception
                    bResult = False
                    siGlobs.objDebug.Log(10, FuncName & "MDNSetFS: Error writing MDN to temp file: " & ex.ToString)
                End Try
                ' Close the MDN temp file
                Try
                    ' The stream is closed before the rename so this process no longer holds the
                    ' file being moved.
                    tfs.Close()
                Catch ex As Exception
                    bResult = False
                    siGlobs.objDebug.Log(10, FuncName & "MDNSetFS: Error closing MDN temp file: " & ex.ToString)
                End Try
                ' Rename the MDN temp file to MDN file so MDNGet can pick it up
                If bResult Then
                    Try
                        siGlobs.objDebug.Log(60, FuncName & "MDNSetFS: Renaming temp file to " & FilePath)
                        ' File.Move throws if FilePath already exists, which lands in the failure
                        ' branch below.
                        File.Move(TempFilePath, FilePath)
                        siGlobs.objDebug.Log(50, FuncName & "MDNSetFS: Completed writing MDN to file: " & FilePath)
                    Catch ex As Exception
                        bResult = False
                        siGlobs.objDebug.Log(10, FuncName & "MDNSetFS: Error renaming MDN file: " & ex.ToString)
                    End Try
                End If
                ' On any failure the marker itself is deleted, so the FileID stops being pending
                ' and the waiting ProcessPost sees no .mdn until its timeout.
                If bResult = False Then
                    siGlobs.objDebug.Log(60, FuncName & "MDNSetFS: Deleting orphaned temp file " & TempFilePath)
                    If 40 = siGlobs.objUtility.DeleteFileSecure(TempFilePath, ErrorCode, ErrorString) Then
                        siGlobs.objDebug.Log(60, FuncName & "MDNSetFS: Successfully deleted orphaned temp file")
                    Else
                        siGlobs.objDebug.Log(20, FuncName & "MDNSetFS: Error deleting orphaned temp file: " & ErrorCode & ": " & ErrorString)
                        ' Cleared so the cleanup failure does not leave its message in the shared
                        ' error fields used for the reply.
                        ErrorCode = 0
                        ErrorString = ""
                    End If
                End If
            End If
        Else
            bResult = False
            siGlobs.objDebug.Log(10, FuncName & "MDNSetFS: FileID is empty")
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Hashtable.Remove does nothing for an absent key, so ProcessPost can call this on either exit
    ''' path without checking first.
    ''' </summary>
    Sub MDNRemove(ByVal FileID As String)
        Dim t As DateTime = DateTime.Now
        siGlobs.MyApplicationState("FileToMDN").Remove(FileID)
        Dim fSecs As Double = DateTime.Now.Subtract(t).TotalSeconds
        If fSecs > 1 Then siGlobs.objDebug.Log(30, "MDNRemove took " & fSecs & " secs")
    End Sub

    ''' <summary>
    ''' Keys are added by MDNAdd in ProcessPost, and MDNSet is reached only after this returns True,
    ''' so any other FileID is answered as not pending.
    ''' </summary>
    Function MDNContains(ByVal FileID As String) As Boolean
        Dim bResult As Boolean
        Dim t As DateTime = DateTime.Now
        bResult = siGlobs.MyApplicationState("FileToMDN").Contains(FileID)
        Dim fSecs As Double = DateTime.Now.Subtract(t).TotalSeconds
        If fSecs > 1 Then siGlobs.objDebug.Log(30, "MDNContains took " & fSecs & " secs")
        siGlobs.objDebug.Log(50, "For AS2 FileID " & FileID & " MDNContains=" & bResult & "; tablesize now=" & siGlobs.MyApplicationState("FileToMDN").Keys.Count)
        Return bResult
    End Function

    ''' <summary>
    ''' Takes the .mdn.tmp marker path, not the .mdn path. The marker exists from MDNAddFS until
    ''' MDNSetFS renames it, which is the window in which a response is accepted.
    ''' </summary>
    Function MDNContainsFS(ByVal TempFilePath As String) As Boolean
        If File.Exists(TempFilePath) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns "0" while pending and the Receipt text once MDNSet has run. It returns Nothing when
    ''' the key is missing, which ProcessPost's string comparisons treat like "" and report as error
    ''' 4501.
    ''' </summary>
    Function MDNGet(ByVal FileID As String) As String
        Dim MDN As String
        Dim t As DateTime = DateTime.Now
        MDN = siGlobs.MyApplicationState("FileToMDN")(FileID)
        Dim fSecs As Double = DateTime.Now.Subtract(t).TotalSeconds
        If fSecs > 1 Then siGlobs.objDebug.Log(30, "MDNGet took " & fSecs & " secs")
        Return MDN
    End Function

    ''' <summary>
    ''' Uses the same three-way result as MDNGet: "0" while no .mdn exists yet, the decrypted
    ''' Receipt text once it does, and "" when FileID is empty or the file cannot be opened or fully
    ''' read. A found file is deleted after the attempt to read it, so each MDN is handed out once.
    ''' </summary>
    Function MDNGetFS(ByVal FileID As String, ByVal FilePath As String) As String
        Dim TempMDN As String = ""
        Dim rfs As FileStream = Nothing
        Dim EncryptedMDN As String
        Dim bResult As Boolean = True

        If FileID <> "" Then

            ' Read the MDN
            If File.Exists(FilePath) Then

                ' Read the MDN from the file system
                Try
                    siGlobs.objDebug.Log(50, FuncName & "MDNGetFS: Reading from MDN file " & FilePath)
                    rfs = File.OpenRead(FilePath)
                Catch ex As Exception
                    bResult = False
                    siGlobs.objDebug.Log(10, FuncName & "MDNGetFS: Error opening MDN file: " & ex.ToString)
                End Try

                If bResult AndAlso rfs IsNot Nothing Then
                    ' Get the MDN from the file system
                    Dim ToRead As Integer = rfs.Length
                    Dim Total As Integer = 0
                    Dim BytesRead As Integer = -1
                    Dim EncryptedMDNBuffer(ToRead - 1) As Byte

                    Try
                        Do
                            ' Read may return fewer bytes than asked, so the loop continues from
                            ' offset Total until nothing remains or Read returns 0.
                            BytesRead = rfs.Read(EncryptedMDNBuffer, Total, ToRead)
                            If BytesRead = 0 Then
                                Total = rfs.Length
                                Exit Do
                            ElseIf BytesRead > 0 Then
                                Total += BytesRead
                                ToRead -= BytesRead
                            Else
                                Exit Do
                            End If
                        Loop While ToRead > 0
                    Catch ex As Exception
                        bResult = False
                        siGlobs.objDebug.Log(10, FuncName & "MDNGetFS: Error reading from MDN file: " & ex.ToString)
                    End Try

                    ' Only a complete read is decoded and decrypted; otherwise TempMDN stays ""
                    ' and ProcessPost reports error 4501.
                    If bResult AndAlso Total = rfs.Length Then
                        EncryptedMDN = Encoding.GetEncoding("iso-8859-1").GetString(EncryptedMDNBuffer)
                        TempMDN = siGlobs.objSNIEncryption.DecryptString(EncryptedMDN, Crypt.aiApplication & siGlobs.GetOrg0Hash())
                        siGlobs.objDebug.Log(50, FuncName & "MDNGetFS: Successfully retrieved MDN from file system")
                    Else
                        siGlobs.objDebug.Log(10, FuncName & "MDNGetFS: Failed to retrieve MDN from file system")
                    End If

                    ' Close the MDN file
                    Try
                        rfs.Close()
                    Catch ex As Exception
                        siGlobs.objDebug.Log(20, FuncName & "MDNGetFS: Error closing MDN file: " & ex.ToString)
                    End Try
                End If

                ' Delete the MDN file
                siGlobs.objDebug.Log(50, FuncName & "MDNGetFS: Deleting MDN file " & FilePath)
                ' Deleted even after a failed read so the same file is not read again; the ""
                ' result already ends the poll.
                If 40 = siGlobs.objUtility.DeleteFileSecure(FilePath, ErrorCode, ErrorString) Then
                    siGlobs.objDebug.Log(50, FuncName & "MDNGetFS: Successfully deleted MDN file from file system")
                Else
                    siGlobs.objDebug.Log(20, FuncName & "MDNGetFS: Error deleting MDN file: " & ErrorCode & ": " & ErrorString)
                    ErrorCode = 0
                    ErrorString = ""
                End If
            Else
                ' "0" matches the placeholder of the in-memory table, so ProcessPost's polling
                ' loop treats both modes alike.
                TempMDN = "0"
            End If
        End If

        Return TempMDN
    End Function

    ''' <summary>
    ''' Returns the status level that Main maps to a reply: 40 success, 30 user error, 20
    ''' consistency error. The raw request is stored as one encrypted file in the sender's folder.
    ''' When a synchronous MDN is requested, the method then blocks while polling, and on success
    ''' leaves the MDN body in MyHTML and its headers on the response.
    ''' </summary>
    Function ProcessPost() As Integer
        Dim nTempFileID As Integer
        Dim sTempFileID As String = String.Empty
        Dim sMDNFolderPath As String = String.Empty, sMDNFilePath As String = String.Empty
        Dim nDataLen As Integer
        Dim sMDNHeader As String = String.Empty
        Dim sMDNBody As String = String.Empty
        Dim sFolderComment As String
        Dim bResponseRequested As Boolean = False
        Dim SB As SILFolder

        AppName = "AS2Receiver:"
        FuncName = AppName & "ProcessPost:"
        FuncError = 40
        ' Default to first Institution ID since AS2 cannot tell us the OrgID.
        TempInstID = siGlobs.objEngine.orgEngine.InstDefaultID()

        ReferURL = siGlobs.MyRequest.ServerVariables("HTTP_REFERER")
        ReferURL = SILUtility.XHTMLClean(ReferURL, True)
        ReferIP = siGlobs.MyRequest.ServerVariables("HTTP_REFERER")
        PostIP = siGlobs.objUser.IPAddress
        PostAgent = siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT")
        PostAgent = SILUtility.XHTMLClean(PostAgent, True)

        ' An OrgID in the query string replaces the default institution only if it is numeric and
        ' matches an Institutions row; otherwise the post is refused with 30 before anything is
        ' stored.
        If siGlobs.MyRequest.QueryString.Get("OrgID") IsNot Nothing Then
            ' If OrgID QueryStringParam exists, then set the instid the OrgID
            TempName = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get("OrgID"), True)
            ' An empty OrgID value keeps the default institution.
            If TempName <> "" Then
                TempInstID = TempName
                If IsNumeric(TempName) AndAlso siGlobs.objWrap.Exists("SELECT 1 FROM Institutions WHERE ID='" & TempInstID & "';", False) Then
                    'All good, TempInstID set above
                Else
                    ErrorString = "Not a valid OrgID"
                    siGlobs.objDebug.Log(30, FuncFrag & ErrorString)
                    Return 30
                End If
            End If
        End If

        siGlobs.objDebug.Log(60, FuncName & "Parameters:" & "ReferURL=" & ReferURL & " ReferIP=" & ReferIP & " PostIP=" & PostIP & " PostAgent=" & PostAgent & " InstID=" & TempInstID & " ")

        ' Prepare for reading
        Dim TempOrigFileName As String = "AS2 Data"
        Dim TempExternalCreatorInfo As String = "AS2Data"
        Dim TempComment As String = ""
        Dim TempDataFilePath As DataFilePath = Nothing
        Dim fFileSizeActual As Integer = 0

        ' Determine the user
        siGlobs.objUser.ActAsAnonymousInInst(TempInstID)

        ' Check MDN
        TempName = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get("MDN"), True)
        ' An MDN query value is recorded as "MDN=" plus the value; otherwise a Tag value is used
        ' as is; otherwise "AS2Data" stays. The result is saved with the file and the audit
        ' record.
        If TempName <> "" Then
            TempExternalCreatorInfo = "MDN=" & TempName
        Else
            TempName = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get("Tag"), True)
            If TempName <> "" Then
                TempExternalCreatorInfo = TempName
            End If
        End If

        ' Determine the to and fromfolder 
        siGlobs.objDebug.Log(60, FuncName & "AS2-From:" & siGlobs.MyRequest.Headers("AS2-From"))

        ' The sender's AS2-From header names the target folder. Double quotes are removed and the
        ' text is cleaned, so a header value of "ABC" in quotes gives ABC. A post without the
        ' header is refused as not AS2.
        TempFolderName = siGlobs.MyRequest.Headers("AS2-From")
        If TempFolderName Is Nothing Then TempFolderName = ""
        TempFolderName = TempFolderName.Replace(ControlChars.Quote, vbNullString)
        TempFolderName = SILUtility.XHTMLClean(TempFolderName, True)
        FuncFrag = FuncName & "Processing Folder Name '" & TempFolderName & "': "
        If TempFolderName = "" Then
            ErrorString = "Probably not a valid AS2 post"
            siGlobs.objDebug.Log(30, FuncFrag & ErrorString)
            Return 30
        End If
        ' Folders of type 28 in this institution are matched by exact name, with single quotes
        ' doubled for the SQL literal.
        TempFolderID = siGlobs.objWrap.GetValue("SELECT ID FROM Folders WHERE InstID='" & TempInstID & "' AND FolderType=" & 28 & " AND Name='" & TempFolderName.Replace("'", "''") & "'", "", False)

        ' An unknown sender gets a folder created automatically under the institution's AS2 root
        ' folder, which is itself created if needed; a 0 from either step fails the post with 20.
        If TempFolderID = "" Then
            ' if the folder doesn't exist, check to see if the AS2 folder exist at the institution root.
            Dim AS2Rootfolder As String = siGlobs.objEngine.folderEngine.FolderCheckAddRootAS2Folder()
            If AS2Rootfolder = "0" Then
                errcode = siGlobs.objEngine.ErrorCode
                ErrorString = "Unable to create ROOT AS2 folder: " & siGlobs.objEngine.ErrorDescription
                siGlobs.objDebug.Log(30, FuncFrag & ErrorString)
                FuncError = 20
                Return FuncError
            End If
            ' Add a new folder
            sFolderComment = "WebPost folder created automatically for a new AS2 Partner"
            TempFolderID = siGlobs.objEngine.folderEngine.FolderAdd(TempFolderName, 0, 28, 31, "", sFolderComment, True, AS2Rootfolder, True, False, False, 2, False)
            If TempFolderID = 0 Then
                errcode = siGlobs.objEngine.ErrorCode
                ErrorString = "Unable to create folder " & TempFolderName & ": " & siGlobs.objEngine.ErrorDescription
                siGlobs.objDebug.Log(30, FuncFrag & ErrorString)
                FuncError = 20
                Return FuncError
            End If
            siGlobs.objDebug.Log(50, FuncFrag & "Created folder ID " & TempFolderID & " for name " & TempFolderName)
        End If
        Dim ToFolderID As String = TempFolderID
        siGlobs.objDebug.Log(60, FuncName & "FolderID:" & ToFolderID)


        ' Since we're here, drop this folder from the folder cache
        SB = New SILFolder
        SB.RepopGivenFolder(siGlobs.objWrap, ToFolderID, -1)
        ' Save the begining message info
        ErrorCode = 0
        ' The stored file is the raw header block from ALL_RAW plus CRLF, followed by the
        ' unmodified body. nDataLen is the announced total; for example, 498 header characters
        ' plus CRLF (500) and a 10,000-byte body give 10,500.
        MyXML = siGlobs.MyRequest.ServerVariables("ALL_RAW") + vbCrLf
        nDataLen = MyXML.Length + siGlobs.MyRequest.ContentLength
        ' Create the File Record
        If siGlobs.objEngine.fileUploadDownloadEngine.FileStartOfUpload(CInt(ToFolderID), PostAgent, AgentVersion, 5, 31, TempOrigFileName, nDataLen, TempExternalCreatorInfo, PostIP, nTempFileID, TempComment, TempDataFilePath, SB) = 40 Then
            Dim bytesread As Integer = 0
            Dim bDatatoWrite As Boolean = True

            ' save the file
            sTempFileID = nTempFileID.ToString
            Dim fs As IFileSystem = GetFileSystem()
            Dim dataFilePath As New DataFilePath(TempInstID, ToFolderID, sTempFileID)
            ' Open the file
            Try
                ' Using closes the encrypted stream even when a write throws; the exception is
                ' then caught below and the upload counted as failed.
                Using encryptedOutFile As EncryptedStream = ValvoVex.DMZ.Core.Cryptography.Encryption.OpenFileForEncryption(dataFilePath, fs)
                    ' The header string is written with its character count used as the byte
                    ' count.
                    encryptedOutFile.Write(siGlobs.objUtility.StrToBuf(MyXML), 0, MyXML.Length)
                    fFileSizeActual = fFileSizeActual + MyXML.Length
                    ' fFileSizeActual counts what was really written and is passed to
                    ' FileEndUploadGood, whereas nDataLen was only the announced size.
                    Dim buffer(4096) As Byte
                    Do
                        ' Reads in 4096-byte chunks until Read returns 0 at the end of the request
                        ' body.
                        bytesread = siGlobs.MyRequest.InputStream.Read(buffer, 0, 4096)
                        If bytesread = 0 Then Exit Do
                        fFileSizeActual = fFileSizeActual + bytesread
                        encryptedOutFile.Write(buffer, 0, bytesread)
                    Loop
                End Using
            Catch ex As Exception
                bDatatoWrite = False
                siGlobs.objDebug.Log(20, FuncName & "Error writing AS/2 file: " & ex.Message)
                ErrorCode = 2700
                ErrorString = ex.Message
            End Try

            ' Check for the sender disconnecting in the middle of the transfer
            If siGlobs.MyResponse.IsClientConnected = False Then
                FuncError = 30
                ErrorCode = 3201
                ErrorString = "The client disconnected before finishing the upload"
                siGlobs.objDebug.Log(30, FuncName & ErrorString)
                ' Clean up syntactically
                siGlobs.objEngine.fileEngine.FileDelete(sTempFileID, SB, False, True)
                TrackingID = 0
                GoTo ExitProcessAS2Post
            End If

            ' Check for an upload has timed out and bDatatoWrite = false, if the file transfer is incomplete.
            If bDatatoWrite = False Then
                siGlobs.objEngine.fileEngine.FileDelete(sTempFileID, SB, False, True)
                TrackingID = 0
            End If

            If bDatatoWrite Then
                ' An MDN is waited for only when Disposition-Notification-To is set and no
                ' Receipt-delivery-option asks for separate delivery. The pending entry is created
                ' before FileEndUploadGood, so the FileID is already pending when the file is
                ' finished.
                If siGlobs.MyRequest.Headers("Disposition-notification-to") <> "" And siGlobs.MyRequest.Headers("Receipt-delivery-option") = "" Then
                    'Does the user require an MDN
                    bResponseRequested = True
                    If bUseFSForMDNs Then
                        'When this process is active on multple web nodes, MDNs must be written to disk for subsequent access by other web nodes
                        sMDNFolderPath = FileUtility.ConcatDirs(SystemSettings.FilesBaseDir, "AS2MDN")
                        sMDNFilePath = FileUtility.ConcatDirs(sMDNFolderPath, sTempFileID & ".mdn")
                        ' The AS2MDN folder is created on first use; if that fails, the stored
                        ' file is deleted and the post ends with 30.
                        If Not Directory.Exists(sMDNFolderPath) Then
                            siGlobs.objDebug.Log(50, FuncName & "AS2MDN directory doesn't exist. Creating directory...")
                            Try
                                Directory.CreateDirectory(sMDNFolderPath)
                                siGlobs.objDebug.Log(50, FuncName & "Successfully created directory " & sMDNFolderPath)
                            Catch ex As Exception
                                FuncError = 30
                                ErrorCode = 3201
                                ErrorString = "Failed to create the MDN folder"
                                siGlobs.objDebug.Log(10, FuncName & "Error creating directory " & sMDNFolderPath & ": " & ex.ToString)
                                siGlobs.objEngine.fileEngine.FileDelete(sTempFileID, SB, False, True)
                                TrackingID = 0
                                GoTo ExitProcessAS2Post
                            End Try
                        End If
                        ' MDNAddFS leaves an empty FileID.mdn.tmp as the pending marker that the
                        ' MDNResponse request checks; if it cannot, the stored file is deleted and
                        ' the post ends with 30.
                        If Not MDNAddFS(sMDNFilePath) Then
                            FuncError = 30
                            ErrorCode = 3201
                            ErrorString = "Failed to create the MDN file"
                            siGlobs.objEngine.fileEngine.FileDelete(sTempFileID, SB, False, True)
                            TrackingID = 0
                            GoTo ExitProcessAS2Post
                        End If
                    Else
                        ' When this process is active on only one web node, MDNs can be stored in memory
                        MDNAdd(sTempFileID, "0")
                    End If
                End If

                '' End the file upload
                If siGlobs.objEngine.fileUploadDownloadEngine.FileEndUploadGood(nTempFileID, CInt(ToFolderID), fFileSizeActual, "", TempOrigFileName, TempExternalCreatorInfo, "", False, 0.0, "", "", "", "", False, False) <> 40 Then
                    FuncError = 30
                    ErrorCode = siGlobs.objEngine.ErrorCode
                    ErrorString = siGlobs.objEngine.ErrorDescription
                    If bResponseRequested AndAlso Not bUseFSForMDNs Then MDNRemove(sTempFileID)
                    If bResponseRequested AndAlso bUseFSForMDNs Then
                        Dim nDelErr As Integer = 0, sDelErr As String = ""
                        siGlobs.objUtility.DeleteFileSecure(sMDNFilePath & ".tmp", nDelErr, sDelErr)
                    End If
                End If
            Else
                ' The write failed, and the data file was already deleted above.
                FuncError = 20
            End If
        Else
            ' FileStartOfUpload failed, so nothing was stored and nothing needs cleanup.
            FuncError = 30
            ErrorCode = 2700
            ErrorString = siGlobs.objEngine.ErrorDescription
        End If

        ' Only a fully stored upload goes on to logging and the MDN wait; each failure path has
        ' already set FuncError and falls through to the return.
        If FuncError = 40 Then

            'AS2 requires a response to said original transmitted request 
            ' The response is loosely defined to be a application level message.  
            'The application level message is an MDN, a functional message reception acknowledgement 
            'The application level message could be a HTTP response, the receipt, and HTTP error, 
            'a functional acknowledgement of some sort, an e-invoice or some other fully defined object
            'It is left to the AS2 participants to determine the structure of such an application level message
            '3.1 AS2 and MDN use cases
            'a) A request is passed from one AS2 participant to its AS2 partner; an MDN is synchronously 
            'returned without any requirement for querying the request message.
            'b) A request is passed from one AS2 participant to its partner; an MDN is asynchronously 
            'returned.     
            'c) A request is passed from one AS2 participant to its partner. The level of success or 
            'failure of the request cannot be determined from MDN. Queries or inspection of other message
            'attributes or additional partner correlation messages are required.
            'd) A request is passed from one AS2 participant to its partner. An application level message 
            'determines whether the span of responsibility for that application has ended or not.
            'e) A request is passed from one AS2 participant to its partner. An application level message 
            'communicates application specific response messages independent of the return 
            'AS2 message structure or transport (i.e., an XML business document would be an example of this)

            ' Log the Post data
            siGlobs.objDebug.Log(40, FuncName & "Created AS2 FileID=" & sTempFileID)
            siGlobs.objDebug.Log(60, FuncName & "MDN:" & siGlobs.MyRequest.Headers("Receipt-delivery-option"))
            siGlobs.objDebug.Log(60, FuncName & "AS2-To:" & siGlobs.MyRequest.Headers("AS2-To"))
            siGlobs.objDebug.Log(60, FuncName & "MIME-Version:" & siGlobs.MyRequest.Headers("MIME-Version"))
            siGlobs.objDebug.Log(60, FuncName & "Disposition-Notification-To:" & siGlobs.MyRequest.Headers("Disposition-Notification-To"))
            siGlobs.objDebug.Log(60, FuncName & "Disposition-Notification-Options:" & siGlobs.MyRequest.Headers("Disposition-Notification-Options"))
            siGlobs.objDebug.Log(60, FuncName & "Content-Type:" & siGlobs.MyRequest.Headers("Content-Type"))
            siGlobs.objDebug.Log(60, FuncName & "FileID=" & sTempFileID & "&ID=" & siGlobs.MyRequest.Headers("Message-Id"))

            ' Without a synchronous MDN request, MyHTML stays empty and Main answers 200 OK.
            If bResponseRequested Then

                Dim sMDNBuffer As String = ""
                Dim bClientConnected As Boolean = True

                ' The sleep comes first, so the first check happens after one second and the last
                ' after about AS2_MDN_TIMEOUT_SECS seconds.
                For i As Integer = 1 To AS2_MDN_TIMEOUT_SECS
                    Threading.Thread.Sleep(1000)
                    If bUseFSForMDNs Then
                        sMDNBuffer = MDNGetFS(sTempFileID, sMDNFilePath)
                    Else
                        sMDNBuffer = MDNGet(sTempFileID)
                    End If
                    bClientConnected = siGlobs.MyResponse.IsClientConnected
                    ' Any value other than "0" ends the wait: either the MDN text, or "" when it
                    ' could not be read. A disconnect also stops waiting at once.
                    If sMDNBuffer <> "0" OrElse Not bClientConnected Then
                        Exit For
                    End If
                Next i

                ' Outcomes are checked in order: disconnect, retrieval failure (""), MDN received,
                ' and finally "0", meaning the loop ran out of time.
                If Not bClientConnected Then
                    '   - Log AND Return an error
                    FuncError = 30
                    ErrorCode = 3201
                    ErrorString = "The client disconnected while waiting for the MDN"
                    siGlobs.objDebug.Log(30, FuncName & ErrorString)
                ElseIf sMDNBuffer = "" Then
                    '   - MDN file is MIA
                    FuncError = 30
                    ErrorCode = 4501
                    ErrorString = "Failed to get MDN from the file system"
                    siGlobs.objDebug.Log(30, FuncName & ErrorString)
                ElseIf sMDNBuffer <> "0" Then
                    '   - MDN retrieved from memory or file    
                    If sMDNBuffer.StartsWith("<Receipt>") Then
                        'Receipt XML defined in class Receipt 
                        Dim x As Integer

                        ' A stored Receipt is split on its tags. For
                        ' <Receipt><MDN>abc</MDN><Headers>h</Headers></Receipt>, "<MDN>" starts at
                        ' 9, so x is 14 and the body is the three characters abc; the +9 likewise
                        ' skips "<Headers>".
                        x = sMDNBuffer.IndexOf("<MDN>") + 5
                        sMDNBody = sMDNBuffer.Substring(x, sMDNBuffer.IndexOf("</MDN>") - x)
                        x = sMDNBuffer.IndexOf("<Headers>") + 9
                        sMDNHeader = sMDNBuffer.Substring(x, sMDNBuffer.IndexOf("</Headers>") - x)
                    Else
                        'Just an MDN body
                        sMDNBody = sMDNBuffer
                    End If
                    ' Each LF-separated header line with a colon is split at the first colon,
                    ' trimmed, stripped of CR/LF and added to the response; lines without a colon
                    ' or with an empty name are skipped.
                    Dim sheader As String, sName As String, sValue As String, sHeaders() As String, ipos As Integer = -1
                    If sMDNHeader <> "" Then
                        sHeaders = sMDNHeader.Split(Chr(10))
                        For Each sheader In sHeaders
                            ipos = sheader.IndexOf(":")
                            If ipos <> -1 Then
                                sName = Trim(sheader.Substring(0, ipos))
                                sValue = siGlobs.objUtility.CRLFClean(Trim(sheader.Substring(ipos + 1)), True)
                                If sName <> "" Then
                                    siGlobs.MyResponse.AddHeader(sName, sValue)
                                End If
                            End If
                        Next
                    Else
                        ' Without stored headers a minimal set is built, swapping the request's
                        ' AS2-From and AS2-To because the reply travels the other way.
                        siGlobs.MyResponse.AddHeader("AS2-To", siGlobs.objUtility.CRLFClean(siGlobs.MyRequest.Headers("AS2-From"), True))
                        siGlobs.MyResponse.AddHeader("AS2-From", siGlobs.objUtility.CRLFClean(siGlobs.MyRequest.Headers("AS2-To"), True))
                        siGlobs.MyResponse.AddHeader("Subject", "Message Disposition Notification")
                        siGlobs.MyResponse.AddHeader("Content-Description", "MIME Message")
                        siGlobs.MyResponse.AddHeader("AS2-Version", "1.1")
                        ' The boundary is the text after the body's first four characters up to
                        ' the next CRLF; a body starting CRLF, "--b1", CRLF gives "b1". A body
                        ' with no CRLF after position 4 makes Substring throw, and Main turns that
                        ' into a 500 reply.
                        Dim sBoundary As String = sMDNBody.Substring(4, sMDNBody.IndexOf(vbCrLf, 4) - 4)
                        sBoundary = siGlobs.objUtility.CRLFClean(sBoundary, True)
                        siGlobs.objDebug.Log(60, FuncName & "Boundary:" & sBoundary)

                        ' A request that sent Disposition-Notification-Options gets a signed
                        ' multipart type with SHA-1; otherwise the reply is a plain
                        ' disposition-notification report.
                        If siGlobs.MyRequest.Headers("Disposition-Notification-Options") = "" Then
                            siGlobs.MyResponse.AddHeader("Content-Type", "multipart/report; report-type=disposition-notification; boundary=""" & sBoundary & """")
                        Else
                            siGlobs.MyResponse.AddHeader("Content-Type", "multipart/signed; protocol=""application/pkcs7-signature""; micalg=sha1; boundary=""" & sBoundary & """")
                        End If
                    End If
                    ' The MDN body becomes the reply text, and clearing the error fields makes the
                    ' audit entry below a success.
                    MyHTML = sMDNBody
                    ErrorCode = 0
                    ErrorString = ""
                Else
                    '   - The MDN is late to the party
                    siGlobs.objDebug.Log(30, FuncName & "MDN Response timeout. Deleting FileID:" & sTempFileID)
                    ' On timeout ErrorCode is set, so the stored file is deleted below.
                    FuncError = siGlobs.objUtility.WorseOf(FuncError, 30)
                    ErrorCode = 4500
                    ErrorString = "MDN for FileID " & sTempFileID & " not received in time"
                End If

                ' Save the post information in the Audit DB
                siGlobs.objEngine.LogAuditLong(AuditLogActions.File.Receive, TempInstID, "Anonymous", ToFolderID, "AS2/" & TempFolderName, sTempFileID, TempExternalCreatorInfo, "", "", PostIP, ErrorCode, "", "", "", "", ErrorString, "", "", "", 0.0, "", "", "", "")
                If ErrorCode <> 0 Then
                    siGlobs.objEngine.fileEngine.FileDelete(sTempFileID, SB, True, True)
                End If

                ' Pending state is cleared in both modes: the table entry, or a .tmp marker left
                ' when no MDN arrived. A delivered .mdn was already deleted by MDNGetFS.
                If Not bUseFSForMDNs Then
                    MDNRemove(sTempFileID)
                ElseIf File.Exists(sMDNFilePath & ".tmp") Then
                    Dim nDelErr As Integer = 0, sDelErr As String = ""
                    If 40 <> siGlobs.objUtility.DeleteFileSecure(sMDNFilePath & ".tmp", nDelErr, sDelErr) Then
                        siGlobs.objDebug.Log(20, FuncName & "Error deleting pending MDN temp file: " & nDelErr & ": " & sDelErr)
                    End If
                End If

                ' Content-Length is the character count of MyHTML and is set only when the MDN
                ' body is being returned.
                If FuncError = 40 Then siGlobs.MyResponse.AddHeader("Content-Length", CStr(MyHTML.Length))
            Else
                siGlobs.objDebug.Log(60, FuncName & "No response reqeusted")
            End If
        End If

ExitProcessAS2Post:
        Return FuncError

    End Function

    ''' <summary>
    ''' Sets up siGlobs from the HTTP objects, picks the MDN storage mode and ensures the shared
    ''' table exists. It then dispatches POSTs to ProcessPost or to the MDN-response branch, maps
    ''' FuncError to a status line, and writes MyHTML last. Exceptions inside the main Try still end
    ''' with a written 500 reply.
    ''' </summary>
    Sub Main(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmApplicationState As HttpApplicationState)

        siGlobs = New SILGlobals()
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
        LogUtility.Logger = siGlobs.objDebug
        siGlobs.InitVariables(True)
        MyHTML = ""

        ' Stays 40 for the MDN-response branch and for non-POST requests; only ProcessPost changes
        ' it.
        FuncError = 40

        Try
            Dim bUseFSForMDNsSetting As Integer = 0
            ' File-based MDNs are used when ResiliencyNode parses to a positive integer or the
            ' ForceFileSystemAS2MDN registry value is "1"; an exception while checking leaves the
            ' in-memory mode.
            If (Integer.TryParse(siGlobs.ResiliencyNode, bUseFSForMDNsSetting) AndAlso bUseFSForMDNsSetting > 0) OrElse "1" = ValvoVex.DMZ.Core.RegUtility.GetSILRegValue("ForceFileSystemAS2MDN") Then
                bUseFSForMDNs = True
            End If
        Catch ex As Exception
        End Try

        siGlobs.objDebug.Log(50, "-------------------- AS2Receiver.aspx starting -------------")
        siGlobs.objDebug.Log(60, "Method:" & siGlobs.MyRequest.ServerVariables.Get("REQUEST_METHOD"))

        ' The check is repeated after taking the lock so two first requests cannot both create a
        ' table and lose one another's entries.
        If (siGlobs.MyApplicationState IsNot Nothing) AndAlso (siGlobs.MyApplicationState.Item("FileToMDN") Is Nothing) Then
            ' Need to create a synchronized table and store it in Application.  
            ' Creation is done under the Application lock; later accesses need no locks because Hashtable.Synchronized
            siGlobs.MyApplicationState.Lock()
            Try
                If siGlobs.MyApplicationState.Item("FileToMDN") Is Nothing Then
                    siGlobs.MyApplicationState.Item("FileToMDN") = Hashtable.Synchronized(New Hashtable())
                    siGlobs.objDebug.Log(40, "AS2Receiver: Created new FileToMDN table")
                End If
            Finally
                siGlobs.MyApplicationState.UnLock()
            End Try
        End If

        Try

            If siGlobs.MyRequest.ServerVariables.Get("REQUEST_METHOD") = "POST" Then

                siGlobs.MyResponse.AddHeader("Content-Type", "text/xml")

                'URL differentiates between Request and Response
                siGlobs.objDebug.Log(60, "URL:" & siGlobs.MyRequest.RawUrl)

                ' Any URL containing MDNResponse delivers an MDN for a waiting transfer; all other
                ' POSTs are new AS2 messages.
                If InStr(siGlobs.MyRequest.RawUrl, "MDNResponse") = 0 Then
                    FuncError = ProcessPost()
                Else

                    ' This is the part that accepts the MDN and sends it to the client indicated by the FileID

                    siGlobs.MyResponse.AddHeader("Content-Type", "text/xml")

                    Dim TempFileID As String = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get("FileID"), True)
                    siGlobs.objDebug.Log(40, "AS2Receiver: got MDNResponse FileID=" & TempFileID)
                    ' This branch answers with a small XML status document, ErrorCode 100 for any
                    ' refusal and 0 for success, while FuncError stays 40 so the HTTP status
                    ' remains 200.
                    If TempFileID = "" Then
                        MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>100</ErrorCode><ErrorDescription>No FileID</ErrorDescription></siLockResponse>"
                    Else
                        ' Handle the file id a little differently
                        Dim bIsFileWebPost As Boolean = False
                        Dim MDNFilePath As String = ""
                        If bUseFSForMDNs Then
                            ' In file mode the FileID becomes part of a path. It is accepted only
                            ' if that path stays directly inside the AS2MDN folder and its .tmp
                            ' marker exists; in memory mode the table key must exist.
                            MDNFilePath = FileUtility.ConcatDirs(SystemSettings.FilesBaseDir, "AS2MDN", TempFileID & ".mdn")
                            If IsInMDNFolder(MDNFilePath) Then
                                bIsFileWebPost = MDNContainsFS(MDNFilePath & ".tmp")
                            End If
                        Else
                            bIsFileWebPost = MDNContains(TempFileID)
                        End If
                        If bIsFileWebPost Then

                            ' Get the ResponseMDN'
                            Dim xRdr As XmlReader = ValvoVex.DMZ.Core.Xml.GetSafeNonValidatingXmlReader(siGlobs.MyRequest.InputStream)
                            xRdr.MoveToContent()
                            Dim bSetMDNSuccess As Boolean = True
                            Dim ResponseMDN As String = "", ResponseHeaders As String = ""
                            Dim ResponseContent As String = ""

                            Do While xRdr.Read()
                                If xRdr.NodeType = XmlNodeType.Element Then
                                    siGlobs.objDebug.Log(60, "Node:" & xRdr.Name)
                                    If xRdr.Name = "MDN" Then
                                        xRdr.Read()
                                        ' XML parsing turns line ends into LF, so they are changed
                                        ' back to CRLF, which ProcessPost's boundary parsing
                                        ' searches for.
                                        ResponseMDN = xRdr.Value.Replace(vbLf, vbCrLf)
                                        siGlobs.objDebug.Log(60, "ResponseMDN:" & Left(ResponseMDN, 50))
                                    ElseIf xRdr.Name = "ReceiptHeaders" Then
                                        xRdr.Read()
                                        ResponseHeaders = xRdr.Value
                                        siGlobs.objDebug.Log(60, "ResponseHeaders:" & Left(ResponseHeaders, 50))
                                    End If
                                End If
                            Loop

                            If ResponseMDN <> "" Then
                                ' The values are wrapped in the Receipt layout that ProcessPost
                                ' splits on <MDN> and <Headers>; this text is what the waiting
                                ' poll receives.
                                ResponseContent = "<Receipt><MDN>" & ResponseMDN & "</MDN><Headers>" & ResponseHeaders & "</Headers></Receipt>"
                                If bUseFSForMDNs Then
                                    ' Only the file path reports failure; MDNSet has no result, so
                                    ' in memory mode success is assumed.
                                    bSetMDNSuccess = MDNSetFS(TempFileID, MDNFilePath, ResponseContent)
                                Else
                                    MDNSet(TempFileID, ResponseContent)
                                End If
                                If bSetMDNSuccess Then
                                    MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>0</ErrorCode><ErrorDescription></ErrorDescription></siLockResponse>"
                                Else
                                    ErrorString = "Failed to write MDN to file system for FileID " & TempFileID
                                    MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>100</ErrorCode><ErrorDescription>" & ErrorString & "</ErrorDescription></siLockResponse>"
                                End If
                            Else
                                ' An MDN was not received
                                ErrorString = "Failed to locate an MDN in the request"
                                MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>100</ErrorCode><ErrorDescription>" & ErrorString & "</ErrorDescription></siLockResponse>"
                            End If
                        Else
                            ErrorString = "FileID " & TempFileID & " not pending"
                            MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>100</ErrorCode><ErrorDescription>" & ErrorString & "</ErrorDescription></siLockResponse>"
                        End If
                    End If
                    siGlobs.objDebug.Log(50, "AS2Receive.aspx returning: " & MyHTML)
                End If
            Else
                ErrorString = "Method not Supported"
                MyHTML = ErrorString
                siGlobs.MyResponse.StatusCode = 405
            End If

            ' 40 keeps any reply already prepared, or uses 200 OK when none was. 30, 20 and 10
            ' replace it with a 500 and a short message, and only 30 includes ErrorString.
            Select Case FuncError
                Case 40
                    If MyHTML = "" Then MyHTML = "200 OK"
                Case 30
                    siGlobs.MyResponse.StatusCode = 500
                    MyHTML = "500 User Error: " & ErrorString
                Case 20
                    siGlobs.MyResponse.StatusCode = 500
                    MyHTML = "500 Consistency Error"
                Case 10
                    siGlobs.MyResponse.StatusCode = 500
                    MyHTML = "500 Catastrophic Error"
            End Select

            ' Refusals answered with status 200 in the MDN-response branch are logged here too,
            ' since they set ErrorString.
            If ErrorString <> "" Then siGlobs.objDebug.Log(30, "AS2Receiver got error " & ErrorString)

        Catch ex As Exception
            ' Any uncaught exception yields a 500 with a generic page; the message and stack trace
            ' are added, HTML-cleaned, only when ShowSystemErrorMessages is on.
            siGlobs.MyResponse.StatusCode = 500
            MyHTML = "<p>Sorry, an error has occurred.  See the debug log for details.</p>"
            If CBool(siGlobs.ShowSystemErrorMessages) Then
                MyHTML &= "<p><tt>" & SILUtility.XHTMLClean(ex.Message, True) & "</tt></p>"
                MyHTML &= "<p><pre>" & SILUtility.XHTMLClean(ex.StackTrace, True) & "</pre></p>"
            End If
            siGlobs.objDebug.Log(10, "SILAS2Receiver caught exception:")
            siGlobs.objDebug.Log(10, ex.Message)
            siGlobs.objDebug.Log(10, ex.StackTrace)
        End Try

        siGlobs.objDebug.Log(60, "AS2Receiver Return:" & FuncError)
        siGlobs.objDebug.Log(50, "------ AS2Receiver exiting -----")

        siGlobs.CleanupVariables()
        ' MyHTML is written after cleanup, whichever branch filled it.
        siGlobs.MyResponse.Write(MyHTML)
    End Sub

End Class

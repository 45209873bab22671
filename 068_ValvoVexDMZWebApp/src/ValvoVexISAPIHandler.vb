Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip.Compression
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Application.Contracts.FileSystem

''' <summary>
''' Stands in for the native file transfer extension of IIS (/ValvoVexISAPI/ValvoVexISAPI.dll), which
''' is not in the tree: the file contents of the client SDK's uploads and downloads, in "lumps" with
''' X-siLock-* headers. Actions (query value action): capa (capabilities), upload_check, upload,
''' download and end_downld. The caller is the user of its session or the one that the
''' X-siLock-Username and X-siLock-Password headers sign on; contents go through the file store of
''' the organization as the site's own uploads do (SILLargeXfer).
''' </summary>
Public Class ValvoVexISAPIHandler
    Implements IHttpHandler, IRequiresSessionState

    Private Const LumpKey0 As Byte = &H28
    Private Const LumpKey1 As Byte = &HBE
    Private Const LumpChunk As Integer = 48 * 1024

    Private m_globals As SILGlobals

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        m_globals = New SILGlobals()
        m_globals.InitGlobals(context.Request, context.Response, context.Session, context.Application)
        ProcessTransfer()
    End Sub

    ''' <summary>Runs the action of the request on globals made for it (the request, response and session are in them).</summary>
    Public Sub ProcessTransfer()
        Dim request = m_globals.MyRequest
        Dim response = m_globals.MyResponse
        response.ContentType = "application/octet-stream"
        Dim action = LCase(request.QueryString("action"))
        If action = "capa" Then
            response.AddHeader("X-siLock-QuotedFilenames", "0")
            response.AddHeader("X-siLock-AcceptsQEncoding", "0")
            Return
        End If
        Try
            m_globals.InitVariables(True)
            m_globals.AgentBrand = Header("X-siLock-AgentBrand")
            m_globals.AgentVersion = Header("X-siLock-AgentVersion")
            m_globals.GetOrgID()
            m_globals.objUser.ComputeIpAddress()
            If Not SignOn() Then
                Answer(m_globals.objUser.ErrorCode, m_globals.objUser.ErrorDescription)
                Return
            End If
            Select Case action
                Case "upload_check" : UploadCheck()
                Case "upload" : Upload()
                Case "download" : Download()
                Case "end_downld" : Answer(0, String.Empty)
                Case Else : Answer(2850, "Unknown action " & action)
            End Select
        Finally
            m_globals.CleanupVariables()
        End Try
    End Sub

    Private Function Header(name As String) As String
        Return If(m_globals.MyRequest.Headers(name), String.Empty).Trim()
    End Function

    Private Sub Answer(code As Integer, description As String)
        m_globals.MyResponse.AddHeader("X-siLock-ErrorCode", code.ToString())
        m_globals.MyResponse.AddHeader("X-siLock-ErrorDescription", If(description, String.Empty).Replace(vbCr, " ").Replace(vbLf, " "))
    End Sub

    ''' <summary>The user of the caller's session, else the one the headers' login name and password sign on.</summary>
    Private Function SignOn() As Boolean
        Dim user = m_globals.objUser
        Dim instId = String.Empty, accessCode = String.Empty
        Dim sessionUser = user.LookupActiveSession(m_globals.objSession.GetValue("MyUsername"), m_globals.objSession.SessionId, instId, accessCode)
        If sessionUser <> String.Empty AndAlso sessionUser <> SILCurrentUser.GUEST_USERNAME AndAlso user.ActAs(sessionUser) Then
            user.UpdateSession()
            Return True
        End If
        Return user.SignonWithCredentials(Header("X-siLock-Username"), Header("X-siLock-Password"), False, m_globals.OrgID, "", 1, -1, "", False, True, "")
    End Function

    Private Function FileName() As String
        Return Header("X-siLock-OriginalFilename").Trim(""""c)
    End Function

    ''' <summary>Whether an upload of the name into the folder may start: the folder exists and the user may write to it.</summary>
    Private Sub UploadCheck()
        Dim folderId As Integer
        If Not Integer.TryParse(Header("X-siLock-FolderID"), folderId) Then
            Answer(2056, "Invalid folder ID " & Header("X-siLock-FolderID"))
            Return
        End If
        Dim folder = m_globals.objEngine.folderEngine.FolderGetDetails(folderId)
        If folder Is Nothing Then
            Answer(m_globals.objEngine.ErrorCode, m_globals.objEngine.ErrorDescription)
        ElseIf Not SILUtility.BitIsSet(folder.Relationship, 21) Then
            Answer(2010, "Not allowed to upload to folder " & folderId)
        Else
            m_globals.MyResponse.AddHeader("X-siLock-SkipByteCount", "0")
            Answer(0, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Receives the lumps of the content, checks its size and SHA-1 against the sender's, and
    ''' stores it as a new file of the folder; the reply names the file (X-siLock-FileID).
    ''' </summary>
    Private Sub Upload()
        Dim content As New MemoryStream()
        Dim sentHash As String = String.Empty
        Try
            sentHash = ReadLumps(m_globals.MyRequest.InputStream, content)
        Catch ex As InvalidDataException
            Answer(2850, ex.Message)
            Return
        End Try
        Dim data = content.ToArray()
        Dim size As Long
        Long.TryParse(Header("X-siLock-FileSize"), size)
        Dim hash As String
        Using sha As SHA1 = SHA1.Create()
            hash = ToHex(sha.ComputeHash(data))
        End Using
        If data.LongLength <> size OrElse Not String.Equals(hash, sentHash, StringComparison.OrdinalIgnoreCase) Then
            Answer(3601, "The content received does not match its size or hash")
            Return
        End If
        Dim xfer As New SILLargeXfer(m_globals)
        Dim fileId = String.Empty, err = String.Empty, type = String.Empty, desc = String.Empty, path = String.Empty, status = String.Empty
        Dim filePath As DataFilePath = Nothing
        Dim folderType As Integer
        Dim started = DateTime.Now
        If Not xfer.StartLargeFileUpload(Header("X-siLock-FolderID"), False, FileName(), size, m_globals.objWrap.NiceNow(True), m_globals.AgentBrand,
                                         m_globals.AgentVersion, m_globals.objUser.IPAddress, Header("X-siLock-UploadComment"), fileId, err, filePath,
                                         type, desc, path, status, folderType) Then
            Answer(xfer.ErrorCode, xfer.ErrorDescription)
            Return
        End If
        Dim stored As Byte()
        Try
            stored = Core.Cryptography.Encryption.EncryptToFile(filePath, data, m_globals.FileSystemFactory.Create())
        Catch ex As Exception
            xfer.AbortLargeFileUpload(fileId, Header("X-siLock-FolderID"), FileName(), "3000", ex.Message, "", False, "", "")
            Answer(3000, "Unable to store the file: " & ex.Message)
            Return
        End Try
        Dim dlp = String.Empty
        If Not xfer.EndLargeFileUpload(fileId, Header("X-siLock-FolderID"), size, "", "", "", FileName(), Header("X-siLock-UploadComment"),
                                       If(stored Is Nothing, String.Empty, ToHex(stored)), True, "", (DateTime.Now - started).TotalSeconds, False, "",
                                       False, False, "", "", "", "", "", "", dlp, "SHA1") Then
            Answer(xfer.ErrorCode, xfer.ErrorDescription)
            Return
        End If
        m_globals.MyResponse.AddHeader("X-siLock-FileID", fileId)
        Answer(0, String.Empty)
    End Sub

    ''' <summary>Sends the file's content in lumps, the last one carrying its SHA-1; X-siLock-FileSize gives its size.</summary>
    Private Sub Download()
        Dim xfer As New SILLargeXfer(m_globals)
        Dim folderId As Integer, folderType As Integer
        Dim owner = "", name = "", number = "", notificationId = "", logStatus = "", ownerName = "", ownerEmail = ""
        Dim filePath As DataFilePath = Nothing
        Dim started = DateTime.Now
        If Not xfer.StartLargeFileDownload(Header("X-siLock-FileID"), "", m_globals.AgentBrand, m_globals.AgentVersion, m_globals.objUser.IPAddress,
                                           m_globals.objUser.Username, folderId, owner, name, filePath, number, notificationId, logStatus, ownerName,
                                           ownerEmail, folderType) Then
            Answer(xfer.ErrorCode, xfer.ErrorDescription)
            Return
        End If
        Dim data As Byte()
        Try
            data = Core.Cryptography.Encryption.DecryptFromFile(filePath, m_globals.FileSystemFactory.Create())
        Catch ex As Exception
            xfer.AbortLargeFileDownload(number, folderId.ToString(), m_globals.AgentBrand, m_globals.AgentVersion, ex.Message, False, "", "3000")
            Answer(3000, "Unable to read the file: " & ex.Message)
            Return
        End Try
        Dim skip As Long
        Long.TryParse(Header("X-siLock-SkipByteCount"), skip)
        skip = Math.Max(0, Math.Min(skip, data.LongLength))
        Dim response = m_globals.MyResponse
        response.AddHeader("X-siLock-FileSize", data.LongLength.ToString())
        response.AddHeader("X-siLock-XferFormat", "Lumps")
        response.AddHeader("X-siLock-NotificationID", number)
        Answer(0, String.Empty)
        Using sha As SHA1 = SHA1.Create()
            sha.TransformBlock(data, 0, CInt(skip), Nothing, 0)
            Dim offset = CInt(skip)
            Do While offset < data.Length
                Dim count = Math.Min(LumpChunk, data.Length - offset)
                sha.TransformBlock(data, offset, count, Nothing, 0)
                WriteLump(response.OutputStream, data, offset, count, String.Empty)
                offset += count
            Loop
            sha.TransformFinalBlock(New Byte() {}, 0, 0)
            WriteLump(response.OutputStream, New Byte() {}, 0, 0, "SHA1=" & ToHex(sha.Hash).ToLowerInvariant() & ";")
        End Using
        Dim err = String.Empty
        xfer.EndLargeFileDownload(number, folderId.ToString(), m_globals.AgentBrand, m_globals.AgentVersion, logStatus, False, "",
                                  (DateTime.Now - started).TotalSeconds, "", err, False)
    End Sub

    Private Shared Function ToHex(bytes As Byte()) As String
        Dim sb As New StringBuilder()
        For Each b In bytes
            sb.Append(b.ToString("X2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reads lumps to their content. A lump: 28 BE, total length, body length and data length (32-bit
    ''' little endian), a compression flag (1 = deflated), "name=value;" parameters ended by 03, then
    ''' the body. The parameters of the last lump give the SHA-1 of the content, which is returned.
    ''' </summary>
    Friend Shared Function ReadLumps(input As Stream, content As Stream) As String
        Dim raw As New MemoryStream()
        input.CopyTo(raw)
        Dim buf = raw.ToArray()
        Dim pos = 0
        Dim sha1 = String.Empty
        Do While pos < buf.Length
            If buf.Length - pos < 16 OrElse buf(pos) <> LumpKey0 OrElse buf(pos + 1) <> LumpKey1 Then Throw New InvalidDataException("Invalid lump")
            Dim total = BitConverter.ToInt32(buf, pos + 2)
            Dim bodyLength = BitConverter.ToInt32(buf, pos + 6)
            Dim dataLength = BitConverter.ToInt32(buf, pos + 10)
            If total < 16 OrElse pos + total > buf.Length OrElse bodyLength > total - 16 Then Throw New InvalidDataException("Invalid lump length")
            Dim headLength = total - bodyLength
            Dim parms = Encoding.ASCII.GetString(buf, pos + 15, headLength - 16)
            For Each parm In parms.Split(";"c)
                If parm.StartsWith("SHA1=", StringComparison.Ordinal) Then sha1 = parm.Substring(5)
            Next
            If bodyLength > 0 Then
                If buf(pos + 14) = 1 Then
                    Dim inflater As New Inflater()
                    inflater.SetInput(buf, pos + headLength, bodyLength)
                    Dim data(dataLength - 1) As Byte
                    If inflater.Inflate(data) <> dataLength Then Throw New InvalidDataException("Invalid compressed lump")
                    content.Write(data, 0, dataLength)
                Else
                    content.Write(buf, pos + headLength, bodyLength)
                End If
            End If
            pos += total
        Loop
        Return sha1
    End Function

    ''' <summary>Writes one lump of the data (not compressed) with its parameters.</summary>
    Friend Shared Sub WriteLump(output As Stream, data As Byte(), offset As Integer, count As Integer, parms As String)
        Dim headLength = 16 + parms.Length
        Dim lump(headLength + count - 1) As Byte
        lump(0) = LumpKey0
        lump(1) = LumpKey1
        BitConverter.GetBytes(headLength + count).CopyTo(lump, 2)
        BitConverter.GetBytes(count).CopyTo(lump, 6)
        BitConverter.GetBytes(count).CopyTo(lump, 10)
        lump(14) = 0
        Encoding.ASCII.GetBytes(parms).CopyTo(lump, 15)
        lump(headLength - 1) = 3
        Array.Copy(data, offset, lump, headLength, count)
        output.Write(lump, 0, lump.Length)
    End Sub
End Class

Imports System.Collections.Specialized
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.Hosting

''' <summary>A request to the site with headers and a body, whose reply headers and body are kept.</summary>
Friend Class TransferRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly m_headers As NameValueCollection
    Private ReadOnly m_body As Byte()
    Private ReadOnly m_verb As String
    Public ReadOnly ReplyHeaders As New NameValueCollection()
    Public ReadOnly ReplyBody As New MemoryStream()

    Public Sub New(query As String, verb As String, headers As NameValueCollection, body As Byte())
        MyBase.New("/", Path.GetTempPath(), "ValvoVexISAPI/ValvoVexISAPI.dll", query, New StringWriter())
        m_verb = verb
        m_headers = headers
        m_body = If(body, New Byte() {})
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return m_verb
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        If index = HeaderContentLength Then Return m_body.Length.ToString()
        Return Nothing
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Return m_headers.AllKeys.Select(Function(k) New String() {k, m_headers(k)}).ToArray()
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return m_body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        ReplyHeaders(name) = value
    End Sub

    Public Overrides Sub SendResponseFromMemory(data As Byte(), length As Integer)
        ReplyBody.Write(data, 0, length)
    End Sub
End Class

''' <summary>File contents of the client SDK through the stand-in of the native transfer extension.</summary>
<Collection("Site")>
Public Class TransferTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    Private Function Transfer(action As String, verb As String, headers As NameValueCollection, Optional body As Byte() = Nothing) As TransferRequest
        headers("X-siLock-Username") = m_data.Login
        headers("X-siLock-Password") = SiteData.Password
        headers("X-siLock-AgentBrand") = "ValvoVex API"
        Dim worker As New TransferRequest("action=" & action & "&OrgID=" & m_data.OrgId, verb, headers, body)
        Dim context As New HttpContext(worker)
        Call New ValvoVexISAPIHandler().ProcessRequest(context)
        context.Response.Flush()
        Return worker
    End Function

    ''' <summary>The content in one lump and a last lump with its SHA-1, as the client SDK sends it.</summary>
    Private Shared Function Lumps(content As Byte()) As Byte()
        Dim out As New MemoryStream()
        Dim hash As String
        Using sha As SHA1 = SHA1.Create()
            hash = String.Concat(sha.ComputeHash(content).Select(Function(b) b.ToString("x2")))
        End Using
        For Each part In {Tuple.Create(content, ""), Tuple.Create(New Byte() {}, "SHA1=" & hash & ";")}
            Dim head = 16 + part.Item2.Length
            Dim lump(head + part.Item1.Length - 1) As Byte
            lump(0) = &H28 : lump(1) = &HBE
            BitConverter.GetBytes(lump.Length).CopyTo(lump, 2)
            BitConverter.GetBytes(part.Item1.Length).CopyTo(lump, 6)
            BitConverter.GetBytes(part.Item1.Length).CopyTo(lump, 10)
            Encoding.ASCII.GetBytes(part.Item2).CopyTo(lump, 15)
            lump(head - 1) = 3
            part.Item1.CopyTo(lump, head)
            out.Write(lump, 0, lump.Length)
        Next
        Return out.ToArray()
    End Function

    ''' <summary>The data of uncompressed lumps, and the SHA-1 parameter of the last one.</summary>
    Private Shared Function ReadLumps(buf As Byte(), content As Stream) As String
        Dim pos = 0, hash = ""
        Do While pos < buf.Length
            Assert.Equal(&H28, CInt(buf(pos)))
            Dim total = BitConverter.ToInt32(buf, pos + 2), body = BitConverter.ToInt32(buf, pos + 6)
            Dim parms = Encoding.ASCII.GetString(buf, pos + 15, total - body - 16)
            If parms.StartsWith("SHA1=") Then hash = parms.Substring(5).TrimEnd(";"c)
            content.Write(buf, pos + total - body, body)
            pos += total
        Loop
        Return hash
    End Function

    <Fact>
    Public Sub Upload_ThenDownload_GivesTheSameContent()
        Dim content = Encoding.UTF8.GetBytes("Quarterly figures " & Guid.NewGuid().ToString())
        Dim folderId = m_data.FolderId.ToString()
        Dim check = Transfer("upload_check", "GET", New NameValueCollection From {{"X-siLock-FolderID", folderId}, {"X-siLock-OriginalFilename", "figures.txt"}})
        Assert.Equal("0", check.ReplyHeaders("X-siLock-ErrorCode"))

        Dim upload = Transfer("upload", "POST", New NameValueCollection From {
            {"X-siLock-FolderID", folderId}, {"X-siLock-OriginalFilename", "figures.txt"}, {"X-siLock-FileSize", content.Length.ToString()},
            {"X-siLock-XferFormat", "Lumps"}}, Lumps(content))
        Assert.Equal("0", upload.ReplyHeaders("X-siLock-ErrorCode"))
        Dim fileId = upload.ReplyHeaders("X-siLock-FileID")
        Assert.False(String.IsNullOrEmpty(fileId))

        Dim download = Transfer("download", "GET", New NameValueCollection From {{"X-siLock-FileID", fileId}})
        Assert.Equal("0", download.ReplyHeaders("X-siLock-ErrorCode"))
        Assert.Equal(content.Length.ToString(), download.ReplyHeaders("X-siLock-FileSize"))
        download.ReplyBody.Position = 0
        Dim received As New MemoryStream()
        Dim hash = ReadLumps(download.ReplyBody.ToArray(), received)
        Assert.Equal(content, received.ToArray())
        Using sha As SHA1 = SHA1.Create()
            Assert.Equal(String.Concat(sha.ComputeHash(content).Select(Function(b) b.ToString("x2"))), hash)
        End Using

        ' A content whose hash does not match what the sender says is refused.
        Dim bad = Lumps(content)
        bad(20) = bad(20) Xor CByte(1)
        Assert.Equal("3601", Transfer("upload", "POST", New NameValueCollection From {
            {"X-siLock-FolderID", folderId}, {"X-siLock-OriginalFilename", "bad.txt"}, {"X-siLock-FileSize", content.Length.ToString()}}, bad).ReplyHeaders("X-siLock-ErrorCode"))
    End Sub
End Class

''' <summary>webpost.aspx: a web form posted from an allowed host lands as a file in the organization's web post folder.</summary>
Public Class WebPostTests
    Implements IClassFixture(Of PagesData)

    Private ReadOnly m_data As PagesData

    Public Sub New(data As PagesData)
        m_data = data
    End Sub

    Private Shared Function Db() As SILGlobals
        Dim g As New SILGlobals("WebAppPagesTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Return g
    End Function

    ''' <summary>A form posted by a browser from the loopback host; what the page wrote and where it sent the poster.</summary>
    Private Shared Function Post(form As String, ByRef location As String) As String
        Dim browser As New Browser()
        Dim c = browser.Context("webpost.aspx", "", "application/x-www-form-urlencoded", Text.Encoding.UTF8.GetBytes(form))
        Try
            Call New WebApp.SILWebPost().Main(c.Request, c.Response, c.Session, Nothing)
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        End Try
        location = c.Response.RedirectLocation
        Return browser.Written(c)
    End Function

    ''' <summary>A web post folder of the organization (its root folder in <paramref name="parent"/>), and its host permits for web posts: loopback may post.</summary>
    Private Function WebPostFolder(g As SILGlobals, name As String, Optional ByRef parent As String = Nothing) As Integer
        g.objUser.ActAsAutomation(m_data.OrgId)
        Dim newId = 0, type = 19, parentNumber = 0, inherit = 0, path = "", mail = ""
        parent = g.objEngine.folderEngine.FolderAddRoot()
        Dim disableAutoDelete = True, inheritFolderUserPerms = False, notifyDelete = False, caseInsensitive = False
        Dim folderId = g.objEngine.folderEngine.FolderAdd(name, newId, type, parentNumber, path, mail, disableAutoDelete, parent, inheritFolderUserPerms, notifyDelete, caseInsensitive, inherit, True)
        Assert.True(folderId > 0, g.objEngine.ErrorDescription)
        Assert.True(g.objWrap.DoUpdateQuery("DELETE FROM hostpermits WHERE InstID=@i AND PermitID=1", New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}}))
        Assert.True(g.objWrap.DoUpdateQuery("INSERT INTO hostpermits (InstID, PermitID, Host, Rule, Priority, Comment) VALUES (@i, 1, '127.0.0.*', 1, 1, 'tests')",
            New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}}))
        Return folderId
    End Function

    <Fact>
    Public Sub Form_FromAnAllowedHost_IsStoredInItsFolder_ADeniedHostIsRefused()
        Dim g = Db()
        Dim parent As String = Nothing
        Dim folderId = WebPostFolder(g, "Forms " & m_data.Tag, parent)
        Dim location As String = Nothing
        Dim accepted = Post("silock:orgid=" & m_data.OrgId & "&silock:folderid=" & folderId & "&name=Ann+Smith&topic=Order+42", location)
        Dim fileId = g.objWrap.GetValue("SELECT ID FROM files WHERE FolderID=" & folderId, "ID")
        Assert.True(fileId <> "", accepted)
        ' The post is kept as the XML of the form's fields.
        Dim size = CLng(g.objWrap.GetValue("SELECT FileSize FROM files WHERE ID='" & fileId & "'", "FileSize"))
        Assert.Equal(CLng(Text.Encoding.UTF8.GetByteCount("<name>Ann Smith</name><topic>Order 42</topic>")), size)

        ' A host the permits deny may not post; a folder that is no web post folder takes nothing.
        Assert.True(g.objWrap.DoUpdateQuery("UPDATE hostpermits SET Rule=0 WHERE InstID=@i AND PermitID=1", New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}}))
        Assert.Contains("Not allowing webposts from host", Post("silock:orgid=" & m_data.OrgId & "&silock:folderid=" & folderId & "&name=Bob", location))
        Assert.True(g.objWrap.DoUpdateQuery("UPDATE hostpermits SET Rule=1 WHERE InstID=@i AND PermitID=1", New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}}))
        Assert.Contains("Invalid Folder ID", Post("silock:orgid=" & m_data.OrgId & "&silock:folderid=" & parent & "&name=Bob", location))
        Assert.Equal("1", g.objWrap.GetValue("SELECT COUNT(*) FROM files WHERE FolderID=" & folderId, "COUNT(*)"))
        g.CleanupVariables()
    End Sub

    <Fact>
    Public Sub Post_IntoAnAdditionalFolderToo_IsJudgedByItsPrimaryFolder()
        Dim g = Db()
        Dim good = WebPostFolder(g, "Primary " & m_data.Tag)
        Dim bad = WebPostFolder(g, "Unwritable " & m_data.Tag)
        Assert.True(g.objWrap.DoUpdateQuery("UPDATE folders SET ResponsePath='https://example.com/posted' WHERE ID IN (@g, @b)",
            New Dictionary(Of String, Object) From {{"@g", good}, {"@b", bad}}))
        ' A file stands where one folder's store would be, so nothing can be saved into that folder.
        Dim store = Path.Combine(ValvoVex.DMZ.Core.SystemSettings.FilesBaseDir, CStr(m_data.OrgId), CStr(bad))
        If Directory.Exists(store) Then Directory.Delete(store, True)
        Directory.CreateDirectory(Path.GetDirectoryName(store))
        File.WriteAllText(store, "")
        Try
            Dim location As String = Nothing
            Post("silock:orgid=" & m_data.OrgId & "&silock:folderid=" & good & "&silock:additionfolderids=" & bad & "&name=Ann", location)
            Assert.Equal("https://example.com/posted", location)
            Dim page = Post("silock:orgid=" & m_data.OrgId & "&silock:folderid=" & bad & "&silock:additionfolderids=" & good & "&name=Bob", location)
            Assert.Null(location)
            Assert.Contains("error occurred while accepting this file", page)
        Finally
            File.Delete(store)
        End Try
        g.CleanupVariables()
    End Sub
End Class

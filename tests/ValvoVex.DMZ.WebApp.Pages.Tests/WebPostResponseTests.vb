''' <summary>webpost.aspx: after a good post the poster goes on to the folder's response page, else the organization's.</summary>
Partial Public Class WebPostTests

    <Fact>
    Public Sub Post_SendsThePosterOnToTheFolderResponsePage_ElseTheOrganizations()
        Dim g = Db()
        g.objUser.ActAsAutomation(m_data.OrgId)
        Dim newId = 0, type = 19, parentNumber = 0, inherit = 0, path = "", mail = "", parent = g.objEngine.folderEngine.FolderAddRoot()
        Dim b1 = True, b2 = False, b3 = False, b4 = False
        Dim folderId = g.objEngine.folderEngine.FolderAdd("Replies " & m_data.Tag, newId, type, parentNumber, path, mail, b1, parent, b2, b3, b4, inherit, True)
        Assert.True(g.objWrap.DoUpdateQuery("DELETE FROM hostpermits WHERE InstID=@i AND PermitID=1", New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}}))
        Assert.True(g.objWrap.DoUpdateQuery("INSERT INTO hostpermits (InstID, PermitID, Host, Rule, Priority, Comment) VALUES (@i, 1, '127.0.0.*', 1, 1, 'tests')",
            New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}}))
        Assert.True(g.objWrap.DoUpdateQuery("UPDATE institutions SET FormResponsePath='https://example.com/org-thanks' WHERE ID=@i", New Dictionary(Of String, Object) From {{"@i", m_data.OrgId}}))
        Dim location As String = Nothing
        Post("silock:orgid=" & m_data.OrgId & "&silock:folderid=" & folderId & "&name=Ann", location)
        Assert.Equal("https://example.com/org-thanks", location)

        Assert.True(g.objWrap.DoUpdateQuery("UPDATE folders SET ResponsePath='https://example.com/form-thanks' WHERE ID=@f", New Dictionary(Of String, Object) From {{"@f", folderId}}))
        Post("silock:orgid=" & m_data.OrgId & "&silock:folderid=" & folderId & "&name=Bob", location)
        Assert.Equal("https://example.com/form-thanks", location)
        g.CleanupVariables()
    End Sub
End Class

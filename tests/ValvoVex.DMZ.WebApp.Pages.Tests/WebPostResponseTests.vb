''' <summary>webpost.aspx: after a good post the poster goes on to the folder's response page, else the organization's.</summary>
Partial Public Class WebPostTests

    <Fact>
    Public Sub Post_SendsThePosterOnToTheFolderResponsePage_ElseTheOrganizations()
        Dim g = Db()
        Dim folderId = WebPostFolder(g, "Replies " & m_data.Tag)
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

''' <summary>webpost.aspx: a folder that answers after its ResponseTime shows the poster the answer page with the tracking ID and mails the poster the folder's subject.</summary>
Partial Public Class WebPostTests

    <Fact>
    Public Sub Post_IntoAFolderWithAResponseTime_ShowsTheAnswerPage_AndMailsThePosterTheFoldersSubject()
        Dim g = Db()
        Dim folderId = WebPostFolder(g, "Answers " & m_data.Tag)
        Assert.True(g.objWrap.DoUpdateQuery("UPDATE folders SET ResponseType=1, ResponseTime=5, ResponsePath='https://example.com/answered', ResponseSubject='Answer[name]', ResponseText='Tracking [trackingid]' WHERE ID=@f",
            New Dictionary(Of String, Object) From {{"@f", folderId}}))
        Dim started = DateTime.UtcNow.AddSeconds(-1)
        Dim location As String = Nothing
        Dim page = Post("silock:orgid=" & m_data.OrgId & "&silock:folderid=" & folderId & "&silock:email=poster" & m_data.Tag & "@example.com&name=Ann" & m_data.Tag, location)
        Dim fileId = g.objWrap.GetValue("SELECT ID FROM files WHERE FolderID=" & folderId, "ID")
        Assert.Null(location)
        Assert.Contains("<span class=""trackingid"">" & fileId & "</span>", page)
        Assert.Single(Directory.GetFiles("/var/lib/vvdmz-mail").Where(Function(f) File.GetLastWriteTimeUtc(f) >= started).Select(Function(f) File.ReadAllText(f)).
            Where(Function(m) m.Contains("To: poster" & m_data.Tag & "@example.com") AndAlso m.Contains("Subject: ") AndAlso m.Contains("AnswerAnn" & m_data.Tag)))
        g.CleanupVariables()
    End Sub
End Class

''' <summary>File transactions of machine.aspx (files new to the user, uploaded since a time, comments), behind the licence check.</summary>
<Collection("Site")>
Public Class FileTransactionTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    <Fact>
    Public Sub NewFiles_Counted_ListedSinceATime_AndCommented()
        Dim before = CInt(MachinePayload.Of(m_data, "usergetnewcounts").SelectSingleNode("NewFilesCount").InnerText)
        MachinePayload.Db("INSERT INTO newfiles (InstID, FolderID, FileID, Username) VALUES (" & m_data.OrgId & "," & m_data.FolderId & "," & m_data.KeptFileId & ",'" & m_data.UserId & "')")
        Assert.Equal(before + 1, CInt(MachinePayload.Of(m_data, "usergetnewcounts").SelectSingleNode("NewFilesCount").InnerText))

        Dim since = MachinePayload.Of(m_data, "folderlistalluploadedsince", Date.Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss"))
        Assert.Contains(m_data.KeptFileId, since.SelectNodes("File/ID").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Assert.Empty(MachinePayload.Of(m_data, "folderlistalluploadedsince", Date.Now.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss")).SelectNodes("File"))

        MachinePayload.Db("UPDATE files SET UploadComment='' WHERE ID=" & m_data.KeptFileId)
        Assert.Equal("True", MachinePayload.Of(m_data, "fileaddcomment", m_data.KeptFileId, "Checked").InnerText)
        Assert.Equal("True", MachinePayload.Of(m_data, "fileaddcomment", m_data.KeptFileId, "Signed").InnerText)
        Assert.Equal("Checked" & vbCrLf & "Signed", MachinePayload.Db("SELECT UploadComment AS V FROM files WHERE ID=" & m_data.KeptFileId))
        Assert.Equal("False", MachinePayload.Of(m_data, "fileaddcomment", "999999999", "x").InnerText)
    End Sub
End Class

''' <summary>filecopy / filemove of machine.aspx with a conversion format, as the 056 SDK's FileCopyAndConvert and FileMoveAndConvert send it.</summary>
<Collection("Site")>
Public Class FileConvertTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    <Fact>
    Public Sub AWebPost_CopiedAsCsv_AndMovedAsXml()
        Dim name = "post" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim buffer = "<name>Ann</name><city>Bern</city>"
        Dim g = MachinePayload.Globals()
        Dim id = ""
        Assert.True(g.objUser.ActAsUser(m_data.UserId))
        Assert.Equal(40, g.objEngine.fileEngine.FileSaveBuffer(m_data.FolderId, "", "", "5", "4", name, buffer.Length, "", "", buffer, id, False, False))
        g.CleanupVariables()

        Dim sdk = InProcessCommService.NewClient(m_data)
        Dim copy = sdk.FileCopyAndConvert(m_data.FolderPath & "/" & name, m_data.FolderPath, ValvoVex.DMZ.API.Client.ConversionFormat.CSV)
        Assert.Equal(name & ".csv 3", MachinePayload.Db("SELECT CONCAT(OriginalFilename, ' ', CurrentFileTypeID) AS V FROM files WHERE ID=" & copy))
        Assert.Equal("""name"",""city""" & vbCrLf & """Ann"",""Bern""",
                     Text.Encoding.UTF8.GetString(Convert.FromBase64String(MachinePayload.Of(m_data, "filedownload", copy, "31").SelectSingleNode("FileContents").InnerText)))

        Assert.True(sdk.FileMoveAndConvert(m_data.FolderPath & "/" & name, m_data.FolderPath, ValvoVex.DMZ.API.Client.ConversionFormat.XML), sdk.StatusDescription)
        Assert.Equal("0", MachinePayload.Db("SELECT COUNT(*) AS V FROM files WHERE ID=" & id))
        Assert.Equal("4", MachinePayload.Db("SELECT CurrentFileTypeID AS V FROM files WHERE Deleted=0 AND OriginalFilename='" & name & ".xml'"))
    End Sub

    <Fact>
    Public Sub APlainCopy_IntoItsOwnFolder_FollowsTheFolderNameRules_AndKeepsTheUploader()
        ' Arg04 "1" keeps the original uploader, as the REST API's copy sends it; without overwriting the original stays.
        MachinePayload.Db("UPDATE folders SET AllowFileOverwrite=0 WHERE ID=" & m_data.FolderId)
        Try
            Dim copy = MachinePayload.Of(m_data, "filecopy", m_data.KeptFileId, CStr(m_data.FolderId), "", "1").InnerText
            Assert.Equal("0 " & m_data.UserId, MachinePayload.Db("SELECT CONCAT(Deleted, ' ', UploadUsername) AS V FROM files WHERE ID=" & m_data.KeptFileId))
            Assert.Equal("kept.txt " & m_data.UserId, MachinePayload.Db("SELECT CONCAT(OriginalFilename, ' ', UploadUsername) AS V FROM files WHERE ID=" & copy))
            MachinePayload.Db("UPDATE files SET Deleted=1 WHERE ID=" & copy)
            MachinePayload.Db("UPDATE folders SET EnforceUniqueFilenames=1 WHERE ID=" & m_data.FolderId)
            Assert.Equal("0", MachinePayload.Of(m_data, "filecopy", m_data.KeptFileId, CStr(m_data.FolderId), "", "1").InnerText)
        Finally
            MachinePayload.Db("UPDATE folders SET AllowFileOverwrite=1, EnforceUniqueFilenames=0 WHERE ID=" & m_data.FolderId)
        End Try
    End Sub
End Class

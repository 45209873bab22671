''' <summary>filedownload of machine.aspx (format 31): the file's content in the reply, behind the licence check.</summary>
<Collection("Site")>
Public Class FileDownloadMachineTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    <Fact>
    Public Sub FileContent_InTheReply_ForAFileTheUserMayDownload()
        Dim content = Text.Encoding.UTF8.GetBytes("Zahlen für " & Guid.NewGuid().ToString())
        Dim fileId = New DownloadHandlerTests(m_data).Upload("zahlen.txt", content)
        Dim reply = MachinePayload.Of(m_data, "filedownload", fileId, "31")
        Assert.Equal(content, Convert.FromBase64String(reply.SelectSingleNode("FileContents").InnerText))
        Assert.Null(MachinePayload.Of(m_data, "filedownload", "999999999", "31"))
    End Sub
End Class

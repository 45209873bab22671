''' <summary>bundledownload / filedownload of machine.aspx in the CSV and XML formats: web posts read together, behind the licence check.</summary>
<Collection("Site")>
Public Class BundleDownloadTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    ''' <summary>A web post in the test folder, stored as webpost.aspx stores one (form fields as elements, file types WebPost and XML).</summary>
    Private Function Post(ParamArray fields As String()) As String
        Dim buffer = ""
        For i = 0 To fields.Length - 1 Step 2
            buffer &= ValvoVex.DMZ.ClassLib.SILUtility.MakeTag(fields(i), ValvoVex.DMZ.ClassLib.SILUtility.XHTMLClean(fields(i + 1), True))
        Next
        Dim g = MachinePayload.Globals()
        Try
            Assert.True(g.objUser.ActAsUser(m_data.UserId))
            Dim id = ""
            Assert.Equal(40, g.objEngine.fileEngine.FileSaveBuffer(m_data.FolderId, "", "", "5", "4", "", buffer.Length, "", "", buffer, id, False, False))
            Return id
        Finally
            g.CleanupVariables()
        End Try
    End Function

    ''' <summary>The list of file IDs as a client sends it: escaped, as request validation lets it through.</summary>
    Private Shared Function List(ParamArray ids As String()) As String
        Return ValvoVex.DMZ.ClassLib.SILUtility.XHTMLClean("<list>" & String.Concat(ids.Select(Function(id) "<id>" & id & "</id>")) & "</list>", True)
    End Function

    Private Shared Function Contents(payload As XmlNode) As String
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(payload.SelectSingleNode("FileContents").InnerText))
    End Function

    <Fact>
    Public Sub WebPosts_AsOneCsv_AndOneAsXml()
        Dim first = Post("name", "Ann & Co", "city", "Zürich")
        Dim second = Post("name", "Bob", "note", "=1+1")

        Dim csv = Contents(MachinePayload.Of(m_data, "bundledownload", List(first, second), "3"))
        Assert.Equal("""name"",""city"",""note""" & vbCrLf & """Ann & Co"",""Zürich""," & """""" & vbCrLf & """Bob"","""",""'=1+1""", csv)
        Assert.Equal("2", MachinePayload.Db("SELECT COUNT(*) AS V FROM log WHERE FileID IN (" & first & "," & second & ") AND Error=0 AND AgentBrand='ValvoVex API'"))

        Dim xml As New XmlDocument()
        xml.LoadXml(Contents(MachinePayload.Of(m_data, "filedownload", second, "4")))
        Assert.Equal("Bob", xml.SelectSingleNode("/Files/File[@ID='" & second & "']/name").InnerText)
    End Sub

    <Fact>
    Public Sub ABundleWithAFileTheUserMayNotRead_GivesNothing_AndIsAudited()
        Dim mine = Post("name", "Eve")
        Dim foreign = CStr(New Random().Next(100000000, 999999999))
        MachinePayload.Db("INSERT INTO files (ID, InstID, FolderID, Name, OriginalFilename, Deleted, UploadStamp) VALUES (" & foreign & ", 0, 0, 'x', 'x', 0, NOW())")
        Assert.Null(MachinePayload.Of(m_data, "bundledownload", List(mine, foreign), "3").SelectSingleNode("FileContents"))
        Assert.Equal("2010", MachinePayload.Db("SELECT Error AS V FROM log WHERE FileID=" & foreign))
        Assert.Equal("0", MachinePayload.Db("SELECT COUNT(*) AS V FROM log WHERE FileID=" & mine))
    End Sub
End Class

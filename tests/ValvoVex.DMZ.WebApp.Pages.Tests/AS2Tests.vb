''' <summary>AS2Receiver.aspx: an AS2 message lands in the folder of its sending partner.</summary>
Public Class AS2Tests
    Implements IClassFixture(Of PagesData)

    Private ReadOnly m_data As PagesData

    Public Sub New(data As PagesData)
        m_data = data
    End Sub

    Private Shared Function Receive(query As String, from As String, body As String) As String
        Dim browser As New Browser()
        Dim headers As New Dictionary(Of String, String)
        If from IsNot Nothing Then headers("AS2-From") = from
        headers("AS2-To") = "dmz"
        Dim c = browser.Context("AS2Receiver.aspx", query, "application/edi-x12", Text.Encoding.ASCII.GetBytes(body), headers)
        Call New WebApp.SILAS2Receiver().Main(c.Request, c.Response, c.Session, Nothing)
        Return browser.Written(c)
    End Function

    <Fact>
    Public Sub Message_IsStoredInThePartnersFolder_OneWithoutPartnerRefused()
        Dim partner = "partner" & m_data.Tag
        Assert.Equal("200 OK", Receive("OrgID=" & m_data.OrgId, partner, "ISA*00*EDI*DATA~"))
        Dim g As New SILGlobals("WebAppPagesTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Dim folderPath = g.objWrap.GetValue("SELECT FolderPath FROM folders WHERE InstID=" & m_data.OrgId & " AND FolderType=28 AND Name='" & partner & "'", "FolderPath")
        Assert.Equal("/AS2/" & partner, folderPath)
        ' The stored file holds the request's headers, then its body.
        Dim size = CLng(g.objWrap.GetValue("SELECT files.FileSize FROM files INNER JOIN folders ON folders.ID=files.FolderID WHERE folders.FolderPath='/AS2/" & partner & "' AND folders.InstID=" & m_data.OrgId & " AND files.Deleted=0", "FileSize"))
        Assert.True(size > "ISA*00*EDI*DATA~".Length)
        g.CleanupVariables()

        Assert.StartsWith("500 User Error: Probably not a valid AS2 post", Receive("OrgID=" & m_data.OrgId, Nothing, "x"))
        Assert.StartsWith("500 User Error: Not a valid OrgID", Receive("OrgID=999999999", partner, "x"))
    End Sub
End Class

''' <summary>ViewGraph and DownloadReport (with DownloadCert beside it): signed on through the browser interface.</summary>
Public Class GraphAndReportTests
    Implements IClassFixture(Of PagesData)

    Private ReadOnly m_data As PagesData

    Public Sub New(data As PagesData)
        m_data = data
    End Sub

    Private Shared Function Graph(browser As Browser, query As String) As Byte()
        Dim c = browser.Context("ViewGraph.aspx", query)
        Dim g As New WebApp.SILGraph()
        g.Main(c.Request, c.Response, c.Session, Nothing, Nothing)
        Return g.MemStream.ToArray()
    End Function

    <Fact>
    Public Sub ViewGraph_DrawsForASignedOnUserOnly()
        Dim browser As New Browser()
        Assert.Empty(Graph(browser, "Arg01=cpugraph"))
        browser.Signon(m_data, m_data.UserLogin)
        Dim gif = Graph(browser, "Arg01=currentdiskusage&Arg04=150&Arg05=10&Arg06=20&Arg07=30&Arg08=40&Arg09=50")
        Assert.Equal("GIF8", Text.Encoding.ASCII.GetString(gif, 0, 4))
    End Sub

    <Fact>
    Public Sub ViewGraph_EndsEachImageAtItsTrailer_AlsoForAnEmptyDisk()
        Dim browser As New Browser()
        browser.Signon(m_data, m_data.UserLogin)
        For Each query In {"Arg01=currentdiskusage&Arg04=150&Arg05=0&Arg06=0&Arg07=0&Arg08=0&Arg09=0",
                           "Arg01=cpugraph&Arg04=300&Arg05=0,10,20,30&Arg06=a,b,c,d&Arg07=100"}
            Dim gif = Graph(browser, query)
            Assert.Equal("GIF8", Text.Encoding.ASCII.GetString(gif, 0, 4))
            Assert.Equal(&H3B, CInt(gif(gif.Length - 1)))
        Next
    End Sub

    Private Shared Function Report(browser As Browser, query As String) As WebApp.SILDownloadReport
        Dim c = browser.Context("DownloadReport.aspx", query)
        Dim r As New WebApp.SILDownloadReport()
        r.Main(Nothing, c.Request, c.Response, c.Session, Nothing, Nothing)
        Return r
    End Function

    <Fact>
    Public Sub DownloadReport_ForAdministratorsWithTheSessionsToken()
        Dim user As New Browser()
        user.Signon(m_data, m_data.UserLogin)
        Assert.Equal(2020, Report(user, "transaction=reportexport&Arg01=1&csrftoken=" & user.Value("CsrfToken")).ErrorCode)

        Dim admin As New Browser()
        admin.Signon(m_data, m_data.AdminLogin)
        Assert.Equal(2050, Report(admin, "transaction=reportexport&Arg01=1&csrftoken=wrong").ErrorCode)
        ' A report of another organization (or none) is not found; the export stays empty.
        Dim missing = Report(admin, "transaction=reportexport&Arg01=999999999&csrftoken=" & admin.Value("CsrfToken"))
        Assert.NotEqual(0, missing.ErrorCode)
        Assert.True(String.IsNullOrEmpty(missing.ReportContent))
    End Sub

    <Fact>
    Public Sub DownloadReport_WithANonNumericReportID_RecordsAnError()
        Dim admin As New Browser()
        admin.Signon(m_data, m_data.AdminLogin)
        Assert.NotEqual(0, Report(admin, "transaction=reportrun&Arg01=abc&csrftoken=" & admin.Value("CsrfToken")).ErrorCode)
    End Sub
End Class

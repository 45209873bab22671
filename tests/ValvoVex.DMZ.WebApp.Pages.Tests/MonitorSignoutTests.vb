''' <summary>/monitor: the dashboard shows the signed-on administrator and the sign-out link; the sign-out page sends the browser to the site's sign-off, after which the monitor sends it to human.aspx.</summary>
Public Class MonitorSignoutTests
    Implements IClassFixture(Of PagesData)

    Private ReadOnly m_data As PagesData

    Public Sub New(data As PagesData)
        m_data = data
    End Sub

    ''' <summary>The monitor's answer to the browser at the path (with its path info): the page written, and where it was sent.</summary>
    Private Shared Function Monitor(browser As Browser, page As String, ByRef location As String) As String
        Dim c = browser.Context(page, "")
        Try
            Call New WebApp.Monitor.MonitorHandler().ProcessRequest(c)
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        End Try
        location = c.Response.RedirectLocation
        Return browser.Written(c)
    End Function

    <Fact>
    Public Sub Monitor_ShowsTheAdministratorsDashboard_AndItsSignoutEndsTheSession()
        Dim browser As New Browser()
        browser.Signon(m_data, m_data.AdminLogin)
        Dim location As String = Nothing
        Dim dashboard = Monitor(browser, "monitor", location)
        Assert.True(dashboard.Contains(m_data.AdminLogin & "@example.com") AndAlso dashboard.Contains("href=""/monitor/signout"""), dashboard)

        Dim signout = Monitor(browser, "monitor/signout", location)
        Dim signoff = Text.RegularExpressions.Regex.Match(signout, "url=/human\.aspx\?([^""]+)""").Groups(1).Value
        Assert.True(signoff <> "", signout)
        Dim c = browser.Context("human.aspx", signoff)
        Call New SILHuman().GetHumanHTMLNew(c.Request, c.Response, c.Session, Nothing)
        Monitor(browser, "monitor", location)
        Assert.Equal("/human.aspx", location)
    End Sub
End Class

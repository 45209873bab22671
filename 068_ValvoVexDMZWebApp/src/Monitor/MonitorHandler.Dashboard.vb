' Serves the monitor pages. Each request sets up the shared Globals state, authenticates the
' session user, and, for org admins or higher, picks a header and content fragment from the path
' info. It wraps those fragments with user and browser details in an XML document and transforms
' it through monitorWrapper.xsl into the response. Each helper builds a small XML root and merges
' it with its own XSL template. Globals is cleaned up in a Finally block, so every exit path,
' including redirects and exceptions, releases it.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports ValvoVex.DMZ.ClassLib

Namespace Monitor

    Public Class MonitorHandler
        Inherits OrgUrlHttpHandler

    #Region "IHttpHandler Members"

        Public Overrides ReadOnly Property IsReusable() As Boolean
            Get
                ' ASP.NET creates a fresh handler instance for each request instead of pooling
                ' one.
                Return False
            End Get
        End Property

        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            Try
                MyBase.ProcessRequest(context)
                ' Runs after the base handler and before any other Globals use. CleanupVariables
                ' in the Finally block undoes it.
                Globals.InitVariables(True)

                Globals.objUtility.XSLPath = Core.SystemSettings.XSLPathRoot

                Globals.objDebug.Log(LogLevel.NetFlow, "-------------------- Monitor Handler starting --------------------")

                Dim myAbsolutePath = Globals.MyRequest.CurrentExecutionFilePath
                Dim MyPath_Info = Globals.MyRequest.PathInfo
                ' Keeps the folder part with its trailing slash, for example "/app/monitor.ashx"
                ' gives "/app/". RedirectToHuman relies on that slash.
                Dim basePath As String = myAbsolutePath.Substring(0, myAbsolutePath.LastIndexOf("/"c) + 1)

                'Detect the user's browser info
                Globals.GetIncomingAgentInfo()

                'If not already set, get OrgID either from query parameter or user login server context 
                Globals.GetOrgID(UrlOrgID)

                'Authenticate the user if they have not already been logged in 
                Dim UserSession As String = Globals.objUser.LookupActiveSession(Globals.objSession.GetValue("MyUsername"), Globals.objSession.SessionId())
                ' An empty or "Anonymous" session means nobody is logged in. The redirect ends the
                ' response, but the Finally block still runs.
                If UserSession = String.Empty Or UserSession = "Anonymous" Then
                    'Force the user to login as only a human client (hence basePath)
                    RedirectToHuman(basePath)
                Else
                    ' Any result other than e_NoError is treated as an identity failure, using
                    ' message 42000.
                    If Globals.objUser.fillInfo(UserSession) <> SILError.e_NoError Then
                        'I18N - fillInfo failed for some reason.
                        Throw New SILException(SILException.CommonErrorCodes.CouldNotVerifyIdentity, Globals.objI11N.GetMsg(42000))
                    End If
                End If

                'Only go any further if the user is logged in and is an admin for this monitor
                If Globals.objUser.IsOrgAdminOrHigher Then

                    Dim Header As String
                    Dim Content As String
                    Dim IsSignout As Boolean = False

                    ' Lowercased so that "/SignOut" also matches. Only these path infos render a
                    ' page; any other path info redirects to the bare handler path.
                    Select Case MyPath_Info.ToLower()
                        Case "/signout"
                            ' The signout page gets the header but no user bar.
                            Header = MakeHeader(basePath)
                            Content = MakeSignout(basePath)
                            IsSignout = True
                        Case "", "/"
                            Header = MakeHeader(basePath) & MakeUserBar(basePath, myAbsolutePath)
                            Content = MakeDashboard(basePath, myAbsolutePath)
                        Case Else
                            'Main menu should appear without the path info.
                            SILUtility.RedirectWithoutException(myAbsolutePath, context.Response, context.ApplicationInstance)
                            ' Stops here so nothing more is written after the redirect.
                            Exit Sub
                    End Select

                    ' Header and Content are already-rendered markup, so they go in CDATA.
                    ' BasePath here is the handler's own path, not the folder in basePath.
                    Dim xml As String = SILUtility.MakeTag("root", _
                                                SILUtility.MakeTag("OrgName", Globals.objUser.Org.Name), _
                                                SILUtility.MakeTag("UserRealName", Globals.objUser.Realname), _
                                                SILUtility.MakeTag("Browser", Globals.AgentBrand), _
                                                SILUtility.MakeTag("BrowserVersion", Globals.AgentVersion), _
                                                SILUtility.MakeTag("StylesheetPath", "templates/" & Globals.objUser.InstStylesheetFile), _
                                                SILUtility.MakeTag("BasePath", myAbsolutePath), _
                                                SILUtility.MakeCDataTag("Header", Header), _
                                                SILUtility.MakeCDataTag("Content", Content), _
                                                SILUtility.MakeTag("IsSignout", SILUtility.BoolToStr(IsSignout)))

                    Dim xhtml As String = Globals.objUtility.XMerge(xml, "monitorWrapper.xsl")

                    Globals.MyResponse.Write(xhtml)
                Else
                    'I don't know this person.  Send them back to the human page, hopefully in AnonOnly mode
                    RedirectToHuman(basePath)
                    Exit Sub
                End If
            Finally
                Globals.CleanupVariables()
            End Try
        End Sub

        Private Function MakeHeader(ByVal WebAppPath As String) As String
            ' XMLIdentity adds the current user's details for the tab template.
            Dim headerXml As String = SILUtility.MakeTag("root", SILUtility.MakeTag("Target", WebAppPath), Globals.objUser.XMLIdentity())
            Return Globals.objUtility.XMerge(headerXml, "tabsanon25.xsl")
        End Function

        Public Function MakeUserBar(ByVal WebAppPath As String, ByVal MonitorBasePath As String) As String
            ' The signout link points back into this handler, so it is served by the "/signout"
            ' case.
            Dim xml As String = SILUtility.MakeTag("root", SILUtility.MakeTag("Target", WebAppPath), SILUtility.MakeTag("SignoutTargetUrl", GetSignoutTargetUrl(MonitorBasePath)), Globals.objUser.XMLIdentity())
            Return Globals.objUtility.XMerge(xml, "userbarliveview.xsl")
        End Function

        Private Function MakeDashboard(ByVal WebAppPath As String, ByVal MonitorBasePath As String) As String
            ' The session id is passed to monitor.xsl along with the user identity and signout
            ' link.
            Dim dashboardxml As String = SILUtility.MakeTag("root", SILUtility.MakeTag("Target", WebAppPath), SILUtility.MakeTag("BasePath", WebAppPath), SILUtility.MakeTag("SignoutTargetUrl", GetSignoutTargetUrl(MonitorBasePath)),
                                                            SILUtility.MakeTag("SessionId", Globals.objSession.SessionId) _
                                                            , Globals.objUser.XMLIdentity()
                                                            )
            Return Globals.objUtility.XMerge(dashboardxml, "monitor.xsl")
        End Function

        Private Function MakeSignout(ByVal WebAppPath As String) As String
            Dim signoutxml As String = SILUtility.MakeTag("root", SILUtility.MakeTag("Target", WebAppPath))
            Return Globals.objUtility.XMerge(signoutxml, "monitorsignout.xsl")
        End Function

        Private Shared Function GetSignoutTargetUrl(ByVal MonitorBasePath As String) As String
            ' For example, "/app/monitor.ashx" becomes "/app/monitor.ashx/signout".
            Return String.Concat(MonitorBasePath, "/signout")
        End Function

        Private Sub RedirectToHuman(ByVal WebAppPath As String)
            ' Plain concatenation, so WebAppPath must end in "/". For example, "/app/" gives
            ' "/app/human.aspx".
            Globals.MyResponse.Redirect(String.Format("{0}human.aspx", WebAppPath))
        End Sub

    #End Region
    End Class

End Namespace

' Serves the admin monitor pages: the handler checks the caller's active session and loads the
' user. For org admins or higher, it uses the lowercased path info to pick either a dashboard or a
' signout page. Each fragment (header, user bar, dashboard, signout) is built as a small XML
' document and merged through its own XSL template. The fragments are then wrapped as CDATA in a
' root document and merged with monitorWrapper.xsl. Other callers are redirected to human.aspx
' under the web app root, and per-request state set up by InitVariables is released in the Finally
' block.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.WebApp.UI
Imports System.Web
Imports Thinktecture.IdentityModel

Namespace Monitor
    Public Class MonitorHandler
        Inherits OrgUrlHttpHandler

        Public Overrides ReadOnly Property IsReusable() As Boolean
            Get
                ' A fresh handler instance is needed per request because the inherited obj* fields
                ' hold per-request state.
                Return False
            End Get
        End Property

        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            Try
                MyBase.ProcessRequest(context)
                InitVariables(True)

                objUtility.XSLPath = ValvoVex.DMZ.Core.SystemSettings.XSLPathRoot


                Dim ResponseContent As String
                Dim MonitorBasePath As String

                objDebug.Log(ValvoVex.DMZ.ClassLib.DebugLevel.High, "-------------------- Monitor Handler starting --------------------")

                MonitorBasePath = MyRequest.CurrentExecutionFilePath
                Dim MonitorAction As String = MyRequest.PathInfo
                ' Keeps everything up to and including the last slash, so "/client/monitor" gives
                ' "/client/"; a path with no slash gives an empty string because LastIndexOf
                ' returns -1.
                Dim WebAppPath As String = MonitorBasePath.Substring(0, MonitorBasePath.LastIndexOf("/"c) + 1)


                GetIncomingAgentInfo()

                GetOrgID(UrlOrgID)

                ' An empty string or "Anonymous" means no signed-in user; any other returned value
                ' identifies the user and is passed to fillInfo.
                Dim StrError As String = objUser.LookupActiveSession(objSession.GetValue("MyUsername"), objSession.SessionId, "", "")

                If StrError = String.Empty Or StrError = "Anonymous" Then
                    RedirectToHuman(WebAppPath)
                Else
                    ' lookup user
                    ' If user is org admin or higher, let user reach monitor page
                    Dim Result As UserPage = objUser.fillInfo(StrError)
                    ' Anything other than UserPage.OK aborts the request with an exception; the
                    ' Finally block still cleans up.
                    If Result <> UserPage.OK Then
                        Throw New SILException(2050, objI11N.GetMsg(42000))
                    End If
                End If

                If objUser.IsOrgAdminOrHigher() Then
                    Dim Header As String
                    Dim Content As String
                    Dim IsSignout As Boolean = False
                    ' Lowercasing makes the match case-insensitive, so "/SignOut" reaches the
                    ' signout case.
                    MonitorAction = MonitorAction.ToLower()
                    Select Case MonitorAction
                        Case "/signout"

                            ' The signout page gets the header without the user bar, and IsSignout
                            ' is sent to the wrapper template.
                            Header = MakeHeader(WebAppPath)
                            Content = MakeSignout(WebAppPath)
                            IsSignout = True
                        ' Empty path info is a request to the base path itself, such as
                        ' "/client/monitor"; a trailing slash gives "/".
                        Case "", "/"
                            Header = MakeHeader(WebAppPath) & MakeUserBar(WebAppPath, MonitorBasePath)
                            Content = MakeDashboard(WebAppPath, MonitorBasePath)
                        Case Else

                            ' Unknown actions are sent back to the base path, which shows the
                            ' dashboard; Exit Sub skips rendering, and CleanupVariables still
                            ' runs.
                            SILUtility.RedirectWithoutException(MonitorBasePath, context.Response, context.ApplicationInstance)
                            Exit Sub
                    End Select

                    'Populate tags for monitorWrapper.xsl
                    Dim StrXml As String
                    ' Header and Content are already-rendered markup, so they go in CDATA tags to
                    ' keep them from being parsed as part of this XML.
                    StrXml = SILUtility.MakeTag("root", _
                        SILUtility.MakeTag("OrgName", objUser.Org.Name), _
                        SILUtility.MakeTag("UserRealName", objUser.Realname), _
                        SILUtility.MakeTag("Browser", AgentBrand), _
                        SILUtility.MakeTag("BrowserVersion", AgentVersion), _
                        SILUtility.MakeTag("StylesheetPath", String.Concat("templates/", objUser.InstStylesheetFile)), _
                        SILUtility.MakeTag("BasePath", MonitorBasePath), _
                        SILUtility.MakeCDataTag("Header", Header), _
                        SILUtility.MakeCDataTag("Content", Content), _
                        SILUtility.MakeTag("IsSignout", SILUtility.BoolToStr(IsSignout)))

                    ResponseContent = objUtility.XMerge(StrXml, "monitorWrapper.xsl")

                    'Write response
                    MyResponse.Write(ResponseContent)
                Else
                    'User is not org admin, redirect to Human or Failover
                    RedirectToHuman(WebAppPath)
                End If

            Finally
                ' Runs on every exit path, including exceptions, redirects and Exit Sub.
                CleanupVariables()
            End Try
        End Sub

        ''' <summary>
        ''' Builds the tab header from the web app root and the user's XML identity.
        ''' </summary>
        Private Function MakeHeader(ByVal WebAppPath As String) As String
            Dim Result As String = SILUtility.MakeTag("root", _
                                        SILUtility.MakeTag("Target", WebAppPath), _
                                        objUser.XMLIdentity())
            Return objUtility.XMerge(Result, "tabsanon25.xsl")
        End Function

        ''' <summary>
        ''' HTML to display user bar to the signed-in user.
        ''' </summary>
        ''' <param name="WebAppPath">The path to the root of the WebApp.</param>
        ''' <param name="MonitorBasePath">The appliation path used in the Monitor handler such as /client/monitor.</param>
        ''' <returns>The user bar HTML.</returns>
        Public Function MakeUserBar(ByVal WebAppPath As String, _
                                ByVal MonitorBasePath As String) As String
            'WebAppPath contains path to the WebApp, such as /client/ or /dev/.
            'MonitorBasePath contains appliation path used in the Monitor handler such as /client/monitor.

            Dim Result As String = SILUtility.MakeTag("root", _
                                        SILUtility.MakeTag("Target", WebAppPath), _
                                        SILUtility.MakeTag("SignoutTargetUrl", GetSignoutTargetUrl(MonitorBasePath)), _
                                        objUser.XMLIdentity())
            Return objUtility.XMerge(Result, "userbarliveview.xsl")
        End Function

        ''' <summary>
        ''' Target and BasePath both receive WebAppPath; the session id and signout URL are passed
        ''' for use by monitor.xsl.
        ''' </summary>
        Private Function MakeDashboard(ByVal WebAppPath As String, _
                                ByVal MonitorBasePath As String) As String

            Dim Result As String = SILUtility.MakeTag("root", _
                                        SILUtility.MakeTag("Target", WebAppPath), _
                                        SILUtility.MakeTag("BasePath", WebAppPath), _
                                        SILUtility.MakeTag("SignoutTargetUrl", GetSignoutTargetUrl(MonitorBasePath)), _
                                        SILUtility.MakeTag("SessionId", objSession.SessionId), _
                                        objUser.XMLIdentity())
            Return objUtility.XMerge(Result, "monitor.xsl")
        End Function

        ''' <summary>
        ''' Only the web app root is supplied, so monitorsignout.xsl has no user identity to render.
        ''' </summary>
        Private Function MakeSignout(ByVal WebAppPath As String) As String

            Dim Result As String = SILUtility.MakeTag("root", _
                                        SILUtility.MakeTag("Target", WebAppPath))
            Return objUtility.XMerge(Result, "monitorsignout.xsl")
        End Function

        ''' <summary>
        ''' For "/client/monitor" this gives "/client/monitor/signout", whose path info
        ''' ProcessRequest routes to the signout case.
        ''' </summary>
        Private Overloads Shared Function GetSignoutTargetUrl(ByVal MonitorBasePath As String) As String
            Dim SignoutTargetUrl As String
            SignoutTargetUrl = String.Concat(MonitorBasePath, "/", "signout")
            Return SignoutTargetUrl
        End Function

        Private Sub RedirectToHuman(ByVal WebAppPath As String)
            ' WebAppPath ends with a slash, so "/client/" becomes "/client/human.aspx"; an empty
            ' WebAppPath gives the relative "human.aspx".
            MyResponse.Redirect(String.Format("{0}human.aspx", WebAppPath))
        End Sub
    End Class
End Namespace

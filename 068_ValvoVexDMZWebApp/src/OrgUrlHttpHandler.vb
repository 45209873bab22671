' Base HTTP handler that builds a fresh SILGlobals and session wrapper on every request. It also
' reads an optional org ID from the first path segment after the application path. Subclasses
' reach these through Globals, HttpSession and UrlOrgID, which stay Nothing or empty until
' ProcessRequest has run.
Imports ValvoVex.DMZ.ClassLib
Imports System
Imports System.Web
Imports System.Web.SessionState

Public MustInherit Class OrgUrlHttpHandler
    Implements IHttpHandler, IRequiresSessionState


    Private m_globals As SILGlobals
    Private m_httpsession As SILHttpSessionWrapper
    Private m_urlorgid As String

#Region "  Properties"

    Public MustOverride ReadOnly Property IsReusable As Boolean _
Implements IHttpHandler.IsReusable

    Protected ReadOnly Property Globals As SILGlobals
        Get
            Return m_globals
        End Get
    End Property

    Protected ReadOnly Property HttpSession As SILHttpSessionWrapper
        Get
            Return m_httpsession
        End Get
    End Property

    Protected ReadOnly Property UrlOrgID As String
        Get
            Return m_urlorgid
        End Get
    End Property
#End Region

#Region "  Methods"
    Protected Sub New()
        ' Stays empty unless ProcessRequest finds a valid org segment.
        m_urlorgid = String.Empty
    End Sub

    Public Overridable Sub ProcessRequest(ByVal context As HttpContext) _
      Implements IHttpHandler.ProcessRequest

        m_globals = New SILGlobals()
        m_httpsession = New SILHttpSessionWrapper(m_globals, context.Session)
        m_globals.InitGlobals(context.Request, context.Response, m_httpsession, context.Application)

        Dim appPath As String = context.Request.ApplicationPath
        Dim fullRequestPath As String = context.Request.Path
        ' For example, appPath "/app" and path "/app/123/login.aspx" give "123/login.aspx".
        Dim relativeRequestPath = fullRequestPath.Remove(0, appPath.Length).TrimStart("/"c)
        m_globals.objDebug.Log(60, $"OrgUrlHttpHandler: Calculated relative request path '{relativeRequestPath}' from full request path '{fullRequestPath}'")

        'having the application path part of the request path makes it easier to prepare the relative paths
        If relativeRequestPath.Contains("/") Then
            Dim urlOrgId = relativeRequestPath.Substring(0, relativeRequestPath.IndexOf("/"c))
            If IsNumeric(urlOrgId) Then
                Dim orgId As Long = 0
                If Long.TryParse(urlOrgId, orgId) Then
                    ' Only 0 to 9999 is accepted, so "12345" is ignored. The original text is
                    ' kept, so "007" stays "007".
                    If orgId >= 0 AndAlso orgId < 10000 Then
                        m_globals.objDebug.Log(60, $"OrgUrlHttpHandler: Found org ID {urlOrgId} in request path")
                        m_urlorgid = urlOrgId
                    End If
                End If
            End If
        End If
    End Sub
#End Region
End Class

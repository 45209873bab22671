' Hooks application lifecycle events: at startup the two core assemblies are scanned for feature
' discovery, unhandled errors are logged and turned into an HTML error page, and each ending
' session drops its application-level entry.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application.Session
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.Crosscutting

Public Class GlobalAsax
    Inherits System.Web.HttpApplication

    Public Sub Application_Start(ByVal sender As [Object], ByVal e As EventArgs)
        For Each assembly As Reflection.Assembly In {GetType(SILGlobals).Assembly, GetType(SILHuman).Assembly}
            FeatureDiscoveryService.FeatureDiscoveryService.ParseAssembly(assembly)
        Next
    End Sub

    ''' <summary>
    ''' Builds a fresh SILGlobals from the current request and response, then logs the last server
    ''' error and writes a generated exception page.
    ''' </summary>
    Public Sub Application_Error(sender As [Object], e As EventArgs)
        Dim Globals As New SILGlobals
        Globals.InitGlobals(Request, Response, Context.Session, Application)
        Globals.InitVariables(True)
        Globals.objUtility.XSLPath = SystemSettings.XSLPathRoot
        Globals.objDebug.Log(50, "---------------------- Global.asax Application_Error ------------------------")

        Globals.GetOrgID()

        Dim ex As Exception = Server.GetLastError()
        ' Clearing the error keeps ASP.NET from rendering its own error page, so only the page
        ' written below is returned.
        Server.ClearError()

        Globals.objDebug.LogException(10, "Unhandled exception caught by Global.asax Application_Error handler", ex)

        Dim strHtml As String
        strHtml = Globals.objUtility.MakeExceptionPage(ex)

        Globals.CleanupVariables()
        Globals.objDebug.Log(50, "Writing error page " & strHtml.Length & " chars")

        ' Trouble: Replace in case the string contains problem characters.
        Response.Write(strHtml.Replace(System.Text.Encoding.UTF8.GetString({&HC2, &HA0}), "&nbsp;"))
    End Sub

    Sub Session_End(ByVal sender As [Object], ByVal e As EventArgs)
        ' Removes the application entry keyed by this session's ID.
        Me.Application.Remove(Me.Session.SessionID)
    End Sub

End Class

' Writes the HTML returned by SILTestSettings.ReturnTestResultsHTML, unless
' SILUtility.RedirectIfPathInfo returns True, in which case nothing more runs.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class testsettings
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (SILUtility.RedirectIfPathInfo(Request, Response, Context.ApplicationInstance)) Then
            Return
        End If
        Dim objTestSettings As New SILTestSettings
        Response.Write(objTestSettings.ReturnTestResultsHTML(Request, Response, Session, Application, Page))
    End Sub

End Class

' Writes the HTML from SILHuman.GetHumanHTMLNew, unless SILUtility.RedirectIfPathInfo returns
' True, in which case the page returns without writing anything.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class human
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (SILUtility.RedirectIfPathInfo(Request, Response, Context.ApplicationInstance)) Then
            Return
        End If
        Dim objHuman As New SILHuman
        Response.Write(objHuman.GetHumanHTMLNew(Request, Response, Session, Application))
    End Sub

End Class

' Writes the HTML from SILGuestAccess.GetHTML, unless SILUtility.RedirectIfPathInfo returns True,
' in which case the page stops without writing anything itself.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class guestaccess
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (SILUtility.RedirectIfPathInfo(Request, Response, Context.ApplicationInstance)) Then
            Return
        End If
        Dim objguestaccess As New SILGuestAccess
        Response.Write(objguestaccess.GetHTML(Request, Response, Session, Application))
    End Sub

End Class

' Writes the address book HTML built by SILViewAddrBook, unless RedirectIfPathInfo returns True,
' in which case the page writes nothing more.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class viewaddrbook
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (SILUtility.RedirectIfPathInfo(Request, Response, Context.ApplicationInstance)) Then
            Return
        End If
        Dim objViewAddrBook As New SILViewAddrBook
        Response.Write(objViewAddrBook.GetHTML(Request, Response, Session, Application))
    End Sub

End Class

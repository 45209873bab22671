' Passes each request for this page to SILAS2Receiver.Main with the request, response, session and
' application objects; the page writes nothing itself.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class AS2Receiver
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objGuestAccess As New SILAS2Receiver
        objGuestAccess.Main(Request, Response, Session, Application)
    End Sub

End Class

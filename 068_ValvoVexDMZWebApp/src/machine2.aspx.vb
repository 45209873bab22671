' Hands each request to SILMachine2.Machine2Main; any output comes from that call, not from this
' page.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class machine2
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objmachine2 As New SILMachine2
        objmachine2.Machine2Main(Request, Response, Session, Application)
    End Sub

End Class

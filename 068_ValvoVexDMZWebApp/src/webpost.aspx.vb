' Hands each request to SILWebPost.Main; this page adds no output or headers of its own.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class webpost
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objWebPost As New SILWebPost
        objWebPost.Main(Request, Response, Session, Application)
    End Sub

End Class

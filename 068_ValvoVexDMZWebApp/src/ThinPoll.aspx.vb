Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class ThinPoll
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'get the request and parse it into some data structures so we can more easily detect what it wants
        Dim objThinPoll As New SILThinPoll(Request, Response, Session, Page)
        'take the data structures and run with it, and spit out a respond
        Response.Write(objThinPoll.HTML)
    End Sub

End Class

Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class ViewGraph
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objGraph As New SILGraph

        objGraph.Main(Request, Response, Session, Application, Page)

        Response.ContentType = objGraph.ContentType

        If (objGraph.HeaderContentLength <> "") Then
            Response.AddHeader("Content-Length", objGraph.HeaderContentLength)
        End If
        If (objGraph.HeaderContentDisposition <> "") Then
            Response.AddHeader("Content-Disposition", objGraph.HeaderContentDisposition)
        End If

        Response.BinaryWrite(objGraph.MemStream.ToArray())
    End Sub

End Class

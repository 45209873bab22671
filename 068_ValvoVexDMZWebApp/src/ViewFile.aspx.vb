' Sends back a file that SILView has loaded into a memory stream, as raw bytes. Nothing is written
' when the stream is empty. Content-Length and Content-Disposition headers are added only when
' SILView supplies non-empty values.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class ViewFile
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objView As New SILView
        objView.Main(Request, Response, Session, Application, Page)

        If (objView.MemStream.Length > 0) Then
            Response.ContentType = objView.ContentType
            If (objView.HeaderContentLength <> String.Empty) Then
                Response.AddHeader("Content-Length", objView.HeaderContentLength)
            End If
            If (objView.HeaderContentDisposition <> String.Empty) Then
                Response.AddHeader("Content-Disposition", objView.HeaderContentDisposition)
            End If
            ' ToArray copies the whole stream contents, whatever the stream's current position.
            Response.BinaryWrite(objView.MemStream.ToArray())
        End If
    End Sub

End Class

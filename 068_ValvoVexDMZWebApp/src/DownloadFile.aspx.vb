' Sends a download produced by SILDownload. Main fills the body, the Content-Disposition name and
' a filename through the three string arguments, and the page writes them out and then calls
' Cleanup.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class DownloadFile
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim objDownLoad As New SILDownload
        Dim strDownloadCD As String = Nothing
        Dim strDownloadString As String = Nothing
        Dim strDownLoadFilename As String = Nothing

        Call objDownLoad.Main(Request, Response, Session, Application, Page, strDownloadString, strDownloadCD, strDownLoadFilename)
        ' In VB a Nothing string compares equal to String.Empty, so if Main leaves strDownloadCD
        ' unset, nothing is written at all.
        If (strDownloadCD <> String.Empty) Then
            Dim strContentType As String = "application/ValvoVex"
            If (strDownLoadFilename <> String.Empty) Then
                ' For example, a filename of "a.txt" gives the content type
                ' "application/ValvoVex-a.txt".
                strContentType = strContentType + "-" + strDownLoadFilename
            End If
            Response.ContentType = strContentType
            If (strDownloadCD <> "noattach") Then
                Dim strContentDispositionAttachmentValue As String = SILUtility.MakeContentDispositionAttachmentValue(strDownloadCD, "attachment")
                Response.AddHeader("Content-Disposition", strContentDispositionAttachmentValue)
            End If
            Response.Write(strDownloadString)
            objDownLoad.Cleanup(True)
        End If

    End Sub

End Class

' Serves a generated report as a file download, with the report object's ErrorCode choosing the
' response. On success the response gets the report's content type, an attachment
' Content-Disposition header built from the cleaned filename, and the report text. Otherwise it
' writes an escaped error code and description. Unexpected exceptions are logged, and the message
' and stack trace are shown only when the globals' ShowSystemErrorMessages flag is "1".
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Partial Class DownloadReport
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim objDownloadReport As New SILDownloadReport
        Dim siGlobs As SILGlobals = Nothing

        Try
            Call objDownloadReport.Main(siGlobs, Request, Response, Session, Application, Page)
            If (objDownloadReport.ErrorCode = ErrNum.NoErr) Then
                Response.ContentType = objDownloadReport.ContentType()
                ' Passing "attachment" tells browsers to save the report under the cleaned name
                ' instead of displaying it inline.
                Dim ContentDispositionHeaderValue As String = SILUtility.MakeContentDispositionAttachmentValue(objDownloadReport.GetCleanedReportFilename(siGlobs), "attachment")
                Response.AddHeader("Content-Disposition", ContentDispositionHeaderValue)
                Response.Write(objDownloadReport.ReportContent)
            Else
                ' Both parts are XHTML-escaped because the error text is written straight into the
                ' page.
                Response.Write("An error occurred: " & SILUtility.XHTMLClean(CStr(objDownloadReport.ErrorCode), True) & " " & SILUtility.XHTMLClean(objDownloadReport.ErrorDescription, True))
            End If
        Catch ex As Exception
            siGlobs.objDebug.Log(LogLevel.high, "DownloadReport.aspx.vb: " & ex.Message)

            'only display errors on screen while debugging;  wrong info can be a security vulnerability in production
            If (siGlobs.ShowSystemErrorMessages = "1") Then
                Response.Write(SILUtility.XHTMLClean(ex.Message, True))
                Response.Write(SILUtility.XHTMLClean(ex.StackTrace, True))
            Else
                Response.Write("An error has occurred.  See the debug log.")
            End If
        End Try

    End Sub

End Class

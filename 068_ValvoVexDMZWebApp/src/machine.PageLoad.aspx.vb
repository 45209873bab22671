' Returns SILMachine's XML result as text/xml, with the response charset matching the encoding
' declared in the XML.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Public Class machine
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim objMachine As New SILMachine
        Response.ContentType = "text/xml"
        'that charset is in the XML
        Response.Charset = objMachine.OutputEncoding.WebName
        ' The headers are set first so they come before any body output.
        objMachine.MachineMain(Request, Response, Session, Application)
        Response.Write(objMachine.XMLResult)

    End Sub

End Class

' Fills the literals of a colour-scheme preview page. It looks up three institution image files by
' name pattern in the web root's images/InstLogos folder, builds a bullet image path, and reads a
' scheme's name and stylesheet from the SCHEMES table. Page_Load first lets
' SILUtility.RedirectIfPathInfo handle the request and calls SetLiterals only when that returns
' False. SetLiterals initialises SILGlobals before its logging and query calls, because both go
' through it.
Option Strict On
Option Explicit On

Imports System
Imports ValvoVex.DMZ.ClassLib

Imports ValvoVex.DMZ.Core

Public Class ColorSchemePreview
    Inherits System.Web.UI.Page

    Private Sub SetLiterals()

        Dim siGlobs As New SILGlobals

        siGlobs.InitGlobals(Request, Response, Session, Application)
        siGlobs.InitVariables(True)

        ' arg1 is the scheme ID used in the SQL lookup, and arg2 is the institution ID used in
        ' every image file name; both pass through the same two SILUtility calls first.
        Dim ID As String = SILUtility.XHTMLClean(SILUtility.RemoveHarmfulXSSChars(Request("arg1")), True)
        Dim InstID As String = SILUtility.XHTMLClean(SILUtility.RemoveHarmfulXSSChars(Request("arg2")), True)

        Dim CheckedFileName As String
        Dim RelUrlNameToWebRoot As String

        Dim ColorSchemeImagesDir As String
        ColorSchemeImagesDir = FileUtility.ConcatDirs(New String() {SystemSettings.WebRoot, "images", "InstLogos"})
        RelUrlNameToWebRoot = "images/InstLogos/"

        Dim aFiles As String()

        ' For example, InstID "7" searches for "logobig_7.*", and a match "logobig_7.png" yields
        ' "images/InstLogos/logobig_7.png". With several matches, only the first entry GetFiles
        ' returns is used. GetFiles throws if the folder does not exist.
        aFiles = System.IO.Directory.GetFiles(ColorSchemeImagesDir, String.Format("logobig_{0}.{1}", InstID, "*"), System.IO.SearchOption.TopDirectoryOnly)
        If (aFiles.Length() > 0) Then
            LitLogoFilename.Text = RelUrlNameToWebRoot & (New System.IO.FileInfo(aFiles(0))).Name
        Else
            ' If we couldn't find a logo, use the default.
            LitLogoFilename.Text = String.Format("logobig_{0}.{1}", InstID, "gif")
        End If

        aFiles = System.IO.Directory.GetFiles(ColorSchemeImagesDir, String.Format("logoright_{0}.{1}", InstID, "*"), System.IO.SearchOption.TopDirectoryOnly)
        If (aFiles.Length() > 0) Then
            LitRightLogoFilename.Text = RelUrlNameToWebRoot & (New System.IO.FileInfo(aFiles(0))).Name
        Else
            ' If we couldn't find a logo, use the default.
            LitRightLogoFilename.Text = String.Format("logoright_{0}.{1}", InstID, "gif")
        End If

        aFiles = System.IO.Directory.GetFiles(ColorSchemeImagesDir, String.Format("headerbg_{0}.{1}", InstID, "*"), System.IO.SearchOption.TopDirectoryOnly)
        If (aFiles.Length() > 0) Then
            LitHeaderBGLogoFilename.Text = RelUrlNameToWebRoot & (New System.IO.FileInfo(aFiles(0))).Name
        Else
            ' If we couldn't find a logo, use the default.
            LitHeaderBGLogoFilename.Text = String.Format("headerbg_{0}.{1}", InstID, "gif")
        End If

        ' There is no existence check here: the bullet name is always Bullet_<InstID>.gif under
        ' the images/InstLogos/ URL prefix.
        LitBulletFilename.Text = RelUrlNameToWebRoot & "Bullet_" & InstID & ".gif"

        Dim sql As String
        siGlobs.objDebug.Log(LogLevel.low, "ColorSchemePreview.aspx: SchemeID: " + ID + " InstID:" + InstID)
        ' Doubling apostrophes keeps an ID such as O'Neil inside the quoted literal, giving WHERE
        ' ID='O''Neil'.
        sql = "SELECT Name,Stylesheet FROM SCHEMES WHERE ID='" + Replace(ID, "'", "''") + "';"
        With siGlobs.objWrap.DoReadQueryRow(sql, True)
            LitStyleSheetName.Text = .Item("Name")
            LitStyleSheetFilename.Text = .Item("Stylesheet")
        End With

    End Sub

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (SILUtility.RedirectIfPathInfo(Request, Response, Context.ApplicationInstance)) Then
            Return
        End If
        SetLiterals()
    End Sub

End Class

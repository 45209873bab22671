' Serves the public landing page for a shared file link to anonymous visitors. Page_Load checks
' path info and a feature flag, sets up a globals object, switches the user to anonymous within
' the resolved organization, looks up the link from the incoming argument and writes the rendered
' page. MakeFilePageHTML builds an XML document from standard page values, the link's own XML, and
' logo and layout settings, then merges it with an XSL template. MakeStandards supplies those
' standard values. Both helpers read _siGlobs, so they work only after Page_Load has initialized
' it.
Imports System.Web
Imports ValvoVex.DMZ.ClassLib
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Crosscutting
Imports ValvoVex.DMZ.Application.Contracts.PublicLink

Public Class SILPublicLinks
  Inherits Page


  ''' <summary>
  ''' Created per request in Page_Load and shared with both helper functions; Page_Load calls
  ''' CleanupVariables on it once it is done.
  ''' </summary>
  Dim _siGlobs As SILGlobals = Nothing
  Dim _features As Crosscutting.Contracts.IFeatureDiscoveryService
  Private Sub RedirectToHuman()
    Dim redirto As String
    ' Visitors with a client certificate go to the certificate page and others to the plain one.
    ' The chosen page is also stored in the InitialPage cookie.
    redirto = CStr(IIf(Request.ClientCertificate.IsPresent, "humancc.aspx", "human.aspx"))
    Response.Cookies("InitialPage").Value = redirto
    Response.Redirect(redirto)
  End Sub

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    If SILUtility.RedirectIfPathInfo(Request, Response, Context.ApplicationInstance) Then
      Exit Sub ' A redirect was issued, so stop execution.
    End If

    _features = New Crosscutting.FeatureDiscoveryService.FeatureDiscoveryService

    _siGlobs = New SILGlobals
    _siGlobs.InitGlobals(Request, Response, Session, Application)
    _siGlobs.InitVariables(True)
    ' When the public link feature is off, the visitor is sent to the human page and no link data
    ' is read.
    If Not _features.IsFeatureEnabled(ValvoVex.DMZ.Crosscutting.Features.PublicDownloadLinkFeature.Name) Then
      RedirectToHuman()
      _siGlobs.CleanupVariables()
      Return
    End If

    _siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot
    _siGlobs.objDebug.Log(50, "---------------------- publiclinks.aspx starting ------------------------")

    _siGlobs.GetIncomingVariables(False)
    _siGlobs.GetOrgID("")
    ' The identity is switched to anonymous in the request's organization before the link lookup
    ' below, which uses the anonymous variant.
    _siGlobs.objUser.ActAsAnonymousInInst(CInt(_siGlobs.OrgID))
    _siGlobs.objSession.SetValue("MyUsername", "Anonymous")

    Dim siLang As String = _siGlobs.GetLangCode()
    If Not String.IsNullOrWhiteSpace(siLang) Then _siGlobs.objI11N.SetLang(siLang)

    Dim FilePublicLinkInfo = _siGlobs.objEngine.publicLinkEngine.GetFilePublicLinkAsAnonym(_siGlobs.Arg01)

    Dim body As String = MakeFilePageHTML(FilePublicLinkInfo)
    ' Each occurrence of the two-byte UTF-8 sequence is written as the "&nbsp;" entity instead
    ' of raw bytes.
    Response.Write(body.Replace(Encoding.UTF8.GetString(New Byte() {&HC2, &HA0}), "&nbsp;"))

    _siGlobs.CleanupVariables()
    ' Response.End stops further page processing, so nothing is added after the written body.
    Response.End()
  End Sub

  Private Function MakeFilePageHTML(ByVal link As Application.Contracts.PublicLink.FilePublicLinkDto) As String
    ' When no link was found, the organization from the request is used for the logo lookup.
    ' Otherwise the link's own organization is used.
    Dim OrgID As Object = If(link Is Nothing, _siGlobs.OrgID, CObj(link.OrgId))

    Dim strLogoFile As String = String.Empty
    Dim strPageBGFile As String = String.Empty
    Dim strPageLineFile As String = String.Empty
    SILUtility.GetLogoFiles(CStr(OrgID), strLogoFile, strPageBGFile, strPageLineFile)

    Dim result = SILUtility.MakeTag("root",
             MakeStandards(),
             _siGlobs.objEngine.publicLinkEngine.BuildFilePublicLinkXml(link),
             SILUtility.MakeTag("Logo", strLogoFile),
             SILUtility.MakeTag("LayoutWidth", _siGlobs.objUser.InstLayoutWidth),
             SILUtility.MakeTag("LayoutWidthUnits", _siGlobs.objUser.InstLayoutWidthUnit))

    Return _siGlobs.objUtility.XMerge(result, "filepubliclinklandingpage.xsl")
  End Function

  Private Function MakeStandards() As String
    Dim strPathInfo = _siGlobs.MyRequest.ServerVariables.Get("PATH_INFO")
    Dim cacheUniqueValue = _siGlobs.objCrypt.MakeRandomInt(Integer.MaxValue).ToString()
    Dim basePath = SILUtility.GetBasePathFromPathInfo(strPathInfo)
    Dim strbStandards As StringBuilder
    strbStandards = New StringBuilder
    SILUtility.MakeTag(strbStandards, "Target", $"{strPathInfo}?r={cacheUniqueValue}")  'Need unique "XSL" link so Browsers do not cache
    SILUtility.MakeTag(strbStandards, "BasePath", basePath)
    SILUtility.MakeTag(strbStandards, "StylesheetPath", $"templates/{_siGlobs.objUser.InstStylesheetFile}")
    SILUtility.MakeTag(strbStandards, "Browser", _siGlobs.AgentBrand)
    SILUtility.MakeTag(strbStandards, "BrowserVersion", _siGlobs.AgentVersion)
    SILUtility.MakeTag(strbStandards, "ScriptStyleNonce", _siGlobs.Nonce)
    SILUtility.MakeTag(strbStandards, "LocalDoc", RegUtility.GetSILRegValueDef("LocalDoc", "0"))

    Return strbStandards.ToString()
  End Function
End Class

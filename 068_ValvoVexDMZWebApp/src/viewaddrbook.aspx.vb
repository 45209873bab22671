' Renders the address-book page by building an XML document from standard request fields, the
' signed-in user's identity and the Owner argument, then merging it with viewaddrbookmain.xsl.
' GetHTML sets up globals, applies the requested language and requires an active, non-anonymous
' session user. Any failure is turned into plain text returned in place of the page, and
' no-caching and security headers are set on every path that reaches the end.
Imports ValvoVex.DMZ.ClassLib
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class SILViewAddrBook

  ''' <summary>
  ''' Set by GetHTML before MakeStandards is called, and shared between the two.
  ''' </summary>
  Private m_globs As SILGlobals

  Public Function GetHTML(ByRef parmRequest As System.Web.HttpRequest, ByRef parmResponse As System.Web.HttpResponse, ByRef parmSession As System.Web.SessionState.HttpSessionState, ByRef parmApplicationState As System.Web.HttpApplicationState) As String

    Dim xml As String = String.Empty
    Dim HTML As String = String.Empty
    Dim LangCode As String = String.Empty

    Try

      m_globs = New SILGlobals
      m_globs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)

      'init variables, students should set to true to create the array of 1000s of chars
      m_globs.InitVariables(True)

      ' Must be set before XMerge below resolves the stylesheet name.
      m_globs.objUtility.XSLPath = Core.SystemSettings.XSLPathRoot

      m_globs.objDebug.Log(50, "---------------------- viewaddrbook.aspx starting ------------------------")
      m_globs.objDebug.Log(60, "Session ID: " & m_globs.objSession.SessionId)

      'get orgid
      m_globs.GetOrgID("")

      LangCode = m_globs.GetLangCode()

      ' An empty language code keeps the default language of objI11N.
      If LangCode <> String.Empty Then
        m_globs.objI11N.SetLang(LangCode)
      End If

      m_globs.GetIncomingVariables()

      Dim MyUsername As String
      MyUsername = m_globs.objUser.LookupActiveSession(m_globs.objSession.GetValue("MyUsername"), m_globs.objSession.SessionId, "", "")

      ' The session's stored username is checked against the session ID. An empty result or the
      ' literal "Anonymous" is rejected with error text rather than a page.
      If MyUsername = String.Empty Or MyUsername = "Anonymous" Then
        Throw New SILException(2050, m_globs.objI11N.GetMsg(42001))
      End If

      If m_globs.objUser.fillInfo(MyUsername) <> SILError.e_NoError Then Throw New SILException(2050, m_globs.objI11N.GetMsg(42000))

      ' The root holds the standard fields, then the user identity, then an Owner tag carrying
      ' Arg01, in that order.
      xml = m_globs.objUtility.MakeTag("root", MakeStandards(), m_globs.objUser.XMLIdentity(""), m_globs.objUtility.MakeTag("Owner", m_globs.Arg01))

      HTML = m_globs.objUtility.XMerge(xml, "viewaddrbookmain.xsl")

    Catch t As Threading.ThreadAbortException
      ' ThreadAbortException is re-raised at the end of this Catch, so the code after End Try is
      ' not reached and cleanup must happen here.
      m_globs.CleanupVariables()
    Catch ex As SILException
      ' The error text becomes the page body. Any other exception is logged and yields a generic error text.
      HTML = ex.ErrorDescription
    Catch ex As Exception
      m_globs.objDebug.Log(50, "viewaddrbook.aspx error: " & ex.ToString())
      HTML = "An unexpected error occurred."
    End Try

    m_globs.CleanupVariables()
    m_globs.SetHTTPToNoCaching()
    m_globs.SetHTTPSecurityHeaders()

    ' Every occurrence of the character those two UTF-8 bytes form is replaced by the &nbsp;
    ' entity.
    Return HTML.Replace(System.Text.Encoding.UTF8.GetString(New Byte() {194, 160}), "&nbsp;")

  End Function

  ''' <summary>
  ''' Target is the current PATH_INFO with an r value from MakeRandomInt, for example
  ''' /viewaddrbook.aspx?r=12345. LocalDoc comes from the registry setting, with "0" when it is
  ''' absent.
  ''' </summary>
  Private Function MakeStandards() As String

    Dim sSampleName As String
    Dim sStandards As String = String.Empty

    'make some xml standard fields
    sSampleName = String.Format("{0}?r={1}", m_globs.MyRequest.ServerVariables.Get("PATH_INFO"), m_globs.objCrypt.MakeRandomInt(Integer.MaxValue).ToString())
    sStandards = m_globs.objUtility.MakeTag("Target", sSampleName) _
               & m_globs.objUtility.MakeTag("Browser", m_globs.AgentBrand) _
               & m_globs.objUtility.MakeTag("BrowserVersion", m_globs.AgentVersion) _
               & m_globs.objUtility.MakeTag("LocalDoc", Core.RegUtility.GetSILRegValueDef("LocalDoc", "0"))

    Return sStandards

  End Function
End Class

''' <summary>
''' The request side of ajax.aspx: the caller's session user becomes the current user, then
''' ProcessRequest answers the transaction as JSON (an empty string when nobody is signed on).
''' </summary>
Partial Public Class SILAjax

    Public Function GetResponse(ByRef parmRequest As System.Web.HttpRequest, ByRef parmResponse As System.Web.HttpResponse, ByRef parmSession As System.Web.SessionState.HttpSessionState, ByRef parmApplicationState As System.Web.HttpApplicationState) As String
        Dim result As Newtonsoft.Json.Linq.JToken = New Newtonsoft.Json.Linq.JValue(String.Empty)
        m_globs = New ClassLib.SILGlobals
        m_globs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
        m_globs.InitVariables(True)
        Try
            m_globs.GetOrgID("")
            m_globs.GetIncomingVariables(False)
            Dim instId As String = String.Empty
            Dim accessCode As String = String.Empty
            Dim MyUsername As String = m_globs.objUser.LookupActiveSession(m_globs.objSession.GetValue("MyUsername"), m_globs.objSession.SessionId, instId, accessCode)
            If m_globs.MyRequest.PathInfo.ToLower = "/csp-report" Then
                result = ProcessRequest()
            ElseIf MyUsername <> String.Empty AndAlso MyUsername <> "Anonymous" AndAlso m_globs.objUser.fillInfo(MyUsername) = ClassLib.SILError.e_NoError Then
                result = ProcessRequest()
            Else
                m_globs.objDebug.Log(30, "ajax.aspx: no signed-on user in the session")
            End If
        Catch ex As Exception
            m_globs.objDebug.LogException(30, "ajax.aspx", ex)
            result = New Newtonsoft.Json.Linq.JValue(String.Empty)
        End Try
        m_globs.CleanupVariables()
        m_globs.SetHTTPToNoCaching()
        parmResponse.ContentType = "application/json"
        Return result.ToString(Newtonsoft.Json.Formatting.None)
    End Function

End Class

Imports System.Reflection
Imports System.Web
Imports ValvoVex.DMZ.ClassLib

''' <summary>Folder settings and relationship transactions of machine.aspx, behind the licence check (the test's stand-in).</summary>
<Collection("Site")>
Public Class FolderSettingTests

    Private ReadOnly m_data As SiteData

    Public Sub New(data As SiteData)
        m_data = data
    End Sub

    Private Function Machine(transaction As String, ParamArray args As String()) As XmlNode
        Return MachinePayload.Of(m_data, transaction, args)
    End Function

    <Fact>
    Public Sub NamedSettings_AreChangedAndRead_OnlyThoseAFolderHas()
        Dim folder = m_data.FolderPath
        Assert.Equal("True", Machine("folderchangesetting", folder, "Description", "Quarterly plans").InnerText)
        Assert.Equal("Quarterly plans", Machine("foldergetsetting", folder, "description").InnerText)
        ' Maintenance settings: clean type, days, subfolder days, (Arg05) quota on subfolders, (Arg07) new days, (Arg08) quota, (Arg10) quota level.
        Assert.Equal("True", Machine("folderchangemainsettings", folder, "1", "30", "0", "1", "", "7", "2048", "", "0").InnerText)
        Assert.Equal("30", Machine("foldergetsetting", folder, "CleanTime").InnerText)
        Assert.Equal("2048", Machine("foldergetsetting", folder, "Quota").InnerText)
        ' Neither a number below zero nor a setting that is no changeable column of the folder.
        Assert.Equal("False", Machine("folderchangesetting", folder, "NewTime", "-1").InnerText)
        Assert.Equal("False", Machine("folderchangesetting", folder, "Owner", "someone").InnerText)
        Assert.Equal("False", Machine("folderchangesetting", folder, "Quota=0, Owner", "1").InnerText)
    End Sub

    <Fact>
    Public Sub Relationship_OfTheOwner_AndFoldersOfAType()
        Dim rel = Machine("folderaccessforuser", m_data.FolderPath).SelectSingleNode("FolderRelationship")
        Assert.Equal("1", rel.SelectSingleNode("Relationship_Admin").InnerText)
        Assert.Equal("1", rel.SelectSingleNode("Relationship_WriteFiles").InnerText)
        Assert.Equal("0", Machine("folderaccessforuser", "/no/such/folder").SelectSingleNode("FolderRelationship/Relationship_ReadFiles").InnerText)
        Dim paths = Machine("folderlistallfortype", "50").SelectNodes("Folder/FolderPath").Cast(Of XmlNode).Select(Function(n) n.InnerText)
        Assert.Contains(m_data.FolderPath, paths)
        Assert.Empty(Machine("folderlistallfortype", "128").SelectNodes("Folder"))
    End Sub
End Class

''' <summary>One machine.aspx request of the test user behind the licence check (the test's stand-in): its payload.</summary>
Friend Module MachinePayload
    Public Function [Of](data As SiteData, transaction As String, ParamArray args As String()) As XmlNode
        Return Reply(data, transaction, args).SelectSingleNode("/siLockResponse/Payload")
    End Function

    ''' <summary>
    ''' One machine.aspx request in this process with the given credentials part of the query (the test user's
    ''' password unless given) and login name (the test user's unless given), behind the licence check unless
    ''' told otherwise, with the given session if any: the reply document. An argument left Nothing is not sent.
    ''' </summary>
    Public Function Reply(data As SiteData, transaction As String, args As String(), Optional credentials As String = Nothing,
                          Optional licensed As Boolean = True, Optional session As SessionState.IHttpSessionState = Nothing,
                          Optional login As String = Nothing) As XmlDocument
        Dim query = "transaction=" & transaction & "&username=" & HttpUtility.UrlEncode(If(login, data.Login)) &
                    If(credentials, "&password=" & HttpUtility.UrlEncode(SiteData.Password)) & "&agentbrand=ValvoVex+API&orgid=" & data.OrgId
        For i = 0 To If(args, {}).Length - 1
            If args(i) IsNot Nothing Then query &= "&arg" & (i + 1).ToString("00") & "=" & HttpUtility.UrlEncode(args(i))
        Next
        Dim context As New HttpContext(New Hosting.SimpleWorkerRequest("/", Path.GetTempPath(), "machine.aspx", query, New StringWriter()))
        If session IsNot Nothing Then SessionState.SessionStateUtility.AddHttpSessionStateToContext(context, session)
        Dim globs As New SILGlobals()
        globs.InitGlobals(context.Request, context.Response, context.Session, Nothing)
        If licensed Then GetType(SILGlobals).GetProperty("objUtility").SetValue(globs, New LicensedForTest(globs))
        Dim m As New SILMachine()
        GetType(SILMachine).GetField("siGlobs", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(m, globs)
        m.MachineMain()
        Dim doc As New XmlDocument()
        doc.LoadXml(m.XMLResult)
        Return doc
    End Function

    ''' <summary>The test's own globals on the server database, as a tool makes them.</summary>
    Public Function Globals() As SILGlobals
        Dim g As New SILGlobals("WebAppTests")
        g.InitGlobals(CType(Nothing, ValvoVex.DMZ.Core.ILogger))
        g.InitVariables(False)
        Return g
    End Function

    ' A value of the server database, or a change to it (the test's own SQL).
    Public Function Db(sql As String) As String
        Dim g = MachinePayload.Globals()
        Try
            If sql.StartsWith("SELECT") Then Return g.objWrap.GetValue(sql, "V")
            Assert.True(g.objWrap.DoUpdateQuery(sql, Nothing))
            Return ""
        Finally
            g.CleanupVariables()
        End Try
    End Function
End Module

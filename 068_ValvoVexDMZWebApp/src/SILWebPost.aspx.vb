Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application
Imports ValvoVex.DMZ.Crosscutting
Imports ValvoVex.DMZ.ClassLib

Public Class SILWebPost

  Private siGlobs As SILGlobals
  Private objTran As T_Webpost2XML
  Private MyXML, MyPath, TempName, TempValue As String
  Private TempInstID, TempFolderID, TempFolderName As String
  Private TempAddFolderIDs, TempAddFolderNames, TempEmail, TempLanguage As String
  Private PrimaryFolderID As String = String.Empty
  Private DestFolderIDs As New ArrayList
  Private UserName As String
  Private TrackingID As Integer
  Private MySQL As String
  Private Audited As Boolean
  Private ReferURL, ReferIP, PostIP, PostAgent, AppName, FuncName, FuncFrag As String
  Private FuncError, ErrorString As String
  Private boolTemp As Boolean
  Private MyHTML As String
  Private errcode As Integer = 0 'Error code value taken from errcodes.xml
  Private AgentBrand, AgentVersion, Comment, FileSize, OrigFileName As String
  Private OSBrand, OSVersion, MySubject, MyMessage, MyFileText As String
  Private MyResponseTime, MyResponsePath As String
  Private AddFolders As Boolean


  '-----------------------------------------------------------------------------------------------------
  Public Function ProcessPost() As Integer

    Dim NewFolderNote As String

    AppName = "webpost.aspx:"
    FuncName = AppName & "Main:"
    FuncError = 40 'OK

    MySQL = "SELECT ID FROM institutions WHERE DefaultInst = '1'"
    TempInstID = siGlobs.objWrap.GetValue(MySQL, "", False)
    If TempInstID = "" Or InStr(TempInstID, "ERROR") > 0 Then
      TempInstID = "0"
    End If
    ReferURL = siGlobs.MyRequest.ServerVariables("HTTP_REFERER")
    ReferURL = SILUtility.XHTMLClean(ReferURL, True) ' Issue 24802: This value did not appear to be used in a manner liable to cause any XSS problem, but cleaning it up.
    ReferIP = siGlobs.MyRequest.ServerVariables("HTTP_REFERER")
    PostIP = siGlobs.objUser.IPAddress
    PostAgent = siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT")
    PostAgent = SILUtility.XHTMLClean(PostAgent, True) ' Issue 24802: Browser user agent is a possible avenue of attack if not cleaned. Clean it up.
    siGlobs.objDebug.Log(60, FuncName & "Referrer is " & ReferIP)
    For i As Integer = 0 To siGlobs.MyRequest.QueryString.Count - 1
      TempName = siGlobs.MyRequest.QueryString.GetKey(i)
      If TempName.StartsWith("silock:") Or TempName.StartsWith("valvovex_") Then

        TempValue = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get(TempName), True)
        siGlobs.objDebug.Log(60, FuncName & "MyRequest.QueryString(" & TempName & ")=" & TempValue)
        Select Case LCase(Mid(TempName, TempName.IndexOfAny({":"c, "_"c}) + 2))
          Case "instid", "orgid"
            TempInstID = TempValue
          Case "foldername"
            TempFolderName = TempValue
          Case "folderid"
            TempFolderID = TempValue
          Case "email"
            TempEmail = TempValue
          Case "language"
            TempLanguage = TempValue
          Case "additionfolderids"
            TempAddFolderIDs = TempValue
          Case "additionalfoldernames"
            TempAddFolderNames = TempValue
        End Select
      End If
    Next
    For i As Integer = 0 To siGlobs.MyRequest.Form.Count - 1
      TempName = siGlobs.MyRequest.Form.GetKey(i)
      ' SysAdmin004610: NOTE: This look for valvovex_ values in the posted form.
      ' This code was added long ago, because we feared people might want to post OFF site and could not
      ' include form fields with special characters or quotes in the name. However, nobody was ever able to 
      ' figure out how to accomplish offsite posting, so no one has ever posted a form with a silock: or valvovex_ 
      ' field. Therefore, all this code should be removed.
      If TempName.StartsWith("silock:") Or TempName.StartsWith("valvovex_") Then

        TempValue = SILUtility.XHTMLClean(siGlobs.MyRequest.Form.Get(TempName), True)
        siGlobs.objDebug.Log(60, FuncName & "MyRequest.Form(" & TempName & ")=" & TempValue)
        Select Case LCase(Mid(TempName, TempName.IndexOfAny({":"c, "_"c}) + 2))
          Case "instid", "orgid"
            TempInstID = TempValue
          Case "foldername"
            TempFolderName = TempValue
          Case "folderid"
            TempFolderID = TempValue
          Case "email"
            TempEmail = TempValue
          Case "language"
            TempLanguage = TempValue
          Case "additionfolderids"
            TempAddFolderIDs = TempValue
          Case "additionalfoldernames"
            TempAddFolderNames = TempValue
        End Select
      End If
    Next
    siGlobs.objDebug.Log(60, FuncName & "Parameters:" _
                  & "ReferURL=" & ReferURL _
                  & " ReferIP=" & ReferIP _
                  & " PostIP=" & PostIP _
                  & " PostAgent=" & PostAgent _
                  & " InstID=" & TempInstID _
                  & " FolderName=" & TempFolderName _
                  & " FolderID=" & TempFolderID _
                  & " ")

    If TempInstID = "" Then TempInstID = "0"
    If Not IsNumeric(TempInstID) Then TempInstID = "0"
    If TempInstID = "0" Or TempInstID = "" Then
      siGlobs.objUser.ActAsAnonymous()
      ErrorString = "Invalid or blank Inst ID: '" & TempInstID & "'"
      siGlobs.objDebug.Log(30, FuncName & FuncFrag & "User did not provide InstID value")
      FuncError = siGlobs.objUtility.WorseOf(FuncError, 30)

    Else
      If TempLanguage <> "" Then
        Dim InstMultiLangList As String
        InstMultiLangList = siGlobs.objWrap.GetValue("SELECT LangsOrgAllowed FROM Institutions WHERE ID='" & TempInstID & "';", "LangsOrgAllowed", False)
        If siGlobs.objUtility.ItemIsInString(InstMultiLangList, ","c, TempLanguage) Then
          siGlobs.objI11N.SetLang(TempLanguage)
        End If
      End If
      siGlobs.objUser.ActAsAnonymousInInst(CInt(TempInstID))

      If isAllowedIP(PostIP) Then
        If siGlobs.objUser.InstID > 0 Then
          UserName = siGlobs.objUser.Username

          'Get WebForms ID
          Dim WEBFORMID As String = siGlobs.objWrap.GetValue("SELECT ID FROM folders WHERE FolderType=119 AND InstID='" & TempInstID & "'", "", False)

          '--- Verify Account, Organization, Folder, and User ownerships
          If TempFolderID <> "" Then
            FuncFrag = FuncName & "Verifying Folder ID (" & TempFolderID & "):"

            If IsNumeric(TempFolderID) AndAlso siGlobs.objWrap.Exists("SELECT 1 FROM Folders WHERE ID='" & TempFolderID & "' AND FolderType='19' AND InstID='" & TempInstID & "';", False) = True Then
              siGlobs.objDebug.Log(60, FuncFrag & "OK, ID is Valid")
            Else
              errcode = 2056
              ErrorString = "Invalid Folder ID: " & TempFolderID
              siGlobs.objDebug.Log(20, FuncFrag & "Failed")
              TempFolderID = ""
              FuncError = siGlobs.objUtility.WorseOf(FuncError, 20)
            End If
          Else
            FuncFrag = FuncName & "Processing Folder Name '" & TempFolderName & "': "

            If TempFolderName <> "" Then

              TempFolderID = siGlobs.objWrap.GetValue("SELECT ID FROM Folders WHERE Name='" & Replace(TempFolderName, "'", "''") & "' AND FolderType='19' AND InstID='" & TempInstID & "';", "ID", False)
              If TempFolderID = "" Then
                If AddFolders Then
                  NewFolderNote = "WebPost folder created automatically for a new web form at " & ReferURL

                  TempFolderID = siGlobs.objEngine.folderEngine.FolderAdd(TempFolderName, 0, 19, 5, "", NewFolderNote, True, WEBFORMID, True, False, False, 2, False)
                  If TempFolderID = 0 Then
                    errcode = siGlobs.objEngine.ErrorCode
                    ErrorString = "Unable to create folder " & TempFolderName & ": " & siGlobs.objEngine.ErrorDescription
                    siGlobs.objDebug.Log(30, FuncFrag & ErrorString)
                    FuncError = 20 '20 = Application Error
                  Else
                    siGlobs.objDebug.Log(50, FuncFrag & "Created folder ID " & TempFolderID & " for name " & TempFolderName)
                  End If

                Else
                  FuncError = 30
                  errcode = 2020
                  ErrorString = "This host is not allowed to auto-create folder '" & TempFolderName & "'."
                End If
              End If
            Else
              '--- Error: FolderName Not Provided
              errcode = 2100
              ErrorString = "Invalid Folder Name, cannot be blank."
              siGlobs.objDebug.Log(20, FuncFrag & "Failed")
              FuncError = siGlobs.objUtility.WorseOf(FuncError, 30)
            End If
          End If

          If siGlobs.objUtility.IsWorseThan(FuncError, 40) = False Then
            PrimaryFolderID = TempFolderID
            DestFolderIDs.Add(PrimaryFolderID)
            If TempAddFolderIDs <> "" Then
              For Each TempFolderID In Split(TempAddFolderIDs, ";")
                FuncFrag = FuncName & "Verifying Additional Folder ID (" & TempFolderID & "):"
                If IsNumeric(TempFolderID) AndAlso siGlobs.objWrap.Exists("SELECT 1 FROM Folders WHERE ID='" & TempFolderID & "' AND FolderType='19' AND InstID='" & TempInstID & "';", False) = True Then
                  siGlobs.objDebug.Log(60, FuncFrag & "OK, ID is Valid")
                  DestFolderIDs.Add(TempFolderID)
                Else
                  siGlobs.objDebug.Log(20, FuncFrag & "Failed")
                End If
              Next
            ElseIf TempAddFolderNames <> "" Then
              For Each TempFolderName In Split(TempAddFolderNames, ";")
                FuncFrag = FuncName & "Processing Additional Folder Name '" & TempFolderName & "': "
                If TempFolderName <> "" Then

                  TempFolderID = siGlobs.objWrap.GetValue("SELECT ID FROM Folders WHERE Name='" & Replace(TempFolderName, "'", "''") & "' AND FolderType='19' AND InstID='" & TempInstID & "';", "ID", False)
                  If TempFolderID = "" Then
                    If AddFolders Then

                      '--- Create New Folder With Name TempFolderName
                      NewFolderNote = "WebPost folder created automatically for a new web form at " & ReferURL

                      ' BUG 38841: CreatedBy (last argument) was zero, leaving created_by column in database empty.
                      TempFolderID = siGlobs.objEngine.folderEngine.FolderAdd(TempFolderName, 0, 19, 5, "", NewFolderNote, True, WEBFORMID, True, False, False, 2, False)
                      If TempFolderID = 0 Then
                        ErrorString = "Unable to create folder " & TempFolderName & ": " & siGlobs.objEngine.ErrorDescription
                        siGlobs.objDebug.Log(30, FuncFrag & ErrorString)
                      Else
                        DestFolderIDs.Add(TempFolderID)
                        siGlobs.objDebug.Log(50, FuncFrag & "Created folder ID " & TempFolderID & " for name " & TempFolderName)
                      End If

                    Else
                      ErrorString = "This host is not allowed to auto-create folders."
                      siGlobs.objDebug.Log(30, FuncFrag & ErrorString)

                    End If
                  Else
                    DestFolderIDs.Add(TempFolderID)
                    siGlobs.objDebug.Log(60, FuncFrag & "OK")
                  End If
                Else
                  '--- Error: FolderName Not Provided
                  ErrorString = "Invalid Folder Name, cannot be blank."
                  siGlobs.objDebug.Log(20, FuncFrag & "Failed")
                End If
              Next
            End If
          End If 'FuncError <= 30

          If siGlobs.objUtility.IsWorseThan(FuncError, 40) = False Then

            '--- Translate WebForm XML to ValvoVex XML
            FuncFrag = FuncName & "Translate WebForm:"
            If DestFolderIDs.Count Then
              objTran = New T_Webpost2XML(siGlobs)

              If objTran.Translate = ErrNum.NoErr Then 'OK
                MyFileText = objTran.BufferOut

                siGlobs.objDebug.LogLarge(60, "Translated XML: " & MyFileText)

                '--- Now that we are transformed to proper ValvoVex XML, make sure it is well-formed before we Save/Add users.
                'Load & Validate the converted XML
                Dim xdoc As System.Xml.XmlDocument
                Try
                  xdoc = ValvoVex.DMZ.Core.Xml.GetSafeNonValidatingXmlDocumentFromString(SILUtility.MakeTag("root", MyFileText))
                Catch ex As System.Xml.XmlException
                  xdoc = Nothing
                  ErrorString = "Could Not Translate Web Form To Valid XML: " & ex.Message
                  siGlobs.objDebug.Log(30, FuncFrag & "Failed, Problem Occurred During Translation:")
                  siGlobs.objDebug.Log(30, ex.Message & vbCrLf & ex.StackTrace)
                  FuncError = siGlobs.objUtility.WorseOf(FuncError, 20)
                End Try

                If xdoc IsNot Nothing Then

                  FileSize = Len(MyFileText)
                  Dim FileMD5 As String = siGlobs.objCrypt.DMZHashOfString(objTran.BufferOut)

                  If Not (FileMD5 = siGlobs.objSession.GetValue("MyPostHash") And Join(DestFolderIDs.ToArray, "") = siGlobs.objSession.GetValue("MyPostFolderIDs")) Then
                    siGlobs.objUtility.DetectBrowser(PostAgent, AgentBrand, AgentVersion, OSBrand, OSVersion, False)
                    For Each FolderID As String In DestFolderIDs
                      Dim MyFileID As Integer
                      '35936: changed FileSaveBuffer call args to pass isWebFiles part of SQL insert field list.
                      Dim SaveError As Integer = siGlobs.objEngine.fileEngine.FileSaveBuffer(Int32.Parse(FolderID), AgentBrand, AgentVersion, 5, _
                                                                              4, Comment, CLng(FileSize), OrigFileName, PostIP, objTran.BufferOut, MyFileID, False, False)

                      If FolderID = PrimaryFolderID Then
                        FuncError = SaveError
                        ErrorString = siGlobs.objEngine.ErrorDescription
                      End If
                      Audited = True


                      If SaveError = 40 Then 'OK
                        siGlobs.objSession.SetValue("MyPostHash", FileMD5)
                        siGlobs.objSession.SetValue("MyPostFolderIDs", Join(DestFolderIDs.ToArray, ""))
                        siGlobs.objDebug.Log(40, FuncName & "Posted Web Form in Folder (FileID=" & MyFileID & " FolderID=" & FolderID & " InstID=" & TempInstID & ")")
                        Dim objShare As New SILFolder
                        objShare.RepopGivenFolder(siGlobs.objWrap, CInt(FolderID), -1)
                        If FolderID = PrimaryFolderID Then
                          TrackingID = MyFileID
                          MyResponseTime = objShare.ResponseTime

                          If objShare.ResponseType = 0 Then MyResponseTime = 0 'None is the same as Web Select (0)

                          MyResponsePath = objShare.ResponsePath
                          MySubject = ProcessMessage(siGlobs.objUtility.GetSubstrForLang(objShare.ResponseSubject), MyFileText)
                          MySubject = ConvertNBSP(MySubject)
                          MyMessage = ProcessMessage(siGlobs.objUtility.GetSubstrForLang(objShare.ResponseText), MyFileText)
                          MyMessage = ConvertNBSP(MyMessage)
                          siGlobs.objEngine.folderEngine.FolderSendImmediateNewWebPostNotes(FolderID, MyFileID, TempEmail, objTran.BufferOut, siGlobs.objUtility.NonWebFormat(MySubject, True), siGlobs.objUtility.NonWebFormat(MyMessage, True), True)
                        Else
                          siGlobs.objEngine.folderEngine.FolderSendImmediateNewWebPostNotes(FolderID, MyFileID, TempEmail, objTran.BufferOut, "", "", False)
                        End If
                        objShare = Nothing
                      End If
                    Next
                  Else
                    ErrorString = "Double Post Rejected"
                    siGlobs.objDebug.Log(60, FuncFrag & "Failed, double post detected and rejected")
                    FuncError = 20
                  End If

                End If 'xdoc IsNot Nothing

              Else
                ErrorString = "Could Not Translate Web Form To XML"
                siGlobs.objDebug.Log(30, FuncFrag & "Failed, Problem Occurred During Translation")
                FuncError = siGlobs.objUtility.WorseOf(FuncError, 20)
              End If
              objTran = Nothing
            Else
              ErrorString = "No valid folders specified"
              siGlobs.objDebug.Log(30, FuncFrag & "Failed, No valid folders specified")
              FuncError = siGlobs.objUtility.WorseOf(FuncError, 20)
            End If
          End If 'FuncError <= 30

        Else
          siGlobs.objUser.ActAsAnonymous()
          ErrorString = "Invalid Inst ID: '" & TempInstID & "'"
          siGlobs.objDebug.Log(30, FuncFrag & "User did not provide InstID value")
          FuncError = siGlobs.objUtility.WorseOf(FuncError, 30)
        End If
      Else
        ErrorString = "Not allowing webposts from host " & PostIP
        FuncError = siGlobs.objUtility.WorseOf(FuncError, 30)
      End If
    End If

    Select Case FuncError
      Case 30
        siGlobs.objDebug.Log(30, FuncName & "Failed Due to User Error (" & _
                              ErrorString & ")")
      Case 20
        siGlobs.objDebug.Log(20, FuncName & "Failed Due to Application Error (" & _
                              ErrorString & ")")
      Case 10
        siGlobs.objDebug.Log(20, FuncName & "Failed and Corrupted Data (" & _
                              ErrorString & ")")
    End Select

    If Audited = False Then

      If ErrorString = "" And SILUtility.isValidEmail(TempEmail, True) Then
        ErrorString = "Sent email siGlobs.MyResponse to '" & TempEmail & "'."
      End If

      'LogAuditLong(Action,InstID,Uname,FileID,FolderPath,FileSize,OrgFileName,FileCTime,CommentFromEndUser,EndUserIPAddress,errcode)
      'issue 3516 follow on injection issues
      ' add siGlobs.objWrap.GetValue to return the Folder Path in low overhead Framework call
      siGlobs.objEngine.LogAuditLong(AuditLogActions.File.WebPosted, TempInstID, "Anonymous", PrimaryFolderID, siGlobs.objWrap.GetValue("SELECT FolderPath" _
                                    & " FROM Folders" _
                                    & " WHERE ID='" & PrimaryFolderID & "'", "", False), "0", "", "", "", PostIP, errcode, "", OrigFileName, "", "", ErrorString, "", "", "", 0, "", "", "", "")

    End If
    Return FuncError
  End Function

  Public Function ProcessMessage(ByRef MsgSpec As String, ByRef MsgContents As String) As String

    Dim MsgXML, MsgXSL, MsgNewSpec, MyString As String

    If MsgSpec Is Nothing Then
      MyString = siGlobs.objI11N.GetMsg(80000)

    Else
      If Trim(MsgSpec) = "" Then
        MyString = siGlobs.objI11N.GetMsg(80000)
      Else
        MyString = MsgSpec
      End If
    End If

    MsgXML = "<X>" & MsgContents _
           & "<time>" & Now & "</time>" _
           & SILUtility.MakeTag("trackingid", CStr(TrackingID)) _
           & SILUtility.MakeTag("instname", siGlobs.objUser.InstName) _
           & SILUtility.MakeTag("orgname", siGlobs.objUser.InstName) _
           & "</X>"
    MsgNewSpec = ConvertSpecToXSL(MyString)
    MsgXSL = siGlobs.objUtility.XMerge2(MsgXML, MsgNewSpec)
    MsgXSL = siGlobs.objUtility.StripXMLHead(MsgXSL)
    Return siGlobs.objUtility.ExpandKruftTags(MsgXSL, True)
  End Function

  Public Function ConvertSpecToXSL(ByVal MsgSpec As String) As String
    Dim MyNewSpec As String = String.Empty
    Dim MyTagName As String = String.Empty
    Dim InTag As String
    Dim MyLen As String
    Dim TempChar As String
    Dim MyBack As String

    InTag = CStr(False)
    MyLen = CStr(Len(MsgSpec))
    For CharCount As Integer = 1 To CInt(MyLen)
      TempChar = Mid$(MsgSpec, CharCount, 1)
      Select Case TempChar
        Case "["
          InTag = CStr(True)
          MyTagName = ""
        Case "]"
          InTag = CStr(False)
          If LCase(MyTagName) = "p" Then
            MyNewSpec = MyNewSpec & "###P###"
          Else
            MyNewSpec = MyNewSpec & "<xsl:value-of select='/*/" & LCase(MyTagName) & "'/>"
          End If
        Case " "
          'Space that is not directly between tags, that is not at the start or end of the
          'Body string and that is not inside a Tag will be encoded as Hard Space
          If CharCount > 1 And CharCount < CDbl(MyLen) And InTag = False Then
            MyBack = Mid$(MsgSpec, CharCount - 1, 1)
            If MyBack = "]" Then
              MyNewSpec = MyNewSpec & "&#160;" 'HardSpace
            Else
              MyNewSpec = MyNewSpec & TempChar
            End If
          Else
            MyNewSpec = MyNewSpec & TempChar
          End If
        Case Chr(13)
          MyNewSpec = MyNewSpec & "###BR###"
        Case Else
          If InTag = True Then
            MyTagName = MyTagName & TempChar
          Else
            MyNewSpec = MyNewSpec & TempChar
          End If
      End Select
    Next
    'RFC#3609 -- Modify root tag to be prefixed with "xsl:" to establish proper namespace
    Dim MyRoot As String = "http://www.w3.org/1999/XSL/Transform' version='1.0"
    ' BUG# 27431 -- Delay prepending "version and standalone tag until after ConvertSpecToXSL has processed, otherwise the
    ' LCase() MID() and LEN() functions later in subroutine convert "version" to "Version" and "standalone" to "Standalone".
    'RFC#3609 -- Modify root tag to be prefixed with "xsl:" to establish proper namespace
    MyNewSpec = "<?xml version='1.0' standalone='yes'?>" & vbCrLf & "<xsl:stylesheet xmlns:xsl='" & MyRoot & "'>" & vbCrLf & "<xsl:template match='/'>" & MyNewSpec & "</xsl:template></xsl:stylesheet>"
    Return MyNewSpec

  End Function

  Public Function ConvertNBSP(ByRef MyString As String) As String
    Dim MyStart As String = MyString
    Dim MyTest As String = CStr(InStr(LCase(MyStart), "&nbsp"))
    Do While CDbl(MyTest) > 0
      MyStart = Mid(MyStart, 1, CDbl(MyTest) - 1) & " " & Mid(MyStart, CDbl(MyTest) + 6)
      MyTest = CStr(InStr(LCase(MyStart), "&nbsp"))
    Loop
    ConvertNBSP = MyStart
  End Function

  '***Issue 3456. Add check for allowed IP for webpost
  Private Function isAllowedIP(ByRef MyIP As String) As Boolean
    'SysAdmin007128 RFC3283
    'In the Check for permitted IP address (ie: no rules means give default)
    'The webpost version of this code MUST return something to know if it is allowed to do webposts from this IP
    'How this works:
    '1- Do a lookup of all rules for the InstID. Order them by lowest to highest Priority. Get the CURRENT IP.

    Dim TestIP As String
    Dim rstMain As ADORecordset = Nothing
    Dim MainSQL As String
    'Assume no rule so allow it
    isAllowedIP = True

    '2- For each record in the recordset from SQL query in 1:
    'a-   if the IP address is in the "Host" field of the record:
    'b-   If the "Rule" field is 0, ERROR OUT
    'c-   If the "Rule" field is 1, go out and do the webposting
    'd-   (note that Rule 2 results in webposting with auto add folders)
    '3- If no record was "found" as a result of all these tests, assume Rule 1 exists and go do the webposting
    TestIP = siGlobs.objSNIUtil.ReverseIPLookup(MyIP)
    If TestIP Is Nothing Then
      TestIP = ""
    End If

    'be as precise as possbile
    'We need to INCLUDE any records where they are not a network
    'and they are a network
    MainSQL = "SELECT * FROM hostpermits WHERE InstID='" & TempInstID _
              & "' AND PermitID='1" _
              & "' ORDER BY PRIORITY ASC"

    siGlobs.objWrap.DoReadQuery(MainSQL, rstMain, False, True)

    If rstMain.EOF = False Then
      Do While (rstMain.EOF = False)
        If siGlobs.objUtility.isIPincluded(MyIP, Trim(rstMain.Item("Host").Value)) = True _
            Or (TestIP <> "" _
            And siGlobs.objUtility.isHostnameIncluded(TestIP, Trim(rstMain.Item("Host").Value)) = True) Then
          Dim ruleID = rstMain.Item("Rule").Value
          If ruleID = 2 Then
            '2      Webpost hosts which are allowed with folder(s) creation.
            siGlobs.objDebug.Log(60, "isAllowedIP: Found Allow (add folders) rule for host " & TestIP & " (" & MyIP & "), ALLOWWITHFOLDERS")
            AddFolders = True
            Exit Do
          ElseIf ruleID = 1 Then
            '1      Allow Access to the ValvoVex server.
            siGlobs.objDebug.Log(60, "isAllowedIP: Found Allow rule for host " & TestIP & " (" & MyIP & "), ALLOW")
            Exit Do
          ElseIf ruleID = 0 Then
            '0      Reject the host
            siGlobs.objDebug.Log(60, "isAllowedIP: Found Deny rule for host " & TestIP & " (" & MyIP & "), DENY")
            isAllowedIP = False
            Exit Do
          End If
        End If
        rstMain.MoveNext()
      Loop
      rstMain.CleanUp()
      'If you pass through and no rule returned, we need to say permit
      siGlobs.objDebug.Log(60, "isAllowedIP: Found no rules applying to host " & TestIP & " (" & MyIP & "), default is ALLOW")
    Else
      siGlobs.objDebug.Log(60, "isAllowedIP: Found no rules for InstID " & TempInstID & ", default is ALLOW")
    End If
  End Function

  Public Sub Main(ByRef parmRequest As System.Web.HttpRequest, ByRef parmResponse As System.Web.HttpResponse, _
                    ByRef parmSession As System.Web.SessionState.HttpSessionState, _
                    ByRef parmApplicationState As System.Web.HttpApplicationState)

    'NEW GOLDEN ERA OF Hi Performance Code

    siGlobs = New ValvoVex.DMZ.ClassLib.SILGlobals
    siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
    siGlobs.InitVariables(True)

    FuncError = ProcessPost()
    Select Case FuncError
      Case 40
        'Respond with user-specified ResponsePath and populate webform.xml and webform.xsl for display to user.
        MySQL = "SELECT ResponsePath FROM Folders WHERE ID='" & PrimaryFolderID & "';"
        Dim MyPath As String = siGlobs.objUtility.GetSubstrForLang(siGlobs.objWrap.GetValue(MySQL, "", False))
        If Trim(MyPath) = "" Or MyPath Is Nothing Then
          MySQL = "SELECT FormResponsePath FROM Institutions WHERE ID='" & CStr(siGlobs.objUser.InstID) & "';"
          MyPath = siGlobs.objUtility.GetSubstrForLang(siGlobs.objWrap.GetValue(MySQL, "", False))
        End If

        If MyResponseTime = "0" Then
          siGlobs.MyResponse.Redirect(MyPath)
          'TT21963: End Write stops processing the page but outputs buffered data. End response stops processing the page, throws away buffered data and raises ThreadAbortException.
          '         The latter behavior leaves this code behind as garbage.  So, we go back to Write and End()
          siGlobs.MyResponse.End()
        End If

        MyXML = MyXML & SILUtility.MakeTag("ResponsePath", MyPath)

        If InStr(MyMessage, "/>") > 0 Then
          MyXML = MyXML & SILUtility.MakeTag("Message", "###MyMessage###")
        Else
          MyXML = MyXML & SILUtility.MakeTag("Message", MyMessage)
        End If
        MyXML = MyXML & SILUtility.MakeTag("ResponseTime", MyResponseTime) _
              & SILUtility.MakeTag("TrackingID", CStr(TrackingID)) _
              & SILUtility.MakeTag("FolderID", PrimaryFolderID)

        If siGlobs.objEngine.folderEngine.FolderBannerExists(CInt(PrimaryFolderID)) Then
          MyXML = MyXML & SILUtility.MakeTag("FolderBanner", siGlobs.objEngine.folderEngine.FolderBannerPath(CInt(PrimaryFolderID)))
        Else
          MyXML = MyXML & SILUtility.MakeTag("FolderBanner", "0")
        End If

        'used for sort part of header
        MyXML = MyXML & SILUtility.MakeTag("InstStylesheet", siGlobs.objUser.InstStylesheetFile)
        MyXML = MyXML & siGlobs.objUser.XMLIdentity("")

        MyXML = SILUtility.MakeTag("Worksheet", MyXML)
        MyHTML = siGlobs.objUtility.XMerge(MyXML, "webpost25.xsl")
        If InStr(MyMessage, "/>") > 0 Then
          ' This outputs HTML so it doesn't need encoding
          MyHTML = Replace(MyHTML, "###MyMessage###", MyMessage)
        End If

      Case 30
        MyMessage = "A user error occurred while accepting this file: " & ErrorString
        MyXML = siGlobs.objUser.XMLIdentity("") & SILUtility.MakeTag("Message", MyMessage)
        MyXML = SILUtility.MakeTag("Worksheet", MyXML)
        MyHTML = siGlobs.objUtility.XMerge(MyXML, "webposterror25.xsl")

      Case 20
        MyMessage = "An internal error occurred while accepting this file: " & ErrorString
        MyXML = siGlobs.objUser.XMLIdentity("") & SILUtility.MakeTag("Message", MyMessage)
        MyXML = SILUtility.MakeTag("Worksheet", MyXML)
        MyHTML = siGlobs.objUtility.XMerge(MyXML, "webposterror25.xsl")

      Case 10
        MyMessage = "A severe internal error occurred while accepting this file: " _
          & ErrorString
        MyXML = siGlobs.objUser.XMLIdentity("") & SILUtility.MakeTag("Message", MyMessage)
        MyXML = SILUtility.MakeTag("Worksheet", MyXML)
        MyHTML = siGlobs.objUtility.XMerge(MyXML, "webposterror25.xsl")
    End Select

    siGlobs.CleanupVariables()
    siGlobs.MyResponse.Write(MyHTML)

  End Sub

End Class

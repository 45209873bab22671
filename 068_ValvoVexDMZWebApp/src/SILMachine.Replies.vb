Imports System.IO
Imports System.Text
Imports System.Xml
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application.Contracts
Imports ValvoVex.DMZ.Crosscutting.Contracts

Partial Public Class SILMachine

#Region "Variables"

#End Region


    Public Function MakeXMLReplySkeleton _
    (ByVal MyErrCode As String, ByRef MyErrDesc As String) As XmlDocument

        Dim outXMLdoc As New XmlDocument
        Dim newNode As XmlElement
        Dim siRoot As XmlElement


        'Build <?xml version="1.0" encoding="whatever" ?> thing
        Dim xmlDeclare As XmlNode
        xmlDeclare = outXMLdoc.CreateXmlDeclaration("1.0", OutputEncoding.WebName, Nothing)
        ' DocumentElement is still Nothing here, so the declaration is simply added first; it must
        ' go in before the root so it heads the output.
        outXMLdoc.InsertBefore(xmlDeclare, outXMLdoc.DocumentElement)

        'start with the root of the document
        siRoot = outXMLdoc.CreateElement("siLockResponse")
        outXMLdoc.AppendChild(siRoot)

        ' <ErrorCode></ErrorCode>
        newNode = outXMLdoc.CreateElement("ErrorCode")
        newNode.InnerText = MyErrCode
        siRoot.AppendChild(newNode)

        ' <ErrorDescription></ErrorDescription>
        newNode = outXMLdoc.CreateElement("ErrorDescription")
        newNode.InnerText = MyErrDesc
        siRoot.AppendChild(newNode)


        Return outXMLdoc
    End Function

    Public Function MakeEmptyXMLReply(ByVal MyErrCode As String, ByVal MyErrDesc As String) As String
        'Made to avoid the ampersand handling done in MakeXMLReplySkeleton, and returns a String not a XMLDoc

        Dim sbXML As New StringBuilder()

        ' The encoding named in the declaration must match OutputEncoding, since the reply is
        ' written with that encoding.
        sbXML.Append("<?xml version=""1.0"" encoding=""" & OutputEncoding.WebName & """?>" & vbCrLf)
        sbXML.Append("<siLockResponse>")
        sbXML.Append("<ErrorCode>" & MyErrCode & "</ErrorCode>")
        ' This reply is assembled as raw text rather than through XmlDocument, so the description
        ' passes through XHTMLClean before it is embedded.
        sbXML.Append("<ErrorDescription>" & SILUtility.XHTMLClean(MyErrDesc, True) & "</ErrorDescription>")
        sbXML.Append("</siLockResponse>")

        Return sbXML.ToString

    End Function

    Public Function BundleDownloadMachine(ByRef FileID() As String, ByVal FileIDSize As Integer, ByVal MyFormat As String) As XmlDocument
        siGlobs.objDebug.Log(40, "BundleDownloadMachine: Start, FileIDSize=" & CStr(FileIDSize))
        Dim OldTimeout As Integer
        Dim NewTimeout As Integer
        'RAPIDS: Rapid Response.  Try to respond
        ' preserve setting for later restore
        OldTimeout = siGlobs.objEngine.DBTimeout
        NewTimeout = Rapid_SIL_Dialog_DBTimeout
        ' The timeout is only ever raised here, never lowered, and the old value is restored
        ' before returning.
        If NewTimeout > OldTimeout Then
            'only set if we are relaxing a constraint
            siGlobs.objEngine.DBTimeout = NewTimeout
        End If

        Dim myFileContents As String = String.Empty
        Dim myOutXMLdoc As XmlDocument


        'Create Bundle downloadee
        Dim dblMyFormat As Double
        Dim bSuccess As Boolean
        Dim MyDebugLevel As Integer = 40
        Try
        ' CDbl throws on a non-numeric format, so the request fails before any file is read.
        dblMyFormat = CDbl(MyFormat)

        bSuccess = siGlobs.objEngine.fileEngine.FileINLISTReadBuffer(FileID, FileIDSize, MyFormat, siGlobs.AgentBrand, siGlobs.AgentVersion, RemoteIP, myFileContents)

        ' This only sets the level of the closing "End" log line: 40 on success, 20 on failure.
        If bSuccess Then
            MyDebugLevel = 40
        Else
            MyDebugLevel = 20
        End If
        siGlobs.objDebug.Log(40, "BundleDownloadMachine: Done with FileINLISTReadBuffer")


        myOutXMLdoc = MakeXMLReplySkeleton(CStr(siGlobs.objEngine.ErrorCode), _
                                            siGlobs.objEngine.ErrorDescription)
        siGlobs.objDebug.Log(40, "BundleDownloadMachine: Done with MakeXMLReplySkeleton; siGlobs.objEngine.ErrorCode=" & CStr(siGlobs.objEngine.ErrorCode))

        ' The payload is added only when the engine's ErrorCode is 0, whatever bSuccess says;
        ' otherwise the reply carries just the code and the description.
        If siGlobs.objEngine.ErrorCode = 0 Then
            Dim D1ContentRoot As XmlElement = myOutXMLdoc.DocumentElement
            Dim D1ContentElement1 As XmlElement = myOutXMLdoc.CreateElement("Payload")
            D1ContentRoot.AppendChild(D1ContentElement1)

            Dim D1ContentElement2 As XmlElement = myOutXMLdoc.CreateElement("FileContents")
            ' The dt prefix is declared so that the base64 marker is written as dt:dt, as in the
            ' sample reply below.
            D1ContentElement2.SetAttribute("xmlns:dt", "urn:schemas-microsoft-com:datatypes")
            D1ContentElement2.SetAttribute("dt", "urn:schemas-microsoft-com:datatypes", "bin.base64")
            D1ContentElement2.InnerText = SILUtility.MakeBase64String(myFileContents)
            D1ContentElement1.AppendChild(D1ContentElement2)
        End If

        Finally
        'Reset timeout
        siGlobs.objEngine.DBTimeout = OldTimeout
        End Try

        'BundleDownloadMachine XML Message looks like:
        '<?xml version="1.0" encoding="ISO-8859-1"?>
        '<siLockResponse>
        '   <ErrorCode>0</ErrorCode>
        '   <ErrorDescription>Success</ErrorDescription>		
        '   <Payload>
        '      <FileContents dt:dt="bin.base64">
        '         Base64 data
        '      </FileContents>
        '   </Payload>
        '	
        '</siLockResponse>


        siGlobs.objDebug.Log(MyDebugLevel, "BundleDownloadMachine: End")
        Return myOutXMLdoc

    End Function

    Public Function FileDownloadMachine(ByVal FileID As String, ByRef MyFormat As String) As XmlDocument
        Dim myFileContents As String = String.Empty
        Dim THEFILE As Boolean
        Dim MyContentID As String = String.Empty
        Dim myOutXMLdoc As XmlDocument


        ' THEFILE is True only when the numeric format equals 31; a non-numeric format throws.
        THEFILE = (0 + CDbl(MyFormat)) = 31
        Dim bSuccess As Boolean
        bSuccess = True

        'batch load the file
        Dim myFile As New ValvoVex.DMZ.ClassLib.SILFile
        ' The file must be loaded first, because its MiscBitField selects the charset used to read
        ' the contents.
        myFile.RepopGivenFile(siGlobs, FileID)
        Dim charset As Encoding = siGlobs.objUtility.MiscBitFieldToCharset(myFile.MiscBitField)

        siGlobs.objEngine.fileEngine.FileReadRaw(FileID, siGlobs.AgentBrand, siGlobs.AgentVersion, RemoteIP, MyContentID, THEFILE, charset, myFileContents, bSuccess, -1)

        myOutXMLdoc = MakeXMLReplySkeleton(CStr(siGlobs.objEngine.ErrorCode), _
                                            siGlobs.objEngine.ErrorDescription)
        ' As with bundles, the engine's ErrorCode alone decides whether the payload is attached.
        If siGlobs.objEngine.ErrorCode = 0 Then
            Dim D1ContentRoot As XmlElement = myOutXMLdoc.DocumentElement
            Dim D1ContentElement1 As XmlElement = myOutXMLdoc.CreateElement("Payload")
            D1ContentRoot.AppendChild(D1ContentElement1)

            Dim D1ContentElement2 As XmlElement = myOutXMLdoc.CreateElement("FileContents")
            D1ContentElement2.SetAttribute("xmlns:dt", "urn:schemas-microsoft-com:datatypes")
            D1ContentElement2.SetAttribute("dt", "urn:schemas-microsoft-com:datatypes", "bin.base64")
            D1ContentElement2.InnerText = SILUtility.MakeBase64String(myFileContents)
            D1ContentElement1.AppendChild(D1ContentElement2)
        End If

        'FileDownloadMachine XML Message looks like:
        '<?xml version="1.0" encoding="ISO-8859-1"?>
        '<siLockResponse>
        '   <ErrorCode>0</ErrorCode>
        '   <ErrorDescription>Success</ErrorDescription>		
        '   <Payload>
        '      <FileContents dt:dt="bin.base64">
        '         Base64 data
        '      </FileContents>
        '   </Payload>
        '	
        '</siLockResponse>

        Return myOutXMLdoc

    End Function


    Public Function FileGetDetailsMachine(ByVal FileID As String) As String
        Dim myHT As SILDictionary(Of String, String) = Nothing
        Dim success As Boolean = False
        Dim fileDetails As String = ""

        ' On failure nothing is thrown; the class ErrorCode and ErrorDescription fields are set
        ' and an empty string is returned, so callers must check those fields.
        If siGlobs.objEngine.fileEngine.FileGetDetailsHashtable(FileID, myHT, "") Then
            success = True
            fileDetails = SILUtility.MakeTag("File", siGlobs.objUtility.HashTable2XML(myHT))
        End If

        If Not success Then
            ErrorCode = 2058 'no such file ID
            ErrorDescription = siGlobs.objI11N.GetMsg(60023, FileID)
            fileDetails = ""
        End If

        siGlobs.objDebug.Log(60, "FileGetDetailsMachine ret '" & fileDetails & "'")

        Return fileDetails

    End Function


    Public Function InterfaceIsAllowed(ByVal InterfaceCode As Integer) As Boolean
        ' Only the two SFTP interface codes are restricted; every other code is allowed.
        If SILUtility.InList(InterfaceCode, New Integer() {SILInterfaceCodes.SFTPHIPAA, SILInterfaceCodes.SFTPLegacy}) Then
            ' The SFTP interfaces need both the SFTP feature and a MessageUI setting other than
            ' Off_Disabled for the current org.
            If Not siGlobs.objUtility.FeatureIsValid(SILFeature.SFTP) Then
                Return False
            ElseIf CDbl(siGlobs.objEngine.orgEngine.InstGetField(CInt(siGlobs.OrgID), "MessageUI")) = SILDBValue_MessageUI.Off_Disabled Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Access allowed only for full-functionality interfaces.  Intended to be used to add additional privilege
    ''' check in a machine method.
    ''' </summary>
    ''' <param name="transaction"></param>
    ''' <remarks>
    ''' This function was added when the FileGetNewer and MsgSaveBody requests were opened up to the Basic Web 
    ''' UI.  In the case of Basic Web UI, these requests make use of the MsgGetBody and FileDownload commands.
    ''' Those commands can't be open to the Basic UI as they have too much functionality.  So FileGetNewer and
    ''' MsgSaveBody were factored to implement open functoinality.  It is now possible that some future request
    ''' mistakenly dependens on the same closed functionality as FileDownload.  The intended use of this function
    ''' was to guard against that erroneous case in the machine method for FileDownload.
    ''' </remarks>
    Private Function AccessAllowedForEstablishedSession(sessionInterfaceCode As Integer, transaction As String) As Boolean
        Const functionName = "AccessAllowedForEstablishedSession"
        ' Only WebAccess sessions are restricted; any other interface code is always allowed.
        If sessionInterfaceCode = SILInterfaceCodes.WebAccess Then
            ' The open transaction names are listed in lowercase.
            Dim openWebTransactions As String() = New String() {"msgsavebody", "folderlistrecursive"}
            If Not SILUtility.InList(transaction, openWebTransactions) Then
                siGlobs.objDebug.Log(30, String.Format("{0}: access denied for established human interface session", functionName))
                Return False
            End If
        End If
        Return True
    End Function
End Class

' Routes one parsed XML transaction request to the matching engine, user or utility call, then
' wraps the outcome for the client. ProcessXMLRequest first checks the license feature level and
' an optional block on the sync agent. It then lower-cases siGlobs.Transaction and runs one Select
' Case branch. Each branch reads its inputs from the shared siGlobs slots (Arg01 to Arg12, Opt01
' to Opt08, LoginName, OrgID) and leaves text in strXMLResponse or a document in xmlFile. Branches
' report errors through this class's ErrorCode and ErrorDescription, or leave them on the engine
' or user object, which are consulted afterwards in that order. Unless a download branch flags a
' direct document reply, the result is sent inside a siLockResponse envelope holding ErrorCode,
' ErrorDescription and Payload.
Imports System.Xml
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Dto
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Application.Contracts

Partial Public Class SILMachine

#Region " Methods "

    '===========================================================================
    Public Function ProcessXMLRequest() As String

        ' strXMLResponse becomes the Payload of the envelope. strXMLResult is scratch space: it
        ' holds the XHTMLUnClean form of list input and is also handed to DiscoverInstID and
        ' UserAddClone.
        Dim strXMLResponse, strXMLResult As String

        ' Temp variables for dealing with commonly used arguments
        Dim strFolderID As String = Nothing
        ' strFolderID, declared just above, is reused well beyond folders. It also holds group IDs
        ' from UserGroupNameToID and address-book owners' usernames, so read each branch's
        ' assignment before trusting the name. intFolderID is filled by Integer.TryParse in
        ' filecopy and filemove, where that call both validates and parses the ID.
        Dim intFolderID As Integer
        ' Holds the path-hash half that SplitFolderIDAndPathHash separates from a combined folder
        ' argument; it is passed on beside the folder ID.
        Dim strFolderIDAndPathHash As String = Nothing
        ' Shared by every branch that resolves a path with FolderPathToFolder. Nothing after that
        ' call means no folder was found, and the branch reports 2850 or 2020 instead of calling
        ' the engine.
        Dim f As SILFolder = Nothing
        ' Holds a resolved username in most user branches. An empty string after
        ' UserLoginNameToUsername is treated throughout as no such user and usually reported with
        ' message 60001.
        Dim strUserName As String
        ' Only the signoff and signonfailure branches use it. It carries the organization ID as
        ' text until CInt converts it.
        Dim strInstID As String

        ' Tools for handling pure successes
        Dim blnIsSuccess As Boolean
        ' Set by bundledownload and folderlistrecursive once ParseXMLList accepts Arg01, either as
        ' given or in its XHTMLUnClean form. The engine call runs only when it is True.
        Dim blnIsParsed As Boolean
        ' Guest package state. Each guest branch rebuilds it from the session with LoadFromSession
        ' before reading its access code or package ID.
        Dim pkg As SILGuestPackageInfo
        ' Starting empty means a branch that leaves through Exit Select, or never assigns a
        ' response, still yields an empty Payload.
        strXMLResponse = ""
        ' Use this flag to short-circuit response-building for a successful case.
        blnIsSuccess = False

        ' Returned only when blnIsSuccess is True. The download branches replace it with the
        ' document their machine builds.
        Dim xmlFile As XmlDocument
        ' Passed to FeatureIsValid and then into message 60004 when the license check fails.
        Dim strHash As String = Nothing
        ' Feature level the license must cover: 1 for the listed agent brands, 2 for any other
        ' brand.
        Dim intFeatureLevel As Integer

        ' Gives xmlFile a small default document built from a "Nothing" tag, so it refers to a
        ' parsed document before any branch replaces it.
        xmlFile = Core.Xml.GetSafeNonValidatingXmlDocumentFromString(SILUtility.MakeTag("Nothing"))

        ' InList compares the licensed agent brand against 18 fixed client names. A brand outside
        ' the list needs feature level 2.
        If ListUtility.InList(siGlobs.LicAgentBrand,
                              {
                                  "ValvoVex DMZ FTP",
                                  "ValvoVex Transfer FTP",
                                  "ValvoVex DMZ SSH FTP",
                                  "ValvoVex DMZ SSH",
                                  "ValvoVex Transfer SSH",
                                  "ValvoVex Central",
                                  "ValvoVex Automation",
                                  "MIDMZCheck",
                                  "ValvoVex EZ",
                                  "ValvoVex Wizard Win",
                                  "ValvoVex Wizard Java",
                                  "ValvoVex Xfer Win",
                                  "ValvoVex Xfer Java",
                                  "Outlook Plug-in",
                                  "ValvoVex ISAPI",
                                  "ValvoVex Sync",
                                  "Priveren Gateway",
                                  "ValvoVex Gateway"
                              }) Then
            intFeatureLevel = 1
        Else
            intFeatureLevel = 2
        End If

        ' When the license does not cover the required level, no transaction runs at all. The
        ' envelope is built with error 3400 and an empty payload, unless the engine or user object
        ' already holds a code.
        If Not siGlobs.objUtility.FeatureIsValid(intFeatureLevel, strHash) Then
            ErrorCode = 3400
            ErrorDescription = siGlobs.objI11N.GetMsg(60004, strHash)
        Else
            ' Ensure that we are not responding to licensed Sync client agents
            If siGlobs.LicAgentBrand = "ValvoVex Sync" AndAlso SILUtility.StrToBool(RegUtility.GetSILRegValueDef("DisallowSyncClient", "0")) Then
                ' Denial happens only when the brand is exactly the sync agent and the
                ' DisallowSyncClient registry value, read with a default of "0", converts to True.
                ' When the value is absent the agent is served.
                siGlobs.objDebug.Log(60, "ProcessXMLRequest: Sync client agent denied by DisallowSyncClient setting")
                ErrorCode = 2977
                ErrorDescription = $"{"ValvoVex Sync"} is not supported."
            Else
                ' Each dispatched transaction is logged at level 60 before the Select runs, so its
                ' name is in the debug log even if the branch later throws.
                siGlobs.objDebug.Log(60, "ProcessXMLRequest - " & siGlobs.Transaction)

                ' This goes to a go-to heavy but easy to interpret function that
                '   will call the appropriate subroutine for each transaction.

                Select Case LCase(siGlobs.Transaction)

                    ' Transaction names are matched after LCase, so "FolderList" and "folderlist"
                    ' reach the same branch. This branch throws on purpose; nothing in this method
                    ' catches the exception, so it leaves ProcessXMLRequest without an envelope
                    ' being built.
                    Case "blowup" : Throw New Exception("Fake error thrown by blowup transaction")

                    ' Downloads the bundles named in an XML list in Arg01, passing Arg02 on to
                    ' BundleDownloadMachine. An empty Arg01 does nothing here, so the envelope
                    ' carries whatever error the engine or user object already holds.
                    Case "bundledownload"
                        ' Perform bundle download operation
                        Dim bundleIDs(0) As String
                        ' Size-unit value handed to ParseXMLList together with the one-element
                        ' bundleIDs array, and passed on with it to BundleDownloadMachine.
                        Dim drmSizeUnits As Integer

                        ' Does the work of trying to determine potential bundle IDs.
                        blnIsParsed = False

                        If siGlobs.Arg01 <> "" Then
                            ' The list is tried first as plain XML. Only if that fails is it
                            ' passed through XHTMLUnClean and parsed again, so both the raw form
                            ' and the XHTMLUnClean form are accepted.
                            If ParseXMLList(siGlobs.Arg01, bundleIDs, drmSizeUnits) Then
                                'Handle it as encoded xml input  
                                blnIsParsed = True
                            Else
                                strXMLResult = SILUtility.XHTMLUnClean(siGlobs.Arg01)
                                If ParseXMLList(strXMLResult, bundleIDs, drmSizeUnits) Then
                                    'Handle it as escaped xml input  
                                    blnIsParsed = True
                                Else
                                    ' Both parse attempts failed: error 200 with message 60005 is
                                    ' set and no download is attempted.
                                    ErrorCode = 200
                                    ErrorDescription = siGlobs.objI11N.GetMsg(60005)
                                End If
                            End If

                            If blnIsParsed Then
                                ' On success the machine's document is returned directly, not the
                                ' envelope. If the engine reports any error code, blnIsSuccess
                                ' stays False and the normal envelope with an empty payload is
                                ' sent instead.
                                xmlFile = BundleDownloadMachine(bundleIDs, drmSizeUnits, siGlobs.Arg02)
                                If siGlobs.objEngine.ErrorCode = 0 Then
                                    blnIsSuccess = True
                                End If
                            End If
                        End If

                        ' Logged whether or not anything was parsed or downloaded.
                        siGlobs.objDebug.Log(40, "END BUNDLEDOWNLOAD CASE")

                    Case "fileaddcomment"
                        ' Arg01 and Arg02 go straight to FileAddComment with True as the third
                        ' argument; its text result becomes the payload.
                        strXMLResponse = siGlobs.objEngine.fileEngine.FileAddComment(siGlobs.Arg01, siGlobs.Arg02, True)

                    Case "filecopy"
                        ' Arg02 carries a folder ID and a path hash together; the split writes the
                        ' two parts into strFolderID and strFolderIDAndPathHash.
                        SILUtility.SplitFolderIDAndPathHash(siGlobs.Arg02, strFolderID, strFolderIDAndPathHash)
                        ' The destination folder ID must be a whole number that fits an Integer.
                        ' Otherwise nothing is copied, and the payload is "False" with error 2850
                        ' and message 60008 naming the rejected ID.
                        If Integer.TryParse(strFolderID, intFolderID) Then
                            ' Arg01 is the file; Arg03 and Arg04 follow the destination. The
                            ' trailing True, False and "" are fixed for this transaction.
                            strXMLResponse = siGlobs.objEngine.fileEngine.FileCopy(siGlobs.Arg01, Integer.Parse(strFolderID),
                                                                                   strFolderIDAndPathHash,
                                                                                   siGlobs.Arg03, siGlobs.Arg04,
                                                                                   True, False, "")
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, strFolderID)
                            ' CStr(False) gives the literal text "False", the failure payload most
                            ' branches below also use.
                            strXMLResponse = CStr(False)
                        End If

                    Case "filedelete"
                        ' The same variable is both input and output of the split: Arg02 is copied
                        ' in first, then replaced by its folder-ID part.
                        strFolderID = siGlobs.Arg02
                        SILUtility.SplitFolderIDAndPathHash(strFolderID, strFolderID, strFolderIDAndPathHash)

                        ' With no folder part in Arg02, the shorter FileDelete overload is used,
                        ' taking only the file argument and the two flags.
                        If (strFolderID <> String.Empty) Then
                            strXMLResponse = siGlobs.objEngine.fileEngine.FileDelete(siGlobs.Arg01, strFolderID,
                                                                                     strFolderIDAndPathHash, True, False)
                        Else
                            strXMLResponse = siGlobs.objEngine.fileEngine.FileDelete(siGlobs.Arg01, True, False)
                        End If

                    Case "folderfilelistdelete"
                        Dim arrFileIDs As ArrayList
                        Dim arrFolderIDs As ArrayList

                        ' Both comma-delimited lists become ArrayLists: Arg01 holds file IDs and
                        ' Arg02 folder IDs. FolderFileListDelete takes the folder list first.
                        arrFileIDs = siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg01, ",")
                        arrFolderIDs = siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg02, ",")

                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderFileListDelete(arrFolderIDs, arrFileIDs)

                    Case "filedownload"
                        ' Arg02 selects the path. Exactly 31 goes to FileDownloadMachine; any
                        ' other number treats Arg01 as a single bundle ID. CInt throws on a
                        ' non-numeric Arg02, and nothing here catches it.
                        If CInt(siGlobs.Arg02) = 31 Then
                            xmlFile = FileDownloadMachine(siGlobs.Arg01, siGlobs.Arg02)
                            ' Success is set without consulting the engine error code, so this
                            ' path returns the machine's document instead of an envelope.
                            blnIsSuccess = True
                        Else
                            ' Wraps the single ID in a one-element array with size units fixed at
                            ' 1, so the bundle path can serve a single file. As in bundledownload,
                            ' success depends on the engine reporting error code 0.
                            Dim bundleIDs(0) As String
                            bundleIDs(0) = siGlobs.Arg01
                            xmlFile = BundleDownloadMachine(bundleIDs, 1, siGlobs.Arg02)
                            If siGlobs.objEngine.ErrorCode = 0 Then
                                blnIsSuccess = True
                            End If
                        End If

                    Case "filegetdetails"
                        ' FileGetDetailsMachine builds the payload and sets any error codes
                        ' itself.
                        strXMLResponse = FileGetDetailsMachine(siGlobs.Arg01)

                    Case "filelocalpath"
                        ' The bundle-transfer-required transaction that identifies where on the drive a file's substance resides, if it does reside there.
                        Dim localFile As SILFile = Nothing
                        ' localFile is passed to FileLocalPath and not read afterwards; only the
                        ' returned text reaches the client.
                        strXMLResponse = siGlobs.objEngine.fileUploadDownloadEngine.FileLocalPath(siGlobs.Arg01,
                                                                                                  siGlobs.Arg02,
                                                                                                  siGlobs.Arg03,
                                                                                                  localFile)

                    Case "filemove"
                        SILUtility.SplitFolderIDAndPathHash(siGlobs.Arg02, strFolderID, strFolderIDAndPathHash)
                        If Integer.TryParse(strFolderID, intFolderID) Then
                            ' Same ID validation as filecopy. Arg03 and Arg04 go to FileMove after
                            ' the destination folder and hash.
                            strXMLResponse = siGlobs.objEngine.fileEngine.FileMove(siGlobs.Arg01, Integer.Parse(strFolderID),
                                                                                   strFolderIDAndPathHash,
                                                                                   siGlobs.Arg03, siGlobs.Arg04)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, strFolderID)
                            strXMLResponse = CStr(False)
                        End If

                    Case "filepathtoid"
                        Dim f1 As SILFolder = Nothing
                        ' f1 is passed to FilePathToID and ignored; the payload is the returned ID
                        ' text.
                        strXMLResponse = siGlobs.objEngine.fileEngine.FilePathToID(siGlobs.Arg01, f1)

                    Case "filepathtodetails"
                        Dim f1 As SILFolder = Nothing
                        ' The ID text returned by FilePathToID is passed to FileGetDetailsMachine.
                        ' An empty result gives an empty payload, and this branch sets no error
                        ' code.
                        strFolderID = siGlobs.objEngine.fileEngine.FilePathToID(siGlobs.Arg01, f1)

                        ' Did it yield a valid folder ID?
                        If strFolderID <> "" Then
                            ' Yes
                            ' The function call will do all the leg-work of getting error codes into place.
                            strXMLResponse = FileGetDetailsMachine(strFolderID)
                        Else
                            ' No
                            ' Deliver a blank response.
                            strXMLResponse = ""
                        End If

                    Case "filerename"
                        ' Unlike filecopy and filemove, the folder part is passed as text with no
                        ' numeric check. -1 and Nothing fill FileRename's trailing parameters.
                        SILUtility.SplitFolderIDAndPathHash(siGlobs.Arg02, strFolderID, strFolderIDAndPathHash)
                        strXMLResponse = siGlobs.objEngine.fileEngine.FileRename(siGlobs.Arg01, strFolderID,
                                                                                 strFolderIDAndPathHash,
                                                                                 siGlobs.Arg03, -1, Nothing
                        )

                    ' Refuses every upload through this interface with error 100 and message
                    ' 60006, returning an empty payload.
                    Case "fileupload"
                        ' Uploads are not accepted through this transaction.
                        strXMLResponse = ""
                        ErrorCode = 100
                        ErrorDescription = siGlobs.objI11N.GetMsg(60006)

                    ' Builds an Integer permission mask from letters in Arg03, then grants it to
                    ' the group named in Arg02 on the folder at path Arg01.
                    Case "folderaccessaddgroup"
                        ' Assemble a full permission flag from the third argument
                        'access_flag
                        'D     folder delete
                        'F     write  (with ENHANCED_PERMS = write, advdlg and xsettings)
                        'J     write  (with ENHANCED_PERMS = noadv - no advanced dialog or xsettings)
                        'X     folder advperms
                        'S     write  (with ENHANCED_PERMS = nosecpol - no advanced dialog, or xsettings or advperms)

                        ' These permissions are specially handled by the FolderAccessAddGroup/User functions
                        'I     folder invite
                        'L     folder expired list
                        'M     folder mailbox
                        'N     folder noStatementBit
                        'R     folder view
                        'W     folder read/write
                        'E     write if subfolder is user folder and beneath =E else 0
                        Dim intPerms As Integer

                        ' Each letter found anywhere in Arg03 folds one value into intPerms
                        ' through BitsAdd. Each InStr test runs once, so repeating a letter has no
                        ' extra effect. For example, Arg03 = "RW" passes 20 and then 21 to
                        ' BitsAdd, and every other test misses.
                        If InStr(siGlobs.Arg03, "A") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 25))
                        End If

                        If InStr(siGlobs.Arg03, "E") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 2))
                        End If

                        If InStr(siGlobs.Arg03, "D") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 23))
                        End If

                        If InStr(siGlobs.Arg03, "L") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 22))
                        End If

                        If InStr(siGlobs.Arg03, "N") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 0))
                        End If

                        If InStr(siGlobs.Arg03, "R") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 20))
                        End If

                        ' Only A, E, D, L, N, R and W are tested here, so other letters in Arg03
                        ' leave the mask unchanged in this branch.
                        If InStr(siGlobs.Arg03, "W") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 21))
                        End If

                        ' The folder is looked up by path alone, with False and "" as the other
                        ' FolderPathToFolder arguments.
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        ' Does the folder pointed to by the supplied path exist?
                        If Not f Is Nothing Then
                            ' Yes
                            ' Find out the ID of the group and pass it in as needed by the FolderUserGroupAdd subroutine.
                            strFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg02)
                            ' Assure that the name is proper
                            If CLng(strFolderID) > 0 Then
                                ' Supply the path we know is correct, and not the path the user actually supplied.
                                strXMLResponse = siGlobs.objEngine.folderEngine.FolderUserGroupAdd(f.ID.ToString, f.PathHash,
                                                                                                   strFolderID,
                                                                                                   intPerms,
                                                                                                   True, False, Nothing, 0)

                            Else
                                ' No.
                                ErrorCode = 2850
                                ' Reached when the group ID text from UserGroupNameToID is 0 or
                                ' negative. CLng would throw before this point if that text were
                                ' not numeric.
                                ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg02)
                                strXMLResponse = CStr(False)
                            End If

                        Else
                            ' No.
                            ErrorCode = 2850
                            ' The path lookup failed; message 60008 names the path exactly as the
                            ' caller sent it.
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderaccessadduser"
                        ' Builds the same mask from the same letters as folderaccessaddgroup, so a
                        ' change to one letter's value needs the same change in both branches.
                        Dim intPerms As Integer

                        If InStr(siGlobs.Arg03, "A") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 25))
                        End If

                        If InStr(siGlobs.Arg03, "E") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 2))
                        End If

                        If InStr(siGlobs.Arg03, "D") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 23))
                        End If

                        If InStr(siGlobs.Arg03, "L") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 22))
                        End If

                        If InStr(siGlobs.Arg03, "N") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 0))
                        End If

                        If InStr(siGlobs.Arg03, "R") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 20))
                        End If

                        If InStr(siGlobs.Arg03, "W") > 0 Then
                            intPerms = CInt(SILUtility.BitsAdd(intPerms, 21))
                        End If

                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        ' Does the folder pointed to by the supplied path exist?
                        If Not f Is Nothing Then
                            ' Yes
                            ' can we find out who this user is?
                            strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)

                            ' An empty result means the login name in Arg02 did not resolve,
                            ' reported as 2850 with message 60001. Otherwise Arg04 and the fixed
                            ' flags (False, True, False, False, Nothing, Nothing, 0) follow the
                            ' mask into FolderUserAdd.
                            If strUserName <> String.Empty Then
                                ' Yes.
                                ' Go ahead with adding the user to access control for the folder
                                strXMLResponse = siGlobs.objEngine.folderEngine.FolderUserAdd(f.ID.ToString, f.PathHash,
                                                                                              strUserName, intPerms,
                                                                                              siGlobs.Arg04,
                                                                                              False, True, False, False,
                                                                                              Nothing, Nothing, 0)
                            Else
                                ' No.
                                ErrorCode = 2850
                                ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                                strXMLResponse = CStr(False)
                            End If

                        Else
                            ' No.
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderaccessdeletegroup"

                        ' Removes a group's access entry from the folder at path Arg01. The group
                        ' named in Arg02 must resolve to a positive ID.
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            strFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg02)

                            ' Assure that the name is proper
                            If CLng(strFolderID) > 0 Then
                                ' The final "group" argument selects the group form of
                                ' FolderUserDelete; the user branch below passes a username with
                                ' "user".
                                strXMLResponse = siGlobs.objEngine.folderEngine.FolderUserDelete(f.ID.ToString,
                                                                                                 f.PathHash, strFolderID, "group")
                            Else
                                ErrorCode = 2850
                                ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg02)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderaccessdeleteuser"

                        ' Same shape as folderaccessdeletegroup, except that Arg02 is a login name
                        ' resolved to a username.
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            ' can we find out who this user is?
                            strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)

                            If strUserName <> String.Empty Then
                                strXMLResponse = siGlobs.objEngine.folderEngine.FolderUserDelete(f.ID.ToString, f.PathHash,
                                                                                                 strUserName, "user")

                            Else
                                ErrorCode = 2850
                                ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    ' Creates a folder from the path in Arg01 with the access-control mode in
                    ' Arg02. Any value other than "0", "1" or "2" is forced to 2 before use; for
                    ' example, Arg02 = "7" is treated as 2.
                    Case "folderaddbypath"

                        ' for access_control
                        '	0	none
                        '	1	group admin
                        '	2	user admin 
                        If Not ListUtility.InList(siGlobs.Arg02, {"2", "1", "0"}) Then
                            'SECURITY
                            siGlobs.Arg02 = 2
                        End If

                        ' After the clamp, Arg02 holds 0, 1 or 2 for CInt. The two Nothing values
                        ' and the True, False flags are fixed, and the result is sent as text
                        ' through CStr.
                        strXMLResponse = CStr(siGlobs.objEngine.folderEngine.FolderAddByPath(siGlobs.Arg01, False, CInt(siGlobs.Arg02), Nothing, Nothing, True, False))

                    ' Creates a folder whose owner is the login name in Arg05 and whose access
                    ' mode is Arg08. The parent comes from Arg07 as a combined folder ID and path
                    ' hash.
                    Case "folderadd"

                        ' strUserName is the folder OWNER!
                        ' we need to make sure that it's a valid username. (that the user exists?)
                        ' siGlobs.Arg05 is folder owner, siGlobs.Arg08 is access_control

                        strUserName = siGlobs.Arg05
                        If strUserName <> "" Then
                            ' A non-empty owner is replaced by the lookup result, which the other
                            ' branches treat as empty when no user matches. An empty Arg05 is
                            ' passed on empty.
                            strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(strUserName)
                        End If

                        ' for access_control
                        '	(0 = none,	
                        '	1  = GROUP, 
                        '	2  = USER)

                        If Not ListUtility.InList(siGlobs.Arg08, {"2", "1", "0"}) Then
                            'SECURITY
                            siGlobs.Arg08 = 2
                        End If

                        ' Only the values "4" and "19" in Arg03 are accepted. Any other value
                        ' skips FolderAdd and returns "0" with error 2020 and message 60011 naming
                        ' Arg01.
                        If ListUtility.InList(siGlobs.Arg03, {"4", "19"}) Then
                            SILUtility.SplitFolderIDAndPathHash(siGlobs.Arg07, strFolderID, strFolderIDAndPathHash)

                            ' SILFolder.FromID builds the parent from the split ID and hash, with
                            ' -1 as its last argument. Arg01, Arg02, Arg04 and Arg06 pass straight
                            ' through, and the clamped Arg08 comes last among the caller values.
                            strXMLResponse =
                                CStr(siGlobs.objEngine.folderEngine.FolderAdd(siGlobs.Arg01,
                                                                              siGlobs.Arg02,
                                                                              siGlobs.Arg03,
                                                                              siGlobs.Arg04,
                                                                              strUserName, siGlobs.Arg06,
                                                                              True,
                                                                              SILFolder.FromID(siGlobs, strFolderID, strFolderIDAndPathHash, -1),
                                                                              True, False, False, siGlobs.Arg08, False))
                        Else
                            ErrorCode = 2020
                            ErrorDescription = siGlobs.objI11N.GetMsg(60011, siGlobs.Arg01)
                            strXMLResponse = "0"
                        End If

                    Case "folderaddvirtualbypath"
                        ' The folder at path Arg02 is resolved before the access-mode clamp. The
                        ' order does not matter, because the clamp only touches Arg03.
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg02, False, "")

                        ' for access_control
                        '	0	none
                        '	1	group admin
                        '	2	user admin 

                        If Not ListUtility.InList(siGlobs.Arg03, {"2", "1", "0"}) Then
                            'SECURITY
                            siGlobs.Arg03 = 2
                        End If

                        If Not f Is Nothing Then
                            ' CStr(f.ID) gives the resolved folder's ID as text, and CInt(Arg03)
                            ' the clamped mode of 0, 1 or 2. Arg01 is passed unchanged.
                            strXMLResponse = siGlobs.objEngine.folderEngine.FolderAddVirtualByPath(siGlobs.Arg01, CStr(f.ID), CInt(siGlobs.Arg03))
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg02)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderaddas2root"

                        ' Reads no arguments; FolderCheckAddRootAS2Folder's text result becomes
                        ' the payload.
                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderCheckAddRootAS2Folder()

                    Case "folderchangemainsettings"
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            ' Arguments are not passed in slot order: Arg02, Arg03, Arg04, Arg07,
                            ' Arg08, Arg10 and then Arg05. Arg06 and Arg09 are not read by this
                            ' branch, and True and 0 are fixed.
                            strXMLResponse =
                                CStr(siGlobs.objEngine.folderEngine.FolderChangeMaintenanceSettings(f.ID, f.PathHash,
                                                                                                    siGlobs.Arg02,
                                                                                                    siGlobs.Arg03,
                                                                                                    siGlobs.Arg04,
                                                                                                    siGlobs.Arg07,
                                                                                                    siGlobs.Arg08,
                                                                                                    siGlobs.Arg10,
                                                                                                    siGlobs.Arg05,
                                                                                                    True, 0))
                        Else
                            ' A missing folder here reports 2020 with message 60007, unlike the
                            ' 2850/60008 pair most path lookups use.
                            ErrorCode = 2020
                            ErrorDescription = siGlobs.objI11N.GetMsg(60007) ' No argument intended
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderchangenotesettings"

                        ' Changes notification settings on the folder at path Arg01. Each enum and
                        ' count argument is parsed on its own below, before one engine call.
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            Dim notificationStyle As Folders.Settings.FolderNotificationStyleType = Nothing

                            ' [Enum].TryParse also accepts numeric text that matches no named
                            ' member, such as "99". IsDefined catches that case and resets the
                            ' value to the enum's default, so only named values or the default
                            ' reach the engine. A failed TryParse already leaves the default in
                            ' place.
                            If [Enum].TryParse(siGlobs.Arg10, notificationStyle) AndAlso
                                Not [Enum].IsDefined(
                                    GetType(Folders.Settings.FolderNotificationStyleType),
                                    notificationStyle) Then
                                'SECURITY
                                notificationStyle = Nothing
                            End If

                            ' Integer.TryParse writes 0 into the variable whenever the text is not
                            ' a whole number. For example, Arg03 = "abc" sends days = 0, while "7"
                            ' sends 7. The same applies to uploads from Arg05 and hours from
                            ' Arg09.
                            Dim days = -1
                            Integer.TryParse(siGlobs.Arg03, days)
                            Dim uploads = -1
                            Integer.TryParse(siGlobs.Arg05, uploads)
                            Dim hours = -1
                            Integer.TryParse(siGlobs.Arg09, hours)
                            Dim onUpload As Folders.Settings.FolderNotificationType = Nothing
                            ' Arg02, Arg04, Arg07 and Arg08 supply the four FolderNotificationType
                            ' values, each checked the same way as the style parsed from Arg10.
                            If [Enum].TryParse(siGlobs.Arg02, onUpload) AndAlso
                                Not [Enum].IsDefined(GetType(Folders.Settings.FolderNotificationType),
                                                             onUpload) Then
                                'SECURITY
                                onUpload = Nothing
                            End If
                            Dim onDownload As Folders.Settings.FolderNotificationType = Nothing
                            If [Enum].TryParse(siGlobs.Arg04, onDownload) AndAlso
                                Not [Enum].IsDefined(GetType(Folders.Settings.FolderNotificationType),
                                                             onDownload) Then
                                'SECURITY
                                onDownload = Nothing
                            End If
                            Dim onDelete As Folders.Settings.FolderNotificationType = Nothing
                            If [Enum].TryParse(siGlobs.Arg07, onDelete) AndAlso
                                Not [Enum].IsDefined(GetType(Folders.Settings.FolderNotificationType),
                                                             onDelete) Then
                                'SECURITY
                                onDelete = Nothing
                            End If
                            Dim onStatementUpload As Folders.Settings.FolderNotificationType = Nothing
                            If [Enum].TryParse(siGlobs.Arg08, onStatementUpload) AndAlso
                                Not [Enum].IsDefined(GetType(Folders.Settings.FolderNotificationType),
                                                             onStatementUpload) Then
                                'SECURITY
                                onStatementUpload = Nothing
                            End If

                            ' Parameter order interleaves types and counts: upload type, days,
                            ' download type, uploads, delete type, statement-upload type, hours,
                            ' style, then the fixed True and 0.
                            strXMLResponse = siGlobs.objEngine.folderEngine.FolderChangeNoteSettings(
                                f.ID,
                                f.PathHash,
                                onUpload,
                                days,
                                onDownload,
                                uploads,
                                onDelete,
                                onStatementUpload,
                                hours,
                                notificationStyle,
                                True, 0)
                        Else
                            ' A missing folder again reports 2020 with message 60007.
                            ErrorCode = 2020
                            ErrorDescription = siGlobs.objI11N.GetMsg(60007) ' No argument intended
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderchangesetting"
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            ' Arg02 and Arg03 go unchanged to FolderChangeSetting with the
                            ' folder's ID as text and its path hash; the result is sent through
                            ' CStr.
                            strXMLResponse =
                                CStr(siGlobs.objEngine.folderEngine.FolderChangeSetting(f.ID.ToString, f.PathHash,
                                                                                        siGlobs.Arg02,
                                                                                        siGlobs.Arg03))
                        Else
                            ErrorCode = 2020
                            ErrorDescription = siGlobs.objI11N.GetMsg(60007) ' No argument intended
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderdelete"

                        ' Deletes the folder at path Arg01, but only if its IsDistrib, IsWebpost
                        ' or IsVirtual flag is set. Any other folder gets 2020 with message 60009
                        ' and is left in place.
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            ' Or evaluates all three properties without short-circuiting; any one
                            ' being True is enough.
                            If (f.IsDistrib Or f.IsWebpost Or f.IsVirtual) Then
                                ' True, Nothing, Nothing and True are fixed FolderDelete arguments
                                ' after the ID and hash.
                                strXMLResponse = siGlobs.objEngine.folderEngine.FolderDelete(f.ID, f.PathHash, True, Nothing, Nothing, True)
                            Else
                                ErrorCode = 2020
                                ErrorDescription = siGlobs.objI11N.GetMsg(60009)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderfindfiles"

                        ' remember, // indicates path seperator.  * and * are wildcard characters
                        ' this only applies to folder name, not file name.
                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderFindFiles(siGlobs.Arg01, siGlobs.Arg02,
                                                                                        siGlobs.Arg03, siGlobs.Arg04,
                                                                                        siGlobs.Arg05, siGlobs.Arg06)

                    Case "folderfindfilesinwildcardpath"
                        ' Passes the same six arguments as folderfindfiles, plus a trailing empty
                        ' string.
                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderFindFilesInWildcardPath(siGlobs.Arg01,
                                                                                                      siGlobs.Arg02,
                                                                                                      siGlobs.Arg03,
                                                                                                      siGlobs.Arg04,
                                                                                                      siGlobs.Arg05,
                                                                                                      siGlobs.Arg06,
                                                                                                      "")

                    Case "foldergetdetails"

                        ' FolderGetDetailsXml receives the resolved folder object rather than the
                        ' raw path, so the details describe the folder the lookup found.
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")
                        If Not f Is Nothing Then
                            strXMLResponse = siGlobs.objEngine.folderEngine.FolderGetDetailsXml(f)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "foldergethome"
                        ' Only users with a Permission of 30 or more may look up another user's
                        ' home folder. For example, a level of 20 is refused with 2020 and message
                        ' 60014 before any lookup runs.
                        If siGlobs.objUser.Permission >= 30 Then
                            ' The user has permission to execute this transaction.

                            strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                            ' The home folder ID comes back as text. An empty string means none
                            ' was found; a non-empty value is converted with CInt, which throws on
                            ' non-numeric text.
                            If strUserName <> "" Then
                                ' Get the user's home folder
                                strFolderID = siGlobs.objEngine.userEngine.UserGetHomeFolderID(strUserName)

                                ' Did we find a valid home folder ID?
                                If strFolderID <> "" Then
                                    ' Yes
                                    strXMLResponse = siGlobs.objEngine.folderEngine.FolderGetDetailsXml(CInt(strFolderID))
                                Else
                                    ' No.
                                    ' Inform user Home folder could not be found
                                    ErrorCode = 2850
                                    ErrorDescription = siGlobs.objI11N.GetMsg(60013, siGlobs.Arg01)
                                    strXMLResponse = CStr(False)
                                End If
                            Else
                                ' No.
                                ' Inform User user couldn't be found
                                ErrorCode = 2850
                                ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ' No.
                            ' Inform user doest not have the appropriate permission.
                            ErrorCode = 2020
                            ErrorDescription = siGlobs.objI11N.GetMsg(60014)
                            strXMLResponse = CStr(False)
                        End If

                    Case "foldergettarget"
                        ' if the specified folder is virtual, return it's target instead.
                        ' (will be just as good as anyone if multi-hop links are disallowed)
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        ' A valid folder?
                        If Not f Is Nothing Then
                            ' Yes
                            If f.IsVirtual Then
                                ' Yes
                                ' Determine whether the current user has permission to view the folder.
                                If siGlobs.objUser.MayXF(f, "xsettings") Then
                                    ' Yes
                                    strXMLResponse = siGlobs.objEngine.folderEngine.FolderGetDetailsXml(f.LinkID)
                                Else
                                    ' No.  (Permission denied)
                                    ErrorCode = 2850
                                    ErrorDescription = siGlobs.objI11N.GetMsg(60042)
                                    strXMLResponse = CStr(False)
                                End If
                            Else
                                ' No.
                                ' folder exists but is not virtual
                                ErrorCode = 2850
                                ' A folder that is not virtual is refused with message 60043
                                ' rather than having its own details returned.
                                ErrorDescription = siGlobs.objI11N.GetMsg(60043)
                                strXMLResponse = CStr(False)
                            End If

                        Else
                            ' No.
                            ' folder could not be found.
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "foldergetsetting"

                        ' FolderPathToID returns the folder ID as text; CLng below throws if that
                        ' text is not numeric.
                        strFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)

                        ' IDs must be positive and at least 100000. For example, 100250 proceeds,
                        ' while 42 is refused with 2020 and message 60010. A result of 0 or less
                        ' counts as not found (2850, 60008).
                        If CLng(strFolderID) > 0 Then
                            If CLng(strFolderID) >= 100000 Then
                                strXMLResponse = siGlobs.objEngine.folderEngine.FolderGetSetting(strFolderID,
                                                                                                 siGlobs.Arg02)
                            Else
                                ErrorCode = 2020
                                ErrorDescription = siGlobs.objI11N.GetMsg(60010)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderlist"
                        ' folderlist and folderlistshort make the same call and differ only in the
                        ' seventh argument: True here, False there. "all" is fixed as the fifth.
                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderListSummaryXml(siGlobs.Arg01, siGlobs.Arg02,
                                                                                             siGlobs.Arg03,
                                                                                             siGlobs.Arg04, "all",
                                                                                             siGlobs.Arg05, True, True)

                    Case "folderlistwritable"
                        ' Only those folders owned by the current user will be processed.
                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderListUploadAllowedQuickXML(siGlobs.Arg01,
                                                                                                        siGlobs.Arg02,
                                                                                                        siGlobs.Arg03,
                                                                                                        siGlobs.Arg04)

                    Case "folderlistrecursive" ' Arg01 = Args of package data (bundleIDList for now), Arg02 = level of depth, Arg03 = Search string

                        Dim temp As String()
                        Dim sizeUnits As Integer
                        temp = Nothing
                        blnIsParsed = False

                        ' An empty Arg01 skips the whole branch, and no error is set here.
                        If siGlobs.Arg01 <> "" Then

                            ' Uses the same two-step parse as bundledownload: raw XML first, then
                            ' the XHTMLUnClean form. The ID array and size units then go to
                            ' FolderListRecursive with Arg02 and Arg03.
                            If ParseXMLList(siGlobs.Arg01, temp, sizeUnits) Then
                                'Handle it as encoded xml input  
                                blnIsParsed = True
                            Else
                                strXMLResult = SILUtility.XHTMLUnClean(siGlobs.Arg01)
                                If ParseXMLList(strXMLResult, temp, sizeUnits) Then
                                    'Handle it as escaped xml input  
                                    blnIsParsed = True
                                Else
                                    ' Both parse attempts failed: error 200 with message 60005, as
                                    ' in bundledownload.
                                    ErrorCode = 200
                                    ErrorDescription = siGlobs.objI11N.GetMsg(60005)
                                End If
                            End If

                            If blnIsParsed Then
                                strXMLResponse = _
                                    siGlobs.objEngine.folderEngine.FolderListRecursive(temp, sizeUnits, siGlobs.Arg02,
                                                                                             siGlobs.Arg03)
                            End If
                        End If

                    Case "folderlistshort"
                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderListSummaryXml(siGlobs.Arg01, siGlobs.Arg02,
                                                                                             siGlobs.Arg03,
                                                                                             siGlobs.Arg04, "all",
                                                                                             siGlobs.Arg05, False, True)

                    Case "folderlistsubfolders"
                        ' Lists the subfolders of the folder at path Arg01, with "all" and False
                        ' fixed.
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            strXMLResponse = siGlobs.objEngine.folderEngine.SubFolderListSummaryXml(f, "all", False)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderlistaccess"
                        ' The intent is to allow the user to get a list of users and user groups associated with
                        ' a particular folder.

                        strFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)

                        ' Applies the same positive and at-least-100000 ID rule as
                        ' foldergetsetting before either list is produced.
                        If CLng(strFolderID) > 0 Then
                            If CLng(strFolderID) >= 100000 Then
                                ' The payload is the user-list XML followed directly by the
                                ' group-list XML for the same folder ID, with no wrapping element
                                ' added here.
                                strXMLResponse =
                                    siGlobs.objEngine.folderEngine.FolderUserListXml(CInt(strFolderID)) +
                                    siGlobs.objEngine.folderEngine.FolderGroupListXml(CInt(strFolderID))
                            Else
                                ErrorCode = 2020
                                ErrorDescription = siGlobs.objI11N.GetMsg(60010)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderaccessforuser"
                        ' The intent is to allow the user to get the relationship of the current user with
                        ' a particular folder.

                        strFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)

                        ' Make sure that the necessary groups are built.
                        siGlobs.objEngine.folderEngine.FolderBuildFolderPermsIfNeeded()

                        ' strFolderID goes to FolderGetRelationship without the numeric and range
                        ' checks other folder branches apply. The value returned is converted with
                        ' CStr, passed through FolderUserNiceXMLRelationship and wrapped in a
                        ' FolderRelationship element.
                        strXMLResponse =
                            SILUtility.MakeTag("FolderRelationship",
                                               siGlobs.objEngine.folderEngine.FolderUserNiceXMLRelationship(
                                                   CStr(siGlobs.objEngine.folderEngine.FolderGetRelationship((strFolderID)))))

                    Case "folderlistallfortype"

                        ' Arg01 passes unchanged to FolderListAllForType.
                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderListAllForType(siGlobs.Arg01)

                    Case "folderlistalluploadedsince"
                        ' List all files uploaded to a folder since a particular date/time.

                        If IsDate(siGlobs.Arg01) Then
                            ' IsDate screens Arg01 so that CDate below gets a parseable date. The
                            ' current server time, formatted by MakeStandardTimeDate, is prepended
                            ' in a DMZStamp element ahead of the file list.
                            strXMLResponse =
                                "<DMZStamp>" & SILUtility.MakeStandardTimeDate(Now()) & "</DMZStamp>" &
                                siGlobs.objEngine.fileEngine.FileListNewSince(CDate(siGlobs.Arg01))
                        Else
                            ' An unparseable date gets error 2850 with a fixed English description
                            ' rather than a localized message.
                            ErrorCode = 2850
                            ErrorDescription = "Invalid date stamp"
                            strXMLResponse = CStr(False)
                        End If

                    ' The leading False is fixed, and Arg01 to Arg04 pass through to
                    ' FolderListFilesAny.
                    Case "folderlistfilesany"
                        ' This transaction will list the files in a folder (or in any subordinate folders of a
                        ' given folder in any number of layers, depending on the value of argument one).
                        ' All files for which the user has read permission will be delivered, even if the
                        ' folder containing such files is not the one specified.

                        strXMLResponse =
                            siGlobs.objEngine.folderEngine.FolderListFilesAny(False, siGlobs.Arg01, siGlobs.Arg02,
                                                                              siGlobs.Arg03, siGlobs.Arg04)
                    Case "folderlistfilesin"

                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            ' Full file listing for the folder at path Arg01: False as the second
                            ' argument, then Arg02, Arg03 and Arg04.
                            strXMLResponse =
                                siGlobs.objEngine.folderEngine.FolderListFilesInXml(f, False, siGlobs.Arg02,
                                                                                    siGlobs.Arg03,
                                                                                    siGlobs.Arg04)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderlistfilesinshort"
                        ' Uses a smaller XML property set for file information as compared to folderlistfilesin
                        ' service.

                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            ' The short listing takes only Arg03 and Arg04; Arg02 is not read in
                            ' this branch.
                            strXMLResponse =
                                siGlobs.objEngine.folderEngine.FolderListFilesInShort(f, siGlobs.Arg03, siGlobs.Arg04)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderlistnewfilesin"

                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            ' True as the second argument with an empty third argument is what
                            ' separates this listing from folderlistfilesin. Arg03 and Arg04 still
                            ' pass through.
                            strXMLResponse = siGlobs.objEngine.folderEngine.FolderListFilesInXml(f, True, "",
                                                                                                 siGlobs.Arg03,
                                                                                                 siGlobs.Arg04)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderlistfreshfilesin"

                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            ' Like folderlistnewfilesin, but every optional argument is empty, so
                            ' caller arguments after the path are ignored.
                            strXMLResponse = siGlobs.objEngine.folderEngine.FolderListFilesInXml(f, True, "", "", "")
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderlistnewuploads"
                        ' Arg01 to Arg04 pass through, with "" and 0 fixed at the end.
                        strXMLResponse =
                            siGlobs.objEngine.folderEngine.FolderListNewUploads(siGlobs.Arg01, siGlobs.Arg02,
                                                                                siGlobs.Arg03, siGlobs.Arg04, "", 0)

                    Case "folderlistnewwebposts"
                        ' List all files uploaded to Webposts since a particular date/time.
                        strXMLResponse =
                            siGlobs.objEngine.folderEngine.FolderListNewWebPosts(siGlobs.Arg01, siGlobs.Arg02,
                                                                                 siGlobs.Arg03, siGlobs.Arg04)
                    Case "folderfilelist"

                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")
                        If Not f Is Nothing Then
                            ' The folder ID is passed both as text and inside the folder object;
                            ' "all" and two Nothing values are fixed.
                            strXMLResponse =
                                siGlobs.objEngine.folderEngine.FolderFileList(CStr(f.ID), f, siGlobs.Arg02, siGlobs.Arg03,
                                                                              "all", Nothing, Nothing)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "folderpathtoid"
                        ' Arg01 = path
                        ' Returns a folder ID if found
                        Dim boolAllowGuests As Boolean
                        boolAllowGuests = False
                        ' Only the exact text "1" in Arg02 allows guests in the lookup; "true",
                        ' "2" or an empty value leave it False.
                        If siGlobs.Arg02 = "1" Then
                            boolAllowGuests = True
                        End If
                        ' The raw ID text from FolderPathToID is the whole payload, with no range
                        ' check.
                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False,
                                                                                       boolAllowGuests)

                    Case "folderpathtodetails", "folderviewsettings"

                        ' Tries its best to convert the input to a real folder ID and bail out safely if it can't.
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        ' An unresolved path gives an empty payload and no error code from this
                        ' branch, unlike foldergetdetails, which reports 2850.
                        If Not f Is Nothing Then
                            strXMLResponse = siGlobs.objEngine.folderEngine.FolderGetDetailsXml(f)
                        Else
                            strXMLResponse = String.Empty
                        End If

                    Case "folderrelativepathtoid"

                        Dim strResolvedFolderID As String = String.Empty
                        Dim strFolderPathHash As String = String.Empty

                        ' CBool(Arg03) throws on text that is neither a boolean word nor a number.
                        ' strFolderPathHash is passed along but not read afterwards; only the
                        ' resolved ID is returned.
                        siGlobs.objEngine.folderEngine.FolderRelativePathToID(siGlobs.Arg01, siGlobs.Arg02,
                                                                              CBool(siGlobs.Arg03), strResolvedFolderID,
                                                                              strFolderPathHash)
                        strXMLResponse = strResolvedFolderID

                    Case "folderrename"
                        f = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")

                        If Not f Is Nothing Then
                            ' Renames the folder object found by path. False, -1 and Nothing are
                            ' fixed FolderRename arguments, and the result is sent through CStr.
                            strXMLResponse =
                                CStr(siGlobs.objEngine.folderEngine.FolderRename(f, siGlobs.Arg02, False, -1, Nothing))
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If


                    Case "folderview", "folderviewfiles"
                        ' Arg01 must be numeric for CInt and is passed as an integer directly,
                        ' without path resolution. Arg02 to Arg05 pass through.
                        strXMLResponse =
                            siGlobs.objEngine.folderEngine.FolderViewFiles(CInt(siGlobs.Arg01), siGlobs.Arg02,
                                                                           siGlobs.Arg03, siGlobs.Arg04, siGlobs.Arg05)

                    Case "guestsignon"
                        ' The guest package is rebuilt from session state before anything is read
                        ' from it. The payload starts with the guest's user info followed by the
                        ' package XML.
                        pkg = New SILGuestPackageInfo(siGlobs)
                        pkg.LoadFromSession()
                        strXMLResponse = siGlobs.objUser.ReturnUserInfoXML(False, False, False) & pkg.ToXMLString
                        ' A package ID of "0" stops here with no guest message appended. Exit
                        ' Select still lets the envelope be built afterwards.
                        If pkg.PkgID = "0" Then Exit Select
                        ' Add any message for the guest
                        strXMLResponse = strXMLResponse & siGlobs.objEngine.msgEngine.MsgGetMessageForGuestXml(pkg.AccessCode,
                                                                                                               True)

                    Case "guestmsgread"
                        pkg = New SILGuestPackageInfo(siGlobs)
                        pkg.LoadFromSession()
                        ' Returns only the guest message XML for the session package's access
                        ' code; no user or package XML is added.
                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgGetMessageForGuestXml(pkg.AccessCode, True)

                    Case "guestmsgpost"
                        pkg = New SILGuestPackageInfo(siGlobs)
                        pkg.LoadFromSession()

                        ' Arg04 is the message body. The CleanedMessage object, not the raw text,
                        ' is what MsgPostForGuest receives.
                        Dim cleaned As New CleanedMessage(siGlobs.Arg04, True)
                        If Not cleaned.IsSafe Then
                            ' 2017-04-25 Provide an error message when the message content
                            ' cannot be cleaned of potential exploits.
                            IndicateCannotCleanSecMsg()
                            ' Exit Select leaves strXMLResponse empty, so nothing is posted and
                            ' the reply's payload is empty.
                            Exit Select
                        End If

                        ' Arg01, Arg09 and Arg08 go with the package and cleaned body; "" and 0
                        ' are fixed.
                        strXMLResponse = _
                            siGlobs.objEngine.msgEngine.MsgPostForGuest(pkg, siGlobs.Arg01, cleaned, siGlobs.Arg09,
                                                                                   siGlobs.Arg08, "", 0)

                    Case "hostpermitadd"
                        ' The payload is "True" unless InstAddHostAccess returns -1. For example,
                        ' a result of 12 gives "True" and -1 gives "False". CInt on Arg01 and
                        ' Arg04 throws on non-numeric text.
                        strXMLResponse =
                            CStr(
                                CBool(
                                    siGlobs.objEngine.orgEngine.InstAddHostAccess(CInt(siGlobs.Arg01), siGlobs.Arg02,
                                                                                  siGlobs.Arg03, CInt(siGlobs.Arg04),
                                                                                  siGlobs.Arg05, siGlobs.Arg06) <>
                                    -1))


                    Case "hostpermitdelete"
                        ' Arg01 and Arg02 are converted with CInt and throw on non-numeric text;
                        ' the engine's result is sent through CStr.
                        strXMLResponse =
                            CStr(siGlobs.objEngine.orgEngine.InstDeleteHostAccess(CInt(siGlobs.Arg01),
                                                                                  CInt(siGlobs.Arg02)))

                    Case "hostpermitlist"
                        ' Lists entries for the organization number in Arg01, with the "all"
                        ' filter fixed.
                        strXMLResponse = siGlobs.objEngine.orgEngine.InstListHostAccess(CInt(siGlobs.Arg01), "all")

                    Case "hostpermitswap"
                        ' Arg01 and Arg02 must be numeric; Arg03 passes through.
                        strXMLResponse = _
                            CStr(siGlobs.objEngine.orgEngine.InstSwapHostAccess(CInt(siGlobs.Arg01), CInt(siGlobs.Arg02),
                                                                                siGlobs.Arg03))

                    Case "instchangemotd"
                        ' Arg01 is converted with CInt and Arg02 passes unchanged; the result is
                        ' sent through CStr.
                        strXMLResponse = CStr(siGlobs.objEngine.orgEngine.InstChangeMOTD(CInt(siGlobs.Arg01), siGlobs.Arg02))

                    Case "instchangescheme"
                        strXMLResponse =
                            CStr(
                                siGlobs.objEngine.orgEngine.InstChangeScheme(CInt(siGlobs.Arg01), CInt(siGlobs.Arg02)))

                    Case "instchangesettings"
                        ' The organization comes from the signed-in user, not from the arguments.
                        ' DirectCast throws InvalidCastException if objUser is not a SILUser.
                        ' Arg01 to Arg06 pass through.
                        strXMLResponse = _
                            CStr(siGlobs.objEngine.orgEngine.InstChangeSettings(DirectCast(siGlobs.objUser, _
                                                                                           SILUser).InstID, siGlobs.Arg01,
                                                                                siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04,
                                                                                siGlobs.Arg05, siGlobs.Arg06))

                    Case "instlist"
                        ' this is read only, so we can use organizations other than the current
                        ' organization.

                        strXMLResponse = siGlobs.objEngine.orgEngine.InstListQuick("", "", "", "")

                    Case "liccheck"
                        ' Returns a list of all licensed cutomer functions as well as total user count per type
                        strXMLResponse = siGlobs.objEngine.sysEngine.SysCheckLicense(siGlobs.Arg01)

                    Case "loglistnewitems"
                        ' Get any new log items between last newitems call and 
                        ' the passed-in date.

                        strXMLResponse = siGlobs.objEngine.LogListNewItems(siGlobs.Arg01)

                    Case "mailboxaddbypath"
                        ' Same engine call as folderaddbypath, but the access mode is fixed at 2
                        ' and the last flag is True instead of False. No clamp is needed because
                        ' the caller cannot supply the mode.
                        strXMLResponse = siGlobs.objEngine.folderEngine.FolderAddByPath(siGlobs.Arg01, False, 2, Nothing,
                                                                                        Nothing, True, True)

                    Case "mailboxdelete"

                        ' The mailbox path in Arg01 is resolved to an ID and held to the same
                        ' positive, at-least-100000 rule as the folder branches. A smaller
                        ' positive ID is refused with message 60009, and a non-positive one with
                        ' message 60041.
                        strFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)
                        If CLng(strFolderID) > 0 Then
                            If CLng(strFolderID) >= 100000 Then
                                ' True, True, "0", False, Nothing and Nothing are fixed
                                ' MailboxDelete arguments after the ID.
                                strXMLResponse = CStr(siGlobs.objEngine.MailboxDelete(strFolderID, True, True, "0", False,
                                                                                      Nothing, Nothing))
                            Else
                                ErrorCode = 2020
                                ErrorDescription = siGlobs.objI11N.GetMsg(60009)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60041, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If


                    Case "mailboxlistall"
                        ' Lists the signed-in user's own mailboxes only. Arg01 is read as a
                        ' boolean through StrToBool, and False is fixed as the second argument.
                        strXMLResponse = siGlobs.objEngine.MailboxListXMLForUser(siGlobs.objUser.Username, False,
                                                                                 SILUtility.StrToBool(siGlobs.Arg01))

                    Case "mailboxrename"

                        ' Same ID checks as mailboxdelete, but a low ID is refused with message
                        ' 60016. The rename goes by CInt ID rather than by a folder object.
                        strFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)
                        If CLng(strFolderID) > 0 Then
                            If CLng(strFolderID) >= 100000 Then
                                strXMLResponse =
                                    CStr(siGlobs.objEngine.folderEngine.FolderRename(CInt(strFolderID), siGlobs.Arg02,
                                                                                     False, -1, Nothing))

                            Else
                                ErrorCode = 2020
                                ErrorDescription = siGlobs.objI11N.GetMsg(60016)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60041, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "makerandompassword"
                        ' Arg01 names the user. If it resolves, the username is used; otherwise
                        ' the raw Arg01 text is passed on, so a password is still generated for a
                        ' name that matches no user.
                        If siGlobs.Arg01 <> "" Then
                            strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                            If strUserName = "" Then
                                strUserName = siGlobs.Arg01
                            End If
                            ' Length and strength come from the signed-in user's organization
                            ' settings InstPassLength and InstPassStrength.
                            strXMLResponse =
                                siGlobs.objUtility.MakeRandomPassword(strUserName, siGlobs.objUser.InstPassLength,
                                                                      siGlobs.objUser.InstPassStrength)
                        Else
                            ' This branch sets the error on the engine object rather than on this
                            ' class. The fallback after the Select copies it into ErrorCode,
                            ' because the local code is still 0.
                            siGlobs.objEngine.ErrorCode = 2850
                            siGlobs.objEngine.ErrorDescription = siGlobs.objI11N.GetMsg(60017)
                            strXMLResponse = ""
                        End If

                    Case "msgdelete"
                        ' Arg01: message ID
                        ' Arg02: folderID
                        ' Arg03: loginName

                        ' First check if current user may delete this message.
                        ' For most people this is always the case.
                        ' For sendas users, they themselves and the real owner
                        ' can do it.

                        Dim blnMayDelete As Boolean = False
                        ' Each optional argument goes through FixUndefinedArg and is then compared
                        ' with "" to decide which checks apply.
                        Dim strFolderIDFixed As String = FixUndefinedArg(siGlobs.Arg02)
                        Dim strLoginNameFixed As String = FixUndefinedArg(siGlobs.Arg03)
                        Dim msgFolder As SILFolder

                        If strLoginNameFixed <> "" Then
                            Dim strResolvedUserName As String

                            ' If the login name resolves, the username replaces it; otherwise the
                            ' caller's text is kept as given.
                            strResolvedUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(strLoginNameFixed)
                            If strResolvedUserName <> "" Then
                                'The username was passed instead of the loginname.  We'll sniff it and allow it to be done
                                strLoginNameFixed = strResolvedUserName
                            End If
                        End If

                        ' Without a folder, only the caller's own messages qualify. An empty login
                        ' defaults to the signed-in username, and the delete is allowed only if
                        ' IsCurrentUser accepts the name.
                        If strFolderIDFixed = "" Then
                            If strLoginNameFixed = "" Then
                                strLoginNameFixed = siGlobs.objUser.Username
                            End If

                            If siGlobs.objUser.IsCurrentUser(strLoginNameFixed) Then
                                blnMayDelete = True
                            End If
                        Else
                            ' With a folder, it is resolved using the login name as the third
                            ' argument and must be a mailbox.
                            msgFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(strFolderIDFixed, False,
                                                                                     strLoginNameFixed)
                            'The following should filter out hostile msgs and trashes everything that's not a mailbox.
                            '   For the real owner, we want to make sure that one can delete
                            '   all their messages. For sendas users, we want to make sure that they can delete
                            '   from the drafts folder of the real user.
                            If Not msgFolder Is Nothing Then
                                If msgFolder.IsMailbox Then
                                    ' There are two ways to qualify. Either the mailbox belongs to
                                    ' the signed-in user, or it is the SystemType 1 folder named
                                    ' exactly "Drafts" and the signed-in user may send as its
                                    ' owner ("sendas" at level 10). A folder that is not a mailbox
                                    ' never qualifies.
                                    If siGlobs.objUser.IsCurrentUser(msgFolder.Owner) _
                                    OrElse (msgFolder.SystemType = 1 AndAlso
                                                msgFolder.Name = "Drafts" AndAlso
                                                siGlobs.objUser.MayXUser(msgFolder.Owner, siGlobs.objUser.InstID,
                                                                         "sendas", 10)) Then
                                        ' The caller's path is replaced by the resolved folder ID,
                                        ' so MsgDelete acts on the folder that passed the checks.
                                        ' The login name is not replaced here.
                                        strFolderIDFixed = msgFolder.ID
                                        blnMayDelete = True
                                    End If
                                End If
                            End If
                        End If

                        If blnMayDelete Then
                            strXMLResponse = _
                                CStr(
                                    siGlobs.objEngine.msgEngine.MsgDelete(siGlobs.Arg01, strFolderIDFixed, strLoginNameFixed,
                                                                          True))
                        Else
                            ' Every failed check ends in 2850 with message 60049 naming the
                            ' message ID, without saying which check failed.
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60049, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "msggetsettings"
                        ' Returns the signed-in user's message settings; no arguments are read.
                        strXMLResponse = siGlobs.objEngine.userEngine.UserGetMsgSettingsXML()

                    Case "msglist"
                        ' This value is a login name despite the variable's name. It is resolved
                        ' to a username when possible and passed as the third FolderPathToFolder
                        ' argument, the slot where other branches pass a login name.
                        Dim strFolderIDFixed As String = FixUndefinedArg(siGlobs.Arg02)

                        If strFolderIDFixed <> "" Then
                            Dim strResolvedUserName As String

                            strResolvedUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(strFolderIDFixed)
                            If strResolvedUserName <> "" Then
                                'The username was passed instead of the loginname.  We'll sniff it and allow it to be done
                                strFolderIDFixed = strResolvedUserName
                            End If
                        End If

                        Dim folder As SILFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False,
                                                                                                   strFolderIDFixed)
                        ' Listing needs all three: a folder was found, it is a mailbox, and the
                        ' signed-in user may view the owner's messages ("viewmsgs" at level 10).
                        ' AndAlso stops at the first failure, so folder is not read when it is
                        ' Nothing.
                        If Not folder Is Nothing AndAlso folder.IsMailbox AndAlso
                           siGlobs.objUser.MayXUser(folder.Owner, siGlobs.objUser.InstID, "viewmsgs", 10) Then
                            ' Empty strings and True, True are fixed; the folder owner is passed
                            ' beside the folder ID.
                            strXMLResponse = _
                                siGlobs.objEngine.msgEngine.MsgList(folder.ID, "", "", folder.Owner, True, True)
                        Else
                            ' No such mailbox, or the user may not view its messages.
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60041, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "msglistnew"
                        ' Arg01 is read as a boolean through StrToBool; 0 is fixed.
                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgListNew(SILUtility.StrToBool(siGlobs.Arg01), 0)

                    Case "msgmove"
                        Dim blnMayMove As Boolean = False
                        ' Arg02 is the source mailbox, Arg03 the target and Arg04 the login name;
                        ' all three go through FixUndefinedArg.
                        Dim strSourceFolderIDFixed As String = FixUndefinedArg(siGlobs.Arg02)
                        Dim strTargetFolderIDFixed As String = FixUndefinedArg(siGlobs.Arg03)
                        Dim strLoginNameFixed As String = FixUndefinedArg(siGlobs.Arg04)

                        If strLoginNameFixed <> "" Then
                            Dim strResolvedUserName As String

                            strResolvedUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(strLoginNameFixed)
                            If strResolvedUserName <> "" Then
                                'The username was passed instead of the loginname.  We'll sniff it and allow it to be done
                                strLoginNameFixed = strResolvedUserName
                            End If
                        End If

                        Dim folder As SILFolder
                        Dim target As SILFolder

                        ' An empty source leaves blnMayMove False, so a move without a source
                        ' fails with message 60049.
                        If strSourceFolderIDFixed <> "" Then
                            ' The user is specifying a folder other than the one he owns.
                            ' We need to see whether it is a mailbox of someone he is allowed to send as
                            folder = siGlobs.objEngine.folderEngine.FolderPathToFolder(strSourceFolderIDFixed, False,
                                                                                       strLoginNameFixed)
                            If Not folder Is Nothing Then
                                ' The source is a Mailbox
                                If folder.IsMailbox Then
                                    ' Is it a system mailbox and if so which one? Is loginName allowed to SendAs from it?
                                    If (folder.SystemType = 0) OrElse
                                       ((folder.Name <> "Drafts") AndAlso (folder.Name <> "Templates")) Then
                                        ' A source qualifies when it is not a system folder
                                        ' (SystemType 0), or is one named neither "Drafts" nor
                                        ' "Templates". For example, a non-system folder called
                                        ' "Drafts" passes, but a system "Drafts" does not. The
                                        ' signed-in user must also be allowed to send as the
                                        ' owner.
                                        If siGlobs.objUser.MayXUser(folder.Owner, siGlobs.objUser.InstID, "sendas", 10) Then
                                            ' Lets check the target
                                            strSourceFolderIDFixed = folder.ID
                                            ' From here on the owner's name replaces the caller's
                                            ' login name, and the target below is looked up with
                                            ' that name as the third argument.
                                            strLoginNameFixed = folder.Owner
                                            ' An empty target is accepted and passed to MsgMove as
                                            ' "".
                                            If strTargetFolderIDFixed = "" Then
                                                blnMayMove = True
                                            Else
                                                target = siGlobs.objEngine.folderEngine.FolderPathToFolder(strTargetFolderIDFixed,
                                                                                                        False,
                                                                                                        strLoginNameFixed)
                                                ' The target must pass the same mailbox and
                                                ' Drafts/Templates rule as the source; no separate
                                                ' send-as check is made for the target.
                                                If Not target Is Nothing Then
                                                    ' The target is a Mailbox
                                                    If target.IsMailbox Then
                                                        ' Is it a system mailbox and if so which one? Is loginName allowed to SendAs from it?
                                                        If (target.SystemType = 0) OrElse
                                                           ((target.Name <> "Drafts") AndAlso (target.Name <> "Templates")) Then
                                                            strTargetFolderIDFixed = target.ID
                                                            blnMayMove = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        If blnMayMove Then
                            ' Arg01 is the message ID; source, target and login are the values
                            ' replaced during the checks above.
                            strXMLResponse = _
                                CStr(siGlobs.objEngine.msgEngine.MsgMove(siGlobs.Arg01, strSourceFolderIDFixed,
                                                                         strTargetFolderIDFixed,
                                                                         strLoginNameFixed, True))
                        Else
                            ' No.
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60049, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "msgaddattchfromexisting"
                        ' Arg01 passes unchanged to MsgAddAttachmentFromExisting.
                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgAddAttachmentFromExisting(siGlobs.Arg01)

                    Case "msgpost"
                        Dim bMayPost As Boolean = False
                        ' Opt08 names the user to send as. Empty means the signed-in user, for
                        ' whom posting is allowed without a further check.
                        Dim strResolvedLoginName As String = FixUndefinedArg(siGlobs.Opt08)

                        If strResolvedLoginName = "" Then
                            strResolvedLoginName = siGlobs.objUser.Username
                            bMayPost = True
                        Else
                            Dim dUsers As SILDictionary(Of String, String)
                            Dim strMatchedUser As String
                            Dim key As KeyValuePair(Of String, String)

                            ' An email address in Opt08 is matched against users in the signed-in
                            ' user's organization who have that address; the two True flags are
                            ' fixed.
                            If SILUtility.isValidEmail(strResolvedLoginName, False) Then
                                ' Find the set of shared users, if any, that have this email address
                                dUsers = siGlobs.objEngine.userEngine.UserGetListOfUsersWithEmailAddress(strResolvedLoginName,
                                                                                                        siGlobs.objUser.
                                                                                                            InstID, True,
                                                                                                        True)
                                ' Decide whether to sendas as one of the matching users
                                ' or to just send as the current user
                                strMatchedUser = ""
                                ' Exactly one permitted match is used. If three users share the
                                ' address and only one may be sent as, that one is chosen. If two
                                ' may be sent as, the loop falls back to the signed-in user at the
                                ' second and stops. If none may be, the check after the loop falls
                                ' back the same way.
                                For Each key In dUsers
                                    If siGlobs.objUser.MayXUser(key.Key, siGlobs.objUser.InstID, "sendas", 10) Then
                                        If strMatchedUser = "" Then
                                            ' This is the first one we found and we can send as them
                                            siGlobs.objDebug.Log(50,
                                                                 "SILMachine: MsgPost: Matching incoming email address " &
                                                                 strResolvedLoginName & " to valid shared user " & key.Key)
                                            strMatchedUser = key.Key
                                        Else
                                            ' We already found one. So there is more than 1 matching shared user
                                            ' we can send as. Do not send as one. Just default back to current user.
                                            siGlobs.objDebug.Log(20,
                                                                 "SILMachine: MsgPost: Another valid shared user " & key.Key &
                                                                 " matched, after already matching " & strMatchedUser &
                                                                 ". Send as user is invalid.")
                                            strMatchedUser = siGlobs.objUser.Username
                                            Exit For
                                        End If
                                    End If
                                Next
                                If strMatchedUser = "" Then
                                    siGlobs.objDebug.Log(20,
                                                         "SILMachine: MsgPost: Did't match any valid shared users to incoming email address " &
                                                         strResolvedLoginName)
                                    strMatchedUser = siGlobs.objUser.Username
                                End If
                                strResolvedLoginName = strMatchedUser
                                ' The email path always ends with posting allowed, because the
                                ' sender falls back to the signed-in user.
                                bMayPost = True
                            Else
                                ' A non-email Opt08 is resolved as a login name, kept as given if
                                ' it does not resolve, and must then pass the send-as check.
                                ' Failing that check leads to error 2020 with message 30489, set
                                ' on the engine object.
                                strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(strResolvedLoginName)
                                If strUserName <> "" Then
                                    'The username was passed instead of the loginname.  We'll sniff it and allow it to be done
                                    strResolvedLoginName = strUserName
                                End If

                                If siGlobs.objUser.MayXUser(strResolvedLoginName, siGlobs.objUser.InstID, "sendas", 10) Then
                                    bMayPost = True
                                End If
                            End If
                        End If

                        ' SetSendAsUserInfoIfNec is called before the SendAsUser* session values
                        ' are read below; those values feed the email, notification, limit and
                        ' format decisions.
                        If bMayPost Then
                            ' Make Sure User can create new messages from this account!

                            siGlobs.objUser.SetSendAsUserInfoIfNec(strResolvedLoginName)

                            'Split our recipient list into individuals and create list to send.
                            Dim arrTargetFolders As List(Of String)

                            arrTargetFolders = Nothing

                            ' TargetFolder List
                            If siGlobs.Arg09 <> "" Then
                                ' Arg09 holds comma-separated target folders, and each entry is
                                ' replaced by what FolderPathToID returns for it. With Arg09 empty
                                ' the list stays Nothing and is still handed to ListJoin.
                                arrTargetFolders = New List(Of String)(Split(siGlobs.Arg09, ","))

                                'Convert to folder IDs in case users pass in paths to proper nicknames.
                                For i = 0 To arrTargetFolders.Count - 1
                                    arrTargetFolders(i) = _
                                        siGlobs.objEngine.folderEngine.FolderPathToID(arrTargetFolders(i), Nothing, False, False)
                                Next
                            End If

                            ' Prepare the various types of recipients for the send process
                            Dim blnDeliverCCBCC As Boolean

                            ' Opt07 is forced to "0" unless it is exactly "1", then read back as
                            ' the CC/BCC delivery flag.
                            If siGlobs.Opt07 <> "1" Then
                                siGlobs.Opt07 = "0" ' don't deliver CC or BCC if bad (or passed in) flag
                            End If

                            blnDeliverCCBCC = SILUtility.StrToBool(siGlobs.Opt07)

                            'Make sure we weren't passed CC and BCC with no TO
                            If (siGlobs.objSession.GetValue("SendAsUserEmail") = "") OrElse
                               (siGlobs.objSession.GetValue("SendAsUserReceivesNotification") = "0") Then
                                ' CC/BCC delivery is switched off whenever the send-as session has
                                ' no email address or its notification value is "0", whatever
                                ' Opt07 said.
                                blnDeliverCCBCC = False
                            End If

                            ' These are the recipient lists MsgGetRecipientListFromString fills
                            ' from the address string in Arg02. CCBCCList is handed over together
                            ' with blnDeliverCCBCC.
                            Dim TORecipientList As New SILMsgRecipientList
                            Dim CCBCCList As New SILMsgRecipientList

                            ' If the address string cannot be turned into recipients, nothing is
                            ' posted and the payload is "False".
                            If siGlobs.objEngine.msgEngine.MsgGetRecipientListFromString(siGlobs.Arg02, TORecipientList,
                                                                                        blnDeliverCCBCC, CCBCCList,
                                                                                        strResolvedLoginName) Then
                                'Update working user variables if necessary.

                                If siGlobs.Arg12 = "-1" Then
                                    ' if we aren't sending from home inst, compensate
                                    If SILUtility.IntToBool(siGlobs.objUser.InstEnforceMaxAttchDownloads) Then
                                        Dim strTempDownloadLimit As String

                                        ' Arg12 = "-1" asks for the default download limit. When
                                        ' the organization enforces a maximum, the session's
                                        ' custom limit is used unless it is "" or "0", in which
                                        ' case the organization default applies. For example,
                                        ' enforcement on with a session value of "" gives
                                        ' InstDefaultOrgMaxDownloads.
                                        strTempDownloadLimit = siGlobs.objSession.GetValue("SendAsUserDefaultCustomDownloadLimit")
                                        If strTempDownloadLimit = "" OrElse strTempDownloadLimit = "0" Then
                                            siGlobs.Arg12 = CStr(siGlobs.objUser.InstDefaultOrgMaxDownloads)
                                        Else
                                            siGlobs.Arg12 = strTempDownloadLimit
                                        End If
                                    Else
                                        ' With no enforced maximum, the default download limit
                                        ' becomes "0".
                                        siGlobs.Arg12 = "0"
                                    End If
                                End If


                                If siGlobs.Arg05 = "-1" Then
                                    ' Arg05 = "-1" asks for the default message expiration,
                                    ' resolved the same way. Only when InstMessagesCleanType
                                    ' equals 2 is the session's custom value or the organization
                                    ' default used; otherwise it is "0". CInt(True) is -1 in
                                    ' Visual Basic, and that is the value IntToBool receives.
                                    If SILUtility.IntToBool(CInt(siGlobs.objUser.InstMessagesCleanType = 2)) Then
                                        Dim strTempDaysLimit As String

                                        strTempDaysLimit = siGlobs.objSession.GetValue("SendAsUserDefaultCustomMsgExpiration")
                                        If strTempDaysLimit = "" OrElse strTempDaysLimit = "0" Then
                                            siGlobs.Arg05 = CStr(siGlobs.objUser.InstDefaultUserCustomMsgExpiration)
                                        Else
                                            siGlobs.Arg05 = strTempDaysLimit
                                        End If

                                    Else
                                        siGlobs.Arg05 = "0"
                                    End If
                                End If


                                'Pilot change 6 16 07:  setteled on unlimited as default
                                If siGlobs.Arg08 = "-1" Then
                                    ' Arg08 = "-1" is turned into "0"; any other value passes
                                    ' through.
                                    siGlobs.Arg08 = "0"
                                End If


                                'Pilot Change 6 20 07 now requiring EVERYTHING to be complete
                                If siGlobs.Arg11 = "-1" Then
                                    ' Arg11 = "-1" is likewise turned into "0".
                                    siGlobs.Arg11 = "0"
                                End If

                                ' The body is cleaned only after recipients and limits are
                                ' settled. If it cannot be cleaned, the branch still exits with an
                                ' empty payload and nothing is posted.
                                Dim cleaned As New CleanedMessage(siGlobs.Arg04, True)
                                If Not cleaned.IsSafe Then
                                    ' 2017-04-25 Provide an error message when the message content
                                    ' cannot be cleaned of potential exploits.
                                    IndicateCannotCleanSecMsg()
                                    Exit Select
                                End If

                                ' Opt04 defaults on: anything other than "0" becomes "1". Opt05
                                ' defaults off: anything other than "1" becomes "0". For example,
                                ' empty Opt04 and Opt05 become "1" and "0".
                                If siGlobs.Opt04 <> "0" Then
                                    siGlobs.Opt04 = "1"
                                End If

                                If siGlobs.Opt05 <> "1" Then
                                    siGlobs.Opt05 = "0"
                                End If

                                Dim msgID As String
                                ' MsgPost returns the new message ID as text. The target folders
                                ' are rejoined into one comma-separated string, and the normalized
                                ' Opt04 and Opt05 are passed as booleans.
                                msgID = siGlobs.objEngine.msgEngine.MsgPost(siGlobs.Arg01, TORecipientList, siGlobs.Arg03,
                                                                            cleaned, SILUtility.ListJoin(arrTargetFolders, ","),
                                                                            siGlobs.Arg08, siGlobs.Arg07, siGlobs.Arg11,
                                                                            siGlobs.Arg12,
                                                                            siGlobs.Arg05, siGlobs.Arg06, "", False,
                                                                            SILUtility.StrToBool(siGlobs.Opt04),
                                                                            SILUtility.StrToBool(siGlobs.Opt05), Nothing,
                                                                            blnDeliverCCBCC, CCBCCList, strResolvedLoginName, 0)

                                ' CDbl reads the ID as a number, and 0 means nothing was posted,
                                ' giving a "False" payload. CDbl throws if the returned text is
                                ' not numeric.
                                If CDbl(msgID) = 0 Then
                                    ' Something bad happened.  (Permissions)
                                    strXMLResponse = CStr(False)
                                Else
                                    ' With Opt05 = "1", the reply also carries
                                    ' MsgGetNewPackageNotification's text in a NotificationBody
                                    ' CDATA element. Its format comes from the
                                    ' SendAsUserEmailFormat session value unless Opt06 is numeric;
                                    ' for example, Opt06 = "2" overrides it with 2. CInt on the
                                    ' session value throws if it is empty or non-numeric.
                                    If siGlobs.Opt05 = "1" Then
                                        Dim notifyFmt As Integer

                                        notifyFmt = CInt(siGlobs.objSession.GetValue("SendAsUserEmailFormat"))

                                        If siGlobs.Opt06 <> "" AndAlso IsNumeric(siGlobs.Opt06) Then
                                            'override format based on caller preference
                                            notifyFmt = CInt(siGlobs.Opt06)
                                        End If

                                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgGetMessage(msgID, False, "",
                                                                                                   strResolvedLoginName,
                                                                                                   False, True, False,
                                                                                                   False, False) +
                                                         SILUtility.MakeCDataTag("NotificationBody",
                                                                                 siGlobs.objEngine.msgEngine.MsgGetNewPackageNotification(msgID,
                                                                                                                                                siGlobs.Arg01,
                                                                                                                                                siGlobs.Arg03,
                                                                                                                                                TORecipientList,
                                                                                                                                                CBool(
                                                                                                                                                    siGlobs.Opt04),
                                                                                                                                                cleaned.Value,
                                                                                                                                                notifyFmt,
                                                                                                                                                strResolvedLoginName)) +
                                                         SILUtility.MakeTag("RecipientList", TORecipientList.ToXMLString)
                                    Else
                                        ' Without Opt05, the payload is the posted message XML
                                        ' followed only by the RecipientList element.
                                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgGetMessage(msgID, False, "",
                                                                                                   strResolvedLoginName,
                                                                                                   False, False, False,
                                                                                                   False, False) +
                                                         SILUtility.MakeTag("RecipientList", TORecipientList.ToXMLString)

                                    End If
                                End If
                            Else
                                ' The recipient list could not be resolved
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ' User is not permitted to send as this user
                            siGlobs.objEngine.ErrorCode = 2020
                            ' The send-as refusal is set on the engine object and reaches the
                            ' envelope through the fallback after the Select.
                            siGlobs.objEngine.ErrorDescription = siGlobs.objI11N.GetMsg(30489)
                            strXMLResponse = CStr(False)
                        End If

                    Case "msgsaveasdraft"
                        ' Opt08 names the send-as user as in msgpost, but here it is only resolved
                        ' to a username when possible.
                        Dim strResolvedLoginName As String = FixUndefinedArg(siGlobs.Opt08)

                        If strResolvedLoginName <> "" Then
                            strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(strResolvedLoginName)

                            If strUserName <> "" Then
                                'The username was passed instead of the loginname.  We'll sniff it and allow it to be done
                                strResolvedLoginName = strUserName
                            End If
                        End If

                        ' As in msgpost, a body that cannot be cleaned exits with an empty
                        ' payload.
                        Dim cleaned As New CleanedMessage(siGlobs.Arg04, True)
                        If Not cleaned.IsSafe Then
                            IndicateCannotCleanSecMsg()
                            Exit Select
                        End If

                        ' Opt01 to Opt04 pass through raw here, whereas msgpost normalizes Opt04
                        ' first. The cleaned body takes the place of Arg04.
                        strXMLResponse = _
                            siGlobs.objEngine.msgEngine.MsgSaveAsDraft(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Opt01,
                                                                          siGlobs.Opt02, siGlobs.Opt03, siGlobs.Arg03,
                                                                          cleaned, siGlobs.Arg09,
                                                                          siGlobs.Arg08, siGlobs.Arg07, siGlobs.Arg11,
                                                                          siGlobs.Arg12, siGlobs.Arg05, siGlobs.Arg10,
                                                                          siGlobs.Opt04, strResolvedLoginName, 0)

                    Case "msgread"
                        Dim blnCanRead As Boolean = False
                        ' Arg02 is the folder and Arg03 the login name. Both go through
                        ' FixUndefinedArg, and the login is resolved to a username when possible.
                        Dim strFolderIDFixed As String = FixUndefinedArg(siGlobs.Arg02)
                        Dim strLoginNameFixed As String = FixUndefinedArg(siGlobs.Arg03)

                        If strLoginNameFixed <> "" Then
                            Dim strResolvedUserName As String

                            strResolvedUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(strLoginNameFixed)
                            If strResolvedUserName <> "" Then
                                'The username was passed instead of the loginname.  We'll sniff it and allow it to be done
                                strLoginNameFixed = strResolvedUserName
                            End If
                        End If

                        ' With no folder, an empty login asks the message engine whether the
                        ' signed-in user can access message Arg01. A login name instead requires
                        ' "viewmsgs" permission on that user at level 10.
                        If strFolderIDFixed = "" Then
                            ' Can current user access a message at all?
                            If strLoginNameFixed = "" Then
                                blnCanRead = siGlobs.objEngine.msgEngine.MsgCurrentUserCanAccessMessage(siGlobs.Arg01, False,
                                                                                                            strLoginNameFixed,
                                                                                                            False)
                            Else
                                blnCanRead = siGlobs.objUser.MayXUser(strLoginNameFixed, siGlobs.objUser.InstID, "viewmsgs", 10)
                            End If
                        Else
                            ' No.
                            Dim readFolder As SILFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(strFolderIDFixed, False,
                                                                                            strLoginNameFixed)
                            ' With a folder, it must be a mailbox whose owner the signed-in user
                            ' may view. The folder and login are then replaced by the resolved
                            ' folder ID and the owner.
                            If Not readFolder Is Nothing Then
                                ' Yes
                                ' Get the mailbox's owner
                                If readFolder.IsMailbox Then
                                    If siGlobs.objUser.MayXUser(readFolder.Owner, siGlobs.objUser.InstID, "viewmsgs", 10) Then
                                        ' Yes
                                        strFolderIDFixed = readFolder.ID
                                        strLoginNameFixed = readFolder.Owner
                                        blnCanRead = True
                                    End If
                                End If
                            End If
                        End If

                        If blnCanRead Then
                            ' Arg01 is the message ID. MsgGetMessage gets True as its second
                            ' argument and the pattern True, False, True, True, False after the
                            ' login, which differs from the patterns msgpost uses.
                            strXMLResponse = _
                                siGlobs.objEngine.msgEngine.MsgGetMessage(siGlobs.Arg01, True, strFolderIDFixed,
                                                                          strLoginNameFixed,
                                                                          True, False, True, True, False)
                        Else
                            ' No.
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60049, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "msgsendreceipt"
                        ' Arg01 and Arg02 pass through, with "" and False fixed.
                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgGetSendReceiptXML(siGlobs.Arg01, siGlobs.Arg02, "",
                                                                                          False)

                    Case "msgrecall"
                        ' The recall result is sent through CStr; the second argument is fixed as
                        ' "".
                        strXMLResponse = CStr(siGlobs.objEngine.msgEngine.MsgRecall(siGlobs.Arg01, ""))

                    Case "msgloaddrafttemplate"
                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgGetDraftTemplate(siGlobs.Arg01)

                    Case "msgsavebody"
                        ' Cleans XHTML content of the subject and body before saving them
                        Dim unCleanSubject As String
                        Dim unCleanBody As String

                        ' Subject (Arg01) and body (Arg04) both go through XHTMLUnClean first. The
                        ' same values are stored under the session keys MyMsgSubject and MyMsgBody
                        ' and written to the temp file. No payload is set, so the reply's Payload
                        ' is empty.
                        unCleanSubject = SILUtility.XHTMLUnClean(siGlobs.Arg01)
                        unCleanBody = SILUtility.XHTMLUnClean(siGlobs.Arg04)

                        siGlobs.objSession.SetValue("MyMsgSubject", unCleanSubject)
                        siGlobs.objSession.SetValue("MyMsgBody", unCleanBody)

                        siGlobs.objEngine.msgEngine.MsgSaveToTempFile(unCleanSubject, unCleanBody)

                    Case "msgsetsettings"
                        ' Arg01 to Arg04 pass to UserSetMsgSettings; the payload stays empty.
                        siGlobs.objEngine.userEngine.UserSetMsgSettings(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03,
                                                                        siGlobs.Arg04)

                    Case "msglistdelete"
                        Dim arrMsgIDs() As String
                        Dim arrFolderIDs() As String

                        ' Each comma list becomes an ArrayList and then a String array. CType
                        ' works because ToArray(GetType(String)) already produces a String().
                        arrMsgIDs = _
                            CType(siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg01, ",").ToArray(GetType(String)),
                                  String())
                        arrFolderIDs = _
                            CType(siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg02, ",").ToArray(GetType(String)),
                                  String())

                        ' Message IDs from Arg01 and folder IDs from Arg02 reach the engine as two
                        ' separate arrays.
                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgINLISTDelete(arrMsgIDs, arrFolderIDs)

                    Case "msglisttrash"
                        Dim arrMsgIDs() As String
                        Dim arrFolderIDs() As String

                        arrMsgIDs = _
                            CType(siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg01, ",").ToArray(GetType(String)),
                                  String())
                        arrFolderIDs = _
                            CType(siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg02, ",").ToArray(GetType(String)),
                                  String())

                        ' Same conversion as msglistdelete; only the engine call differs.
                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgINLISTTrash(arrMsgIDs, arrFolderIDs)


                    Case "msgcheckrecips"
                        ' Takes a list of recipients and returns all matches for each.
                        ' Arg01: list of names to check (a comma delimited list of
                        ' GROUP:xxxx			- group
                        ' USER:xxxx			- previous receiver of this users mail
                        ' user:xxxx@xxx.xxx	- e-mail address
                        ' Arg02: Sender whose address book is to be checked

                        'data return should be: XMLPacket(s)
                        '  One for each invalid recip followed by the collection of matches.
                        '  <Results>
                        '  	<InvalidRecip>		<- repeats per invalid recip.
                        '  		<RecipName></RecipName>
                        '  		<Matches></Matches>
                        '  	</InvalidRecip>
                        '  </Results>

                        Dim arrRecips(2) As String
                        Dim recip As String
                        Dim recipList As String
                        Dim retXML As String = String.Empty

                        ' Arg02 names whose address book is checked. It is resolved to a username
                        ' when possible and kept as given otherwise.
                        recipList = siGlobs.Arg02

                        If recipList <> "" Then
                            strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(recipList)
                            If strUserName <> "" Then
                                ' This is user ID not an username.  Username was passed in legitimately or an
                                'email address was passed.
                                recipList = strUserName
                            End If
                        End If

                        ' We may check addresses (Outlook) if allowed
                        If recipList = "" OrElse siGlobs.objUser.MayXUser(recipList, siGlobs.objUser.InstID, "sendas", 10) Then
                            ' we are only allowed to check ours or valid shared UIDs or owned UIDs - Outlook
                            Dim userXML As XmlDocument
                            ' The user list XML is loaded once, outside the loop, and reused for
                            ' every recipient lookup.
                            userXML =
                                Core.Xml.GetSafeNonValidatingXmlDocumentFromString(siGlobs.objEngine.userEngine.MsgUserListXML(recipList, True, ""))

                            ' An empty Arg01 leaves retXML empty, giving an empty Results element.
                            If siGlobs.Arg01 <> String.Empty Then
                                Dim arrRecipientsToCheck() As String
                                ' Unpack list of recipients
                                arrRecipientsToCheck = Split(siGlobs.Arg01, ",")

                                ' Iterate and process each recip.
                                For Each recip In arrRecipientsToCheck
                                    Dim lMatchesCount As Integer
                                    Dim strResults As String

                                    lMatchesCount = 0

                                    ' Each entry is trimmed and split by SplitUserlistEntry.
                                    ' Element 1 is treated as the kind (compared with "group") and
                                    ' element 2 as the name to look up.
                                    arrRecips = siGlobs.objUtility.SplitUserlistEntry(recip.Trim)
                                    strResults = siGlobs.objEngine.msgEngine.MsgUserLookup(arrRecips(2), arrRecips(1), recipList,
                                                                                        lMatchesCount, userXML)

                                    ' A recipient counts as valid only with exactly one match. For
                                    ' example, three entries matching once, not at all and three
                                    ' times produce two InvalidRecip elements, for the second and
                                    ' third entries.
                                    If lMatchesCount = 0 OrElse lMatchesCount > 1 Then
                                        ' The name gets a "GROUP:" prefix when the kind is "group"
                                        ' in any letter case. The Matches element holds the text
                                        ' MsgUserLookup returned.
                                        retXML &=
                                            "<InvalidRecip><RecipName>" & IIf(LCase(arrRecips(1)) = "group", "GROUP:", "") &
                                            arrRecips(2) & "</RecipName><Matches>" & strResults & "</Matches></InvalidRecip>"
                                    End If
                                Next
                            End If
                            strXMLResponse = "<Results>" & retXML & "</Results>"
                        Else
                            ' This check was initiated improperly
                            ' The user named on the Arg02 field did not match the user requesting the 
                            ' the check.
                            ErrorCode = 2850
                            ' Reached when Arg02 names a user the signed-in user may not send as.
                            ErrorDescription = siGlobs.objI11N.GetMsg(60026)
                            strXMLResponse = CStr(False)
                        End If

                    Case "userlistsendasusers"
                        ' Reads no arguments; "" and False are fixed.
                        strXMLResponse = siGlobs.objEngine.msgEngine.MsgGetSendAsUserXML("", False)

                    Case "reportrun"
                        ' Arg01 is a report name converted to an ID. CLng throws if the ID text is
                        ' not numeric, and a result of 0 or less is reported as not found.
                        Dim strReportID As String = siGlobs.objEngine.reportEngine.ReportNameToId(siGlobs.Arg01)

                        If CLng(strReportID) > 0 Then
                            ' The report output is wrapped in a CDATA section so that it travels
                            ' as text inside the Payload.
                            strXMLResponse = "<![CDATA[" & siGlobs.objEngine.reportEngine.ReportRun(strReportID) & "]]>"
                        Else
                            ErrorCode = 2850
                            ErrorDescription = "Unable to locate report '" & siGlobs.Arg01 & "'"
                            strXMLResponse = CStr(False)
                        End If

                    Case "reportruncustom"
                        ' Seven arguments pass to ReportRunCustom, and the output is wrapped in
                        ' CDATA as in reportrun.
                        strXMLResponse =
                            "<![CDATA[" &
                            siGlobs.objEngine.reportEngine.ReportRunCustom(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03,
                                                                           siGlobs.Arg04, siGlobs.Arg05, siGlobs.Arg06,
                                                                           siGlobs.Arg07) & "]]>"

                    ' Both names run the same signon logic; LogSignon's boolean result becomes the
                    ' text "True" or "False".
                    Case "signon", "samlsignon"

                        ' Returns False if the call fails

                        strXMLResponse = CStr(siGlobs.objUser.LogSignon(siGlobs.objUser.Username, "", False))
                        ' CBool turns the text back into a boolean. On "False" the payload stays
                        ' "False", and the error codes come from the engine or user object through
                        ' the checks after the Select.
                        If CBool(strXMLResponse) = False Then
                            ' User log-in denied.  Signon Failure called from LogSignon.
                            Exit Select
                        Else
                            ' Login successful.  Add to XML.

                            ' If the user must change their password then change them once they get a payload

                            If (siGlobs.objUser.IsRequiredChangePassword()) Then
                                ' A required password change is recorded in three places, in this
                                ' order: the user object, the session key MyMustChangePassword,
                                ' and the users table row through a parameterized update keyed by
                                ' @Username.
                                siGlobs.objUser.MustChangePassword = 1
                                siGlobs.objSession.SetValue("MyMustChangePassword", "1")
                                ' we are logged in here so go ahead and change the user's password
                                siGlobs.objWrap.DoUpdateQuery(
                                    "UPDATE users SET MustChangePassword='1' WHERE Username=@Username;",
                                    New Dictionary(Of String, Object) From {{"@Username", siGlobs.objUser.Username}})
                            End If

                            ' On success the payload is replaced by the user info XML, with Arg01
                            ' to Arg03 read as booleans through StrToBool.
                            strXMLResponse = siGlobs.objUser.ReturnUserInfoXML(SILUtility.StrToBool(siGlobs.Arg01),
                                                                               SILUtility.StrToBool(siGlobs.Arg02),
                                                                               SILUtility.StrToBool(siGlobs.Arg03))
                        End If

                    Case "signoff"
                        ' Arg01: "" for regular, provides audit logging and removes session
                        ' If the user is not a guest then signoff otherwise we don't really care

                        If (siGlobs.Arg01 = "noaudit" Or siGlobs.objUser.IsGuest) = False Then
                            ' The signoff is logged unless Arg01 is exactly "noaudit" or the user
                            ' is a guest; either condition makes the Or True and skips the log.
                            ' The payload is LogSignoff's result, or empty when it is skipped.
                            strXMLResponse = siGlobs.objUser.LogSignoff(siGlobs.objUser.Username, siGlobs.objUser.IPAddress)
                        End If
                        ' The organization ID is read first, then the user is switched to
                        ' anonymous in that organization and the session is removed. This order
                        ' holds whether or not the signoff was logged.
                        strInstID = siGlobs.objUser.InstID
                        siGlobs.objUser.ActAsAnonymousInInst(CInt(strInstID))
                        siGlobs.objUser.RemoveSession()

                    Case "signonfailure" 'signon failure to insecure ftp
                        ' param 1 "0" when the secure check failed, otherwise the user is not a member of the server group
                        ' param 2 IP address

                        'Our username from the failed login
                        strUserName = siGlobs.LoginName

                        ' The organization is found from the login name; a result of "0" falls
                        ' back to InstDefaultID.
                        strInstID = siGlobs.objUser.DiscoverInstID(strUserName, "0", strXMLResult, False)
                        If strInstID = "0" Then
                            'Couldn't resolve org.
                            strInstID = siGlobs.objEngine.orgEngine.InstDefaultID()
                        End If

                        ' Audit this failure

                        If siGlobs.Arg01 = "0" Then ' if Extra Param is 0 then we failed the SSL/UI check so the login is denied.
                            ' With Arg01 = "0", the failure is audited and recorded with
                            ' LogAccessFail only when LogInsecureFTPFailedSignons is "1". Any
                            ' other Arg01 value is always audited and recorded. Arg02 is passed as
                            ' the client address in both cases.
                            If siGlobs.LogInsecureFTPFailedSignons = "1" Then
                                ' Action code 6007 is cast to AuditLogActions.Security. Both audit
                                ' calls pass the same codes and "FTP" and differ only in the
                                ' description text.
                                siGlobs.objEngine.LogAuditLong(CType(6007, AuditLogActions.Security),
                                                               strInstID, strUserName, "", "", "", "", "", "",
                                                               siGlobs.Arg02, 2417, "FTP", "", "", "",
                                                               "Insecure FTP is not enabled", "", "", "", 0, "", "", "", "")
                                siGlobs.objUser.LogAccessFail(strUserName, CInt(strInstID), siGlobs.Arg02)
                            End If
                        Else ' we failed here because the user does not have read access to the server folder
                            siGlobs.objEngine.LogAuditLong(CType(6007, AuditLogActions.Security),
                                                           strInstID, strUserName, "", "", "", "", "", "",
                                                           siGlobs.Arg02, 2417, "FTP", "", "", "",
                                                           "Insecure FTP is not enabled for this IP", "", "", "", 0, "", "", "", "")
                            siGlobs.objUser.LogAccessFail(strUserName, CInt(strInstID), siGlobs.Arg02)
                        End If

                    Case "userloginnametousername"
                        ' The resolved username text is the whole payload; as the other branches
                        ' treat it, an empty payload means no match.
                        strXMLResponse = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                    Case "usercheck"
                        ' UserCheck receives the login name, Arg02 and the organization ID from
                        ' siGlobs, and its text is the payload. The two check branches below
                        ' follow the same pattern.
                        strXMLResponse = UserCheck(siGlobs.LoginName, siGlobs.Arg02, siGlobs.OrgID)

                    Case "sshkeycheck"
                        strXMLResponse = HandleSSHKeyCheck(siGlobs.LoginName, siGlobs.Arg02, siGlobs.OrgID)

                    Case "clientcertcheck"
                        strXMLResponse = HandleFTPClientCertCheck(siGlobs.LoginName, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, siGlobs.OrgID)

                    Case "useradd"
                        If siGlobs.Arg05 = "" Then
                            ' The owner is not specified.  The user owns himself.
                            siGlobs.Arg05 = siGlobs.Arg01
                        End If

                        strFolderID = siGlobs.Arg11 ' PathOfHomeFolder is Arg11

                        ' An empty home-folder path falls back to the organization's default
                        ' home-folder path.
                        If strFolderID = String.Empty Then
                            strFolderID = siGlobs.objUser.InstDefaultHomeFolderPath
                        End If

                        ' The home-folder path is passed twice, as the second and the thirteenth
                        ' argument. CInt(Arg07) throws on non-numeric text, and the literals in
                        ' the tail are fixed for this transaction.
                        strXMLResponse =
                            siGlobs.objEngine.userEngine.UserAdd(siGlobs.Arg01, strFolderID, siGlobs.Arg02, siGlobs.Arg03,
                                                                 siGlobs.Arg09, siGlobs.Arg04, siGlobs.Arg05, siGlobs.Arg06,
                                                                 "1", CInt(siGlobs.Arg07),
                                                                 siGlobs.Arg08, siGlobs.Arg10,
                                                                 strFolderID,
                                                                 "", "", "", False, "", False, False, 3, 3,
                                                                 "", "", "", False)


                    Case "useraddclone"
                        ' Arg01 names the user to clone, and its resolved username is passed even
                        ' if empty. Arg03 defaults to Arg02 when blank.
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                        If siGlobs.Arg03 = "" Then
                            siGlobs.Arg03 = siGlobs.Arg02
                        End If

                        strXMLResponse =
                            siGlobs.objEngine.userEngine.UserAddClone(strUserName, siGlobs.Arg02, strXMLResult,
                                                                      siGlobs.Arg03, siGlobs.Arg04, siGlobs.Arg05,
                                                                      siGlobs.Arg07, siGlobs.Arg08, siGlobs.Arg09,
                                                                      "", Nothing, False, False, 3, 3, "", "", "")

                    Case "useraddaddrbookentry"
                        ' UserAddAddrBookEntry
                        ' Returns:  True or False
                        ' This call supports:
                        ' check permission to affect a user
                        ' Existing and non-existing users may be added
                        ' user groups are not supported at this point
                        If CInt(siGlobs.objUser.Permission) >= 30 Then
                            ' Arg01 is the address-book owner's login name; its resolved username
                            ' is stored in strFolderID.
                            strFolderID = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                            If strFolderID <> "" Then
                                strUserName = siGlobs.Arg02

                                ' Check here to make sure that there isn't a UID layer to this.

                                If strUserName.ToLower().StartsWith("user:") Then
                                    Dim ex As String

                                    ' <sendto>
                                    ' 'user:' + uid + '@email.address'
                                    ' </sendto>

                                    ex = strUserName.Substring(5)
                                    ' For a "user:" entry, in any letter case, the text after the
                                    ' five-character prefix is resolved to a username, and the
                                    ' original text is kept if that fails. The prefix is rebuilt
                                    ' in lower case, so "USER:abc" becomes "user:" followed by the
                                    ' resolved name or by "abc".
                                    ex = siGlobs.objEngine.userEngine.UserLoginNameToUsername(ex)
                                    If ex = "" Then
                                        ex = strUserName.Substring(5)
                                    End If

                                    strUserName = "user:" & ex
                                End If


                                ' Entries without a "user:" prefix pass through untouched; Arg03
                                ' goes along unchanged.
                                strXMLResponse = _
                                    siGlobs.objEngine.userEngine.UserAddAddrBookEntry(strFolderID, strUserName,
                                                                                      siGlobs.Arg03)
                            Else
                                ' No User ID or name supplied
                                ErrorCode = 2850
                                ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ' Current user does not have proper permission.
                            ErrorCode = 2020
                            ' A Permission below 30 is refused with 2020 and message 60018.
                            ErrorDescription = siGlobs.objI11N.GetMsg(60018)
                            strXMLResponse = CStr(False)
                        End If

                    Case "useraddtemporary"

                        ' Add a user temporarily (on-the-fly - for recip auto addition)

                        Dim strTempUserID As String
                        ' Creates a user on the fly with Arg09 as the email address, the signed-in
                        ' user's organization, and fixed values such as "1", 6 and CStr(20). The
                        ' value left in strTempUserID by UserAdd is what the follow-up calls use
                        ' as the new user's ID.
                        Dim blnTempAdded As Boolean = False

                        'Arg09 is the email address
                        If siGlobs.objEngine.userEngine.UserAdd(
                                siGlobs.Arg01, strTempUserID, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg09,
                                siGlobs.objUser.InstID, siGlobs.Arg05, siGlobs.Arg01, "1", 6,
                                "", "", "", "", "", CStr(20), False, "", False, False, 3, 3,
                                "", "", "", False) Then

                            ' After a successful add, "user:" plus the ID goes into the signed-in
                            ' user's address book, and the user is then added to groups. AndAlso
                            ' skips the group step if the address-book step fails, and both must
                            ' succeed for blnTempAdded to be set.
                            If siGlobs.objEngine.userEngine.UserAddAddrBookEntry(siGlobs.objUser.Username, "user:" & strTempUserID,
                                                                                 "0") AndAlso
                               siGlobs.objEngine.userEngine.UserTempAddToMyGroups(strTempUserID, "") Then
                                ' A welcome message goes out immediately only when bit 4 of the
                                ' organization's InstTempUserOpts is set; it uses Arg02, Arg09 and
                                ' the organization's default language.
                                If SILUtility.BitIsSet(siGlobs.objUser.InstTempUserOpts, 4) Then
                                    siGlobs.objEngine.userEngine.UserSendImmediateWelcomeMessage(strTempUserID, siGlobs.Arg02,
                                                                                                siGlobs.Arg09,
                                                                                                siGlobs.objUser.InstLangOrgDefault)
                                End If
                                blnTempAdded = True
                            End If
                        End If

                        ' The payload is "True" or "False". A user created by UserAdd still yields
                        ' "False" if either follow-up step fails.
                        strXMLResponse = CStr(blnTempAdded)

                    Case "useraddressbooklist"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                        If strUserName <> "" Then
                            ' False and False are fixed UserListAddressBook arguments.
                            strXMLResponse = siGlobs.objEngine.userEngine.UserListAddressBook(strUserName, False, False)
                        Else
                            ' User cannot be found
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "useraddressbooklookup"
                        ' Arg01 is the search string
                        ' Arg03 is the owner of the address book and the user that you have to be allowed to send as in order to look up their address book.  If unpassed then assume the current user.

                        'data return should be: XMLPacket(s)
                        ' <Results>
                        '    <User>
                        '  	<IID>
                        '  	<ID>
                        '  	<LoginName>
                        '  	<FullName>
                        '  	<Email>
                        ' 	</User>
                        ' </Results>
                        Dim argUser As String = siGlobs.Arg03
                        Dim tmpUser As String

                        ' Arg03, the address-book owner, is resolved to a username when possible.
                        If argUser <> "" Then
                            'User Login Name to Username
                            tmpUser = siGlobs.objEngine.userEngine.UserLoginNameToUsername(argUser)
                            If tmpUser <> "" Then
                                ' This is user ID not an username.  Username was passed in legitimately or an 
                                'email address was passed.
                                argUser = tmpUser
                            End If
                        End If
                        ' Both Arg01 and Arg02 must be non-empty; otherwise the reply is 2850 with
                        ' message 60031.
                        If siGlobs.Arg01 <> "" AndAlso siGlobs.Arg02 <> "" Then
                            ' We may check addresses (Outlook) if allowed
                            If argUser = "" OrElse siGlobs.objUser.MayXUser(argUser, siGlobs.objUser.InstID, "sendas", 10) Then
                                ' An empty owner, or one the signed-in user may send as, is
                                ' accepted. The match count is not collected (0) and no user XML
                                ' is preloaded (Nothing), unlike msgcheckrecips.
                                strXMLResponse =
                                    "<Results>" & siGlobs.objEngine.msgEngine.MsgUserLookup(siGlobs.Arg01, siGlobs.Arg02, argUser,
                                                                                        0, Nothing) & "</Results>"
                            Else
                                ErrorCode = 2850
                                ErrorDescription = siGlobs.objI11N.GetMsg(60026)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ' cant search on nothing and cant locate unless we have a login name
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60031)
                            strXMLResponse = CStr(False)
                        End If


                    Case "userlistuseraddressbook", "usermyaddressbooklist"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        ' Both names serve the same listing. The owner in Arg01 must resolve, and
                        ' the signed-in user must be allowed to send as them. Arg02 passes on with
                        ' "Name", "asc" and "all" fixed.
                        If strUserName <> "" AndAlso siGlobs.objUser.MayXUser(strUserName, siGlobs.objUser.InstID, "sendas", 10) Then
                            strXMLResponse = _
                                siGlobs.objEngine.userEngine.UserListUserAddressBookXML(strUserName, siGlobs.Arg02, "Name",
                                                                                             "asc", "all")
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60026)
                            strXMLResponse = CStr(False)
                        End If


                    Case "usercertimport"
                        ' The certificate and key branches from here to usercertkeyremove all
                        ' resolve Arg01 to a username first. When it does not resolve, they report
                        ' 2850 with message 60001.
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then
                            ' Arg02 passes unchanged to UserCertImportFromString with the resolved
                            ' username.
                            strXMLResponse = siGlobs.objEngine.userEngine.UserCertImportFromString(strUserName, siGlobs.Arg02)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If


                    Case "userkeyimport"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then
                            ' Arg02 passes unchanged to UserKeyAdd.
                            strXMLResponse = siGlobs.objEngine.userEngine.UserKeyAdd(strUserName, siGlobs.Arg02)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If


                    Case "usercertkeyadd"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then
                            ' Arg02 and Arg03 pass to UserCertAdd, with False fixed.
                            strXMLResponse = siGlobs.objEngine.userEngine.UserCertAdd(strUserName, siGlobs.Arg02, siGlobs.Arg03, False)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If


                    Case "usercertkeylist"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then
                            strXMLResponse = siGlobs.objEngine.userEngine.UserGetCertKeyDetails(strUserName)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "usercertkeyremove"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then
                            ' Arg02 passes to UserCertDelete, with False fixed.
                            strXMLResponse = siGlobs.objEngine.userEngine.UserCertDelete(strUserName, siGlobs.Arg02, False)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If


                    Case "userchangepassword"

                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then

                            ' vbNullChar fills the second argument, and Arg03 and Arg04 go through
                            ' XHTMLUnClean before use. Arg05 passes through, while -2, CStr(True),
                            ' which is "True", and the rest are fixed.
                            strXMLResponse =
                                siGlobs.objEngine.userEngine.UserChangePassword(strUserName, vbNullChar,
                                                                                SILUtility.
                                                                                    XHTMLUnClean(siGlobs.Arg03),
                                                                                SILUtility.
                                                                                    XHTMLUnClean(siGlobs.Arg04),
                                                                                siGlobs.Arg05, -2, CStr(True),
                                                                                False, "", "", 0, "")
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "userchangedetails"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                        If strUserName <> "" Then
                            ' Arg03 to Arg07 fill their slots around the fixed values "", "1",
                            ' CStr(1), True and 3; Arg02 is not read.
                            strXMLResponse = _
                                siGlobs.objEngine.userEngine.UserChangeDetails(strUserName, "", siGlobs.Arg03, siGlobs.Arg04,
                                                                                  "1", siGlobs.Arg05, siGlobs.Arg06,
                                                                                  siGlobs.Arg07, CStr(1),
                                                                                  True, 3)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If


                    Case "userchangeemail"

                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                        If strUserName <> "" Then
                            ' Arg02 is passed as the new address; CStr(1) and CStr(True) send "1"
                            ' and "True".
                            strXMLResponse =
                                siGlobs.objEngine.userEngine.UserChangeEmail(strUserName, siGlobs.Arg02,
                                                                             CStr(1),
                                                                             CStr(True))
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "userchangesecurity"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                        If strUserName <> "" Then
                            ' Arg02 and Arg03 pass through with False fixed; the result is sent
                            ' through CStr.
                            strXMLResponse =
                                CStr(
                                    siGlobs.objEngine.userEngine.UserChangeSecurity(strUserName, siGlobs.Arg02,
                                                                                    siGlobs.Arg03,
                                                                                    False))
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "userchangesetting"

                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then
                            strXMLResponse =
                                CStr(siGlobs.objEngine.userEngine.UserChangeSetting(strUserName, siGlobs.Arg02,
                                                                                    siGlobs.Arg03, False))
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "userdelete"

                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then
                            ' Arg02 passes to UserDelete together with the resolved username.
                            strXMLResponse = CStr(siGlobs.objEngine.userEngine.UserDelete(strUserName, siGlobs.Arg02))
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "userdeleteaddrbookentry"
                        ' UserDeleteAddrBookEntry
                        ' Returns:  True or False

                        ' This call supports:
                        ' check permission to affect a user
                        ' user groups are not supported at this point

                        If CInt(siGlobs.objUser.Permission) >= 30 Then
                            ' Uses the same Permission gate of 30 and the same owner resolution as
                            ' useraddaddrbookentry, but refusal uses message 60019.
                            strFolderID = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                            If strFolderID <> "" Then
                                strUserName = siGlobs.Arg02

                                ' Only when Arg03 is exactly "user" is the entry in Arg02 resolved
                                ' as a login name; other kinds are passed as given.
                                If siGlobs.Arg03 = "user" Then
                                    strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(strUserName)
                                End If

                                strXMLResponse = _
                                    siGlobs.objEngine.userEngine.UserDeleteAddrBookEntry(strFolderID, strUserName, siGlobs.Arg03)
                            Else
                                ' No User ID or name supplied
                                ErrorCode = 2850
                                ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ' Current user does not have proper permission.
                            ErrorCode = 2020
                            ErrorDescription = siGlobs.objI11N.GetMsg(60019)
                            strXMLResponse = CStr(False)
                        End If


                    Case "usergetdetails"

                        ' Returns user details given a nickname, fullname, or login name
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then
                            ' usergetdetails passes True to UserGetDetailsXml, and userview passes
                            ' False for the same lookup.
                            strXMLResponse = siGlobs.objEngine.userEngine.UserGetDetailsXml(strUserName, True)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "usergethomefolder"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
                        If strUserName <> "" Then
                            strXMLResponse = siGlobs.objEngine.userEngine.UserGetHomeFolder(strUserName)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "usergetnewcounts"
                        ' Two counters for the signed-in user, new files and new messages, each
                        ' wrapped in its own element.
                        strXMLResponse = _
                            SILUtility.MakeTag("NewFilesCount", siGlobs.objEngine.fileEngine.FileCountNew) &
                            SILUtility.MakeTag("NewMsgsCount", siGlobs.objEngine.msgEngine.MsgCountNew)


                    Case "usergroupadd"
                        ' Arg01 and Arg02 pass to UserGroupAdd, followed by two empty strings.
                        strXMLResponse = siGlobs.objEngine.userGroupEngine.UserGroupAdd(siGlobs.Arg01, siGlobs.Arg02, "", "")

                    Case "usergroupaddaddrbookentry"
                        ' Returns:  True or False

                        ' This call supports:
                        ' check permission to affect a user group
                        ' Existing and non-existing entries may be added

                        If CInt(siGlobs.objUser.Permission) >= 30 Then
                            ' The group named in Arg01 must resolve to a positive ID. The "user:"
                            ' entry handling below matches useraddaddrbookentry.
                            strFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)

                            If CLng(strFolderID) > 0 Then
                                strUserName = siGlobs.Arg02

                                If strUserName.ToLower().StartsWith("user:") Then
                                    Dim ex As String

                                    ' <sendto>
                                    ' 'user:' + uid + '@email.address'
                                    ' </sendto>

                                    ex = strUserName.Substring(5)
                                    ex = siGlobs.objEngine.userEngine.UserLoginNameToUsername(ex)

                                    If ex = "" Then
                                        ex = strUserName.Substring(5)
                                    End If

                                    strUserName = "user:" & ex
                                End If
                                strXMLResponse = _
                                    siGlobs.objEngine.userGroupEngine.UserGroupAddAddrBookEntry(strFolderID, strUserName,
                                                                                                siGlobs.Arg03)
                            Else
                                ' No Group ID or name supplied
                                ErrorCode = 2850
                                ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ' Current user does not have proper permission.
                            ErrorCode = 2020
                            ErrorDescription = siGlobs.objI11N.GetMsg(60018)
                            strXMLResponse = CStr(False)
                        End If

                    Case "usergroupchangemembership"

                        strFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)

                        If CLng(strFolderID) > 0 Then
                            Dim strCmd2 As String
                            strCmd2 = siGlobs.Arg03

                            ' Arg03 selects the change: "1" calls UserGroupMemberMakeNotAdmin and
                            ' "2" calls UserGroupMemberMakeAdmin. Any other value is refused with
                            ' message 60037. The user in Arg02 is resolved inside each case.
                            Select Case strCmd2
                                Case "1"
                                    strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)

                                    strXMLResponse =
                                        siGlobs.objEngine.userGroupEngine.UserGroupMemberMakeNotAdmin(strFolderID,
                                                                                                      strUserName)
                                Case "2"
                                    strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)

                                    strXMLResponse =
                                        siGlobs.objEngine.userGroupEngine.UserGroupMemberMakeAdmin(strFolderID,
                                                                                                   strUserName)

                                Case Else
                                    ErrorCode = 2850
                                    ErrorDescription = siGlobs.objI11N.GetMsg(60037)
                                    strXMLResponse = CStr(False)
                            End Select
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If


                    Case "usergroupchangesetting"

                        strFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
                        If CLng(strFolderID) > 0 Then
                            ' Arg02 and Arg03 pass through with False fixed.
                            strXMLResponse =
                                siGlobs.objEngine.userGroupEngine.UserGroupChangeSetting(strFolderID, siGlobs.Arg02,
                                                                                         siGlobs.Arg03, False)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If


                    Case "usergroupdelete"
                        strFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
                        If CLng(strFolderID) > 0 Then
                            ' UserGroupDelete takes the ID as an Integer through CInt, and its
                            ' result is sent through CStr.
                            strXMLResponse = CStr(siGlobs.objEngine.userGroupEngine.UserGroupDelete(CInt(strFolderID)))
                        Else
                            ' No Group ID or Name supplied.
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If

                    Case "usergroupdeleteaddrbookentry"
                        ' Returns:  True or False

                        ' This call supports:
                        ' check permission to affect a user group

                        If CInt(siGlobs.objUser.Permission) >= 30 Then
                            strFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)

                            If CLng(strFolderID) > 0 Then
                                strUserName = siGlobs.Arg02

                                ' As in userdeleteaddrbookentry, only the kind "user" in Arg03
                                ' triggers resolution of Arg02.
                                If siGlobs.Arg03 = "user" Then
                                    strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(strUserName)
                                End If

                                strXMLResponse = _
                                    siGlobs.objEngine.userGroupEngine.UserGroupDeleteAddrBookEntry(strFolderID, strUserName,
                                                                                                   siGlobs.Arg03)
                            Else
                                ' No Group ID or name supplied
                                ErrorCode = 2850
                                ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
                                strXMLResponse = CStr(False)
                            End If
                        Else
                            ' Current user does not have proper permission.
                            ErrorCode = 2020
                            ErrorDescription = siGlobs.objI11N.GetMsg(60019)
                            strXMLResponse = CStr(False)
                        End If

                    Case "usergroupgetdetails"

                        strFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)

                        If CLng(strFolderID) > 0 Then
                            ' Quick details are looked up by the numeric group ID.
                            strXMLResponse = siGlobs.objEngine.userGroupEngine.UserGroupGetQuickDetails(CInt(strFolderID))
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If


                    Case "usergrouplist"

                        ' Arg01 to Arg05 pass through, with "" and "all" fixed.
                        strXMLResponse = _
                            siGlobs.objEngine.userGroupEngine.UserGroupListXml(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03,
                                                                               siGlobs.Arg04, "", "all",
                                                                               siGlobs.Arg05)

                    Case "usergroupmemberadd"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)

                        If strUserName <> String.Empty Then
                            ' Arg01, the group, is passed as given; only the member in Arg02 is
                            ' resolved.
                            strXMLResponse =
                                CStr(siGlobs.objEngine.userEngine.UserGroupMemberAdd(siGlobs.Arg01, strUserName, False))
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "usergroupmemberdelete"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)
                        If strUserName <> String.Empty Then
                            strXMLResponse = CStr(siGlobs.objEngine.userEngine.UserGroupMemberDelete(siGlobs.Arg01, strUserName, False))
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "usergroupmemberlist"
                        ' Arg01 passes unchanged with True fixed.
                        strXMLResponse = siGlobs.objEngine.userGroupEngine.UserGroupListMembersXml(siGlobs.Arg01, True)


                    Case "usergroupnametoid"
                        strFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
                        If CLng(strFolderID) > 0 Then
                            ' The payload is the group ID itself, as text.
                            strXMLResponse = strFolderID
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
                            strXMLResponse = CStr(False)
                        End If


                    Case "userlist"
                        ' Keeps in line with how the userlist (advanced) doesn't return search string matches.

                        ' Arg05 - passed through as the last list argument.

                        siGlobs.objUser.UserListLength = 1000 ' Applies to any dumps.
                        ' UserListLength is set to 1000 on the user object before the listing
                        ' call. Only Arg05 is read, as the last argument.
                        strXMLResponse =
                            siGlobs.objEngine.userEngine.UserListXml("all", "", "", "", "", "", "", siGlobs.Arg05)

                    Case "userlistadvanced"
                        ' Arg01 - Type of this list.
                        ' Arg02 - Userlist length parameter; between 5 and 1000 inclusive.
                        ' Arg03 - Search string; "".
                        ' Arg04 - First name to search on.
                        ' Arg05 - Last name to search on.
                        ' Arg06 - Exclusion parameter.
                        ' Arg07 - User ID of the list for MyAddressbook and like lists.
                        If _
                            siGlobs.objUtility.isValidValueInRange(siGlobs.Arg02, 5L,
                                                                   1000L) Then
                            ' Arg02 must lie between 5 and 1000. For example, "250" sets a length
                            ' of 250 and lists, while "4" gets 2850, message 30265 carrying both
                            ' bounds, and an empty payload.
                            siGlobs.objUser.UserListLength = Integer.Parse(siGlobs.Arg02)
                            ' Arg01 and Arg03 to Arg08 pass through, with "" fixed in the seventh
                            ' position.
                            strXMLResponse =
                                siGlobs.objEngine.userEngine.UserListXml(siGlobs.Arg01, siGlobs.Arg03, siGlobs.Arg04,
                                                                         siGlobs.Arg05, siGlobs.Arg06, siGlobs.Arg07, "",
                                                                         siGlobs.Arg08)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(30265,
                                                                      5L,
                                                                      1000L)
                            strXMLResponse = ""
                        End If


                    Case "userlistmembergroups"

                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                        If strUserName <> "" Then
                            ' Lists the member groups of the resolved user with True fixed;
                            ' userlistnotmembergroups below does the same for groups the user is
                            ' not in.
                            strXMLResponse = siGlobs.objEngine.userEngine.UserListMemberGroupsXml(strUserName, True)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "userlistnotmembergroups"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                        If strUserName <> "" Then
                            strXMLResponse = siGlobs.objEngine.userEngine.UserListNotMemberGroups(strUserName, True)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "userview"
                        strUserName = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

                        If strUserName <> "" Then
                            strXMLResponse = siGlobs.objEngine.userEngine.UserGetDetailsXml(strUserName, False)
                        Else
                            ErrorCode = 2850
                            ErrorDescription = siGlobs.objI11N.GetMsg(60001)
                            strXMLResponse = CStr(False)
                        End If

                    Case "versionview"
                        ' Only system administrators receive the Version() text. Others get error
                        ' 2320 with message 60021, the same pair used for an unknown transaction.
                        If siGlobs.objUser.SysAdmin Then
                            strXMLResponse = Version()
                        Else
                            ErrorCode = 2320
                            ErrorDescription = siGlobs.objI11N.GetMsg(60021, siGlobs.Transaction)
                        End If

                    ' Setting ErrorCode to 0 still lets the engine and user error codes be copied
                    ' in after the Select.
                    Case "wakeup"
                        ' Used to keep the daemon awake

                        ErrorCode = 0

                    Case Else
                        ' Unknown transaction names end here; message 60021 includes the name as
                        ' sent, before lower-casing.
                        ErrorCode = 2320
                        ErrorDescription = siGlobs.objI11N.GetMsg(60021, siGlobs.Transaction)
                End Select
            End If
        End If

        ' Any time we get a failure, lets check to see what went wrong
        If ErrorCode = 0 Then
            ' Error precedence: a code set by the branch wins, then the engine's code, then the
            ' user object's. For example, branch 0, engine 2850 and user 2020 report 2850 with the
            ' engine's description.
            ErrorCode = siGlobs.objEngine.ErrorCode
            ErrorDescription = siGlobs.objEngine.ErrorDescription
        End If

        If ErrorCode = 0 Then
            ErrorCode = siGlobs.objUser.ErrorCode
            ErrorDescription = siGlobs.objUser.ErrorDescription
        End If

        ' Skipped for successful downloads, whose document is returned as is; in that case the
        ' error fallbacks above do not reach the reply.
        If Not blnIsSuccess Then
            siGlobs.objDebug.Log(60, "ProcessXMLRequest: Starting response build")
            siGlobs.objDebug.Log(60,
                                 "ProcessXMLRequest: Initializing stringbuilder to size " & CStr(Len(strXMLResponse) + 500))

            ' Capacity is the payload length plus 500 for the fixed markup; for example, a
            ' 1,200-character payload gives 1,700. Len of Nothing is 0.
            Dim strScratchpad As New System.Text.StringBuilder(Len(strXMLResponse) + 500)
            ' The XML declaration takes its encoding name from OutputEncoding.WebName.
            Call strScratchpad.Append("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) &
                                      OutputEncoding.WebName & Chr(34) & "?>" & vbCrLf)
            Call strScratchpad.Append("<siLockResponse>")
            Call strScratchpad.Append("<ErrorCode>" & ErrorCode & "</ErrorCode>")
            ' ErrorDescription and the payload are appended as they stand; this method adds no
            ' escaping to either.
            Call strScratchpad.Append("<ErrorDescription>" & ErrorDescription & "</ErrorDescription>")
            Call strScratchpad.Append("<Payload>")
            Call strScratchpad.Append(strXMLResponse)
            Call strScratchpad.Append("</Payload>")
            Call strScratchpad.Append("</siLockResponse>")

            ' The payload string is released once it has been copied into the builder.
            strXMLResponse = Nothing

            siGlobs.objDebug.Log(60,
                                 "ProcessXMLRequest: Total response length: " & CStr(Len(strScratchpad.ToString)))

            Return strScratchpad.ToString
        Else
            ' Returns any binary data
            Return xmlFile.OuterXml
        End If
    End Function

#End Region

End Class

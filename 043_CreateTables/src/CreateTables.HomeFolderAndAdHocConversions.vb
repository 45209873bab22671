' Runs a set of one-time database conversion steps for folders, home folder paths, log fields, ad
' hoc transfer settings, display profile permission bits and header images. Each step uses the
' same guard. With SkipRun set, it records its name in the ByRef scriptsrun list without touching
' data. When ScriptHasNotBeenRun reports the name as already present, it returns True at once.
' Each step then sends SQL through siGlobs.objWrap and returns False on its first failed
' statement, and MarkScriptAsRun is called only after all of its statements succeed, so a failed
' step stays unrecorded and is tried again on a later run.
Option Strict Off
Option Explicit On

Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DB
''' <summary>
''' Partial class for CreateTables.
''' </summary>
''' <remarks>This is a <c>Partial Module</c> because this module is too large to contain all functions in a single file.</remarks>
Partial Module CreateTables
#Region "Declares"
#End Region

  ''' <summary>
  ''' Gives every institution a new root folder and moves up to five base folders under it, each
  ''' base adopting the top-level folders of its matching child type. It then retypes the base
  ''' folders and normalises folder paths across all institutions. Returns False if the institution
  ''' query, root creation, any update or a filesystem folder creation fails; institutions already
  ''' processed keep their changes because nothing is undone.
  ''' </summary>
  Public Function Convert_DistributionIsRoot(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

    Dim sName As String = "convert_distributionisroot"
    Dim sMsg As String
    Dim strSQL As String
    Dim iInstID As String
    Dim rs As ADORecordset
    Dim lBaseFolderId As String
    Dim lOutBaseFolderId As String
    Dim lFuncBaseFolderId As String
    Dim lAdHocBaseFolderId As String
    Dim lWebPostBaseFolderId As String
    Dim lWebPostCCBaseFolderId As String
    Dim success As Boolean

    ' SkipRun records the step as done without changing any data.
    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Convert_DistributionIsRoot = True
      Exit Function
    End If

    ' When the name is already recorded, the step reports success and does not mark itself again.
    If Not ScriptHasNotBeenRun(scriptsrun, sName) Then
      Convert_DistributionIsRoot = True
      Exit Function
    End If

    sMsg = "Convert_DistributionIsRoot..."
    ShowStatusMsg(sMsg)

    rs = Nothing
    strSQL = "SELECT ID FROM institutions ORDER BY ID ASC"
    ' Institutions are processed in ascending ID order; a failed read or a Nothing recordset
    ' returns False without marking the step.
    If siGlobs.objWrap.DoReadQuery(strSQL, rs, True, True) AndAlso Not rs Is Nothing Then
      Do While Not rs.EOF
        iInstID = rs("ID").Value
        ' Switches the acting user to the institution's automation context so the folder engine
        ' calls that follow run for that institution.
        siGlobs.objUser.ActAsAutomation(CInt(iInstID))

        lBaseFolderId = siGlobs.objEngine.folderEngine.FolderAddRoot()
        ' FolderAddRoot reports failure as the string "0"; the recordset is released before
        ' returning False.
        If lBaseFolderId = "0" Then
          rs.CleanUp()
          Convert_DistributionIsRoot = False
          Exit Function
        End If

        'PACKAGES
        lOutBaseFolderId = siGlobs.objWrap.GetValue("SELECT ID FROM folders WHERE InstID=" & iInstID & " AND FolderType=" & CStr(104), "", False)
        'UPLOAD QUEUE
        lFuncBaseFolderId = siGlobs.objWrap.GetValue("SELECT ID FROM folders WHERE InstID=" & iInstID & " AND FolderType=" & CStr(107), "", False)
        'POST ONLY
        lAdHocBaseFolderId = siGlobs.objWrap.GetValue("SELECT ID FROM folders WHERE InstID=" & iInstID & " AND FolderType=" & CStr(110), "", False)
        'PUBLIC FOLDER
        lWebPostBaseFolderId = siGlobs.objWrap.GetValue("SELECT ID FROM folders WHERE InstID=" & iInstID & " AND FolderType=" & CStr(119), "", False)
        'DOWNLOAD AREA
        lWebPostCCBaseFolderId = siGlobs.objWrap.GetValue("SELECT ID FROM folders WHERE InstID=" & iInstID & " AND FolderType=" & CStr(128), "", False)

        ' GetValue yields an empty string when the institution has no folder of a type, and that
        ' base is then skipped. For each base found, three updates run in order: the base is
        ' reparented under the new root with inheritance off, top-level (ParentID=0) folders of
        ' the matching type lose inheritance, and only then are they moved under the base.
        ' Swapping the last two would leave no ParentID=0 rows for the inheritance update to
        ' match.
        success = True
        'Outbox
        If lOutBaseFolderId <> String.Empty Then
          ' VB And does not short-circuit, so every update still runs after an earlier one fails;
          ' success only records whether all of them succeeded.
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lBaseFolderId & ",ParentInheritRights=0 WHERE ID=" & lOutBaseFolderId, Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentInheritRights=0 WHERE InstID=" & iInstID & " AND FolderType=" & CStr(4) & " AND ParentID=0", Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lOutBaseFolderId & " WHERE InstID=" & iInstID & " AND FolderType=" & CStr(4) & " AND ParentID=0", Nothing)
        End If

        'Upload Queue
        If lFuncBaseFolderId <> String.Empty Then
          ' The same three-step pattern pairs each base type with the child type 100 lower: 107
          ' with 7 here, then 110 with 10, 119 with 19 and 128 with 28, as 104 pairs with 4 above.
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lBaseFolderId & ",ParentInheritRights=0 WHERE ID=" & lFuncBaseFolderId, Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentInheritRights=0 WHERE InstID=" & iInstID & " AND FolderType=" & CStr(7) & " AND ParentID=0", Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lFuncBaseFolderId & " WHERE InstID=" & iInstID & " AND FolderType=" & CStr(7) & " AND ParentID=0", Nothing)
        End If

        'Post Only
        If lAdHocBaseFolderId <> String.Empty Then
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lBaseFolderId & ",ParentInheritRights=0 WHERE ID=" & lAdHocBaseFolderId, Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentInheritRights=0 WHERE InstID=" & iInstID & " AND FolderType=" & CStr(10) & " AND ParentID=0", Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lAdHocBaseFolderId & " WHERE InstID=" & iInstID & " AND FolderType=" & CStr(10) & " AND ParentID=0", Nothing)
        End If

        'Public Folder
        If lWebPostBaseFolderId <> String.Empty Then
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lBaseFolderId & ",ParentInheritRights=0 WHERE ID=" & lWebPostBaseFolderId, Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentInheritRights=0 WHERE InstID=" & iInstID & " AND FolderType=" & CStr(19) & " AND ParentID=0", Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lWebPostBaseFolderId & " WHERE InstID=" & iInstID & " AND FolderType=" & CStr(19) & " AND ParentID=0", Nothing)
        End If

        'Download Area
        If lWebPostCCBaseFolderId <> String.Empty Then
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lBaseFolderId & ",ParentInheritRights=0 WHERE ID=" & lWebPostCCBaseFolderId, Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentInheritRights=0 WHERE InstID=" & iInstID & " AND FolderType=" & CStr(28) & " AND ParentID=0", Nothing)
          success = success And siGlobs.objWrap.DoUpdateQuery("UPDATE folders SET ParentID=" & lWebPostCCBaseFolderId & " WHERE InstID=" & iInstID & " AND FolderType=" & CStr(28) & " AND ParentID=0", Nothing)
        End If

        ' Filesystem folders are created only for the type 104 and 107 bases, and only when every
        ' database update for this institution succeeded; any failure releases the recordset and
        ' returns False, leaving later institutions unprocessed.
        If success Then
          'Move the Outbox and Upload Queue Folder Cols
          If lOutBaseFolderId <> String.Empty Then success = success And siGlobs.objEngine.folderEngine.FolderFSCreateFolder(Integer.Parse(iInstID), Integer.Parse(lOutBaseFolderId))
          If lFuncBaseFolderId <> String.Empty Then success = success And siGlobs.objEngine.folderEngine.FolderFSCreateFolder(Integer.Parse(iInstID), Integer.Parse(lFuncBaseFolderId))
          If success = False Then
            rs.CleanUp()
            Convert_DistributionIsRoot = False
            Exit Function
          End If
        Else
          rs.CleanUp()
          Convert_DistributionIsRoot = False
          Exit Function
        End If
        rs.MoveNext()
      Loop
      rs.CleanUp()
    Else
      Convert_DistributionIsRoot = False
      Exit Function
    End If

    ' Runs after the loop because the loop finds bases by FolderType 104 and 107; once they are
    ' retyped to 4 here, for every institution at once, those lookups would match nothing.
    strSQL = "UPDATE folders SET SystemType=" & CStr(0) & ",FileType=" & CStr(31) & ",FolderType=" & CStr(4) & " WHERE FolderType IN (" & SILUtility.MakeQuotedDelimString(",", "", New String() {CStr(104), CStr(107)}) & ")"
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Convert_DistributionIsRoot = False
      Exit Function
    End If

    ' Type 7 folders become type 4 as well, so once both updates succeed no folder of type 7, 104
    ' or 107 remains.
    strSQL = "UPDATE folders SET FolderType=" & CStr(4) & " WHERE FolderType=" & CStr(7)
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Convert_DistributionIsRoot = False
      Exit Function
    End If


    ' Prefixes a slash to any path not starting with one: 'Archive/Packages' becomes
    ' '/Archive/Packages'. Paths already starting with '/' are left alone, so each path gains at
    ' most one slash.
    strSQL = "UPDATE folders SET FolderPath=CONCAT('/',FolderPath) WHERE SUBSTRING(FolderPath,1,1)!='/'"
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Convert_DistributionIsRoot = False
      Exit Function
    End If

    MarkScriptAsRun(scriptsrun, sName)

    Convert_DistributionIsRoot = True
  End Function

  ''' <summary>
  ''' Fills each institution's default home folder path from its HomeNameConv setting: 1 gives
  ''' '/Home/[FULLNAME]' and 2 gives '/Home/[USERNAME]', while institutions with any other value
  ''' keep their current path. The bracketed tokens are stored as literal text.
  ''' </summary>
  Public Function Populate_DefaultHomeFolderPath(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

    Dim sName As String = "populate_defaulthomefolderpath"
    Dim sMsg As String
    Dim strSQL As String

    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Return True
    End If

    If Not ScriptHasNotBeenRun(scriptsrun, sName) Then
      Return True
    End If

    sMsg = "Populate_DefaultHomeFolderPath..."
    ShowStatusMsg(sMsg)

    strSQL = "UPDATE institutions SET DefaultHomeFolderPath='/Home/[FULLNAME]' WHERE HomeNameConv=" & CStr(1)
    If Not siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) Then
      Return False
    End If

    strSQL = "UPDATE institutions SET DefaultHomeFolderPath='/Home/[USERNAME]' WHERE HomeNameConv=" & CStr(2)
    If Not siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) Then
      Return False
    End If

    MarkScriptAsRun(scriptsrun, sName)

    Return True
  End Function

  ''' <summary>
  ''' Sets UserHomeFolder on authentication sources with SourceType 2 and LDAPAuthType 1, building
  ''' the path from the institution's HomeNameConv and the source's own field settings. It stops at
  ''' the first failed update and returns False, leaving earlier rows updated.
  ''' </summary>
  Public Function Populate_LDAPUserHomeFolder(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

    Dim sName As String = "populate_ldapuserhomefolder"
    Dim sMsg As String
    Dim strSQL As String
    Dim rs As ADORecordset

    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Return True
    End If

    If Not ScriptHasNotBeenRun(scriptsrun, sName) Then
      Return True
    End If

    sMsg = "Populate_LDAPUserHomeFolder..."
    ShowStatusMsg(sMsg)

    strSQL = String.Empty

    rs = Nothing
    ' The LEFT JOIN keeps sources whose InstID matches no institution; for those rows HomeNameConv
    ' comes back null.
    strSQL = "SELECT authsources.ID,authsources.LDAPUsernameField,authsources.UserFullname,institutions.HomeNameConv FROM authsources " & _
             "LEFT JOIN institutions ON authsources.InstID=institutions.ID " & _
             "WHERE authsources.SourceType=" & CStr(2) & " AND authsources.LDAPAuthType=" & CStr(1)
    If siGlobs.objWrap.DoReadQuery(strSQL, rs, True, True) AndAlso Not rs Is Nothing Then

      Do While Not rs.EOF
        ' HomeNameConv 1 appends the UserFullname value without brackets, and any other value
        ' wraps LDAPUsernameField in brackets. With UserFullname 'cn' the result is '/Home/cn';
        ' with LDAPUsernameField 'uid' it is '/Home/[uid]'. IIf evaluates both branches before
        ' choosing, so both fields are read for every row.
        Dim homeFolder As String = CStr(IIf(rs("HomeNameConv").Value = 1, "/Home/" & rs("UserFullname").Value, "/Home/[" & rs("LDAPUsernameField").Value & "]"))
        ' Single quotes are doubled so a value containing an apostrophe stays inside the SQL
        ' string literal; the ID is compared as a quoted literal.
        strSQL = "UPDATE authsources SET UserHomeFolder='" & _
                 homeFolder.Replace("'", "''") & _
                 "' WHERE ID='" & rs("ID").Value & "'"

        If Not siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) Then
          rs.CleanUp()
          Return False
        End If

        rs.MoveNext()
      Loop
      rs.CleanUp()

    Else
      Return False
    End If

    MarkScriptAsRun(scriptsrun, sName)

    Return True
  End Function

  Public Function Populate_LogVirtualFolderFields(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

    Dim sName As String = "populate_logvirtualfolderfields"
    Dim sMsg As String
    Dim strSQL As String

    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Return True
    End If

    If Not ScriptHasNotBeenRun(scriptsrun, sName) Then
      Return True
    End If

    sMsg = "Populate_LogVirtualFolderFields..."
    ShowStatusMsg(sMsg)

    ' Has no WHERE clause, so every log row gets FolderID and FolderPath copied into the virtual
    ' folder columns, overwriting any values already there.
    strSQL = "UPDATE log SET VirtualFolderID=FolderID,VirtualFolderPath=FolderPath"
    If Not siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) Then
      Return False
    End If


    MarkScriptAsRun(scriptsrun, sName)

    Return True
  End Function

  Public Function Convert_WebPostUniqueFiles(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

    Dim sName As String = "conv_webpostuniquefiles"
    Dim sMsg As String
    Dim strSQL As String

    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Convert_WebPostUniqueFiles = True
      Exit Function
    End If

    If Not ScriptHasNotBeenRun(scriptsrun, sName) Then
      Convert_WebPostUniqueFiles = True
      Exit Function
    End If

    sMsg = "Convert_WebPostUniqueFiles..."
    ShowStatusMsg(sMsg)

    ' Turns off unique filename enforcement for folders of type 19 or 119; all other folders keep
    ' their setting.
    strSQL = "UPDATE folders SET EnforceUniqueFilenames=0 " & _
             "WHERE FolderType=" & CStr(19) & " OR FolderType=" & CStr(119) & ";"
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Convert_WebPostUniqueFiles = False
      Exit Function
    End If

    MarkScriptAsRun(scriptsrun, sName)
    Convert_WebPostUniqueFiles = True

  End Function

  ''' <summary>
  ''' Sets FileType 31 on SystemType 1, FolderType 10 folders named exactly 'Packages'. Folders
  ''' still named 'Secure Messages' are not matched, so this affects only folders that were already
  ''' renamed, for example by Convert_SecureMessagingToAdHoc.
  ''' </summary>
  Public Function Convert_MsgArchiveFolders(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

    Dim sName As String = "convert_msgarchivefolders"
    Dim sMsg As String
    Dim strSQL As String

    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Convert_MsgArchiveFolders = True
      Exit Function
    End If

    If ScriptHasNotBeenRun(scriptsrun, sName) = False Then
      Convert_MsgArchiveFolders = True
      Exit Function
    End If

    sMsg = "Convert_MsgArchiveFolders..."
    ShowStatusMsg(sMsg)

    ' First mark the Packages folders so they can actually be used
    strSQL = "UPDATE folders SET FileType=" & CStr(31) & " " & _
             "WHERE SystemType=" & CStr(1) & " AND " & _
                   "FolderType=" & CStr(10) & " AND " & _
                   "Name='Packages'"
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Convert_MsgArchiveFolders = False
      Exit Function
    End If

    MarkScriptAsRun(scriptsrun, sName)
    Convert_MsgArchiveFolders = True
  End Function

  ''' <summary>
  ''' Renames secure messaging data to ad hoc transfer names in four updates: folders, the file
  ''' type, report categories and one report type. Each WHERE clause matches only the old names, so
  ''' repeating the updates changes nothing further.
  ''' </summary>
  Public Function Convert_SecureMessagingToAdHoc(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

    Dim sName As String = "convert_securemessagingtoadhoc"
    Dim sMsg As String
    Dim strSQL As String

    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Convert_SecureMessagingToAdHoc = True
      Exit Function
    End If

    If Not ScriptHasNotBeenRun(scriptsrun, sName) Then
      Convert_SecureMessagingToAdHoc = True
      Exit Function
    End If

    sMsg = "Convert_SecureMessagingToAdHoc..."
    ShowStatusMsg(sMsg)

    'Rename the Secure Messages folder to Packages
    strSQL = "UPDATE folders SET Name='Packages', FolderPath='/Archive/Packages' " & _
             "WHERE SystemType=" & CStr(1) & " AND " & _
                   "FolderType=" & CStr(10) & " AND " & _
                   "Name='Secure Messages'"
    ' Name and FolderPath are set together, and the path is a fixed literal rather than one
    ' derived from the folder's parent.
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Convert_SecureMessagingToAdHoc = False
      Exit Function
    End If

    'Update Secure Message file type to Package
    strSQL = "UPDATE filetypes SET Name='Package', Description='Ad Hoc Transfer Post' " & _
             "WHERE ID='7' AND Name='Message'"
    ' Only file type ID 7 is renamed, and only while it is still named 'Message', so a row that
    ' was already changed is left alone.
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Convert_SecureMessagingToAdHoc = False
      Exit Function
    End If

    'Update the reports categories
    strSQL = "UPDATE reports SET ReportCategory='AdHocTransfer', ReportType=REPLACE(ReportType,'SecureMessage','AdHocTransfer') " & _
             "WHERE ReportCategory='SecureMessage'"
    ' REPLACE rewrites every occurrence of 'SecureMessage' inside ReportType, so a type
    ' 'SecureMessageDaily' becomes 'AdHocTransferDaily'.
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Convert_SecureMessagingToAdHoc = False
      Exit Function
    End If

    'Update the UserStatusQuota report to UserStatusFolderQuota
    strSQL = "UPDATE reports SET ReportType=REPLACE(ReportType,'UserStatusQuota','UserStatusFolderQuota') " & _
             "WHERE ReportType LIKE 'UserStatusQuota%'"
    ' LIKE matches types that start with 'UserStatusQuota', so 'UserStatusQuotaSummary' becomes
    ' 'UserStatusFolderQuotaSummary'. The new text no longer starts with the old prefix, so a
    ' second run finds nothing to change.
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Convert_SecureMessagingToAdHoc = False
      Exit Function
    End If

    MarkScriptAsRun(scriptsrun, sName)

    Convert_SecureMessagingToAdHoc = True
  End Function

  ''' <summary>
  ''' Moves temporary-user settings to unregistered-recipient settings: first per institution from
  ''' the TempUserOpts bits, then users, groups and the institution group flag, each copied from its
  ''' CanCreateTempUsers counterpart.
  ''' </summary>
  Public Function Populate_AHTSettings(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean
    Dim sName As String = "populate_ahtsettings"
    Dim sMsg As String
    Dim rec As ADORecordset = Nothing

    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Return True
    End If

    If Not ScriptHasNotBeenRun(scriptsrun, sName) Then
      Return True
    End If

    sMsg = "Populate_AHTSettings..."
    ShowStatusMsg(sMsg)

    ' Set institution options appropriately according to their "open" setting (no more secret)
    If Not siGlobs.objWrap.DoReadQuery("SELECT ID,TemporaryUsers,TempUserOpts,TempUserDomainMaskRule,TempUserDomainMasks FROM institutions", rec, True, True) OrElse rec Is Nothing Then Return False
    ' Composite format: {0} is the institution ID, {1} the send-password flag and {2} the
    ' separate-notification flag. The domain mask columns are copied from the row's own temp user
    ' columns inside the database, and UnregRecipAskForPass is always set to 1.
    Dim updateSQL As String = "UPDATE institutions SET AllowSendToUnregRecip=TemporaryUsers," & _
                              "UnregRecipAskForPass=1," & _
                              "UnregRecipAutoSendPass={1}," & _
                              "UnregRecipSepCredNotifs={2}," & _
                              "UnregRecipDomainMaskRule=TempUserDomainMaskRule," & _
                              "UnregRecipDomainMasks=TempUserDomainMasks " & _
                              "WHERE ID={0}"
    Do While Not rec.EOF
      ' Use an "opt" conversion which converges "send password to temp user" and no-longer-used "show password to recipient" options
      ' into "UnregRecipAutoSendPass". Set send password to all recipients and send separate notification emails
      ' if "show password to recipient" was set or ask user whether to send password if old "send password" was set
      Dim instID As String = rec("ID").Value
      ' TempUserOpts is parsed as a Long and tested with BitIsSet below.
      Dim len As Long = Long.Parse(CStr(rec("TempUserOpts").Value))
      Dim sendPass As String = "0"
      Dim sepCredNotifs As String = "0"
      ' The test with 4 comes first, so it wins when both tests pass. That test gives sendPass 1
      ' and sepCredNotifs 1, the test with 5 alone gives 1 and 0, and neither leaves both at 0.
      ' For institution ID 12 with only the second test passing, the statement ends
      ' 'UnregRecipAutoSendPass=1,UnregRecipSepCredNotifs=0,...WHERE ID=12'.
      If SILUtility.BitIsSet(len, 4L) Then
        sendPass = "1"
        sepCredNotifs = "1"
      ElseIf SILUtility.BitIsSet(len, 5L) Then
        sendPass = "1"
        sepCredNotifs = "0"
      End If

      ' A failed update releases the recordset and returns False; institutions already updated
      ' keep the change.
      If Not siGlobs.objWrap.DoUpdateQuery(String.Format(updateSQL, instID, sendPass, sepCredNotifs), Nothing) Then
        rec.CleanUp()
        Return False
      End If

      rec.MoveNext()
    Loop
    rec.CleanUp()

    ' Set user options now according to the formerly institution level "open" setting
    updateSQL = "UPDATE users SET AllowSendToUnregRecip=CanCreateTempUsers"
    ' Runs after the institution loop and copies the per-user flag for every user, with no filter.
    If Not siGlobs.objWrap.DoUpdateQuery(updateSQL, Nothing) Then
      Return False
    End If

    ' And now the group samey doings
    updateSQL = "UPDATE " & siGlobs.objWrap.EscapeName("groups") & " SET AllowSendToUnregRecip=CanCreateTempUsers"
    ' The groups table name goes through EscapeName so the engine receives it as a quoted
    ' identifier.
    If Not siGlobs.objWrap.DoUpdateQuery(updateSQL, Nothing) Then
      Return False
    End If

    ' One more mash to bring it all home
    updateSQL = "UPDATE institutions SET GroupAllowSendToUnregRecip=GroupCanCreateTempUsers"
    ' Copies the institution-level group flag, mirroring the user and group updates above.
    If Not siGlobs.objWrap.DoUpdateQuery(updateSQL, Nothing) Then
      Return False
    End If

    MarkScriptAsRun(scriptsrun, sName)

    Return True

  End Function

  ''' <summary>
  ''' ORs permission bits into DisplayProfiles.Bits. One set goes into every profile, and two sets
  ''' go only into profiles already holding a related bit; the step then remaps DefaultPage values.
  ''' </summary>
  Public Function Add_NewAdHocDisplayProfileOptions(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

    Dim sName As String = "add_newadhocdisplayprofileoptions"
    Dim sMsg As String
    Dim strSQL As String
    Dim cBits1 As String
    Dim cBits2 As String

    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Return True
    End If

    If Not ScriptHasNotBeenRun(scriptsrun, sName) Then
      Return True
    End If

    sMsg = "Add_NewAdHocDisplayProfileOptions..."
    ShowStatusMsg(sMsg)

    'Create the log management permission for all profiles
    cBits1 = SILUtility.BitSum(New Integer() {29, 28, _
                                              27, 26, 31, _
                                              33, 35}).ToString
    ' On SQL Server the summed literal is cast to BIGINT so the bitwise operators get a 64-bit
    ' integer operand rather than whatever type the engine infers for the bare literal; other
    ' engines receive the number unchanged.
    If siGlobs.objWrap.Connection.Engine = ValvoVex.DMZ.Core.SIDBEngine.SQLServer Then
      cBits1 = String.Format("CAST({0} AS BIGINT)", cBits1)
    End If

    ' OR only adds bits, so profiles that already hold them are unchanged and a repeated run has
    ' no effect.
    strSQL = "UPDATE DisplayProfiles SET Bits=(Bits | " & cBits1 & ");"
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Return False
    End If

    ' Ensure that the "Allow delete files from package" permission, which was just ensured on for new
    ' profiles, is also enabled for existing system administrator profiles
    cBits1 = SILUtility.BitSum(New Integer() {10, 36, 37}).ToString
    If siGlobs.objWrap.Connection.Engine = ValvoVex.DMZ.Core.SIDBEngine.SQLServer Then
      cBits1 = String.Format("CAST({0} AS BIGINT)", cBits1)
    End If

    cBits2 = SILUtility.BitSum(New Integer() {13, 15}).ToString
    If siGlobs.objWrap.Connection.Engine = ValvoVex.DMZ.Core.SIDBEngine.SQLServer Then
      cBits2 = String.Format("CAST({0} AS BIGINT)", cBits2)
    End If

    ' (Bits & cBits2) > 0 holds when a profile has at least one bit of cBits2, and those profiles
    ' receive every bit of cBits1.
    strSQL = "UPDATE displayprofiles SET Bits=(Bits | " & cBits1 & ") WHERE (Bits & " & cBits2 & ") > 0"
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Return False
    End If

    ' Ensure that the publish link behaviour permissions, which were just ensured on for new
    ' profiles, is also enabled for existing non-system administrator profiles with create
    ' link options
    cBits1 = SILUtility.BitSum(New Integer() {38, 39}).ToString
    If siGlobs.objWrap.Connection.Engine = ValvoVex.DMZ.Core.SIDBEngine.SQLServer Then
      cBits1 = String.Format("CAST({0} AS BIGINT)", cBits1)
    End If

    cBits2 = SILUtility.BitSum(New Integer() {19, 20}).ToString
    If siGlobs.objWrap.Connection.Engine = ValvoVex.DMZ.Core.SIDBEngine.SQLServer Then
      cBits2 = String.Format("CAST({0} AS BIGINT)", cBits2)
    End If

    ' Uses the same test with new masks: a profile holding either bit from the second sum gains
    ' both bits from the first.
    strSQL = "UPDATE displayprofiles SET Bits=(Bits | " & cBits1 & ") WHERE (Bits & " & cBits2 & ") > 0"
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Return False
    End If

    'Move default pages from the old pages to the new ones
    'New Default Page: 1
    'Old Default Page: 2
    strSQL = "UPDATE displayprofiles SET DefaultPage=(CASE WHEN DefaultPage=" & CStr(2) & " THEN " & CStr(1) & " WHEN DefaultPage=" & CStr(4) & " THEN " & CStr(3) & " ELSE DefaultPage END)"
    ' One CASE expression maps 2 to 1 and 4 to 3 in a single pass, so a row moved from 4 to 3 is
    ' not remapped again; every other value, including 1 and 3, is kept.
    If siGlobs.objWrap.DoUpdateQuery(strSQL, Nothing) = False Then
      Return False
    End If

    MarkScriptAsRun(scriptsrun, sName)

    Return True
  End Function

  ''' <summary>
  ''' Creates two placeholder header images per institution by copying images/null.gif under the web
  ''' root to images/InstLogos/logoright_&lt;ID&gt;.gif and headerbg_&lt;ID&gt;.gif, so institution
  ''' 5 gets logoright_5.gif and headerbg_5.gif.
  ''' </summary>
  Public Function Populate_HeaderImages(ByRef scriptsrun As String, ByVal SkipRun As Boolean) As Boolean

    Dim sName As String = "populate_headerimages"
    Dim sMsg As String
    Dim sNullGifPath As String
    Dim sInstLogoPath As String
    Dim rs As ADORecordset
    Dim strSQL As String

    If SkipRun Then
      MarkScriptAsRun(scriptsrun, sName)
      Return True
    End If

    If Not ScriptHasNotBeenRun(scriptsrun, sName) Then
      Return True
    End If

    sMsg = "Populate_HeaderImages..."
    ShowStatusMsg(sMsg)
    sNullGifPath = FileUtility.ConcatDirs(New String() {SystemSettings.WebRoot, "images", "null.gif"})

    sInstLogoPath = FileUtility.ConcatDirs(New String() {SystemSettings.WebRoot, "images", "InstLogos"})

    rs = Nothing
    strSQL = "SELECT ID FROM institutions"
    ' Only a failed query returns False; copy failures never do.
    If Not siGlobs.objWrap.DoReadQuery(strSQL, rs, False, True) Then
      Return False
    End If
    Do While Not rs.EOF
      ' File.Copy without the overwrite argument throws when the target already exists, so an
      ' existing image is kept. The error is logged as a warning and the loop continues. Each copy
      ' has its own Try, so a failure on the first file does not skip the second.
      Try
        System.IO.File.Copy(sNullGifPath, System.IO.Path.Combine(sInstLogoPath, "logoright_" & rs("ID").Value & ".gif"))
      Catch ex As Exception
        siGlobs.objDebug.Log(ValvoVex.DMZ.Core.LogLev.Warning, "Populate_LayoutSettings: Ignoring error copying null.gif to logoright_" & rs("ID").Value & ".gif: " & ex.Message)
      End Try
      Try
        System.IO.File.Copy(sNullGifPath, System.IO.Path.Combine(sInstLogoPath, "headerbg_" & rs("ID").Value & ".gif"))
      Catch ex As Exception
        siGlobs.objDebug.Log(ValvoVex.DMZ.Core.LogLev.Warning, "Populate_LayoutSettings: Ignoring error copying null.gif to headerbg_" & rs("ID").Value & ".gif: " & ex.Message)
      End Try
      rs.MoveNext()
    Loop
    rs.CleanUp()

    MarkScriptAsRun(scriptsrun, sName)

    Return True
  End Function

End Module

' Prepares an installed system's database rows, registry keys and folder permissions, each step
' returning a status where 40 means success and IsWorseThan(status, 40) detects anything worse. A
' status of 10 marks failure and 20 goes with warnings. Database steps write through
' siGlobs.objWrap and the user and folder engines, while permission steps grant access through
' objSec on registry keys and directories. SetPermissions calls the permission helpers in a fixed
' order for the service account, the Administrators group and SYSTEM, and stops at the first hard
' failure. Several functions are declared As String but return an integer status, so
' SetPermissions converts their results back with CInt.
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core

Partial Module CreateTables

    ''' <summary>
    ''' Compared case-insensitively with DBType, so the database data directory joins the directory
    ''' grant list only for that database type.
    ''' </summary>
    Private Const DBTYPE_MYSQL As String = "MySQL"

    ''' <summary>
    ''' Standard Windows generic all-access bit. It is handed to GrantDirectoryAccess for the
    ''' general and log directory grants, while SetSpecialDirectoryPermissions takes its mask from
    ''' the caller.
    ''' </summary>
    Private Const GENERIC_ALL As Integer = &H10000000

    Public Function UpdatePasswordChangeStamp(ByRef ErrStr As String) As String
        ' Starts at success; only a failed update lowers it to 10.
        Dim ReturnStat As Integer = 40
        ' Casting to CHAR lets the all-zero date placeholder be matched as text, and NULL rows are
        ' refreshed too, so no row keeps either placeholder afterwards.
        Dim strQuery As String = "UPDATE users SET PasswordChangeStamp=CURRENT_TIMESTAMP WHERE CAST(PasswordChangeStamp AS CHAR)='0000-00-00 00:00:00' OR PasswordChangeStamp IS NULL;"
        ShowStatusMsg(strQuery)
        If Not siGlobs.objWrap.DoUpdateQuery(strQuery, Nothing) Then
            ReturnStat = 10
            ErrStr = "Unable to update PasswordChangeStamp"
        Else
            siGlobs.objDebug.Log(50, ModName & "Updated PasswordChangeStamps that still had default values")
        End If
        ShowStatusMsg(" ")
        ' The function is declared As String, so the status comes back as text such as "40".
        Return ReturnStat
    End Function

    Public Function AddSysAdminUser(ByRef SysAdmin As String, ByRef SysAdminPW As String, ByRef ErrStr As String) As String

        Dim blnRes As Boolean
        Dim Perms As String = CStr(0)
        Dim UserName As String
        Dim UserInstID As String
        Dim FullName As String
        Dim Email As String
        Dim MaxFailedLogin As String
        Dim MsgTxt As String
        Dim ReturnStat As Integer


        ' Fixed display values for the account created at install; only the login name and
        ' password come from the caller.
        UserName = "Default SysAdmin"
        UserInstID = ""
        FullName = "Added by installation"
        ' The error-report address from the registry becomes the account email and also decides
        ' which call below runs.
        Email = RegUtility.GetSILRegValue("EmailAddrForErrors")

        MaxFailedLogin = CStr(40)

        ' add default admin user
        MsgTxt = "Adding Default SysAdmin: " & SysAdmin
        ShowStatusMsg(MsgTxt)
        Dim OperResult As String = String.Empty
        ' The two calls differ only in the ninth argument: "2" when an email address exists and
        ' "0" when it is empty. The password is passed twice and the permission value is "0".
        If Not Email = "" Then

            blnRes = siGlobs.objEngine.userEngine.UserAdd _
                    (SysAdmin, OperResult, SysAdminPW, SysAdminPW, _
                    UserInstID, Perms, UserName, Email, _
                    CStr(2), MaxFailedLogin, FullName, "en", "/Home/[USERNAME]", _
                    "", "", "", False, "", False, False, 3, 3, "", "", "", False)
        Else
            blnRes = siGlobs.objEngine.userEngine.UserAdd _
                    (SysAdmin, OperResult, SysAdminPW, SysAdminPW, _
                    UserInstID, Perms, UserName, Email, _
                    CStr(0), MaxFailedLogin, FullName, "en", "/Home/[USERNAME]", _
                    "", "", "", False, "", False, False, 3, 3, "", "", "", False)
        End If
        ' On failure ErrStr is taken from the engine's ErrorDescription; the status is 40 on
        ' success and 10 otherwise.
        If blnRes Then
            ReturnStat = 40
        Else
            ErrStr = siGlobs.objEngine.ErrorDescription
            ReturnStat = 10
        End If

        Return ReturnStat
    End Function

    Public Function AddOneService(ByRef SvcID As String, ByRef SvcName As String, ByRef SvcStatus As String, ByRef SvcDesc As String, ByRef SvcIcon As String, ByRef ErrStr As String) As String

        ' Keys are the services table column names that DoInsertQuery writes.
        Dim SvcFields As New SILDictionary(Of String, String)(String.Empty)
        Dim errcode As Integer

        SvcFields.Add("ID", SvcID)
        SvcFields.Add("Name", SvcName)
        SvcFields.Add("Description", SvcDesc)
        SvcFields.Add("Status", SvcStatus)
        SvcFields.Add("Icon", SvcIcon)

        ' The insert's status code is returned as is, so callers see whatever the wrapper reports
        ' rather than a fixed 10 or 40.
        errcode = siGlobs.objWrap.DoInsertQuery("services", SvcFields, Nothing, False)
        If siGlobs.objUtility.IsWorseThan(errcode, 40) Then
            ' The message appends the current Err.Description from the VB Err object.
            ErrStr = "Unable to add service " & SvcName & ": " & Err.Description
        Else
            siGlobs.objDebug.Log(50, ModName & "Added service " & SvcName)
        End If
        SvcFields = Nothing

        Return errcode

    End Function

    Public Function AddConversionScriptNames(ByRef ErrStr As String) As Integer
        Dim ScriptNames As String = ""
        ' With the final argument True, RunConversionScripts fills ScriptNames by reference, and
        ' its status gates the insert below.
        Dim ReturnStat As Integer = RunConversionScripts(ErrStr, ScriptNames, True)

        ' AndAlso means the insert runs only when the scripts step did not fail. Single quotes in
        ' the names are doubled for the SQL literal, so a'b becomes a''b.
        If Not siGlobs.objUtility.IsWorseThan(ReturnStat, 40) AndAlso Not siGlobs.objWrap.DoUpdateQuery("INSERT INTO systemsettings (ConversionScriptsRun) VALUES ('" & Replace(ScriptNames, "'", "''") & "')", Nothing) Then
            ReturnStat = 10
            ErrStr = "Error updating systemsettings table: " & Err.Description
        End If
        Return ReturnStat
    End Function

    Public Function SetDebugLogSettings(ByRef ErrStr As String) As String
        Dim ReturnStat As Integer = 40
        Dim LogFile As String
        Dim DebugLevel As String

        ' Under On Error Resume Next a failed registry read sets Err.Number instead of throwing,
        ' and a nonzero number is taken to mean the value is absent.
        On Error Resume Next
        LogFile = RegUtility.GetSILRegValue("SNICOMLog", "LogFile")
        If Err.Number = 0 Then
            siGlobs.objDebug.Log(60, ModName & "Debug log file already set to " & LogFile)
        Else
            LogFile = FileUtility.ConcatDirs(LogDir, "ValvoVex.Log")
            RegUtility.SetSILRegValue("SNICOMLog", "LogFile", LogFile)
            siGlobs.objDebug.Log(60, ModName & "Set Debug log file to " & LogFile)
        End If
        ' Clearing Err.Number keeps the first lookup's error from being read as a failure of the
        ' second.
        Err.Number = 0

        On Error Resume Next
        DebugLevel = RegUtility.GetSILRegValue("SNICOMLog", "Debug")
        If Err.Number = 0 Then
            siGlobs.objDebug.Log(60, ModName & "Debug level already set to " & DebugLevel)
        Else
            ' The default level 40 is written explicitly as a DWORD value.
            DebugLevel = CStr(40)
            RegUtility.SetSILRegValue("SNICOMLog", "Debug", DebugLevel, Microsoft.Win32.RegistryValueKind.DWord)
            siGlobs.objDebug.Log(60, ModName & "Set Debug level to " & DebugLevel)
        End If
        Err.Number = 0

        ' Always 40; registry outcomes here are only logged, never reported as failure.
        Return ReturnStat
    End Function

    Public Function SetRegistryPermissions(ByRef UserName As String, ByRef ErrStr As String) As String
        Dim ReturnStat As Integer
        ' Suffixes appended to the base key path. The empty entry at index 0 makes the first grant
        ' apply to the base key itself, followed by its log, server and institution subkeys.
        Dim SubKeys(6) As String
        SubKeys(0) = ""
        SubKeys(1) = "\SNICOMLog"
        SubKeys(2) = "\siLockFTPServer"
        SubKeys(3) = "\SSHServer"
        SubKeys(4) = "\Institutions"
        SubKeys(5) = "\Institutions\0"
        ReturnStat = 40

        Dim i As Integer
        Dim GrantResult As String = CStr(9999)
        Dim RootKey As String = "HKEY_LOCAL_MACHINE"
        Dim KeyName As String
        Dim AccessMask As Integer = &HF003F ' KEY_ALL_ACCESS

        ' Grants run in array order and stop at the first nonzero result, so keys after a failing
        ' one keep their old permissions. For example, a failure on index 2 leaves indices 3 to 5
        ' untouched.
        For i = 0 To 5
            KeyName = "SOFTWARE\ZenbeZo\siLock" & SubKeys(i)
            ' The integer result goes through a string and back via CDbl. A result of 0 means
            ' success, and any other value is reported as the error code.
            GrantResult = CStr(objSec.GrantRegistryAccess(RootKey, KeyName, UserName, AccessMask))
            If CDbl(GrantResult) = 0 Then
                siGlobs.objDebug.Log(50, ModName & "changed permissions on reg key " & KeyName & " for " & UserName)
                ShowMsg(ModName & "changed permissions on reg key " & KeyName & " for " & UserName)
            Else
                ReturnStat = 10
                ErrStr = "GrantRegistryAccess returned error code " & GrantResult & " for user " & UserName
                siGlobs.objDebug.Log(ReturnStat, ModName & ErrStr)
                Exit For
            End If
        Next
        Return ReturnStat
    End Function

    Public Function SetDirectoryPermissions(ByRef userName As String, ByRef errStr As String) As String
        Dim ReturnStat As Integer = 40
        ' Slots are filled from module-level paths; slot 6 stays Nothing unless the database type
        ' is MySQL.
        Dim Dirs(7) As String
        ' If turns a Nothing SiteFilesDir into an empty string, which the loop then skips.
        Dirs(0) = If(SiteFilesDir, "")
        Dirs(1) = FileUtility.ConcatDirs(SiteFilesDir, "0")
        Dirs(2) = LogDir
        Dirs(3) = FileUtility.ConcatDirs(WebDir, "images", "InstLogos")
        Dirs(4) = CertDir
        Dirs(5) = NonWebDir
        If LCase(DBTYPE_MYSQL) = LCase(DBType) Then
            Dirs(6) = MySQLDir
        End If

        For i As Integer = 0 To 6
            Dim DirName As String = Dirs(i)
            ' Null, empty or missing directories are skipped silently, so an install lacking one
            ' of them still succeeds.
            If Not String.IsNullOrEmpty(DirName) AndAlso IO.Directory.Exists(DirName) Then
                Dim GrantResult As Integer = objSec.GrantDirectoryAccess(DirName, userName, GENERIC_ALL)
                If GrantResult = 0 Then
                    siGlobs.objDebug.Log(50, String.Format("{0} changed permissions on {1} for {2}", ModName, DirName, userName))
                    ShowMsg(String.Format("{0} changed permissions on {1} for {2}", ModName, DirName, userName))
                Else
                    errStr = String.Format("Unable to modify permissions on {0}: error {1}", DirName, GrantResult)
                    ReturnStat = 10
                    ' Returns at the first failed grant; directories earlier in the list keep
                    ' their new permissions.
                    Return ReturnStat
                End If
            End If
        Next
        Return ReturnStat
    End Function

    Public Function SetSpecialDirectoryPermissions(ByRef UserName As String, ByRef DirName As String, Perm As Long, ByRef ErrStr As String) As String
        Dim ReturnStat As Integer = 40
        ' The caller's Long mask is narrowed with CInt, so it must fit in a signed 32-bit integer;
        ' the &H40000000L that SetPermissions passes does.
        Dim GrantResult As String = CStr(objSec.GrantDirectoryAccess(DirName, UserName, CInt(Perm)))
        If CDbl(GrantResult) = 0 Then
            siGlobs.objDebug.Log(50, ModName & "changed permissions on " & DirName & " for " & UserName)
            ShowMsg(ModName & "changed permissions on " & DirName & " for " & UserName)
        Else
            ErrStr = "Unable to modify permissions on " & DirName & ": error " & GrantResult
            ReturnStat = 10
        End If
        Return ReturnStat
    End Function

    ''' <summary>
    ''' Walks the IIS ADSI tree three levels deep: site, root, then virtual directory. Names are
    ''' compared without regard to case. It returns the site number of the first match, or an empty
    ''' string if none matches or there is no IIS metabase to ask.
    ''' </summary>
    Public Function FindWebNumberForVirtDir(VirtDirName As String) As String
        Dim W3Svc As Object
        Try
            W3Svc = GetObject("IIS://localhost/W3SVC")
        Catch ex As Exception
            Return String.Empty
        End Try
        For Each WebSite As Object In W3Svc
            For Each WebRoot As Object In WebSite
                For Each VirtDir As Object In WebRoot
                    ' Only the third-level name is compared, so a match under any site returns
                    ' that site's own name, which is the site number.
                    If LCase(VirtDirName) = LCase(VirtDir.name) Then
                        Return CStr(WebSite.name)
                    End If
                Next
            Next
        Next
        Return String.Empty
    End Function

    Public Function SetLogsDirPermissions(ByRef ErrStr As String) As Integer
        Dim ReturnStat As Integer = 40
        Dim AnonUser As String
        Dim DirName As String
        ' The site number is needed to build the metabase path of the virtual directory and read
        ' its anonymous user.
        Dim WebNum As String = FindWebNumberForVirtDir("ValvoVexISAPI")

        If "" = WebNum Then
            ErrStr = "Can't find web number for ValvoVexISAPI"
            ShowMsg(ErrStr)
            ' A missing site or anonymous user yields 20, which SetPermissions treats as a warning
            ' rather than stopping.
            ReturnStat = 20
        Else
            ShowMsg("ValvoVexISAPI is in web " & WebNum)
            ' Reads the AnonymousUserName property of the virtual directory's metabase node; an
            ' empty value stops before any directory is touched.
            AnonUser = CStr(GetObject("IIS://localhost/W3SVC/" & WebNum & "/Root/ValvoVexISAPI").[Get]("AnonymousUserName"))
            If Len(AnonUser) = 0 Then
                ErrStr = "Unable to find AnonymousUserName"
                ShowMsg(ErrStr)
                ReturnStat = 20
            Else
                ShowMsg("Anonymous User Name is " & AnonUser)

                DirName = LogDir
                ShowMsg("Log dir is " & DirName)
                ' GetRightsToFileForUser returns either a decimal access mask or "!" followed by a
                ' code when the rights could not be read.
                Dim Rights As String = objSec.GetRightsToFileForUser(DirName, AnonUser)
                Dim RightsCode As String = Rights
                Dim NeedGrant As Boolean = True
                ' When the rights are unknown, NeedGrant stays True and the grant is attempted
                ' anyway; RightsCode only feeds the message.
                If Rights.StartsWith("!") Then
                    RightsCode = Rights.Substring(1)
                    ShowMsg("Unable to determine whether user has delete perm; code " & RightsCode)
                Else
                    Dim LogsMask As Integer = CInt(Rights)
                    ShowMsg("Rights mask to logs dir is " & CStr(LogsMask))
                    ' Only the DELETE bit decides. A mask of 65536 skips the grant, while a mask
                    ' of 1 (no DELETE bit) leads to a GENERIC_ALL grant.
                    If (LogsMask And &H10000) <> 0 Then ' DELETE
                        NeedGrant = False
                        ShowMsg("User already has delete access; no need to change permissions")
                    End If
                End If
                If NeedGrant Then
                    Dim LogsGrantResult As Integer = objSec.GrantDirectoryAccess(DirName, AnonUser, GENERIC_ALL)
                    If LogsGrantResult = 0 Then
                        ShowMsg("Changed permissions on " & DirName & " for that user")
                    Else
                        ' A failed grant is a warning (20), not a failure, and processing goes on
                        ' to the base directory.
                        ErrStr = "Warning code " & CStr(LogsGrantResult) & " modifying permissions on " & DirName & " for user " & AnonUser
                        ReturnStat = 20
                    End If
                End If

                ' The same check and grant are repeated for NonWebDir. If both grants fail, this
                ' second message replaces the first in ErrStr.
                DirName = NonWebDir
                ShowMsg("Base dir is " & DirName)
                Rights = objSec.GetRightsToFileForUser(DirName, AnonUser)
                RightsCode = Rights
                NeedGrant = True
                If Rights.StartsWith("!") Then
                    RightsCode = Rights.Substring(1)
                    ShowMsg("Unable to determine whether user has delete perm; code " & RightsCode)
                Else
                    Dim FilesMask As Integer = CInt(Rights)
                    ShowMsg("Rights mask to files dir is " & CStr(FilesMask))
                    If (FilesMask And &H10000) <> 0 Then ' DELETE
                        NeedGrant = False
                        ShowMsg("User already has delete access; no need to change permissions")
                    End If
                End If
                If NeedGrant Then
                    Dim FilesGrantResult As Integer = objSec.GrantDirectoryAccess(DirName, AnonUser, GENERIC_ALL)
                    If FilesGrantResult = 0 Then
                        ShowMsg("Changed permissions on " & DirName & " for that user")
                    Else
                        ErrStr = "Warning code " & CStr(FilesGrantResult) & " modifying permissions on " & DirName & " for user " & AnonUser
                        ReturnStat = 20
                    End If
                End If
            End If
        End If
        Return ReturnStat
    End Function

    Public Function SetPermissions(ByRef ErrStr As String) As String
        objSec.GetComputerName()
        Dim ReturnStat As Integer
        Dim AspNetUser As String = "ASPNET"
        Dim NetworkServiceUser As String = "NetworkService"
        Dim AdminsGroup As String = "Administrators"
        Dim TempAspNetDir As String

        ShowMsg("Setting Registry and Directory Permissions")

        ' And binds tighter than Or, so version 5.0 takes the ASPNET branch, while 5.1 or any
        ' major version above 5 uses NetworkService.
        If Environment.OSVersion.Version.Major > 5 Or Environment.OSVersion.Version.Major = 5 And Environment.OSVersion.Version.Minor > 0 Then
            ReturnStat = CInt(SetRegistryPermissions(NetworkServiceUser, ErrStr))
            If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                Return ReturnStat
            End If
            ReturnStat = CInt(SetDirectoryPermissions(NetworkServiceUser, ErrStr))
            If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                Return ReturnStat
            End If
            ' Only the NetworkService branch grants on the Temporary ASP.NET Files folder beside
            ' the running CLR, using the fixed mask passed here.
            TempAspNetDir = FileUtility.ConcatDirs(System.Web.HttpRuntime.ClrInstallDirectory, "Temporary ASP.NET Files")
            ReturnStat = CInt(SetSpecialDirectoryPermissions(NetworkServiceUser, TempAspNetDir, &H40000000L, ErrStr))
            If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                Return ReturnStat
            End If
        Else
            ReturnStat = CInt(SetRegistryPermissions(AspNetUser, ErrStr))
            If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                Return ReturnStat
            End If
            ReturnStat = CInt(SetDirectoryPermissions(AspNetUser, ErrStr))
            If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                Return ReturnStat
            End If
        End If

        ' Log directory problems are only signalled as a warning. ReturnStat is then overwritten
        ' by the next step, so they never change the final result.
        ReturnStat = SetLogsDirPermissions(ErrStr)
        If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
            SignalWarning(ErrStr)
        End If

        ' Administrators then get the same registry and directory grants. SYSTEM below gets
        ' directory grants only, and its status is what the function returns.
        ReturnStat = CInt(SetRegistryPermissions(AdminsGroup, ErrStr))
        If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
            Return ReturnStat
        End If
        ReturnStat = CInt(SetDirectoryPermissions(AdminsGroup, ErrStr))
        If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
            Return ReturnStat
        End If
        ReturnStat = CInt(SetDirectoryPermissions("SYSTEM", ErrStr))
        Return ReturnStat
    End Function

    Public Function CreateMessagingFolders(ByRef ErrStr As String) As String
        Dim ReturnStat As Integer
        Dim strQuery As String
        Dim rsInst As ADORecordset = Nothing
        Dim rsUsers As ADORecordset = Nothing
        Dim InstID As String
        Dim FolderID As String
        Dim MailboxUser As String

        ReturnStat = 40
        strQuery = "SELECT ID From Institutions"
        ' A failed read and an empty table both count as failure, since mailboxes hang off
        ' institutions.
        If Not siGlobs.objWrap.DoReadQuery(strQuery, rsInst, True, True) Then
            ReturnStat = 10
            ErrStr = "Unable to read institutions"
        ElseIf rsInst.EOF Then
            ReturnStat = 10
            ErrStr = "Found zero institutions"
        Else
            Do While Not rsInst.EOF
                InstID = CStr(rsInst("ID").Value)
                ' Institutions that already have a folder of type 22 or 25 are skipped entirely,
                ' so running this again does not add a second messaging folder or mailbox set
                ' there.
                If Not siGlobs.objWrap.Exists("SELECT 1 FROM Folders WHERE InstID=" & InstID & " AND FolderType IN (" & SILUtility.MakeQuotedDelimString(",", "", New String() {CStr(22), CStr(25)}) & ") LIMIT 1", False) Then
                    FolderID = siGlobs.objEngine.folderEngine.FolderNewID()
                    ' Creates the institution's Global Messaging folder of type 22 before any user
                    ' mailboxes.
                    ReturnStat = AddOneFolder(FolderID, InstID, "Global Messaging", "", CStr(1), CStr(22), CStr(7), CStr(0), CStr(30), "", "", "", ErrStr)
                    If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                        rsInst.CleanUp()
                        Exit Do
                    End If

                    strQuery = "SELECT Username FROM Users WHERE InstID=" & InstID
                    If Not siGlobs.objWrap.DoReadQuery(strQuery, rsUsers, True, True) Then
                        ReturnStat = 10
                        ErrStr = "Unable to read users"
                        rsInst.CleanUp()
                        Exit Do
                    End If

                    ' Each user gets Inbox, Sent and Trash, each with a fresh folder ID; an
                    ' institution with no users gets only the messaging folder.
                    Do While Not rsUsers.EOF
                        MailboxUser = CStr(rsUsers("Username").Value)
                        FolderID = siGlobs.objEngine.folderEngine.FolderNewID()
                        ShowStatusMsg("Adding Mailboxes for: " & MailboxUser)
                        ReturnStat = AddOneMailbox(FolderID, InstID, "Inbox", MailboxUser, ErrStr)
                        ' Exit Do leaves only this inner loop; the check after the loop sees the
                        ' bad status and ends the outer loop too.
                        If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                            rsUsers.CleanUp()
                            Exit Do
                        End If
                        FolderID = siGlobs.objEngine.folderEngine.FolderNewID()
                        ReturnStat = AddOneMailbox(FolderID, InstID, "Sent", MailboxUser, ErrStr)
                        If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                            rsUsers.CleanUp()
                            Exit Do
                        End If
                        FolderID = siGlobs.objEngine.folderEngine.FolderNewID()
                        ReturnStat = AddOneMailbox(FolderID, InstID, "Trash", MailboxUser, ErrStr)
                        If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                            rsUsers.CleanUp()
                            Exit Do
                        End If
                        rsUsers.MoveNext()
                    Loop
                    ' rsUsers was already cleaned on the failure path, so only rsInst is released
                    ' here.
                    If siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                        rsInst.CleanUp()
                        Exit Do
                    End If
                    rsUsers.CleanUp()
                End If
                rsInst.MoveNext()
            Loop
            ' On any failure rsInst was cleaned before leaving the loop, so it is released here
            ' only on success.
            If Not siGlobs.objUtility.IsWorseThan(ReturnStat, 40) Then
                rsInst.CleanUp()
            End If
        End If

        ShowStatusMsg(" ")
        Return ReturnStat
    End Function

    ''' <summary>
    ''' On a bad code, SignalError shows the message, and it is then logged at the level given by
    ''' errcode itself, such as 10.
    ''' </summary>
    Public Function SignalErrorIfBad(ByRef errcode As Integer, ByRef ErrStr As String) As String
        Dim IsBad As Boolean
        If siGlobs.objUtility.IsWorseThan(errcode, 40) Then
            SignalError(ErrStr)
            siGlobs.objDebug.Log(errcode, ModName & ErrStr)
            IsBad = True
        Else
            IsBad = False
        End If
        ' Returns the Boolean as text: "True" when the code is worse than 40 and "False"
        ' otherwise.
        Return CStr(IsBad)
    End Function

End Module

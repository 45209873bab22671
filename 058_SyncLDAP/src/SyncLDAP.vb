' Synchronizes the application's local user accounts, group memberships and client certificates
' with LDAP directories, run as a console job. Main opens the database and calls ListInstitutions,
' which walks every organization whose auth method is 10 or 20 and hands each one to
' ListAuthSources. For each enabled, auto-syncing LDAP source, ListAuthSources loads the org's
' local users, groups and memberships once, fetches the matching LDAP users (and optionally group
' memberships keyed by member DN), then updates, creates, claims, expires and re-groups local
' users. The module-level errcode is the shared outcome flag: it starts at 40, any failure sets it
' to 20, and Main writes the success marker only if it is still 40. Everything reaches the
' database, engine and logging through the single siGlobs object, so Main must initialize it
' before any other routine runs.
Imports ValvoVex.Net.Ldap
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core

Module SyncLDAP
    ''' <summary>
    ''' Shared globals object created in Main. Its objWrap, objUser, objEngine, objUtility and
    ''' objDebug members are used by every other routine, so InitGlobals and InitVariables must run
    ''' before anything else touches it.
    ''' </summary>
    Dim siGlobs As ValvoVex.DMZ.ClassLib.SILGlobals
    Dim ldapClient As ValvoVex.Net.Ldap.LdapAdminClient
    ''' <summary>
    ''' Prefix for console and log messages. It also names the success marker file written by
    ''' SignalSuccess.
    ''' </summary>
    Dim ModName As String
    ''' <summary>
    ''' Scratch message buffer shared by all routines and overwritten freely; no routine expects it
    ''' to keep a value across calls.
    ''' </summary>
    Dim MyMsg As String
    ''' <summary>
    ''' Run outcome shared across the module. Main sets it to 40 first, failure paths in
    ''' ListAuthSources set it to 20, and Main compares it with 40 at the end; it is also passed as
    ''' the log level for the final failure message.
    ''' </summary>
    Dim errcode As Integer
    ''' <summary>
    ''' Login name to user row for the whole system. It is filled only when unique login names are
    ''' enforced and otherwise stays Nothing, which is why the auto-create check tests IsNot Nothing
    ''' before using it.
    ''' </summary>
    Dim globalDMZUserList As Dictionary(Of String, SILDictionary(Of String, String)) = Nothing

    Sub Main()
        ' Set before any output so names from LDAP or the database with non-ASCII characters print
        ' correctly on the console.
        SILUtility.SetConsoleToUTF8()
        ' errcode must start at 40 before any processing, because Main reports success only if it
        ' still holds 40 at the end and failures only ever lower it to 20.
        errcode = 40
        ModName = "SyncLDAP"
        siGlobs = New ValvoVex.DMZ.ClassLib.SILGlobals
        ' Initialization has to finish before InitArgs and the DBConnected check, since both rely
        ' on the state set up here.
        siGlobs.InitGlobals(Nothing, Nothing, Nothing)
        siGlobs.InitVariables(False)
        InitArgs()
        ' Without a database there is nothing to sync. The run stops before cleanup and writes no
        ' .ok marker, so a missing marker is what signals this failure.
        If siGlobs.DBConnected = False Then
            MyMsg = ModName & ": Failed to Open Database."
            siGlobs.objDebug.Log(10, MyMsg)
            ShowMsg(MyMsg)
            SignalError(MyMsg)
            Exit Sub
        End If
        ' **************start processing ********************
        MyMsg = ModName & " starting. Transfer version 13.0.3.41"
        siGlobs.objDebug.Log(50, MyMsg)
        ShowMsg(MyMsg)
        ' XSLPath must be set before ListInstitutions, since the engine calls made during the sync
        ' run after it.
        GetRegistrysettings()
        ListInstitutions()
        ' 40 means no routine reported a failure. Any 20 set by a single source or user turns the
        ' whole run into "had errors", even if every other org synced.
        If errcode = 40 Then
            MyMsg = ModName & " complete"
            siGlobs.objDebug.Log(40, MyMsg)
            ' Success is signalled by writing the marker file; the error path only writes to
            ' stderr, so callers can tell the outcome by checking for the file.
            SignalSuccess(MyMsg)
        Else
            MyMsg = ModName & " had errors"
            siGlobs.objDebug.Log(errcode, MyMsg)
            SignalError(MyMsg)
        End If
        ' Cleanup runs on both the success and failure paths, but not after the early exit on a
        ' database failure.
        siGlobs.CleanupVariables()
        siGlobs.UnmountShareIfNecessary()
    End Sub
    ''' <summary>
    ''' Takes no command-line arguments; it is an empty hook called from Main.
    ''' </summary>
    Sub InitArgs()
    End Sub
    Sub GetRegistrysettings()
        ' Any error while reading the setting is ignored, leaving XSLPath at whatever
        ' InitVariables set, so a missing setting never stops the sync.
        On Error Resume Next
        siGlobs.objUtility.XSLPath = SystemSettings.XSLPathRoot          ' this is the web root holding the xsl files
    End Sub
    Sub ShowMsg(ByRef MyText As String)
        ' Every progress line gets the same timestamp prefix on stdout, which keeps it apart from
        ' SignalError output on stderr.
        Console.WriteLine(SILUtility.MakeStandardTimeDate(Now()) & ": " & MyText)
    End Sub
    Sub SignalSuccess(ByRef GoodMsg As String)
        ' Writes the message into a file named from ModName with an ".ok" suffix. The name has no
        ' directory part, so where it lands depends on how WriteStringToFile resolves a bare name.
        TechBase.WriteStringToFile(ModName & ".ok", GoodMsg)
    End Sub
    Sub SignalError(ByRef ErrText As String)
        ' Only writes to stderr; it does not touch errcode, so each caller sets errcode itself
        ' when the failure should affect the final result.
        Console.Error.WriteLine(SILUtility.MakeStandardTimeDate(Now()) & ": " & ErrText)
    End Sub
    ' Processes every organization that uses external authentication
    Sub ListInstitutions()
        Dim qString As String
        Dim rs As ADORecordset = Nothing
        Dim InstList As New Hashtable()
        Dim OrgID As String
        Dim ldapDateStamp As Date = Date.Now
        Dim ldapDebugStr As String
        ' Built once per run, before any organization is processed, so the uniqueness check during
        ' auto-create sees every non-deleted login name from all orgs. Users created during this
        ' run are not added to it.
        If SystemSettings.EnforceUniqueLoginNames = True Then
            globalDMZUserList = GetGlobalDMZUserList()
            ' Subtracting the start time gives a TimeSpan, and its ToString shows how long the
            ' global query took, for example "00:00:01.2500000".
            ldapDebugStr = "Found " & globalDMZUserList.Count & " unique Transfer user login names on the entire system in " & DateTime.Now.Subtract(ldapDateStamp).ToString
            ShowMsg(ldapDebugStr)
        Else
            ldapDebugStr = "Skipping global Transfer user list because Enforce Unique Login Names is off."
            ShowMsg(ldapDebugStr)
        End If
        ' Retrieve a list of all organizations that have LDAP authentication set
        qString = "SELECT ID FROM Institutions WHERE AuthMethod IN ('" & 10 & "','" & 20 & "');"
        ' DoReadQuery fills rs through its ByRef argument. If it leaves rs as Nothing, no
        ' organization is processed and errcode is left as it was.
        siGlobs.objWrap.DoReadQuery(qString, rs, True, True)
        If Not rs Is Nothing Then
            While Not rs.EOF
                OrgID = rs("ID").Value
                ldapDebugStr = "Org " + OrgID + " configured for external authentication"
                ShowMsg(ldapDebugStr)
                ' Called with the current org ID before that org's sources are processed, so
                ' whatever it sets on objUser is in place for the engine calls made inside
                ' ListAuthSources.
                siGlobs.objUser.ActAsAutomation(CInt(OrgID))
                ListAuthSources(OrgID)
                rs.MoveNext()
            End While
        End If
    End Sub
    ' Synchronizes the users of each LDAP Lookup Plus auth source defined in the specified organization
    Sub ListAuthSources(OrgID As String)
        ' Synchronizes every qualifying LDAP source of one organization in priority order. The
        ' org's local users, groups and memberships are loaded once and shared by all of its
        ' sources. The user dictionary is changed as the work goes on (new users, claimed
        ' affinity, status), so a later source sees what an earlier one did. Each source then goes
        ' through four steps: build attribute and group filters, fetch LDAP users, reconcile each
        ' LDAP user, and finally expire local users of the source that are missing from LDAP.
        Dim sInst As String = ModName & ".ListAuthSources: "
        Dim qString As String
        Dim rs As ADORecordset = Nothing
        Dim certRs As ADORecordset = Nothing
        Dim AllDMZUserList As Dictionary(Of String, SILDictionary(Of String, String))
        Dim AllDMZGroupList As Dictionary(Of String, SILDictionary(Of String, String))
        Dim oneUserHash As SILDictionary(Of String, String)
        Dim oneGroupHash As SILDictionary(Of String, String)
        Dim AllDMZGroupUserList As List(Of SILDictionary(Of String, String))
        Dim aGroupName As String
        Dim DMZAuthSourceID As String
        Dim DMZAuthSourceName As String
        Dim ldapServertype As Integer
        Dim DMZPrimaryServer As String
        Dim DMZPrimaryAdminLogin As String
        Dim DMZPrimaryAdminPassword As String
        Dim DMZBackupServer As String
        Dim DMZBackupAdminLogin As String
        Dim DMZBackupAdminPassword As String
        Dim AutoCreateUserScheduler As Integer
        Dim AutoSyncUserScheduler As Integer
        Dim DMZUserObjClass As String
        Dim DMZUsernameField As String
        Dim DMZUserFullname As String
        Dim DMZUserEmail As String
        Dim IgnoreBlankEmail As Boolean = False
        Dim DMZUserHomeFolder As String
        Dim DMZUserNotes As String
        Dim DMZLDAPCertField As String
        Dim DMZDefaultUserAuthMethod As String
        Dim UserCloneID As String
        Dim UserCloneRealName As String
        Dim LDAPGroupMembershipBehavior As Integer
        Dim LDAPGroupMembershipLocation As Integer
        Dim LDAPGroupNameTemplate As String
        Dim LDAPGroupMembershipField As String
        Dim LDAPGroupObjGroupMembershipField As String
        Dim LDAPGroupObjClass As String
        Dim LDAPGroupObjPath As String
        Dim LDAPGroupMaskRule As String
        Dim LDAPGroupMasks As String
        Dim LDAPGroupCheckMaskRule As String
        Dim LdapGroupCheckMasks As String
        Dim ExpireUnauthorizedUsers As Integer
        Dim oneUntrimmedLDAPUser As Hashtable
        Dim AllLDAPUserList As Hashtable
        Dim SavedLoginname As String
        Dim aLDAPuser As String
        Dim realfullname As String
        Dim realemail As String
        Dim realuserfolder As String
        Dim realnotes As String
        Dim CertArray() As Security.Cryptography.X509Certificates.X509Certificate
        Dim cert As Security.Cryptography.X509Certificates.X509Certificate
        Dim UserGroups As Hashtable
        Dim AllLDAPGroupsByUserNameHash As Hashtable
        Dim AllLDAPGroups As Hashtable = Nothing
        ' Created once per org and passed to GetLDAPGroupsByUserObj for every user of every
        ' source, so anything that call stores in it is shared across the org's sources.
        AllLDAPGroupsByUserNameHash = New Hashtable

        ' Picks only enabled sources with AutoSyncUserScheduler set and the given source and LDAP
        ' auth types, in ascending Priority. Order matters: a local user whose AuthSourceID is "0"
        ' is claimed by the first source that finds it, and later sources then treat it as
        ' belonging elsewhere. The LEFT JOIN only adds the clone template's real name, which is
        ' used in log messages.
        qString = "SELECT authsources.*,users.Realname AS UserCloneRealName FROM authsources LEFT JOIN users ON authsources.UserClone=users.Username WHERE authsources.InstID='" & OrgID & "' AND authsources.Enabled='1' AND authsources.AutoSyncUserScheduler='1' AND authsources.SourceType='" & 2 & "' AND authsources.LDAPAuthType='" & 1 & "' ORDER BY authsources.Priority ASC;"

        siGlobs.objWrap.DoReadQuery(qString, rs, True, True)

        ' With no qualifying sources the org is skipped without loading any local data and without
        ' changing errcode.
        If rs IsNot Nothing AndAlso Not rs.EOF Then
            Dim aGroupKey As String
            Dim LDAPGroupName As String
            Dim UserMacroList As ArrayList
            Dim sourcerowcounter As Integer
            Dim ldapDateStamp As DateTime
            Dim DupLoginNames As SILDictionary(Of String, Integer)
            Dim DupGroupNames As SILDictionary(Of String, Integer)
            Dim ldapDebugStr As String = "Found " & rs.RecordCount & " LDAP Lookup Plus Authentication auth sources in org " & OrgID
            ShowMsg(ldapDebugStr)

            ' Retrieve the Transfer users and groups once for all auth sources of this org
            DupLoginNames = New SILDictionary(Of String, Integer)(0)
            DupGroupNames = New SILDictionary(Of String, Integer)(0)
            ldapDateStamp = DateTime.Now
            ' Keyed by LoginName as stored. Later lookups use the lowercased LDAP login, so only
            ' stored names that match that key exactly are found.
            AllDMZUserList = GetDMZUserList(OrgID, DupLoginNames)
            ldapDebugStr = "Found " & AllDMZUserList.Count & " Transfer users in " & DateTime.Now.Subtract(ldapDateStamp).ToString
            ShowMsg(ldapDebugStr)
            ldapDateStamp = DateTime.Now
            AllDMZGroupList = GetDMZGroupList(OrgID, DupGroupNames)
            ldapDebugStr = "Found " & AllDMZGroupList.Count & " Transfer groups in " & DateTime.Now.Subtract(ldapDateStamp).ToString
            ShowMsg(ldapDebugStr)
            ' Duplicate login or group names would make the name-keyed dictionaries ambiguous, so
            ' the whole org is abandoned before any change is made. errcode becomes 20, and
            ' ListInstitutions moves on to the next org.
            If DupLoginNames.Count > 0 OrElse DupGroupNames.Count > 0 Then
                For Each DupName As String In DupLoginNames.Keys
                    ldapDebugStr = "Error: found " & DupLoginNames(DupName) & " users with LoginName '" & DupName & "' in Org " & OrgID
                    SignalError(ldapDebugStr)
                Next
                For Each DupName As String In DupGroupNames.Keys
                    ldapDebugStr = "Error: found " & DupGroupNames(DupName) & " groups with Name '" & DupName & "' in Org " & OrgID
                    SignalError(ldapDebugStr)
                Next
                ldapDebugStr = "Skipping Org " & OrgID & " because we found one or more duplicate LoginName and/or Group Name values"
                SignalError(ldapDebugStr)
                errcode = 20
                Exit Sub
            End If
            ldapDateStamp = DateTime.Now
            ' A snapshot of memberships taken once per org. Adds and removals made below are not
            ' written back into it, so later membership checks in this run still see the state as
            ' it was at load time.
            AllDMZGroupUserList = GetDMZGroupUserList(OrgID)
            ldapDebugStr = "Found " & AllDMZGroupUserList.Count & " Transfer user-group relationships in " & DateTime.Now.Subtract(ldapDateStamp).ToString
            ShowMsg(ldapDebugStr)

            While Not rs.EOF
                DMZAuthSourceID = rs("ID").Value
                DMZAuthSourceName = rs("Name").Value
                ldapServertype = CInt(rs("LDAPServerType").Value)
                DMZPrimaryServer = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(rs("PrimaryServer").Value))
                ' Admin credentials are stored encrypted per organization. They are decrypted with
                ' this org's ID and then XHTML-unescaped, the same as the server path, before
                ' being handed to the LDAP client.
                DMZPrimaryAdminLogin = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(rs("PrimaryAdminLogin").Value), CInt(OrgID)))
                DMZPrimaryAdminPassword = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(rs("PrimaryAdminPassword").Value), CInt(OrgID)))
                DMZBackupServer = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(rs("BackupServer").Value))
                DMZBackupAdminLogin = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(rs("BackupAdminLogin").Value), CInt(OrgID)))
                DMZBackupAdminPassword = SILUtility.XHTMLUnClean(siGlobs.objUtility.DBFieldDecryptByOrg(SILDBWrap.MakeNonNull(rs("BackupAdminPassword").Value), CInt(OrgID)))
                AutoCreateUserScheduler = rs("AutoCreateUserScheduler").Value
                AutoSyncUserScheduler = rs("AutoSyncUserScheduler").Value
                DMZUserObjClass = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(rs("LDAPUserObjClass").Value))
                ' Lowercased so it can be used directly as a key into the LDAP user hashes and
                ' inside the "[field]" macro used to derive each login name.
                DMZUsernameField = SILDBWrap.MakeNonNull(rs("LDAPUsernameField").Value).ToLower
                DMZUserFullname = SILDBWrap.MakeNonNull(rs("UserFullname").Value)
                DMZUserEmail = SILDBWrap.MakeNonNull(rs("UserEmail").Value)
                ' When true, a blank LDAP email never overwrites a stored email address.
                IgnoreBlankEmail = CBool(rs("IgnoreBlankEmail").Value)
                DMZUserHomeFolder = SILDBWrap.MakeNonNull(rs("UserHomeFolder").Value)
                DMZUserNotes = SILDBWrap.MakeNonNull(rs("UserNotes").Value)
                DMZLDAPCertField = SILDBWrap.MakeNonNull(rs("LDAPClientCertField").Value)
                DMZDefaultUserAuthMethod = rs("DefaultUserAuthMethod").Value
                UserCloneID = SILDBWrap.MakeNonNull(rs("UserClone").Value)
                UserCloneRealName = SILDBWrap.MakeNonNull(rs("UserCloneRealName").Value)
                LDAPGroupMembershipBehavior = rs("LDAPGroupMembershipBehavior").Value
                LDAPGroupMembershipLocation = CInt(rs("LDAPGroupMembershipLocation").Value)
                LDAPGroupNameTemplate = SILDBWrap.MakeNonNull(rs("LDAPGroupNameTemplate").Value)
                ' Both membership field names are lowercased so they match the lowercased
                ' attribute keys of the LDAP hashes.
                LDAPGroupMembershipField = SILDBWrap.MakeNonNull(rs("LDAPGroupMembershipField").Value).ToLower
                LDAPGroupObjGroupMembershipField = SILDBWrap.MakeNonNull(rs("LDAPGroupObjGroupMembershipField").Value).ToLower
                LDAPGroupObjClass = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(rs("LDAPGroupObjClass").Value))
                LDAPGroupObjPath = SILUtility.XHTMLUnClean(SILDBWrap.MakeNonNull(rs("LDAPGroupObjPath").Value))
                ' The mask rules are kept as strings. They are compared with "0" and "1" for
                ' building filters, and converted to integers where LDAPGroupsAllowed and the
                ' rule-2 check need numbers.
                LDAPGroupMaskRule = rs("LDAPGroupMaskRule").Value
                LDAPGroupMasks = SILDBWrap.MakeNonNull(rs("LDAPGroupMasks").Value)
                LDAPGroupCheckMaskRule = rs("LDAPGroupCheckMaskRule").Value
                LdapGroupCheckMasks = SILDBWrap.MakeNonNull(rs("LDAPGroupCheckMasks").Value)
                ExpireUnauthorizedUsers = CInt(rs("ExpireUnauthorizedUsers").Value)

                ' Joins every template that will be expanded for a user into one string, so
                ' GetMacroList can collect all the attribute names the LDAP search must return.
                ' For example, a username field of "uid", a full name of "[givenName] [sn]" and an
                ' email of "[mail]" produce "[uid][givenName] [sn][mail]" followed by the folder
                ' and notes templates.
                Dim FullUsernameField As String = "[" & DMZUsernameField & "]" & DMZUserFullname & DMZUserEmail & DMZUserHomeFolder & DMZUserNotes
                If DMZLDAPCertField <> "" Then
                    FullUsernameField = FullUsernameField & "[" & DMZLDAPCertField & "]"
                End If
                ' With membership location 0, groups are read from the user object itself, so the
                ' membership attribute must also be fetched with each user.
                If LDAPGroupMembershipLocation = 0 Then
                    FullUsernameField = FullUsernameField & "[" & LDAPGroupMembershipField & "]"
                End If
                UserMacroList = SILUtility.GetMacroList(FullUsernameField)

                ' build a list of the Transfer users that belong to this source or to no source yet
                Dim AllGroupNamesForOurUser As New List(Of SILDictionary(Of String, String))()
                ' Despite its name, this list holds local user rows, not group names: the users
                ' already bound to this source plus the unbound ones (AuthSourceID "0").
                ' GetLDAPUserList looks each of them up by login name.
                For Each oneUserHash In AllDMZUserList.Values
                    If oneUserHash("AuthSourceID") = DMZAuthSourceID Or oneUserHash("AuthSourceID") = "0" Then
                        AllGroupNamesForOurUser.Add(oneUserHash)
                    End If
                Next

                ' Precalculate the group object paths and the group name attribute
                Dim LDAPGroupMembershipURL As String = String.Empty
                Dim LDAPBackupGroupMembershipURL As String = String.Empty
                Dim FUnameField As String = String.Empty
                Dim GroupObjClass As String
                Dim BuildFilterStr As String
                Dim LdapGroupNameList As List(Of String)
                Dim OneGroupName As String
                AllLDAPGroups = Nothing

                ' Location 1 means memberships are read from group objects, so a search base for
                ' groups is built from the server URL. The path after the host is replaced with
                ' LDAPGroupObjPath.
                If LDAPGroupMembershipLocation = 1 Then
                    If DMZPrimaryServer.LastIndexOf("/") > 8 Then
                        LDAPGroupMembershipURL = DMZPrimaryServer.Substring(0, DMZPrimaryServer.LastIndexOf("/") + 1) & LDAPGroupObjPath
                    Else
                        LDAPGroupMembershipURL = DMZPrimaryServer & "/" & LDAPGroupObjPath
                    End If
                    ' The backup group URL is built only when a backup server is configured;
                    ' otherwise it stays empty.
                    If DMZBackupServer <> "" Then
                        If DMZBackupServer.LastIndexOf("/") > 8 Then
                            LDAPBackupGroupMembershipURL = DMZBackupServer.Substring(0, DMZBackupServer.LastIndexOf("/") + 1) & LDAPGroupObjPath
                        Else
                            LDAPBackupGroupMembershipURL = DMZBackupServer & "/" & LDAPGroupObjPath
                        End If
                    End If
                    ' Only a template made of one macro can be turned into an LDAP attribute for
                    ' server-side name filtering. For example, "[cn]" has length 4, and
                    ' Substring(1, 2) gives "cn". Any other template leaves FUnameField empty, and
                    ' no name filter is built.
                    If SILUtility.ValueIsSingleMacro(LDAPGroupNameTemplate) Then
                        FUnameField = LDAPGroupNameTemplate.Substring(1, LDAPGroupNameTemplate.Length - 2)
                    End If

                    ' get the group members allowed by the group check masks, so only those users have to be read
                    If Convert.ToInt32(LDAPGroupCheckMaskRule) <> 2 Then
                        If LdapGroupCheckMasks <> String.Empty Then
                            GroupObjClass = LDAPGroupObjClass

                            If FUnameField <> String.Empty Then
                                BuildFilterStr = String.Empty
                                LdapGroupNameList = New List(Of String)

                                ' create an array of conditions to single sweep back the groups we need
                                For Each OneGroupName In LdapGroupCheckMasks.Split(",".ToCharArray)
                                    OneGroupName = OneGroupName.Replace("?", "*")

                                    If LDAPGroupCheckMaskRule = "0" Then
                                        LdapGroupNameList.Add("(!(" & FUnameField & "=" & OneGroupName & "))")
                                    Else
                                        LdapGroupNameList.Add("(" & FUnameField & "=" & OneGroupName & ")")
                                    End If
                                Next

                                ' A single condition is used as it is, since an "&" or "|" wrapper
                                ' is only built when there are two or more conditions.
                                If LdapGroupNameList.Count > 1 Then
                                    BuildFilterStr = String.Format("({0}{1})", IIf(LDAPGroupCheckMaskRule = "0", "&", "|"), SILUtility.ListJoin(LdapGroupNameList, String.Empty))
                                ElseIf LdapGroupNameList.Count = 1 Then
                                    BuildFilterStr = LdapGroupNameList.Item(0)
                                End If

                                ' if the filter ends up as empty, must not have a grouplist to compare to, so don't futz with it
                                If BuildFilterStr <> String.Empty Then
                                    ' make sure we have (objectClass=x) before we add the rest of the conditions
                                    If GroupObjClass.ToLower.IndexOf("objectclass=") < 0 Then
                                        ' A bare class such as "group" becomes
                                        ' "objectClass=group". The final filter for the example
                                        ' above is "(&(objectClass=group)(|(cn=Sales*)(cn=HR)))".
                                        GroupObjClass = "objectClass=" & GroupObjClass
                                    End If
                                    ' Add the objectclass type to our filter and use the AND criteria for the two
                                    GroupObjClass = "(&(" & GroupObjClass & ")" & BuildFilterStr & ")"
                                End If
                            End If

                            ' Returns member DN mapped to that member's groups. Because a table is
                            ' passed, GetLDAPUserList later reads user entries for these DNs
                            ' instead of searching all users.
                            AllLDAPGroups = GetAllLDAPGroupsByGroupObj(LDAPGroupMembershipURL, DMZPrimaryAdminLogin, DMZPrimaryAdminPassword, LDAPBackupGroupMembershipURL, DMZBackupAdminLogin, DMZBackupAdminPassword, GroupObjClass, LDAPGroupObjGroupMembershipField, LDAPGroupNameTemplate)
                        ElseIf Convert.ToInt32(LDAPGroupCheckMaskRule) = 1 Then
                            ' Rule 1 with no check masks gives an empty, non-Nothing table.
                            ' GetLDAPUserList then takes its specific path with no member DNs, so
                            ' only the existing local users are looked up in LDAP.
                            AllLDAPGroups = New Hashtable
                        End If
                    End If
                End If

                ldapDebugStr = "Checking LDAP Authentication Source '" & DMZAuthSourceName & "' (" & DMZAuthSourceID & ") with PrimaryPath='" & DMZPrimaryServer & "' and BackupPath='" & DMZBackupServer & "'"
                ShowMsg(ldapDebugStr)

                ldapDateStamp = DateTime.Now
                ' Whether AllLDAPGroups is Nothing decides, together with AutoCreateUserScheduler,
                ' whether all LDAP users are listed or only specific ones. The result is keyed by
                ' login name, and its values are attribute hashes.
                AllLDAPUserList = GetLDAPUserList(ldapServertype, DMZPrimaryServer, DMZPrimaryAdminLogin, DMZPrimaryAdminPassword, DMZBackupServer, DMZBackupAdminLogin, DMZBackupAdminPassword, DMZUserObjClass, DMZUsernameField, UserMacroList, AutoCreateUserScheduler, AllGroupNamesForOurUser, AllLDAPGroups)

                ' Nothing comes back when, for example, both the primary and the backup attempts
                ' threw. This source is then counted as failed, but the loop still moves on to the
                ' org's next source.
                If AllLDAPUserList Is Nothing Then
                    MyMsg = "Unable to retrieve user list from auth source '" & DMZAuthSourceName & "' (" & DMZAuthSourceID & ")"
                    ShowMsg(MyMsg)
                    SignalError(MyMsg)
                    siGlobs.objDebug.Log(30, sInst & MyMsg)
                    errcode = 20
                Else
                    ldapDebugStr = "Found " & AllLDAPUserList.Count & " LDAP users in " & DateTime.Now.Subtract(ldapDateStamp).ToString
                    ShowMsg(ldapDebugStr)

                    ' add the memberships of the groups allowed by the group masks
                    If LDAPGroupMembershipLocation = 1 Then
                        ' A second group pass for membership sync. It runs when there are
                        ' membership masks or the mask rule is not "1". With empty masks and
                        ' another rule, the filter is just the object class, so every group is
                        ' fetched.
                        If LDAPGroupMasks <> String.Empty OrElse LDAPGroupMaskRule <> "1" Then
                            GroupObjClass = LDAPGroupObjClass

                            If FUnameField <> String.Empty Then
                                BuildFilterStr = String.Empty
                                LdapGroupNameList = New List(Of String)

                                If LDAPGroupMasks <> String.Empty Then
                                    For Each OneGroupName In LDAPGroupMasks.Split(",".ToCharArray)
                                        OneGroupName = OneGroupName.Replace("?", "*")

                                        If LDAPGroupMaskRule = "0" Then
                                            LdapGroupNameList.Add("(!(" & FUnameField & "=" & OneGroupName & "))")
                                        Else
                                            LdapGroupNameList.Add("(" & FUnameField & "=" & OneGroupName & ")")
                                        End If
                                    Next

                                    If LdapGroupNameList.Count > 1 Then
                                        BuildFilterStr = String.Format("({0}{1})", IIf(LDAPGroupMaskRule = "0", "&", "|"), SILUtility.ListJoin(LdapGroupNameList, String.Empty))
                                    ElseIf LdapGroupNameList.Count = 1 Then
                                        BuildFilterStr = LdapGroupNameList.Item(0)
                                    End If
                                End If

                                If BuildFilterStr <> String.Empty Then
                                    If GroupObjClass.ToLower.IndexOf("objectclass=") < 0 Then
                                        GroupObjClass = "objectClass=" & GroupObjClass
                                    End If
                                    GroupObjClass = "(&(" & GroupObjClass & ")" & BuildFilterStr & ")"
                                End If
                            End If

                            ' The current AllLDAPGroups is passed as the table to add to, so these
                            ' groups are merged into the same DN-keyed table that may already hold
                            ' the check-mask groups. If it was Nothing, a new table is returned
                            ' instead.
                            AllLDAPGroups = GetAllLDAPGroupsByGroupObj(LDAPGroupMembershipURL, DMZPrimaryAdminLogin, DMZPrimaryAdminPassword, LDAPBackupGroupMembershipURL,
                                                                       DMZBackupAdminLogin, DMZBackupAdminPassword, GroupObjClass, LDAPGroupObjGroupMembershipField, LDAPGroupNameTemplate, AllLDAPGroups)
                        End If
                    End If

                    sourcerowcounter = 1
                    Dim userMacroHash As Hashtable
                    Dim isValidAddUserLoginName As Boolean
                    Dim newDMZUsername As String
                    Dim newDMZpassword As String
                    Dim CertPresent As Boolean
                    Dim GroupFound As Boolean

                    ' A record without the username attribute is only logged, at level 30. It is
                    ' still counted by sourcerowcounter, so the progress numbers keep matching
                    ' AllLDAPUserList.Count.
                    For Each oneUntrimmedLDAPUser In AllLDAPUserList.Values
                        If oneUntrimmedLDAPUser.ContainsKey(DMZUsernameField) Then
                            ' Despite its name, this holds the entry's DN from the "mi:dn" key.
                            ' With membership location 1 it is the key used to look up the user's
                            ' groups, since the group table is keyed by member DN.
                            SavedLoginname = oneUntrimmedLDAPUser("mi:dn")

                            ' The login used for every local lookup is the username macro
                            ' expanded, XHTML-escaped and lowercased. The same value becomes the
                            ' login name of any account created below.
                            aLDAPuser = SILUtility.XHTMLClean(siGlobs.objUtility.ProcessMacros("[" & DMZUsernameField & "]", oneUntrimmedLDAPUser, CType(4, SILUtility.ProcessMacros_UseMask)), True).ToLower
                            realfullname = SILUtility.XHTMLClean(siGlobs.objUtility.ProcessMacros(DMZUserFullname, oneUntrimmedLDAPUser, CType(5, SILUtility.ProcessMacros_UseMask)), True)
                            realemail = SILUtility.XHTMLClean(siGlobs.objUtility.ProcessMacros(DMZUserEmail, oneUntrimmedLDAPUser), True)
                            realnotes = SILUtility.XHTMLClean(siGlobs.objUtility.ProcessMacros(DMZUserNotes, oneUntrimmedLDAPUser), True)
                            ' Cloned so the extra "mi:userid" key stays out of
                            ' oneUntrimmedLDAPUser, which is still used below for group and
                            ' certificate lookups. In the home folder template, that key expands
                            ' to the literal text "[USERID]".
                            userMacroHash = CType(oneUntrimmedLDAPUser.Clone(), Hashtable)
                            userMacroHash.Add("mi:userid", "[USERID]")
                            realuserfolder = SILUtility.XHTMLClean(siGlobs.objEngine.userEngine.UserGetHomeFolderPathTemplate(aLDAPuser, aLDAPuser, realfullname, siGlobs.objUtility.ProcessMacros(DMZUserHomeFolder, userMacroHash)), True)
                            ' A blank full name falls back to the login name, so realfullname is
                            ' never empty when it is compared or used for an account.
                            If realfullname = "" Then
                                realfullname = aLDAPuser
                            End If

                            ' find the LDAP groups of this user
                            If LDAPGroupMembershipLocation = 0 Then
                                UserGroups = siGlobs.objUser.GetLDAPGroupsByUserObj(DMZPrimaryServer, DMZPrimaryAdminLogin, DMZPrimaryAdminPassword, DMZBackupServer, DMZBackupAdminLogin, DMZBackupAdminPassword, LDAPGroupMembershipField, LDAPGroupNameTemplate, oneUntrimmedLDAPUser, AllLDAPGroupsByUserNameHash)
                            ElseIf AllLDAPGroups IsNot Nothing AndAlso AllLDAPGroups.ContainsKey(SavedLoginname) Then
                                UserGroups = CType(AllLDAPGroups(SavedLoginname), Hashtable)
                            Else
                                UserGroups = New Hashtable
                            End If

                            ldapDebugStr = "Checking LDAP user '" & aLDAPuser & "' (" & sourcerowcounter.ToString & " of " & AllLDAPUserList.Count & "):"
                            ShowMsg(ldapDebugStr)

                            ' The check-mask rule decides whether the LDAP user may be synced at
                            ' all. A denied user is never created; if a local account exists, it
                            ' is handled in the denied branches further down.
                            If siGlobs.objUser.LDAPGroupsAllowed(UserGroups, CInt(LDAPGroupCheckMaskRule), LdapGroupCheckMasks) Then
                                siGlobs.objDebug.Log(60, sInst & "LDAP User '" & aLDAPuser & "' allowed by group check mask rule")
                                If AllDMZUserList.ContainsKey(aLDAPuser) Then
                                    oneUserHash = AllDMZUserList.Item(aLDAPuser)
                                    ' Only a user bound to this source, or not bound to any source
                                    ' yet, is updated. A user bound to another source is left
                                    ' alone.
                                    If oneUserHash("AuthSourceID") = DMZAuthSourceID Or oneUserHash("AuthSourceID") = "0" Then
                                        ' update user record from LDAP
                                        ldapDebugStr = "User exists in this organization, checking information: '" & realfullname & "' vs '" & oneUserHash("RealName") & "'; '" & realemail & "' vs '" & oneUserHash("Email") & "'"
                                        ShowMsg(ldapDebugStr)

                                        ' Only a differing, non-blank LDAP name is written. A
                                        ' failed update is reported, errcode becomes 20, and the
                                        ' engine error is cleared so it does not carry into the
                                        ' next engine call.
                                        If oneUserHash("RealName") <> realfullname Then
                                            If realfullname <> "" Then
                                                ldapDebugStr = "LDAP FullName '" & realfullname & "' does not match Transfer RealName '" & oneUserHash("RealName") & "', updating...."
                                                ShowMsg(ldapDebugStr)

                                                If Not siGlobs.objEngine.userEngine.UserChangeSetting(oneUserHash("Username"), "realname", realfullname, False) Then
                                                    MyMsg = String.Format("Error updating realname for user '{0}' ({1}) from '{2}' to '{3}' in Org {4}: {5}", aLDAPuser, oneUserHash("Username"), oneUserHash("RealName"), realfullname, OrgID, siGlobs.objEngine.ErrorDescription)
                                                    ShowMsg(MyMsg)
                                                    SignalError(MyMsg)
                                                    siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                    errcode = 20
                                                    siGlobs.objEngine.ClearError()
                                                End If
                                            Else
                                                ldapDebugStr = "LDAP FullName is blank, skipping update."
                                                ShowMsg(ldapDebugStr)
                                            End If
                                        End If
                                        ' The email is synced unless IgnoreBlankEmail is set and
                                        ' LDAP has no email. For example, with IgnoreBlankEmail
                                        ' true and a blank LDAP email, a stored address is kept.
                                        ' With it false, the stored address is cleared.
                                        If IgnoreBlankEmail = False OrElse realemail <> String.Empty Then
                                            If oneUserHash("Email") <> realemail Then
                                                ldapDebugStr = "LDAP Email '" & realemail & "' does not match Transfer Email '" & oneUserHash("Email") & "', updating...."
                                                ShowMsg(ldapDebugStr)

                                                If Not siGlobs.objEngine.userEngine.UserChangeSetting(oneUserHash("Username"), "email", realemail, False) Then
                                                    MyMsg = "Error updating email for user '" & aLDAPuser & "' from '" & oneUserHash("Email") & "' to '" & realemail & " in Org " & OrgID & ": " & siGlobs.objEngine.ErrorDescription
                                                    ShowMsg(MyMsg)
                                                    SignalError(MyMsg)
                                                    siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                    errcode = 20
                                                    siGlobs.objEngine.ClearError()
                                                ElseIf oneUserHash("Email") = "" And realemail <> "" Then
                                                    ' if we set their email address,
                                                    ' set their option to receive notifications to on
                                                    If Not siGlobs.objEngine.userEngine.UserChangeSetting(oneUserHash("Username"), "receivesnotification", 1, False) Then
                                                        MyMsg = "Error updating notification setting for user '" & aLDAPuser & "' in Org " & OrgID & ": " & siGlobs.objEngine.ErrorDescription
                                                        ShowMsg(MyMsg)
                                                        SignalError(MyMsg)
                                                        siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                        errcode = 20
                                                        siGlobs.objEngine.ClearError()
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' check for source change
                                        If oneUserHash("AuthSourceID") = "0" Then
                                            siGlobs.objWrap.DoUpdateQuery("UPDATE Users SET AuthSourceID='" & DMZAuthSourceID & "' WHERE Username='" & oneUserHash("Username") & "';", Nothing)
                                            oneUserHash("AuthSourceID") = DMZAuthSourceID
                                        End If

                                        ' check for expiration
                                        If oneUserHash("Status") = "accountexpiredea" Then
                                            MyMsg = "Valid LDAP user is currently marked expired by External Authentication; unexpiring account...."
                                            ShowMsg(MyMsg)
                                            siGlobs.objDebug.Log(60, sInst & MyMsg)
                                            siGlobs.objWrap.DoUpdateQuery("UPDATE users SET Status='active',StatusNote='',LastChangeStamp=" & siGlobs.objWrap.NiceNow(False) & " WHERE Username='" & oneUserHash("Username") & "';", Nothing)
                                            siGlobs.objEngine.LogAuditLong(AuditLogActions.User.ChangeSecurityStatus, OrgID, "Automation", "", "", "", "", oneUserHash("Username"), oneUserHash("RealName"), "", 0, oneUserHash("Username"), "active", "", "", "", "", "", "", 0, "", "", "", "")
                                            oneUserHash("Status") = "active"
                                        End If
                                    Else
                                        MyMsg = "Found LDAP username '" & aLDAPuser & "' but equivalent Transfer user auth source affinity does not match (" & oneUserHash("AuthSourceID") & " vs " & DMZAuthSourceID & ")"
                                        ShowMsg(MyMsg)
                                        siGlobs.objDebug.Log(60, sInst & MyMsg)
                                    End If
                                ElseIf AutoCreateUserScheduler = 1 Then
                                    ldapDebugStr = "User does not exist in this organization. Checking to see if user may be added...."
                                    ShowMsg(ldapDebugStr)

                                    ' do not add the user if the login name is already taken in another org
                                    isValidAddUserLoginName = True
                                    ' With unique login names enforced, a login already used in a
                                    ' different org blocks creation. A match in this same org does
                                    ' not block it.
                                    If globalDMZUserList IsNot Nothing AndAlso globalDMZUserList.ContainsKey(aLDAPuser) AndAlso globalDMZUserList(aLDAPuser)("InstID") <> OrgID Then
                                        ldapDebugStr = "User already exists in Org " & globalDMZUserList(aLDAPuser)("InstID")
                                        ShowMsg(ldapDebugStr)
                                        isValidAddUserLoginName = False
                                    End If

                                    If isValidAddUserLoginName Then
                                        ldapDebugStr = "Allowed to add user; adding...."
                                        ShowMsg(ldapDebugStr)

                                        If realfullname = "" Then
                                            ldapDebugStr = "User fullname is blank. Substituting username...."
                                            ShowMsg(ldapDebugStr)
                                            realfullname = aLDAPuser
                                        End If

                                        ' Starts empty. The follow-up calls and the cached entry
                                        ' use whatever value it holds after UserAdd or
                                        ' UserAddClone returns.
                                        newDMZUsername = String.Empty
                                        ' A random password is generated with the org's length and
                                        ' strength settings. The default auth method is then set
                                        ' to this source right after the account is created.
                                        newDMZpassword = siGlobs.objUtility.MakeRandomPassword(aLDAPuser, siGlobs.objUser.InstPassLength, siGlobs.objUser.InstPassStrength)

                                        If UserCloneID = "" Then
                                            ' Creation is a chain of three calls: add the account,
                                            ' change password aging, then set the default auth
                                            ' method to this source. Only when all three succeed
                                            ' is the user cached and the error block skipped. If
                                            ' any call returns False, control falls through to the
                                            ' error report below.
                                            If siGlobs.objEngine.userEngine.UserAdd(aLDAPuser, newDMZUsername, newDMZpassword, newDMZpassword, "", OrgID, realfullname, realemail, 1, 10, realnotes, "", realuserfolder, "", "", "", False, "", False, False, 3, 3, "", "", "", False) Then
                                                If siGlobs.objEngine.userEngine.UserChangePasswordAging(newDMZUsername, False, False) Then
                                                    If siGlobs.objEngine.userEngine.UserChangeDefaultAuthMethod(newDMZUsername, DMZDefaultUserAuthMethod, DMZAuthSourceID, True) Then
                                                        ' Caching the new user with this source's affinity
                                                        ' lets the certificate and group sync after the
                                                        ' label include the account in the same pass. The
                                                        ' cached row has only the five fields set by
                                                        ' AddUserToDMZUserList.
                                                        AddUserToDMZUserList(AllDMZUserList, aLDAPuser, newDMZUsername, realfullname, realemail, DMZAuthSourceID)
                                                        ldapDebugStr = String.Format("Added user '{0}' ({1}) OK.", aLDAPuser, newDMZUsername)
                                                        ShowMsg(ldapDebugStr)
                                                        ' Jumps over the error report to the shared
                                                        ' certificate and group sync.
                                                        GoTo SkipEditingBlock
                                                    End If
                                                End If
                                            End If
                                            MyMsg = String.Format("Error creating user '{0}' in Org {1}: {2}", aLDAPuser, OrgID, siGlobs.objEngine.ErrorDescription)
                                            ShowMsg(MyMsg)
                                            SignalError(MyMsg)
                                            siGlobs.objDebug.Log(20, sInst & MyMsg)
                                            errcode = 20
                                            siGlobs.objEngine.ClearError()
                                        Else
                                            ' add user as a clone
                                            If siGlobs.objEngine.userEngine.UserAddClone(UserCloneID, aLDAPuser, newDMZUsername, realfullname, newDMZpassword, newDMZpassword, "", realemail, realnotes, "", realuserfolder, False, False, 3, 3, "", "", "") Then
                                                If siGlobs.objEngine.userEngine.UserChangePasswordAging(newDMZUsername, False, False) Then
                                                    If siGlobs.objEngine.userEngine.UserChangeDefaultAuthMethod(newDMZUsername, DMZDefaultUserAuthMethod, DMZAuthSourceID, True) Then
                                                        AddUserToDMZUserList(AllDMZUserList, aLDAPuser, newDMZUsername, realfullname, realemail, DMZAuthSourceID)
                                                        ldapDebugStr = String.Format("Added user '{0}' ({1}) as clone of '{2}' ({3}) OK.", aLDAPuser, newDMZUsername, UserCloneRealName, UserCloneID)
                                                        ShowMsg(ldapDebugStr)
                                                        GoTo SkipEditingBlock
                                                    End If
                                                End If
                                            End If
                                            MyMsg = String.Format("Error creating user '{0}' as clone of '{1}' ({2}) in Org {3}: {4}", aLDAPuser, UserCloneRealName, UserCloneID, OrgID, siGlobs.objEngine.ErrorDescription)
                                            ShowMsg(MyMsg)
                                            SignalError(MyMsg)
                                            siGlobs.objDebug.Log(20, sInst & MyMsg)
                                            errcode = 20
                                            siGlobs.objEngine.ClearError()
                                        End If
                                    End If
                                Else ' User doesn't exist here and the option to auto create new users is off
                                    MyMsg = "LDAP user '" & aLDAPuser & "' not a member of this ValvoVex Transfer organization"
                                    ShowMsg(MyMsg)
                                End If

' Reached both by falling through from every branch above and by the GoTo after a successful
' creation. Only users whose cached affinity is exactly this source get certificates and groups
' synced, so unbound users and users of other sources are skipped.
SkipEditingBlock:
                                ' sync certs and groups of users that belong to this source
                                If AllDMZUserList.ContainsKey(aLDAPuser) AndAlso AllDMZUserList(aLDAPuser)("AuthSourceID") = DMZAuthSourceID Then
                                    oneUserHash = AllDMZUserList(aLDAPuser)

                                    'Cert auto sync part
                                    If DMZLDAPCertField <> "" Then
                                        'get the cert(s) into an array
                                        CertArray = siGlobs.objUtility.GetCertsFromLDAPUserHash(oneUntrimmedLDAPUser, DMZLDAPCertField)

                                        'get certs we've mapped onto this user
                                        qString = "SELECT * FROM certinfo WHERE Username='" & oneUserHash("Username") & "' AND DataType IN ('" & 1 & "','" & 2 & "');"
                                        siGlobs.objWrap.DoReadQuery(qString, certRs, True, True)

                                        'step 1 go through the certs we may need to add
                                        If CertArray.Length > 0 Then
                                            For Each cert In CertArray
                                                If cert IsNot Nothing Then
                                                    CertPresent = False

                                                    certRs.MoveFirst()
                                                    While Not certRs.EOF
                                                        If certRs("CertType").Value = 1 _
                                                            AndAlso certRs("DataType").Value = 2 _
                                                            AndAlso CStr(certRs("CertData").Value).ToLower = siGlobs.objUtility.ExtractFieldFromCertSubject(cert.Subject, "CN").ToLower Then

                                                            CertPresent = True
                                                            Exit While
                                                        End If

                                                        certRs.MoveNext()
                                                    End While

                                                    If Not CertPresent Then
                                                        ldapDebugStr = "Client cert present in LDAP but not in Transfer, adding..."
                                                        ShowMsg(ldapDebugStr)
                                                        If siGlobs.objEngine.userEngine.UserCertAdd(oneUserHash("Username"), 2, siGlobs.objUtility.ExtractFieldFromCertSubject(cert.Subject, "CN"), False) Then
                                                            ldapDebugStr = String.Format("Added client cert for user '{0}' ({1}) OK.", aLDAPuser, oneUserHash("Username"))
                                                            ShowMsg(ldapDebugStr)
                                                        Else
                                                            MyMsg = String.Format("Error adding client cert for user '{0}' ({1}) in Org {2}: {3}", aLDAPuser, oneUserHash("Username"), OrgID, siGlobs.objEngine.ErrorDescription)
                                                            ShowMsg(MyMsg)
                                                            SignalError(MyMsg)
                                                            siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                            errcode = 20
                                                            siGlobs.objEngine.ClearError()
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                        'step 2: go through the certs we may need to remove
                                        certRs.MoveFirst()

                                        While Not certRs.EOF
                                            CertPresent = False
                                            For Each cert In CertArray
                                                If certRs("CertType").Value = 1 _
                                                    AndAlso certRs("DataType").Value = 2 _
                                                    AndAlso CStr(certRs("CertData").Value).ToLower = siGlobs.objUtility.ExtractFieldFromCertSubject(cert.Subject, "CN").ToLower Then

                                                    CertPresent = True
                                                    Exit For
                                                End If
                                            Next

                                            If Not CertPresent Then
                                                ldapDebugStr = "Client cert present in Transfer but not in LDAP, deleting..."
                                                ShowMsg(ldapDebugStr)
                                                If siGlobs.objEngine.userEngine.UserCertDelete(oneUserHash("Username"), certRs("ID").Value, False) Then
                                                    ldapDebugStr = String.Format("Deleted client cert for user '{0}' ({1}) OK.", aLDAPuser, oneUserHash("Username"))
                                                    ShowMsg(ldapDebugStr)
                                                Else
                                                    MyMsg = String.Format("Error deleting client cert for user '{0}' ({1}) in Org {2}: {3}", aLDAPuser, oneUserHash("Username"), OrgID, siGlobs.objEngine.ErrorDescription)
                                                    ShowMsg(MyMsg)
                                                    SignalError(MyMsg)
                                                    siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                    errcode = 20
                                                    siGlobs.objEngine.ClearError()
                                                End If
                                            End If

                                            certRs.MoveNext()
                                        End While
                                    End If

                                    'group auto sync part
                                    If LDAPGroupMembershipBehavior > 0 Then
                                        ' step 1: make sure the user is in each Transfer group that matches one of their LDAP groups
                                        For Each aGroupKey In UserGroups.Keys
                                            ' Lowercased because the local group dictionary keys
                                            ' are lowercased by the query. An LDAP group counts
                                            ' only if it is non-blank and allowed by the
                                            ' membership mask.
                                            LDAPGroupName = LCase(UserGroups(aGroupKey))
                                            If LDAPGroupName <> "" AndAlso siGlobs.objUtility.ItemAllowedByMask(LDAPGroupName, LDAPGroupMasks, LDAPGroupMaskRule) Then
                                                If AllDMZGroupList.ContainsKey(LDAPGroupName) Then
                                                    oneGroupHash = AllDMZGroupList(LDAPGroupName)
                                                    ' Checked against the load-time membership snapshot,
                                                    ' so a membership added for this user by an earlier
                                                    ' source in this run still reads as missing here.
                                                    If Not UserIsInGroup(oneUserHash("Username"), oneGroupHash("ID"), AllDMZGroupUserList) Then
                                                        If LDAPGroupMembershipBehavior = 2 Then
                                                            ldapDebugStr = "User is not a member of group '" & LDAPGroupName & "', adding...."
                                                            ShowMsg(ldapDebugStr)
                                                            If siGlobs.objEngine.userEngine.UserGroupMemberAdd(oneGroupHash("ID"), oneUserHash("Username")) Then
                                                                ldapDebugStr = String.Format("Added user '{0}' ({1}) to group '{2}' OK.", aLDAPuser, oneUserHash("Username"), LDAPGroupName)
                                                                ShowMsg(ldapDebugStr)
                                                            Else
                                                                MyMsg = String.Format("Error adding user '{0}' ({1}) to Transfer group '{2}' in Org {3}: {4}", aLDAPuser, oneUserHash("Username"), LDAPGroupName, OrgID, siGlobs.objEngine.ErrorDescription)
                                                                ShowMsg(MyMsg)
                                                                SignalError(MyMsg)
                                                                siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                                errcode = 20
                                                                siGlobs.objEngine.ClearError()
                                                            End If
                                                        Else
                                                            MyMsg = "LDAP User '" & aLDAPuser & "' is a member of LDAP Group '" & LDAPGroupName & "', but the associated ValvoVex Transfer user is not a member of the associated ValvoVex Transfer group in Org " & OrgID & "."
                                                            ShowMsg(MyMsg)
                                                            SignalError(MyMsg)
                                                            siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                            errcode = 20
                                                        End If
                                                    End If
                                                Else
                                                    ' An allowed LDAP group with no local group of the
                                                    ' same name is an error that sets errcode to 20. No
                                                    ' group is created.
                                                    MyMsg = "LDAP Group '" & LDAPGroupName & "' does not exist in Org " & OrgID & "."
                                                    ShowMsg(MyMsg)
                                                    SignalError(MyMsg)
                                                    siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                    errcode = 20
                                                End If
                                            End If
                                        Next

                                        ' step 2: check the Transfer groups the user is in against their LDAP groups
                                        GroupFound = False
                                        ' Step 2 goes the other way. For every local group allowed
                                        ' by the mask that the user belongs to, it looks for an
                                        ' LDAP group with the same lowercase name. When none is
                                        ' found, the user is removed (behavior 2) or the mismatch
                                        ' is reported.
                                        For Each aGroupName In AllDMZGroupList.Keys
                                            oneGroupHash = AllDMZGroupList(aGroupName)
                                            If siGlobs.objUtility.ItemAllowedByMask(aGroupName, LDAPGroupMasks, LDAPGroupMaskRule) Then
                                                GroupFound = False
                                                If UserIsInGroup(oneUserHash("Username"), oneGroupHash("ID"), AllDMZGroupUserList) Then
                                                    For Each aGroupKey In UserGroups.Keys
                                                        LDAPGroupName = LCase(UserGroups(aGroupKey))
                                                        If LDAPGroupName = aGroupName Then
                                                            GroupFound = True
                                                            Exit For
                                                        End If
                                                    Next
                                                    If Not GroupFound Then
                                                        If LDAPGroupMembershipBehavior = 2 Then
                                                            ldapDebugStr = "User is a member of organization group '" & aGroupName & "', but not of equivalent LDAP group, removing from Transfer group:"
                                                            ShowMsg(ldapDebugStr)
                                                            If siGlobs.objEngine.userEngine.UserGroupMemberDelete(oneGroupHash("ID"), oneUserHash("Username"), False) Then
                                                                MyMsg = String.Format("Removed user '{0}' ({1}) from group {2} OK.", aLDAPuser, oneUserHash("Username"), aGroupName)
                                                                ShowMsg(MyMsg)
                                                                siGlobs.objDebug.Log(60, sInst & MyMsg)
                                                            Else
                                                                MyMsg = String.Format("Failed to remove user '{0}' ({1}) from group {2} in Org {3}: {4}", aLDAPuser, oneUserHash("Username"), aGroupName, OrgID, siGlobs.objEngine.ErrorDescription)
                                                                ShowMsg(MyMsg)
                                                                SignalError(MyMsg)
                                                                siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                                errcode = 20
                                                                siGlobs.objEngine.ClearError()
                                                            End If
                                                        Else
                                                            MyMsg = String.Format("Transfer user '{0}' ({1}) belongs to Transfer group '{2}' in Org {3} but does not exist in an equivalent LDAP group.", aLDAPuser, oneUserHash("Username"), aGroupName, OrgID)
                                                            ShowMsg(MyMsg)
                                                            SignalError(MyMsg)
                                                            siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                            errcode = 20
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            ElseIf Not AllDMZUserList.ContainsKey(aLDAPuser) Then
                                MyMsg = sInst & "LDAP User '" & aLDAPuser & "' denied by group check mask rule."
                                ShowMsg(MyMsg)
                                siGlobs.objDebug.Log(60, MyMsg)
                            Else
                                ' A denied user with a local account is handled only if the
                                ' account is bound to exactly this source. Unbound accounts
                                ' (AuthSourceID "0") are left unchanged here.
                                oneUserHash = AllDMZUserList.Item(aLDAPuser)
                                If oneUserHash("AuthSourceID") = DMZAuthSourceID Then
                                    ' An account already expired by this sync is skipped, so it is
                                    ' not expired again. With ExpireUnauthorizedUsers set, the
                                    ' account is expired with a dated status note and an audit
                                    ' entry. Without it, the mismatch is reported and errcode
                                    ' becomes 20.
                                    If oneUserHash("Status") <> "accountexpiredea" Then
                                        MyMsg = String.Format("The source affinity of Transfer user '{0}' ({1}) matches this source, but the associated LDAP user is denied by the group check mask rule.", aLDAPuser, oneUserHash("Username"))
                                        ShowMsg(MyMsg)
                                        If SILUtility.IntToBool(ExpireUnauthorizedUsers) Then
                                            siGlobs.objDebug.Log(60, sInst & MyMsg)
                                            MyMsg = "Expired by External Authentication on " & Now().ToShortDateString
                                            ShowMsg(MyMsg)
                                            siGlobs.objDebug.Log(60, sInst & MyMsg)
                                            qString = String.Format("UPDATE Users SET Status='{0}',StatusNote='{1}',LastChangeStamp={2} WHERE Username='{3}';", "accountexpiredea", MyMsg, siGlobs.objWrap.NiceNow(False), oneUserHash("Username"))
                                            siGlobs.objWrap.DoUpdateQuery(qString, Nothing)
                                            siGlobs.objEngine.LogAuditLong(AuditLogActions.User.ChangeSecurityStatus, OrgID, "Automation", "", "", "", "", oneUserHash("Username"), oneUserHash("RealName"), "", 0, oneUserHash("Username"), "accountexpiredea", "", "", "", "", "", "", 0, "", "", "", "")
                                        Else
                                            SignalError(MyMsg)
                                            siGlobs.objDebug.Log(20, sInst & MyMsg)
                                            errcode = 20
                                        End If
                                    End If
                                    ' With behavior 2, a denied user bound to this source is
                                    ' removed from every local group allowed by the mask that the
                                    ' snapshot shows them in, whatever their LDAP groups are.
                                    If LDAPGroupMembershipBehavior = 2 Then
                                        For Each aGroupName In AllDMZGroupList.Keys
                                            oneGroupHash = AllDMZGroupList(aGroupName)
                                            If siGlobs.objUtility.ItemAllowedByMask(aGroupName, LDAPGroupMasks, LDAPGroupMaskRule) AndAlso UserIsInGroup(oneUserHash("Username"), oneGroupHash("ID"), AllDMZGroupUserList) Then
                                                ldapDebugStr = "User is a member of organization group '" & aGroupName & "', but not of equivalent LDAP group, removing from Transfer group:"
                                                ShowMsg(ldapDebugStr)
                                                If siGlobs.objEngine.userEngine.UserGroupMemberDelete(oneGroupHash("ID"), oneUserHash("Username"), False) Then
                                                    MyMsg = String.Format("Removed user '{0}' ({1}) from group {2} OK.", aLDAPuser, oneUserHash("Username"), aGroupName)
                                                    ShowMsg(MyMsg)
                                                    siGlobs.objDebug.Log(60, sInst & MyMsg)
                                                Else
                                                    MyMsg = String.Format("Failed to remove user '{0}' ({1}) from group {2} in Org {3}: {4}", aLDAPuser, oneUserHash("Username"), aGroupName, OrgID, siGlobs.objEngine.ErrorDescription)
                                                    ShowMsg(MyMsg)
                                                    SignalError(MyMsg)
                                                    siGlobs.objDebug.Log(20, sInst & MyMsg)
                                                    errcode = 20
                                                    siGlobs.objEngine.ClearError()
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Else
                            siGlobs.objDebug.Log(30, sInst & "Failed to locate username field '" & DMZUsernameField & "' in LDAP user record.")
                        End If
                        sourcerowcounter += 1
                    Next

                    'go through our Transfer users that had been imported from the source earlier
                    If AllDMZUserList.Count > 0 Then
                        ldapDebugStr = "Comparing Transfer user list against this source"
                        ShowMsg(ldapDebugStr)

                        For Each oneUserHash In AllDMZUserList.Values
                            ' The stored LoginName is XHTML-unescaped before being looked up among
                            ' the keys of AllLDAPUserList, because the LDAP login was escaped when
                            ' it was derived for the local lookups.
                            If oneUserHash("AuthSourceID") = DMZAuthSourceID AndAlso (Not AllLDAPUserList.ContainsKey(SILUtility.XHTMLUnClean(oneUserHash("LoginName"))) And oneUserHash("Status") <> "accountexpiredea") Then
                                MyMsg = String.Format("Transfer User '{0}' ({1}) does not exist in LDAP Source '{2}' ({3}), even though user's source affinity matches this source.", oneUserHash("LoginName"), oneUserHash("Username"), DMZAuthSourceName, DMZAuthSourceID)
                                ShowMsg(MyMsg)
                                If SILUtility.IntToBool(ExpireUnauthorizedUsers) Then
                                    siGlobs.objDebug.Log(60, sInst & MyMsg)
                                    MyMsg = "Expired by External Authentication on " & Now().ToShortDateString
                                    ShowMsg(MyMsg)
                                    siGlobs.objDebug.Log(60, sInst & MyMsg)
                                    qString = String.Format("UPDATE Users SET Status='{0}',StatusNote='{1}',LastChangeStamp={2} WHERE Username='{3}';", "accountexpiredea", MyMsg, siGlobs.objWrap.NiceNow(False), oneUserHash("Username"))
                                    siGlobs.objWrap.DoUpdateQuery(qString, Nothing)
                                    siGlobs.objEngine.LogAuditLong(AuditLogActions.User.ChangeSecurityStatus, OrgID, "Automation", "", "", "", "", oneUserHash("Username"), oneUserHash("RealName"), "", 0, oneUserHash("Username"), "accountexpiredea", "", "", "", "", "", "", 0, "", "", "", "")
                                Else
                                    SignalError(MyMsg)
                                    siGlobs.objDebug.Log(20, sInst & MyMsg)
                                    errcode = 20
                                End If
                            End If
                        Next
                    End If
                End If

                ' The next source of the org starts with the same shared user dictionary and
                ' membership snapshot, carrying any changes this source made to the dictionary.
                rs.MoveNext()

            End While
        End If
    End Sub


    ' Returns a hash keyed by member DN of the groups (DN -> name) found on the specified LDAP server
    Function GetAllLDAPGroupsByGroupObj(PrimaryPath As String, PrimaryAdminLogin As String, PrimaryAdminPassword As String, BackupPath As String, BackupAdminLogin As String, BackupAdminPassword As String,
                                        GroupObjClass As String, GroupMembershipField As String, GroupNameTemplate As String, Optional ByRef MemberListToAddTo As Hashtable = Nothing) As Hashtable
        ' The lookup must return the attributes the name template uses plus the membership
        ' attribute. For example, "[cn]" and "member" give the macro list built from
        ' "[cn][member]".
        Dim GroupSearchMacroList As ArrayList = SILUtility.GetMacroList(GroupNameTemplate & "[" & GroupMembershipField & "]")
        Dim GroupListToAddTo As Hashtable

        Dim GroupList As Hashtable
        Dim GroupDN As String
        Dim groupname As String
        Dim GroupHash As Hashtable
        Dim GroupUserDN As String

        ' If there is nothing to add to, we must be at the top level for the loop
        ' Either way, we want a list to return so instantiate it if nothing was passed in
        If MemberListToAddTo Is Nothing Then
            GroupListToAddTo = New Hashtable
        Else
            GroupListToAddTo = MemberListToAddTo
        End If

        ' get the arraylist of members by DN for each group we know about
        GroupList = siGlobs.objUser.LookupLDAPGroups(PrimaryPath, PrimaryAdminLogin, PrimaryAdminPassword, BackupPath, BackupAdminLogin, BackupAdminPassword, GroupObjClass, GroupMembershipField, "*", GroupSearchMacroList)
        If GroupList IsNot Nothing AndAlso GroupList.Count > 0 Then
            For Each GroupDN In GroupList.Keys
                GroupHash = GroupList(GroupDN)
                If GroupHash IsNot Nothing Then
                    ' The group's display name is the name template expanded against the group's
                    ' attributes and then XHTML-escaped.
                    groupname = SILUtility.XHTMLClean(siGlobs.objUtility.ProcessMacros(GroupNameTemplate, GroupHash), True)
                    siGlobs.objDebug.Log(60, "GetAllLDAPGroupsByGroupObj: Found group '" & GroupDN & "'; parsed name '" & groupname & "'")
                    If GroupHash.ContainsKey(GroupMembershipField) Then
                        siGlobs.objDebug.Log(60, "GetAllLDAPGroupsByGroupObj: Found " & GroupHash(GroupMembershipField).Length & " member entries")
                        ' The result is inverted to member DN, then group DN, then group name. For
                        ' example, group "cn=Sales,ou=g" listing member "uid=ann,ou=p" with
                        ' template "[cn]" gives result("uid=ann,ou=p")("cn=Sales,ou=g") = "Sales".
                        For Each GroupUserDN In GroupHash(GroupMembershipField)
                            ' If we have never seen this user before, add a key for them here with a list of groups they are in
                            If Not GroupListToAddTo.ContainsKey(GroupUserDN) Then
                                GroupListToAddTo.Add(GroupUserDN, New Hashtable)
                            End If
                            ' If we have never seen this instance of the user in this group before, add the group name for the user here
                            If Not GroupListToAddTo(GroupUserDN).ContainsKey(GroupDN) Then
                                GroupListToAddTo(GroupUserDN).Add(GroupDN, groupname)
                            End If
                        Next
                    Else
                        siGlobs.objDebug.Log(60, "GetAllLDAPGroupsByGroupObj: Could not find GroupMembershipField '" & GroupMembershipField & "' in group '" & GroupDN & "'")
                    End If
                Else
                    siGlobs.objDebug.Log(60, "GetAllLDAPGroupsByGroupObj: Unable to retrieve information for group '" & GroupDN & "'")
                End If
            Next
        Else
            siGlobs.objDebug.Log(60, "GetAllLDAPGroupsByGroupObj: No groups found")
        End If

        ' Never Nothing: if no groups are found, the result is an empty or unchanged table.
        Return GroupListToAddTo
    End Function

    ' Retrieve a list of all ValvoVex Transfer users, grouped by unique login name
    Function GetGlobalDMZUserList() As SILDictionary(Of String, SILDictionary(Of String, String))
        Dim qString As String
        Dim rs As ADORecordset = Nothing
        Dim ret As New SILDictionary(Of String, SILDictionary(Of String, String))(Nothing)

        ' Covers every organization but only non-deleted users. InstID is kept so the caller can
        ' tell whether a login belongs to a different org.
        qString = String.Format("SELECT Username,LoginName,RealName,Email,InstID FROM Users WHERE Deleted={0};", (0).ToString())

        siGlobs.objWrap.DoReadQuery(qString, rs, False, True)
        If rs IsNot Nothing Then
            While Not rs.EOF
                ' The first row for each LoginName wins. Later rows with the same login, in any
                ' org, are dropped, so the InstID kept is the one from the first row read.
                If Not ret.ContainsKey(rs("LoginName").Value) Then
                    ret.Add(rs("LoginName").Value, siGlobs.objWrap.RSRow2Hashtable(rs, True))
                End If

                rs.MoveNext()
            End While
        End If

        Return ret
    End Function

    ' Takes a list of all users for the specified organization, and returns a 
    ' hash by LoginName of dictionaries that contain the Username(ID), LoginName, RealName,
    ' Email, Status and AuthSourceID for each user as strings
    Function GetDMZUserList(OrgID As String, ByRef DupLoginNames As SILDictionary(Of String, Integer)) As SILDictionary(Of String, SILDictionary(Of String, String))
        Dim qString As String
        Dim rs As ADORecordset = Nothing
        Dim ret As New SILDictionary(Of String, SILDictionary(Of String, String))(Nothing)
        Dim LoginName As String

        ' Limits the list to non-deleted users of this org whose AuthMethod is 0 or 10. Users with
        ' any other auth method are never updated, claimed or expired by this sync.
        qString = String.Format("SELECT Username,LoginName,RealName,Email,Status,AuthSourceID FROM Users WHERE InstID='{0}' AND AuthMethod IN ({1}) AND Deleted={2};", OrgID, SILUtility.MakeQuotedDelimString(",", "", New String() {(0).ToString(), (10).ToString()}), (0).ToString())
        siGlobs.objWrap.DoReadQuery(qString, rs, False, True)
        If rs IsNot Nothing Then
            While Not rs.EOF
                LoginName = rs("LoginName").Value
                ' The first row for a name is kept. Each later duplicate is counted in
                ' DupLoginNames, which counts the kept row too. For example, three rows named
                ' "ann" leave DupLoginNames("ann") = 3.
                If ret.ContainsKey(LoginName) Then
                    If DupLoginNames.ContainsKey(LoginName) Then
                        DupLoginNames(LoginName) += 1
                    Else
                        DupLoginNames.Add(LoginName, 2)
                    End If
                Else
                    ret.Add(LoginName, siGlobs.objWrap.RSRow2Hashtable(rs, True))
                End If

                rs.MoveNext()
            End While
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Add a new DMZ user to the current USER LIST OBJECT
    ''' </summary>
    Sub AddUserToDMZUserList(ByRef userlist As SILDictionary(Of String, SILDictionary(Of String, String)), loginname As String, username As String, realname As String, email As String, authsourceid As String)
        ' Builds a row in the same shape the sync reads (Username, LoginName, RealName, Email,
        ' AuthSourceID) so a new account joins the org's cached list. No Status is stored.
        Dim SilDict As New SILDictionary(Of String, String)(String.Empty)
        SilDict.Add("Username", username)
        SilDict.Add("LoginName", loginname)
        SilDict.Add("RealName", realname)
        SilDict.Add("Email", email)
        SilDict.Add("AuthSourceID", authsourceid)
        ' The caller passes the lowercased LDAP login as the key, the same key later lookups in
        ' this run use.
        userlist.Add(loginname, SilDict)
    End Sub


    ' Takes a list of all groups in the specified organization and returns a 
    ' hash by lowercase GroupName of dictionaries that contain the GroupID, and GroupName 
    ' Note that group names must be case-insensitvely unique
    Function GetDMZGroupList(OrgID As String, ByRef DupGroupNames As SILDictionary(Of String, Integer)) As SILDictionary(Of String, SILDictionary(Of String, String))
        Dim qString As String
        Dim rs As ADORecordset = Nothing
        Dim ret As New SILDictionary(Of String, SILDictionary(Of String, String))(Nothing)

        ' LCASE makes the keys lowercase, so group names are compared ignoring case. "Sales" and
        ' "sales" collide and are reported as duplicates. The table name is passed through
        ' EscapeName.
        qString = "SELECT ID,LCASE(Name) AS Name FROM " & siGlobs.objWrap.EscapeName("groups") & " WHERE InstID='" & OrgID & "';"
        siGlobs.objWrap.DoReadQuery(qString, rs, False, True)
        If rs IsNot Nothing Then
            While Not rs.EOF
                Dim groupName As String = rs("Name").Value
                ' Same counting as for login names: the first row is kept, and the count for a
                ' duplicate includes it, starting at 2.
                If ret.ContainsKey(groupName) Then
                    If DupGroupNames.ContainsKey(groupName) Then
                        DupGroupNames(groupName) += 1
                    Else
                        DupGroupNames.Add(groupName, 2)
                    End If
                Else
                    ret.Add(groupName, siGlobs.objWrap.RSRow2Hashtable(rs, True))
                End If

                rs.MoveNext()
            End While
        End If

        Return ret
    End Function

    ' Takes a list of all user-group relationships for the specified organization and returns a 
    ' list of dictionaries
    Function GetDMZGroupUserList(OrgID As String) As List(Of SILDictionary(Of String, String))
        Dim qString As String
        Dim rs As ADORecordset = Nothing
        Dim ret As New List(Of SILDictionary(Of String, String))

        ' One entry per membership row of the org, holding only Username and GroupID.
        ' UserIsInGroup scans this list.
        qString = "SELECT Username,GroupID FROM GroupUser WHERE InstID='" & OrgID & "';"

        siGlobs.objWrap.DoReadQuery(qString, rs, False, True)
        If rs IsNot Nothing Then
            While Not rs.EOF
                ret.Add(siGlobs.objWrap.RSRow2Hashtable(rs, True))
                rs.MoveNext()
            End While
        End If

        Return ret
    End Function
    '
    ' Retrieve a list of all LDAP users based on the specified parameters
    ' 
    Function GetLDAPUserList(servertype As Integer, PrimaryPath As String, PrimaryLogin As String, PrimaryPassword As String, BackupPath As String, BackupLogin As String, BackupPassword As String, UserObjClass As String, UsernameField As String, ByRef macroList As ArrayList, AutoCreateUserScheduler As Integer, ByRef DMZUserList As List(Of SILDictionary(Of String, String)), Optional ByRef GroupCheckMaskMemberList As Hashtable = Nothing) As Hashtable

        ' Stays Nothing when both the primary and the backup attempts throw.
        Dim RetVal As Hashtable = Nothing
        Try
            ' Retrieve the list of relevant LDAP users
            If SILUtility.IntToBool(AutoCreateUserScheduler) Then
                If GroupCheckMaskMemberList Is Nothing Then
                    RetVal = GetLDAPUserListAll(servertype, PrimaryPath, PrimaryLogin, PrimaryPassword, UserObjClass, UsernameField, macroList)
                Else
                    RetVal = GetLDAPUserListSpecific(servertype, PrimaryPath, PrimaryLogin, PrimaryPassword, UserObjClass, UsernameField, macroList, DMZUserList, GroupCheckMaskMemberList)
                End If
            Else
                RetVal = GetLDAPUserListSpecific(servertype, PrimaryPath, PrimaryLogin, PrimaryPassword, UserObjClass, UsernameField, macroList, DMZUserList)
            End If
        Catch ex As Exception
            siGlobs.objDebug.Log(30, ModName & ".GetLDAPUserList: Error accessing primary LDAP server: " & ex.Message)
            siGlobs.objDebug.Log(30, ModName & ".GetLDAPUserList: " & ex.StackTrace)
            Try
                ' Try again against backup
                If SILUtility.IntToBool(AutoCreateUserScheduler) Then
                    If GroupCheckMaskMemberList Is Nothing Then
                        RetVal = GetLDAPUserListAll(servertype, BackupPath, BackupLogin, BackupPassword, UserObjClass, UsernameField, macroList)
                    Else
                        RetVal = GetLDAPUserListSpecific(servertype, BackupPath, BackupLogin, BackupPassword, UserObjClass, UsernameField, macroList, DMZUserList, GroupCheckMaskMemberList)
                    End If
                Else
                    RetVal = GetLDAPUserListSpecific(servertype, BackupPath, BackupLogin, BackupPassword, UserObjClass, UsernameField, macroList, DMZUserList)
                End If
            Catch ex2 As Exception
                siGlobs.objDebug.Log(30, ModName & ".GetLDAPUserList: Error accessing backup LDAP server: " & ex2.Message)
                siGlobs.objDebug.Log(30, ModName & ".GetLDAPUserList: " & ex2.StackTrace)
            End Try
        End Try

        Return RetVal
    End Function

    '
    ' Retrieve a list of all LDAP users based on the specified parameters
    ' 
    Function GetLDAPUserListAll(servertype As Integer, path As String, login As String, password As String, userobjclass As String, usernamefield As String, ByRef macroList As ArrayList) As Hashtable
        ' A new client is built for each call from the given path and credentials, with the
        ' current debug level. Its settings must be assigned before the search runs.
        Dim ldapClient As New LdapAdminClient(path, login, password, siGlobs.objDebug.GetDebug())
        Dim RetVal As Hashtable
        Dim ldapErrStr As String
        Dim ldapDebugStr As String

        ' Server type 1 is the only value that changes the client; every other type runs with the
        ' default setting.
        If servertype = 1 Then
            ldapClient.IsActiveDirectory = True
        End If
        ldapClient.UsernameField = usernamefield
        ldapClient.UserObjClass = userobjclass
        ldapClient.MacroList = macroList

        ' Retrieve the list of relevant LDAP users
        RetVal = ldapClient.SearchForUsersAll()
        ' Check for errors
        ldapErrStr = ldapClient.ErrorMessages
        ' And add a couple of diagnostic info if appropriate
        If siGlobs.objDebug.GetDebug() >= 60 Then
            ldapDebugStr = ldapClient.DiagnosticMessages
            siGlobs.objDebug.LogLarge(60, ModName & ".GetLDAPUserListAll: LdapAdminClient reported the following diagnostic messages: " & vbCrLf & ldapDebugStr)
        End If
        If ldapErrStr <> "" Then
            MyMsg = ModName & ".GetLDAPUserListAll: LdapAdminClient reported the following errors: " & vbCrLf & ldapErrStr
            ShowMsg(MyMsg)
            siGlobs.objDebug.LogLarge(30, MyMsg)
        End If

        Return RetVal
    End Function

    '
    ' Retrieve the LDAP users that are members of the specified groups or match the specified Transfer users
    ' 
    Function GetLDAPUserListSpecific(servertype As Integer, path As String, login As String, password As String,
                                     userobjclass As String, usernamefield As String, ByRef macroList As ArrayList, ByRef DMZUserList As List(Of SILDictionary(Of String, String)), Optional ByRef GroupCheckMaskMemberList As Hashtable = Nothing) As Hashtable
        Dim ldapClient As New LdapAdminClient(path, login, password, siGlobs.objDebug.GetDebug())
        Dim RetVal As Hashtable
        Dim ldapErrStr As String
        Dim ldapDebugStr As String
        Dim ldapServerUserHash As Hashtable
        Dim user As SILDictionary(Of String, String)
        Dim ldapLoginAttribute As String
        Dim ldapUserDN As String
        ldapErrStr = String.Empty
        ldapDebugStr = String.Empty
        If servertype = 1 Then
            ldapClient.IsActiveDirectory = True
        End If
        ldapClient.UsernameField = usernamefield
        ldapClient.UserObjClass = userobjclass
        ldapClient.MacroList = macroList
        ' Results are keyed by lowercased login. A login already present is never replaced, so the
        ' first entry found for it wins.
        RetVal = New Hashtable
        If GroupCheckMaskMemberList IsNot Nothing Then
            'for every member of the Group Mask Check List, retrieve user information by distinguished name
            For Each ldapUserDN In GroupCheckMaskMemberList.Keys
                ' Reads each member DN's entry directly. The key is the first value of the
                ' username attribute, lowercased; usernamefield arrives lowercased from the
                ' caller, so it matches the hash keys.
                ldapServerUserHash = ldapClient.GetEntryByDN(ldapUserDN)
                If ldapServerUserHash IsNot Nothing Then
                    ldapLoginAttribute = CStr(ldapServerUserHash(usernamefield)(0))
                    If Not RetVal.ContainsKey(ldapLoginAttribute.ToLower) Then
                        RetVal.Add(ldapLoginAttribute.ToLower, ldapServerUserHash)
                    End If
                End If
            Next

        End If

        'look up each Transfer user by login name at the LDAP source
        For Each user In DMZUserList
            'if we already have the user we should not duplicate it on the list
            If Not RetVal.ContainsKey(user("LoginName").ToLower) Then
                ldapServerUserHash = ldapClient.SearchForUsers(user("LoginName"))
                If ldapServerUserHash IsNot Nothing Then
                    For Each ldapLoginAttribute In ldapServerUserHash.Keys
                        ' A search can return several entries. Each one is added under its
                        ' lowercased key unless that key is already present.
                        If Not RetVal.ContainsKey(ldapLoginAttribute.ToLower) Then RetVal.Add(ldapLoginAttribute.ToLower, ldapServerUserHash(ldapLoginAttribute))
                    Next
                End If
            End If
        Next

        ' Check for errors
        ldapErrStr = ldapClient.ErrorMessages
        ' And add a couple of diagnostic info if appropriate
        If siGlobs.objDebug.GetDebug() >= 60 Then
            ldapDebugStr = ldapClient.DiagnosticMessages
            siGlobs.objDebug.LogLarge(60, ModName & ".GetLDAPUserListSpecific: LdapAdminClient reported the following diagnostic messages: " & vbCrLf & ldapDebugStr)
        End If
        If ldapErrStr <> "" Then
            MyMsg = ModName & ".GetLDAPUserListSpecific: LdapAdminClient reported the following errors: " & vbCrLf & ldapErrStr
            ShowMsg(MyMsg)
            siGlobs.objDebug.LogLarge(30, MyMsg)
        End If

        Return RetVal
    End Function

    ' Takes the specified user and group ID and a user-group relationship list from
    ' GetDMZGroupUserList and returns True if the user is in the group

    Function UserIsInGroup(Username As String, GroupID As String, ByRef GroupUserList As List(Of SILDictionary(Of String, String))) As Boolean
        Dim tmp As SILDictionary(Of String, String)
        ' A linear scan of the snapshot with exact string comparison of both Username and GroupID,
        ' so each call costs time proportional to the org's membership count.
        For Each tmp In GroupUserList
            If tmp("Username") = Username AndAlso tmp("GroupID") = GroupID Then
                Return True
            End If
        Next

        Return False
    End Function

    ' Retrieve the specified certificate from the specified LDAP user record
    ' If it does not exist, Nothing is returned 
    Function GetCertFromUserHash(ByRef UserHash As Hashtable, CertField As String) As Security.Cryptography.X509Certificates.X509Certificate
        ' The attribute name is lowercased to match the hash keys. The value is taken as an object
        ' array whose first element holds the certificate bytes.
        If UserHash.ContainsKey(CertField.ToLower) Then
            Dim CertData() As Object
            CertData = CType(UserHash(CertField.ToLower), Object())
            ' UBound is -1 for an empty array, so an attribute with no values returns Nothing
            ' instead of trying to read an element.
            If UBound(CertData) >= 0 Then
                Dim CertBytes() As Byte
                CertBytes = CType(CertData(0), Byte())
                Dim CurCert As New Security.Cryptography.X509Certificates.X509Certificate(CertBytes)
                If Not CurCert Is Nothing Then
                    Return CurCert
                End If
            End If
        End If

        Return Nothing
    End Function
End Module

Imports MySql.Data.MySqlClient

' Needs this folder's setup.sh: the set-up server (database vvdmz, DSN in the registry) and the private
' slapd with the users jdoe and JSmith. The rows used here belong to organization 7058.
Public Class SyncLDAPTests

    ' An organization signing on through the directory: the user found there gets its name and
    ' address from the directory, the user no longer there is marked expired by external
    ' authentication. Adding the directory's new user needs a password hash under the organization's
    ' key, which the server has not got (the key is hidden): that add is refused plainly and the run
    ' reports errors instead of writing SyncLDAP.ok. The user that left has no address (Email NULL).
    <Fact>
    Public Sub SyncLDAP_UpdatesUsersFromTheDirectory_AndExpiresThoseNoLongerThere()
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            ResetOrg(conn, 7058, "LDAP org")
            Exec(conn, "INSERT INTO authsources (ID,InstID,Name,SourceType,Priority,Enabled,AutoSyncUserScheduler,AutoCreateUserScheduler,LDAPAuthType,LDAPServerType," &
                 "PrimaryServer,PrimaryAdminLogin,PrimaryAdminPassword,LDAPUserObjClass,LDAPUsernameField,UserFullname,UserEmail,UserNotes,UserHomeFolder,IgnoreBlankEmail," &
                 "DefaultUserAuthMethod,LDAPGroupMembershipBehavior,LDAPGroupMembershipLocation,LDAPGroupMaskRule,LDAPGroupCheckMaskRule,ExpireUnauthorizedUsers) VALUES " &
                 "(705801,7058,'Test directory',2,1,1,1,1,1,0,'ldap://127.0.0.1:3899/ou=people,dc=vvtest,dc=local','cn=admin,dc=vvtest,dc=local','secret'," &
                 "'inetOrgPerson','uid','[cn]','[mail]','','',0,'10',0,0,1,2,1)")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,Status,Deleted,Permission,AuthSourceID,ReceivesNotification,PassHistory,LangUser) VALUES " &
                 "('sl058doe','jdoe',7058,'Old Name','','active',0,10,705801,0,'','en'),('sl058gone','gone058',7058,'Left Company',NULL,'active',0,10,705801,1,'','en')")

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-syncldap")
            Dim output = TestProgram.RunInFreshFolder(workDir, "SyncLDAP.exe")

            Assert.Contains("Found 2 LDAP users", output)
            Assert.Equal("John Doe|jdoe@vvtest.local|1|active", CStr(Exec(conn, "SELECT CONCAT_WS('|',RealName,Email,ReceivesNotification,Status) FROM users WHERE Username='sl058doe'")))
            Assert.Equal("accountexpiredea", CStr(Exec(conn, "SELECT Status FROM users WHERE Username='sl058gone'")))
            Assert.Equal(1L, CLng(Exec(conn, "SELECT COUNT(*) FROM log WHERE InstID=7058 AND TargetID='sl058gone' AND Parm2='accountexpiredea'")))
            Assert.Contains("Error creating user 'jsmith' in Org 7058", output)
            Assert.Equal(0L, CLng(Exec(conn, "SELECT COUNT(*) FROM users WHERE InstID=7058 AND LoginName='jsmith'")))
            Assert.False(File.Exists(Path.Combine(workDir, "SyncLDAP.ok")))
        End Using
    End Sub

    ' An organization whose users share a login name is skipped, and the run then reports errors
    ' instead of writing SyncLDAP.ok. The source of org 7058 (test above) is removed, so that nothing
    ' else keeps the success file away.
    <Fact>
    Public Sub SyncLDAP_SkipsAnOrgWithDuplicateLoginNames_AndReportsErrors()
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            ResetOrg(conn, 7158, "LDAP org 2")
            Exec(conn, "DELETE FROM authsources WHERE InstID=7058")
            Exec(conn, "INSERT INTO authsources (ID,InstID,Name,SourceType,Priority,Enabled,AutoSyncUserScheduler,AutoCreateUserScheduler,LDAPAuthType,LDAPServerType," &
                 "PrimaryServer,LDAPUserObjClass,LDAPUsernameField,DefaultUserAuthMethod,LDAPGroupMembershipLocation,LDAPGroupMaskRule,LDAPGroupCheckMaskRule,ExpireUnauthorizedUsers) VALUES " &
                 "(715801,7158,'Test directory',2,1,1,1,0,1,0,'ldap://127.0.0.1:3899/ou=people,dc=vvtest,dc=local','inetOrgPerson','uid','10',0,1,2,1)")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,Status,Deleted,Permission,AuthSourceID,ReceivesNotification,PassHistory,LangUser) VALUES " &
                 "('sl158a','twin',7158,'Twin A','','active',0,10,0,0,'','en'),('sl158b','twin',7158,'Twin B','','active',0,10,0,0,'','en')")

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-syncldap")
            Dim output = TestProgram.RunInFreshFolder(workDir, "SyncLDAP.exe")

            Assert.Contains("Skipping Org 7158", output)
            Assert.False(File.Exists(Path.Combine(workDir, "SyncLDAP.ok")))
        End Using
    End Sub

    ' Two sources in one organization: the first reads group members (location 1, check rule 1, no
    ' check masks: an empty member list), the second reads memberships from its users (location 0)
    ' and adds new users. The second still searches the whole directory (jdoe and JSmith), not the
    ' member list the first one made.
    <Fact>
    Public Sub SyncLDAP_SecondSource_DoesNotUseTheGroupMembersOfTheFirst()
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            ResetOrg(conn, 7158, "LDAP org 2")
            Exec(conn, "INSERT INTO authsources (ID,InstID,Name,SourceType,Priority,Enabled,AutoSyncUserScheduler,AutoCreateUserScheduler,LDAPAuthType,LDAPServerType," &
                 "PrimaryServer,PrimaryAdminLogin,PrimaryAdminPassword,LDAPUserObjClass,LDAPUsernameField,UserFullname,UserEmail,UserNotes,UserHomeFolder,IgnoreBlankEmail," &
                 "DefaultUserAuthMethod,LDAPGroupMembershipBehavior,LDAPGroupMembershipLocation,LDAPGroupMembershipField,LDAPGroupMaskRule,LDAPGroupCheckMaskRule,ExpireUnauthorizedUsers) VALUES " &
                 "(715801,7158,'Groups source',2,1,1,1,0,1,0,'ldap://127.0.0.1:3899/ou=people,dc=vvtest,dc=local','cn=admin,dc=vvtest,dc=local','secret'," &
                 "'inetOrgPerson','uid','[cn]','[mail]','','',0,'10',0,1,'',1,1,0)," &
                 "(715802,7158,'Users source',2,2,1,1,1,1,0,'ldap://127.0.0.1:3899/ou=people,dc=vvtest,dc=local','cn=admin,dc=vvtest,dc=local','secret'," &
                 "'inetOrgPerson','uid','[cn]','[mail]','','',0,'10',0,0,'memberOf',1,2,0)")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,Status,Deleted,Permission,AuthSourceID,ReceivesNotification,PassHistory,LangUser) VALUES " &
                 "('sl158doe','jdoe',7158,'Old Name','','active',0,10,715802,0,'','en')")

            Dim output = TestProgram.RunInFreshFolder(Path.Combine(Path.GetTempPath(), "vvdmz-syncldap"), "SyncLDAP.exe")

            Assert.Matches("\(715802\) with PrimaryPath=[^\r\n]*\r?\n[^\r\n]*Found 2 LDAP users", output)
        End Using
    End Sub

    ' The organization without rows of its own: no log, users or sources, only its institutions row.
    Private Shared Sub ResetOrg(conn As MySqlConnection, orgId As Integer, name As String)
        For Each t In {"log WHERE InstID=", "institutions WHERE ID=", "users WHERE InstID=", "authsources WHERE InstID="}
            Exec(conn, "DELETE FROM " & t & orgId)
        Next
        Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,SchemeID,AuthMethod,PassLength) VALUES (" & orgId & ",'" & name & "','','',100,10,8)")
    End Sub

End Class

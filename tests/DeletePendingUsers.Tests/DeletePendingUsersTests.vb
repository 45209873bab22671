Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz, DSN in the
' registry, the SMTP sink on 127.0.0.1:2599). The rows used here belong to organization 7049.
Public Class DeletePendingUsersTests

    Private Shared Function Run() As String
        Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-deletependingusers")
        Dim output = TestProgram.RunInFreshFolder(workDir, "DeletePendingUsers.exe")
        If File.Exists(Path.Combine(workDir, "DeletePendingUsers.ok")) Then output &= "[ok] " & File.ReadAllText(Path.Combine(workDir, "DeletePendingUsers.ok"))
        Return output
    End Function

    <Fact>
    Public Sub DeletePendingUsers_ExpiresUsersPastTheirPolicy_DeletesLongExpiredOnes_AndPurgesDeletedRows()
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"log WHERE InstID=7049", "institutions WHERE ID=7049", "users WHERE InstID=7049", "expirationpolicies WHERE ID IN (7049,7050)"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,SchemeID,DeleteUserAfterExpiration) VALUES (7049,'Pending org','','',100,7)")
            ' Expire 5 days after creation (option bit 1).
            Exec(conn, "INSERT INTO expirationpolicies (ID,InstID,Name,Opts,CreationExpireTime) VALUES (7049,7049,'5 days',1,5)")
            ' Expire after 3 sign-ons (option bit 128, as the REST API's policies store it).
            Exec(conn, "INSERT INTO expirationpolicies (ID,InstID,Name,Opts,SignonExpireNumber) VALUES (7050,7049,'3 sign-ons',128,3)")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,Status,Deleted,Permission,ExpirationPolicy,UsedUses,CreateStamp,PassHistory,LangUser) VALUES " &
                 "('dp049used','used049',7049,'Used Guest','','active',0,10,7050,3,NOW(),'','en')")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,Status,Deleted,Permission,ExpirationPolicy,CreateStamp,PassHistory,LangUser) VALUES " &
                 "('dp049old','old049',7049,'Old Guest','',  'active',0,10,7049,TIMESTAMPADD(DAY,-10,NOW()),'','en')," &
                 "('dp049new','new049',7049,'New Guest','',  'active',0,10,7049,TIMESTAMPADD(DAY,-1,NOW()),'','en')," &
                 "('dp049gone','gone049',7049,'Long Expired','','accountexpired',0,10,0,TIMESTAMPADD(DAY,-40,NOW()),'','en')," &
                 "('dp049recent','recent049',7049,'Just Expired','','accountexpired',0,10,0,TIMESTAMPADD(DAY,-40,NOW()),'','en')," &
                 "('dp049purge','purge049',7049,'Marked Deleted','','active',1,10,0,TIMESTAMPADD(DAY,-40,NOW()),'','en')")
            Exec(conn, "INSERT INTO log (LogTime,Action,InstID,Username,TargetID,Parm2) VALUES " &
                 "(TIMESTAMPADD(DAY,-30,NOW()),'user_xsecurity',7049,'Automation','dp049gone','accountexpired')," &
                 "(TIMESTAMPADD(DAY,-2,NOW()),'user_xsecurity',7049,'Automation','dp049recent','accountexpired')")

            Dim output = Run()

            Assert.Contains("[ok]", output)
            Assert.Equal("accountexpired", CStr(Exec(conn, "SELECT Status FROM users WHERE Username='dp049old'")))
            Assert.Equal(1L, CLng(Exec(conn, "SELECT COUNT(*) FROM log WHERE InstID=7049 AND TargetID='dp049old' AND Parm2='accountexpired'")))
            Assert.Equal("active", CStr(Exec(conn, "SELECT Status FROM users WHERE Username='dp049new'")))
            Assert.Equal("accountexpired", CStr(Exec(conn, "SELECT Status FROM users WHERE Username='dp049used'")))
            Assert.Equal(1L, CLng(Exec(conn, "SELECT Deleted FROM users WHERE Username='dp049gone'")))
            Assert.Equal(0L, CLng(Exec(conn, "SELECT Deleted FROM users WHERE Username='dp049recent'")))
            Assert.Equal(0L, CLng(Exec(conn, "SELECT COUNT(*) FROM users WHERE Username='dp049purge'")))
        End Using
    End Sub


    ' The licensed-user count comes from the licence, which stays in force: without a licence there is
    ' no licensed count ("Unlimited"), and only the organization's own limit is checked. At 90 % of it
    ' the organization's admins who receive notifications get the user count mail (template 42). A guest
    ' 3 days before expiry is warned (14) and counted in the .ok line, one past expiry is told (15), and
    ' the admins get the list of both (23): the bodies come from the shipped views in <WebBaseDir>/templates.
    <Fact>
    Public Sub DeletePendingUsers_MailsWarnedAndExpiredUsersAndTheirAdmins_NearTheOrganizationsUserLimit_WithoutALicensedCount()
        Dim mailDir = "/var/lib/vvdmz-mail"
        Dim mailBefore = If(Directory.Exists(mailDir), Directory.GetFiles(mailDir), New String() {})
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"log WHERE InstID=7149", "institutions WHERE ID=7149", "users WHERE InstID=7149", "expirationpolicies WHERE ID IN (7149,7150)"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,SchemeID,FormResponseEmail,MaxTotalUsers) VALUES (7149,'Limited org','','',100,'org7149@dmz.example',4)")
            ' Warn 3 days before expiry at 10 days after creation (bits 4 and 1); expire at 5 days and mail (bits 64 and 1).
            Exec(conn, "INSERT INTO expirationpolicies (ID,InstID,Name,Opts,CreationExpireTime,ExpireWarnTime) VALUES (7149,7149,'warned',5,10,3),(7150,7149,'mailed',65,5,0)")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,EmailFormat,Status,Deleted,Permission,ReceivesNotification,ExpirationPolicy,CreateStamp,PassHistory,LangUser) VALUES " &
                 "('dp149admin','admin149',7149,'Org Admin','admin149@dmz.example',0,'active',0,30,2,0,NOW(),'','en')," &
                 "('dp149user','user149',7149,'Org User','',0,'active',0,10,0,0,NOW(),'','en')," &
                 "('dp149warn','warn149',7149,'Warned Guest','warn149@dmz.example',2,'active',0,10,1,7149,TIMESTAMPADD(DAY,-7,NOW()),'','en')," &
                 "('dp149exp','exp149',7149,'Expired Guest','exp149@dmz.example',2,'active',0,10,1,7150,TIMESTAMPADD(DAY,-10,NOW()),'','en')")

            Dim output = Run()

            Assert.Contains("Licensed Users:Unlimited; Max Total Users:4", output)
            Assert.Contains("[ok]", output)
            Assert.Matches("Complete\. \d+ Users Deleted, [1-9]\d* Users Warned", output.Substring(output.IndexOf("[ok]")))
            Dim mails = Directory.GetFiles(mailDir).Except(mailBefore).Select(Function(f) File.ReadAllText(f)).ToList()
            Dim body = Function(toAddr As String) String.Join("|", mails.Where(Function(m) m.Contains(toAddr)).Select(Function(m)
                Dim b = m.Substring(m.IndexOf(vbLf & vbLf) + 2)
                If m.Contains("Content-Transfer-Encoding: base64") Then b = Text.Encoding.UTF8.GetString(Convert.FromBase64String(b.Replace(vbLf, "").Replace(vbCr, "")))
                Return b.Replace(vbCr, "")
            End Function))
            Assert.Contains("Warned Guest (warn149), your account at Limited org expires in 3 days", body("warn149@dmz.example"))
            Assert.Contains("Expired Guest (exp149), your account at Limited org expired on ", body("exp149@dmz.example"))
            Dim admin = body("admin149@dmz.example")
            Assert.Contains("Org Admin, user accounts at Limited org ():" & vbLf & "- Expired Guest (exp149): expired" & vbLf & "- Warned Guest (warn149): expires in 3 days", admin)
            Assert.Contains("Org Admin, user counts at Limited org ():" & vbLf & "- Total users: 4 of 4 (Organization limit)", admin)
        End Using
    End Sub

End Class

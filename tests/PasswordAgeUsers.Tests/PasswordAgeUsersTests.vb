Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz with the
' tables from 043, DSN vvdmz in the registry, the SMTP sink on 127.0.0.1:2599 storing mail in
' /var/lib/vvdmz-mail). The rows used here belong to organization 7021.
Public Class PasswordAgeUsersTests

    ' The bodies come from the shipped views (notification12, 13 and 24.xsl) that the server set-up copies
    ' to <WebBaseDir>/templates: the warning, the suspension notice and the admin's list of both users.
    <Fact>
    Public Sub PasswordAgeUsers_ExpiresOldPasswords_AndWarnsOnTheWarningDay()
        Dim sil = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Standard Networks\siLock")
        sil.SetValue("EmailServer", "localhost")
        sil.SetValue("EmailServerPort", 2599, Microsoft.Win32.RegistryValueKind.DWord)
        Dim mailDir = "/var/lib/vvdmz-mail"
        Dim mailBefore = If(Directory.Exists(mailDir), Directory.GetFiles(mailDir), New String() {})

        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"log WHERE InstID=7021", "institutions WHERE ID=7021", "users WHERE InstID=7021", "passwordpolicies WHERE ID=7021"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,AuthMethod,BaseURL,NoteSig,FormResponseEmail) VALUES (7021,'Aging org',0,'https://dmz.example','','org7021@dmz.example')")
            Exec(conn, "INSERT INTO passwordpolicies (ID,InstID,Name,PasswordAgeTime,PasswordAgeWarn,PasswordAgeWarnEnabled,PasswordAgeGrace,PasswordAgeGraceEnabled) VALUES (7021,7021,'30 days',30,5,1,0,0)")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,EmailFormat,Status,Deleted,Permission,PasswordPolicy,ReceivesNotification,LangUser,PassHistory,PasswordChangeStamp) VALUES " &
                 "('tc021old','old',7021,'Old Pass','old@dmz.example',2,'active',0,10,7021,1,'en','',TIMESTAMPADD(DAY,-40,NOW()))," &
                 "('tc021warn','warn',7021,'Warn Pass','warn@dmz.example',2,'active',0,10,7021,1,'en','',TIMESTAMPADD(DAY,-25,NOW()))," &
                 "('tc021new','new',7021,'New Pass','new@dmz.example',2,'active',0,10,7021,1,'en','',TIMESTAMPADD(DAY,-3,NOW()))," &
                 "('tc021admin','admin',7021,'Org Admin','admin7021@dmz.example',1,'active',0,30,0,2,'en','',NOW())")

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-passwordage")
            Dim output = TestProgram.RunInFreshFolder(workDir, "PasswordAgeUsers.exe")

            Assert.True(File.Exists(Path.Combine(workDir, "PasswordAgeUsers.ok")), output)
            Assert.Equal("expired", CStr(Exec(conn, "SELECT Status FROM users WHERE Username='tc021old'")))
            Assert.Equal("active", CStr(Exec(conn, "SELECT Status FROM users WHERE Username='tc021warn'")))
            Assert.Equal("active", CStr(Exec(conn, "SELECT Status FROM users WHERE Username='tc021new'")))
            Assert.Equal(1L, CLng(Exec(conn, "SELECT COUNT(*) FROM log WHERE InstID=7021 AND Action='user_suspended' AND TargetID='tc021old'")))
            Assert.Equal(1L, CLng(Exec(conn, "SELECT COUNT(*) FROM log WHERE InstID=7021 AND Action='user_emailnote' AND TargetID='tc021warn'")))
        End Using

        Threading.Thread.Sleep(500)
        ' The sink keeps each message as sent: headers, a blank line, the body in base64.
        Dim mails = Directory.GetFiles(mailDir).Except(mailBefore).Select(Function(f) File.ReadAllText(f)).ToList()
        Dim body = Function(toAddr As String) String.Join("|", mails.Where(Function(m) m.Contains("To: " & toAddr)).
            Select(Function(m) Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Substring(m.IndexOf(vbLf & vbLf) + 2).Trim()))))
        Assert.Contains("Warn Pass (warn), your password at Aging org expires in 5 days (passwords last 30 days). Change it at https://dmz.example", body("warn@dmz.example"))
        Assert.Contains("Old Pass (old), your password at Aging org was not changed within 30 days: the account is suspended.", body("old@dmz.example"))
        ' The admin's list, in the order the users were read; the admin takes HTML mail, where the text view's lines stand in a pre.
        Dim admin = body("admin7021@dmz.example").Replace(vbCr, "")
        Assert.StartsWith("<pre>Org Admin, password expiration at Aging org (https://dmz.example):" & vbLf & "- ", admin)
        Assert.Contains(vbLf & "- Old Pass (old): suspended, passwords last 30 days" & vbLf, admin)
        Assert.Contains(vbLf & "- Warn Pass (warn): warned, passwords last 30 days" & vbLf, admin)
    End Sub

End Class

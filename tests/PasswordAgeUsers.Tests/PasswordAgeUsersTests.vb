Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz with the
' tables from 043, DSN vvdmz in the registry, the SMTP sink on 127.0.0.1:2599 storing mail in
' /var/lib/vvdmz-mail). The rows used here belong to organization 7021.
Public Class PasswordAgeUsersTests

    <Fact>
    Public Sub PasswordAgeUsers_ExpiresOldPasswords_AndWarnsOnTheWarningDay()
        Dim sil = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Standard Networks\siLock")
        sil.SetValue("EmailServer", "localhost")
        sil.SetValue("EmailServerPort", 2599, Microsoft.Win32.RegistryValueKind.DWord)
        ' The notification template of the warning (12): the mail body names the days left.
        Dim templates = Path.Combine(CStr(sil.GetValue("WebBaseDir")), "templates")
        Directory.CreateDirectory(templates)
        File.WriteAllText(Path.Combine(templates, "notification12.xsl"),
            "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:output method=""text""/>" &
            "<xsl:template match=""/X"">Password of <xsl:value-of select=""LoginName""/> expires in <xsl:value-of select=""PasswordDaysLeft""/> days.</xsl:template></xsl:stylesheet>")
        Dim mailDir = "/var/lib/vvdmz-mail"
        Dim mailBefore = If(Directory.Exists(mailDir), Directory.GetFiles(mailDir).Length, 0)

        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"log WHERE InstID=7021", "institutions WHERE ID=7021", "users WHERE InstID=7021", "passwordpolicies WHERE ID=7021"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,AuthMethod,BaseURL,NoteSig,FormResponseEmail) VALUES (7021,'Aging org',0,'https://dmz.example','','org7021@dmz.example')")
            Exec(conn, "INSERT INTO passwordpolicies (ID,InstID,Name,PasswordAgeTime,PasswordAgeWarn,PasswordAgeWarnEnabled,PasswordAgeGrace,PasswordAgeGraceEnabled) VALUES (7021,7021,'30 days',30,5,1,0,0)")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,EmailFormat,Status,Deleted,PasswordPolicy,ReceivesNotification,LangUser,PassHistory,PasswordChangeStamp) VALUES " &
                 "('tc021old','old',7021,'Old Pass','old@dmz.example',2,'active',0,7021,0,'en','',TIMESTAMPADD(DAY,-40,NOW()))," &
                 "('tc021warn','warn',7021,'Warn Pass','warn@dmz.example',2,'active',0,7021,1,'en','',TIMESTAMPADD(DAY,-25,NOW()))," &
                 "('tc021new','new',7021,'New Pass','new@dmz.example',2,'active',0,7021,1,'en','',TIMESTAMPADD(DAY,-3,NOW()))")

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
        Dim bodies = Directory.GetFiles(mailDir).Select(Function(f) File.ReadAllText(f)).
            Where(Function(m) m.Contains("To: warn@dmz.example")).
            Select(Function(m) Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Substring(m.IndexOf(vbLf & vbLf) + 2).Trim()))).ToList()
        Assert.True(Directory.GetFiles(mailDir).Length > mailBefore)
        Assert.Contains("Password of warn expires in 5 days.", bodies)
    End Sub

End Class

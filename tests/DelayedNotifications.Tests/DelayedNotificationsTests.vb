Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz, DSN in the
' registry, the SMTP sink on 127.0.0.1:2599 storing mail in /var/lib/vvdmz-mail). Organization 7066.
Public Class DelayedNotificationsTests

    <Fact>
    Public Sub DelayedNotifications_SendsTheDueReceiptsToTheSender_AndKeepsThoseNotYetDue()
        ' The text receipt's body (EmailFormat 0) comes from 068's view notification40.xsl, which the
        ' server's set-up puts into <WebBaseDir>/templates.
        Dim mailDir = "/var/lib/vvdmz-mail"
        Dim mailBefore = If(Directory.Exists(mailDir), Directory.GetFiles(mailDir), New String() {})

        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"log WHERE InstID=7066", "institutions WHERE ID=7066", "users WHERE InstID=7066", "files WHERE InstID=7066", "delayednotifications WHERE MessageID LIKE '7066%'"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,FormResponseEmail) VALUES (7066,'Receipts org','https://dmz.example','[ORGNAME] team','org7066@dmz.example')")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,EmailFormat,Status,Deleted,ReceivesNotification,LangUser,PassHistory) VALUES " &
                 "('dn066send','sender066',7066,'Sam Sender','sender066@dmz.example',0,'active',0,1,'en','')," &
                 "('dn066recip','recip066',7066,'Rita Recipient','recip066@dmz.example',0,'active',0,1,'en','')")
            Exec(conn, "INSERT INTO files (ID,InstID,UploadUsername,UploadComment,UploadStamp,OriginalFilename,FileSize) VALUES " &
                 "(706601,7066,'dn066send','Quarterly figures',TIMESTAMPADD(HOUR,-3,NOW()),'',0)," &
                 "(706602,7066,'dn066send','',TIMESTAMPADD(HOUR,-3,NOW()),'figures.pdf',12345)," &
                 "(706603,7066,'dn066send','Later news',TIMESTAMPADD(HOUR,-1,NOW()),'',0)," &
                 "(706604,7066,'dn066send','Contract draft',TIMESTAMPADD(MINUTE,-150,NOW()),'',0)")
            Exec(conn, "INSERT INTO delayednotifications (MessageID,DetailID,UserName,Downloaded,NotificationDate) VALUES " &
                 "('706601',706601,'dn066recip',TIMESTAMPADD(HOUR,-2,NOW()),TIMESTAMPADD(MINUTE,-5,NOW()))," &
                 "('706601',706602,'dn066recip',TIMESTAMPADD(MINUTE,-90,NOW()),TIMESTAMPADD(MINUTE,-5,NOW()))," &
                 "('706603',706603,'dn066recip',NOW(),TIMESTAMPADD(HOUR,1,NOW()))," &
                 "('706604',706604,'dn066recip',TIMESTAMPADD(MINUTE,-60,NOW()),TIMESTAMPADD(MINUTE,-5,NOW()))")

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-delayednotifications")
            Dim output = TestProgram.RunInFreshFolder(workDir, "DelayedNotifications.exe")

            Assert.True(File.Exists(Path.Combine(workDir, "DelayedNotifications.ok")), output)
            Dim mails = Directory.GetFiles(mailDir).Except(mailBefore).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("sender066@dmz.example")).ToArray()
            Dim mail = Assert.Single(mails)
            Assert.Contains("From: org7066@dmz.example", mail)
            Dim body = mail.Substring(mail.IndexOf(vbLf & vbLf) + 2)
            If mail.Contains("Content-Transfer-Encoding: base64") Then body = Text.Encoding.UTF8.GetString(Convert.FromBase64String(body.Replace(vbLf, "").Replace(vbCr, "")))
            Assert.Contains("Sam Sender (sender066), Receipts org", body)
            Assert.Contains("Quarterly figures  ", body)
            Assert.Contains("https://dmz.example/human.aspx?OrgID=7066&Arg12=msghistory&Arg06=706601", body)
            Assert.Contains("Rita Recipient  figures.pdf  12,345 bytes", body)
            Assert.Contains("Contract draft  ", body)
            Assert.Contains("https://dmz.example/human.aspx?OrgID=7066&Arg12=msghistory&Arg06=706604", body)
            Assert.Equal(2, body.Split({"  read  "}, StringSplitOptions.None).Length - 1)
            Assert.DoesNotContain("Later news", body)
            Assert.Contains("Receipts org team", body)
            Assert.Equal("706603", CStr(Exec(conn, "SELECT GROUP_CONCAT(MessageID) FROM delayednotifications WHERE MessageID LIKE '7066%'")))
            Assert.Equal(2L, CLng(Exec(conn, "SELECT COUNT(*) FROM log WHERE InstID=7066 AND Username='Automation' AND TargetID='dn066send'")))
        End Using
    End Sub

End Class

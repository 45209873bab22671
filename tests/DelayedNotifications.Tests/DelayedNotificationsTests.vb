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

    ' One due receipt in organization 7067, whose reply address is given; the run's output and whether
    ' it wrote its .ok marker.
    Private Shared Function RunWithOneDueReceipt(replyAddress As String, registryStore As String) As String
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"log WHERE InstID=7067", "institutions WHERE ID=7067", "users WHERE InstID=7067", "files WHERE InstID=7067", "delayednotifications WHERE MessageID LIKE '7067%'"}
                Exec(conn, "DELETE FROM " & t)
            Next
            Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,FormResponseEmail) VALUES (7067,'Second org','https://dmz.example','[ORGNAME] team','" & replyAddress & "')")
            Exec(conn, "INSERT INTO users (Username,LoginName,InstID,RealName,Email,EmailFormat,Status,Deleted,ReceivesNotification,LangUser,PassHistory) VALUES " &
                 "('dn067send','sender067',7067,'Sue Sender','sender067@dmz.example',0,'active',0,1,'en','')")
            Exec(conn, "INSERT INTO files (ID,InstID,UploadUsername,UploadComment,UploadStamp,OriginalFilename,FileSize) VALUES (706701,7067,'dn067send','Budget',TIMESTAMPADD(HOUR,-3,NOW()),'',0)")
            Exec(conn, "INSERT INTO delayednotifications (MessageID,DetailID,UserName,Downloaded,NotificationDate) VALUES ('706701',706701,'dn067send',TIMESTAMPADD(HOUR,-2,NOW()),TIMESTAMPADD(MINUTE,-5,NOW()))")
            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-delayednotifications")
            If Directory.Exists(workDir) Then Directory.Delete(workDir, True)
            Directory.CreateDirectory(workDir)
            Dim psi As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DelayedNotifications.exe") & """") With {.WorkingDirectory = workDir}
            If registryStore IsNot Nothing Then psi.EnvironmentVariables("MONO_REGISTRY_PATH") = registryStore
            Dim output = TestProgram.Run(psi)
            Exec(conn, "DELETE FROM delayednotifications WHERE MessageID LIKE '7067%'")
            Return output & If(File.Exists(Path.Combine(workDir, "DelayedNotifications.ok")), "[ok written]", "")
        End Using
    End Function

    <Fact>
    Public Sub DelayedNotifications_ReportsAFailedSend_AndWritesNoOkMarker()
        ' An organization without a reply address: the mail cannot be made, so the send fails.
        Dim output = RunWithOneDueReceipt("", Nothing)
        Assert.Contains("DelayedNotifications: 1 errors out of 0 Emails Sent.", output)
        Assert.DoesNotContain("[ok written]", output)
    End Sub

    <Fact>
    Public Sub DelayedNotifications_ReportsSkippedMails_WhenNoMailServerIsConfigured()
        ' A copy of the machine's registry store without EmailServer.
        Dim store = Path.Combine(Path.GetTempPath(), "vvdmz-delayednotifications-registry")
        If Directory.Exists(store) Then Directory.Delete(store, True)
        For Each f In Directory.GetFiles("/etc/mono/registry", "*", SearchOption.AllDirectories)
            Dim target = store & f.Substring("/etc/mono/registry".Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        Dim values = Path.Combine(store, "LocalMachine/software/standard networks/silock/values.xml")
        File.WriteAllText(values, Text.RegularExpressions.Regex.Replace(File.ReadAllText(values), "<value name=""EmailServer""\s[^>]*>[^<]*</value>", ""))
        Dim output = RunWithOneDueReceipt("org7067@dmz.example", store)
        Assert.Contains("DelayedNotifications: 1 Emails Skipped. No SMTP Server configured.", output)
        Assert.DoesNotContain("[ok written]", output)
    End Sub

End Class

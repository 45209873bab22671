Imports System.Net

' Needs the server of tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh (registry, SMTP sink on 127.0.0.1:2599
' storing mail in /var/lib/vvdmz-mail, 068's views in <WebBaseDir>/templates) and an error address (this
' folder's setup.sh). The web front end the check calls is a listener of the test on 127.0.0.1:18057
' (registry URLMachine).
Public Class SysCheckTests

    <Fact>
    Public Sub SysCheck_WithAnAction_ChecksTheWebServer_AndAlertsOnAnUnverifiedDisableEncryptionValue()
        Dim sil = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Standard Networks\siLock")
        Dim mailDir = "/var/lib/vvdmz-mail"
        Dim mailBefore = If(Directory.Exists(mailDir), Directory.GetFiles(mailDir), New String() {})
        sil.SetValue("URLMachine", "http://127.0.0.1:18057/human.aspx")
        sil.SetValue("DisableEncryption", "not-a-derived-value")
        sil.Flush()

        Dim requests As New List(Of String)
        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:18057/")
            listener.Start()
            Dim serving = Threading.Tasks.Task.Run(
                Sub()
                    Try
                        While listener.IsListening
                            Dim ctx = listener.GetContext()
                            SyncLock requests
                                requests.Add(ctx.Request.Url.PathAndQuery)
                            End SyncLock
                            Dim answer = If(ctx.Request.Url.AbsolutePath.EndsWith("isapi.dll"), "ping successful", "Woke up OK")
                            Dim bytes = Text.Encoding.UTF8.GetBytes(answer)
                            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                            ctx.Response.Close()
                        End While
                    Catch ex As Exception
                    End Try
                End Sub)

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-syscheck")
            Dim output As String
            Try
                output = TestProgram.RunInFreshFolder(workDir, "SysCheck.exe", """" & CStr(sil.GetValue("NonWebBaseDir")) & """ check")
            Finally
                sil.DeleteValue("DisableEncryption", False)
                sil.Flush()
                listener.Stop()
            End Try

            Assert.True(File.Exists(Path.Combine(workDir, "SysCheck.ok")), output)
            Assert.Contains("/human.aspx?transaction=wakeup", requests)
            Assert.Contains(requests, Function(r) r.EndsWith("isapi.dll?action=ping"))
            Assert.Equal("Succeed", File.ReadAllText(Path.Combine(workDir, "SysCheck.sts")).Trim())
            Assert.Equal("Failed", File.ReadAllText(Path.Combine(workDir, "SysCheck_DisEnc.sts")).Trim())
            Dim mails = Directory.GetFiles(mailDir).Except(mailBefore).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains("DisableEncryption Alert")).ToArray()
            Dim mail = Assert.Single(mails)
            Dim body = mail.Substring(mail.IndexOf(vbLf & vbLf) + 2)
            If mail.Contains("Content-Transfer-Encoding: base64") Then body = Text.Encoding.UTF8.GetString(Convert.FromBase64String(body.Replace(vbLf, "").Replace(vbCr, "")))
            Assert.Contains(Dns.GetHostName(), body)
        End Using
    End Sub

End Class

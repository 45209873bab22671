Imports System.Diagnostics
Imports System.Net

''' <summary>The machine interface's answers carry the texts of the message catalogue that the set-up puts in NonWeb/Languages.</summary>
Public Class MessageCatalogueTests
    <Fact>
    Public Sub RefusedSignon_AnswersWithTheCataloguesText()
        Dim root = SiteTests.RepoRoot()
        Dim port = SiteTests.FreePort()
        Dim host = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(root, "stubs/AspNetHost/bin/Debug/AspNetHost.exe")}"" {port} ""{Path.Combine(root, "068_ValvoVexDMZWebApp/src")}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            Assert.StartsWith("Serving", host.StandardOutput.ReadLine())
            Dim doc As New XmlDocument()
            Using client As New WebClient()
                client.Headers(HttpRequestHeader.ContentType) = "text/xml"
                doc.LoadXml(client.UploadString($"http://127.0.0.1:{port}/machine.aspx",
                    "<silockrequest><transaction>signon</transaction><username>nobody-" & Guid.NewGuid().ToString("N") & "</username><password>x</password></silockrequest>"))
            End Using
            Assert.Equal("2025", doc.SelectSingleNode("/siLockResponse/ErrorCode").InnerText)
            ' Message 20006 of Languages/en.txt.
            Assert.Equal("Your username or password was not correct.", doc.SelectSingleNode("/siLockResponse/ErrorDescription").InnerText)
        Finally
            host.Kill()
            host.WaitForExit()
        End Try
    End Sub
End Class

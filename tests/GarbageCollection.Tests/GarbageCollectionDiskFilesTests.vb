' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (file store /var/lib/vvdmz/Files
' with AS2MDN and Checkpoints in the registry).
<Collection("GarbageCollection")>
Public Class GarbageCollectionDiskFilesTests

    ' A day-old receipt (AS2MDN) is deleted without an error, and a checkpoint file being there is no
    ' missing Checkpoints folder.
    <Fact>
    Public Sub GarbageCollection_DeletesAnOldReceiptFile_WithoutLoggingErrors()
        Dim filesDir = Path.Combine(CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Standard Networks\siLock").GetValue("NonWebBaseDir")), "Files")
        Dim mdn = Path.Combine(filesDir, "AS2MDN", "gc023-old.mdn"), checkpoint = Path.Combine(filesDir, "Checkpoints", "gc023-new.chk")
        File.WriteAllText(mdn, "receipt")
        File.SetLastWriteTime(mdn, Now.AddDays(-2))
        File.WriteAllText(checkpoint, "checkpoint")
        Using conn As New MySql.Data.MySqlClient.MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            GarbageCollectionTests.GiveEveryOrganizationItsRootFolder(conn)
        End Using
        Try
            Dim output = TestProgram.RunInFreshFolder(Path.Combine(Path.GetTempPath(), "vvdmz-garbagecollection-disk"), "GarbageCollection.exe")

            Assert.False(File.Exists(mdn), output)
            Assert.DoesNotContain("Error deleting MDN file", output)
            Assert.DoesNotContain("Couldn't locate Checkpoints directory", output)
        Finally
            File.Delete(checkpoint)
        End Try
    End Sub

End Class

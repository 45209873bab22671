Imports MySql.Data.MySqlClient

' Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz with the
' tables from 043, DSN vvdmz and file store /var/lib/vvdmz/Files in the registry). The rows used here
' belong to organization 7023.
' Both classes run the collector on the same database, so they run one after the other.
<Collection("GarbageCollection")>
Public Class GarbageCollectionTests

    ' Every organization has its root folder (type 99), as InstAdd makes it; the collector walks them all
    ' (other tests leave organizations without one).
    Friend Shared Sub GiveEveryOrganizationItsRootFolder(conn As MySqlConnection)
        Exec(conn, "INSERT INTO folders (ID,InstID,ParentID,Name,FolderPath,FolderType,SystemType) SELECT 800000000+i.ID,i.ID,0,'/','/',99,1 FROM institutions i " &
                   "WHERE NOT EXISTS (SELECT 1 FROM folders f WHERE f.InstID=i.ID AND f.FolderType=99) AND NOT EXISTS (SELECT 1 FROM folders f2 WHERE f2.ID=800000000+i.ID)")
    End Sub

    <Fact>
    Public Sub GarbageCollection_DeletesFilesPastTheirFolderCleanTime_AndFailsWhenOneCannotBeDeleted()
        Dim filesDir = Path.Combine(CStr(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Standard Networks\siLock").GetValue("NonWebBaseDir")), "Files", "7023", "702304")
        Using conn As New MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;")
            conn.Open()
            For Each t In {"files WHERE InstID=7023", "folders WHERE InstID=7023", "institutions WHERE ID=7023"}
                Exec(conn, "DELETE FROM " & t)
            Next
            GiveEveryOrganizationItsRootFolder(conn)
            Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig) VALUES (7023,'Cleaning org','','')")
            Exec(conn, "INSERT INTO folders (ID,InstID,ParentID,Name,FolderPath,FolderType,SystemType,CleanType,CleanTime,CreateStamp,LastContentActivityStamp) VALUES " &
                       "(702399,7023,0,'/','/',99,1,0,0,NOW(),NOW()),(702304,7023,702399,'Drop','Distribution/Drop',4,0,2,30,NOW(),NOW())")
            Exec(conn, "INSERT INTO files (ID,InstID,FolderID,Name,FileSize,Deleted,UploadStamp) VALUES " &
                       "(702301,7023,702304,'old.txt',3,0,TIMESTAMPADD(DAY,-40,NOW())),(702302,7023,702304,'new.txt',3,0,TIMESTAMPADD(DAY,-5,NOW()))")
            Directory.CreateDirectory(filesDir)
            File.WriteAllText(Path.Combine(filesDir, "702301"), "old")
            File.WriteAllText(Path.Combine(filesDir, "702302"), "new")

            Dim workDir = Path.Combine(Path.GetTempPath(), "vvdmz-garbagecollection")
            Dim output = TestProgram.RunInFreshFolder(workDir, "GarbageCollection.exe")

            Assert.True(File.Exists(Path.Combine(workDir, "GarbageCollection.ok")), output)
            Assert.Equal("702302", CStr(Exec(conn, "SELECT GROUP_CONCAT(ID) FROM files WHERE InstID=7023")))
            Assert.False(File.Exists(Path.Combine(filesDir, "702301")), output)
            Assert.True(File.Exists(Path.Combine(filesDir, "702302")))

            ' An expired file that cannot be deleted (immutable) fails the run: no success marker.
            Exec(conn, "INSERT INTO files (ID,InstID,FolderID,Name,FileSize,Deleted,UploadStamp) VALUES (702303,7023,702304,'kept.txt',4,0,TIMESTAMPADD(DAY,-40,NOW()))")
            File.WriteAllText(Path.Combine(filesDir, "702303"), "kept")
            TestProgram.Run(New Diagnostics.ProcessStartInfo("chattr", "+i """ & Path.Combine(filesDir, "702303") & """"))
            Try
                output = TestProgram.RunInFreshFolder(workDir, "GarbageCollection.exe")

                Assert.Contains("FAILED TO DELETE", output)
                Assert.False(File.Exists(Path.Combine(workDir, "GarbageCollection.ok")), output)
                Assert.Equal("702302,702303", CStr(Exec(conn, "SELECT GROUP_CONCAT(ID ORDER BY ID) FROM files WHERE InstID=7023")))
            Finally
                TestProgram.Run(New Diagnostics.ProcessStartInfo("chattr", "-i """ & Path.Combine(filesDir, "702303") & """"))
            End Try
        End Using
    End Sub

End Class

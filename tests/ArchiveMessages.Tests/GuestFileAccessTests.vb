Partial Public Class ArchiveMessagesTests

    ' Each run clears the self-provisioned guest access rows (no file yet) that were used or are older
    ' than the messaging folder's clean time (30 days), by guestfileaccess.CreateStamp.
    <Fact>
    Public Sub UsedAndExpiredGuestAccessRows_AreCleared()
        Dim org As Integer, msgFolder As String = Nothing, pkgFolder As String = Nothing, ids As List(Of String) = Nothing
        Dim g = SetUp(org, msgFolder, pkgFolder, ids)
        g.objWrap.DoUpdateQuery("DELETE FROM guestfileaccess WHERE AccessCode LIKE 'archivetest-%'")
        For Each row In {Tuple.Create("archivetest-used", 1, 0), Tuple.Create("archivetest-old", 0, -31), Tuple.Create("archivetest-new", 0, 0)}
            Assert.True(g.objWrap.DoUpdateQuery("INSERT INTO guestfileaccess (FileID,AccessCode,Viewed,Email,CreateStamp) VALUES (0,@code,@viewed,'guest@example.com',TIMESTAMPADD(DAY,@days,NOW()))",
                                                New Dictionary(Of String, Object) From {{"@code", row.Item1}, {"@viewed", row.Item2}, {"@days", row.Item3}}))
        Next
        Dim output = RunInProcess(Path.Combine(Path.GetTempPath(), "vvdmz-archivemessages-guests"))

        Assert.DoesNotContain("GuestFileAccess", output)
        Assert.Equal("archivetest-new", g.objWrap.GetValue("SELECT GROUP_CONCAT(AccessCode) AS c FROM guestfileaccess WHERE AccessCode LIKE 'archivetest-%'", "c"))
    End Sub

End Class

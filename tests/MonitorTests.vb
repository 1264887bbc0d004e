Public Class MonitorTests

    <Fact>
    Public Sub StartsAndSetsTheTimerFromTheSettings()
        ' No tick is needed here; the test only waits for the start-up entries.
        Using l_objRun As New ServiceFolder("5")
            l_objRun.RunUntil(Function(entries) entries.Any(Function(e) e.Contains("Timer Interval set to")))
            Dim l_strEntries() As String = l_objRun.Entries()
            Assert.Contains(l_strEntries, Function(e) e.Contains("Service version: 1.0.0.0"))
            Assert.Contains(l_strEntries, Function(e) e.Contains("Timer Interval set to 5 minutes"))
        End Using
    End Sub

    <Fact>
    Public Sub OneTickChecksEachRequestAndRebuildsTheAddresses()
        Using l_objRun As New ServiceFolder("0.05")
            ' The rows cover the cases: 1 is in both folders, 2 only in Upload, 3 in neither, 4
            ' starts with a Last Checked status, 5 has a date in 2100, and 6 has a null status.
            l_objRun.Sql("Staging.mdb", "insert into publishtable values (1, 'C:\Docs\instore.pdf', '2000-01-01 00:00:00', '0');" &
                "insert into publishtable values (2, 'C:\Docs\uploaded.pdf', '2000-01-01 00:00:00', '0');" &
                "insert into publishtable values (3, 'C:\Docs\nowhere.pdf', '2000-01-01 00:00:00', '0');" &
                "insert into publishtable values (4, 'C:\Docs\unknown.pdf', '2000-01-01 00:00:00', 'Last Checked: 01/01/2000');" &
                "insert into publishtable values (5, 'C:\Docs\resubmitted.pdf', '2100-01-01 00:00:00', '0');" &
                "insert into publishtable values (6, 'C:\Docs\notactioned.pdf', '2000-01-01 00:00:00', null);")
            l_objRun.Sql("PlanNet.mdf", "insert into proposals values ('\uploaded.pdf', '', '1 High Street', 'Sometown', 'AB1 2CD');" &
                "insert into proposals values ('\nowhere.pdf', null, '2 Low Road', 'Othertown', 'EF3 4GH');")
            File.WriteAllText(l_objRun.FilePath("DocumentStore", "instore.pdf"), "store")
            File.WriteAllText(l_objRun.FilePath("Upload", "instore.pdf"), "upload")
            File.WriteAllText(l_objRun.FilePath("Upload", "uploaded.pdf"), "upload")
            File.WriteAllText(l_objRun.FilePath("DocumentStore", "resubmitted.pdf"), "old")
            File.WriteAllText(l_objRun.FilePath("Upload", "resubmitted.pdf"), "new")

            l_objRun.RunUntil(Function(entries) entries.Any(Function(e) e.Contains("address entries")))

            Dim l_strEntries() As String = l_objRun.Entries()
            ' substr keeps the first 14 characters, so the date after "Last Checked: " is not
            ' compared; sqlite3 prints columns joined by | and rows by line feeds.
            Assert.Equal("1|Last Checked: |2|Last Checked: |3|0|4|0|5|0|6|0", l_objRun.Sql("Staging.mdb", "select FileID, substr(status, 1, 14) from publishtable order by FileID").Replace(vbLf, "|"))
            Assert.False(File.Exists(l_objRun.FilePath("Upload", "instore.pdf")))
            Assert.Equal("upload", File.ReadAllText(l_objRun.FilePath("DocumentStore", "uploaded.pdf")))
            Assert.False(File.Exists(l_objRun.FilePath("Upload", "uploaded.pdf")))
            Assert.Contains(l_strEntries, Function(e) e.Contains("EntryType: 1") AndAlso e.Contains("nowhere.pdf is present in the SQL database"))
            Assert.Equal("new", File.ReadAllText(l_objRun.FilePath("DocumentStore", "resubmitted.pdf")))
            Assert.False(File.Exists(l_objRun.FilePath("Upload", "resubmitted.pdf")))
            Assert.Contains(l_strEntries, Function(e) e.Contains("resubmitted.pdf has been moved"))
            Assert.Equal("1 High Street , Sometown , AB1 2CD" & vbLf & "2 Low Road , Othertown , EF3 4GH", l_objRun.Sql("PlanNet.mdf", "select address from proposals order by filename desc"))
            Assert.Contains(l_strEntries, Function(e) e.Contains("Updated 2 address entries"))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedPassIsLoggedAndTheNextTickStillComes()
        Using l_objRun As New ServiceFolder("0.02")
            ' Without the staging file the select on publishtable fails on every tick.
            File.Delete(Path.Combine(l_objRun.Folder, "Staging.mdb"))
            ' A second Fatal Error entry shows that the timer still ticks after a failed pass.
            l_objRun.RunUntil(Function(entries) entries.Count(Function(e) e.Contains("Fatal Error:")) >= 2)
            Assert.True(l_objRun.Entries().Count(Function(e) e.Contains("EntryType: 1") AndAlso e.Contains("Fatal Error:") AndAlso e.Contains("SQL select * from publishtable")) >= 2)
        End Using
    End Sub

End Class

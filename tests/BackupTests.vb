' Backups through the SQL Server stand-in, compression and encryption, the move and the clean-up.
Imports Ionic.Zip

''' <summary>
''' Each test opens its own Harness in a Using block, sets Values before WriteConfig, calls Show and
''' then WaitDone, and only after that checks the files and the form's text.
''' </summary>
Public Class BackupTests
    <Fact>
    Public Sub FullDatabaseGivesBakAndTrnWithNumberedLogAndHistory()
        Using h As New Harness()
            h.StartSql()
            h.WriteConfig("FullDb")
            h.Show()
            h.WaitDone()
            Dim folder As String = h.Work & "/backups/FullDb"
            Assert.Equal("full database pages", File.ReadAllText(Directory.GetFiles(folder, "FullDb_*.bak").Single()))
            Assert.Equal("full database log", File.ReadAllText(Directory.GetFiles(folder, "FullDb_*.trn").Single()))
            Assert.Empty(Directory.GetFiles(h.Work & "/temp"))
            Dim log As String = File.ReadAllText(Directory.GetFiles(folder, "FullDb_*_esb.txt").Single())
            Assert.Contains("1. Database FullDb:", log)
            Assert.Contains("100 percent processed.", log)
            Assert.True(Harness.LogHas("History.xml", "<dbname>FullDb</dbname>"))
            Assert.Contains("FullDb completed succsessfully.", h.Text("tbInfoWindow"))
        End Using
    End Sub

    <Fact>
    Public Sub SimpleDatabaseGivesOnlyTheBak()
        Using h As New Harness()
            h.StartSql()
            h.WriteConfig("SimpleDb")
            h.Show()
            h.WaitDone()
            Dim folder As String = h.Work & "/backups/SimpleDb"
            Assert.Single(Directory.GetFiles(folder, "*.bak"))
            Assert.Empty(Directory.GetFiles(folder, "*.trn"))
            Assert.Contains("Database is in Simple Recovery Mode, Unable to Backup log file", File.ReadAllText(Directory.GetFiles(folder, "*_esb.txt").Single()))
        End Using
    End Sub

    <Fact>
    Public Sub CompressAndEncryptGiveOneEsbThatOpensOnlyWithThePassword()
        Using h As New Harness()
            h.Values("compression") = "True"
            h.Values("encryption") = "True"
            h.StartSql()
            h.WriteConfig("FullDb")
            h.Show()
            h.WaitDone()
            Dim esb As String = Directory.GetFiles(h.Work & "/backups/FullDb").Where(Function(f) Not f.EndsWith(".txt")).Single()
            Assert.EndsWith("_esb.esb", esb)
            Assert.Empty(Directory.GetFiles(h.Work & "/temp"))
            Using archive As ZipFile = ZipFile.Read(esb)
                ' Both backups must sit in one archive; ordering the extensions makes the
                ' comparison hold whatever order the entries were added in.
                Assert.Equal({".bak", ".trn"}, archive.EntryFileNames.Select(Function(n) Path.GetExtension(n)).OrderBy(Function(n) n))
                Dim bak As ZipEntry = archive.Entries.Single(Function(e) e.FileName.EndsWith(".bak"))
                ' Reading the .bak without a password must throw, which shows the entry is
                ' encrypted; the same entry must then open with Zip#Pass1 and give back the data
                ' file's text.
                Assert.Throws(Of BadPasswordException)(Sub() bak.Extract(Stream.Null))
                Using content As New MemoryStream()
                    bak.ExtractWithPassword(content, "Zip#Pass1")
                    Assert.Equal("full database pages", Text.Encoding.UTF8.GetString(content.ToArray()))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CleanUpDeletesOnlyBackupsAndLogsPastTheirDays()
        Using h As New Harness()
            Dim folder As String = h.Work & "/backups/FullDb"
            Directory.CreateDirectory(folder)
            ' The ages fix the retention the program must apply: a .bak 8 days old is deleted
            ' while an _esb.txt of the same age stays, and an _esb.txt 31 days old is deleted, so
            ' logs are kept longer than backups.
            For Each old As String() In {New String() {"old.bak", "8"}, New String() {"old_esb.txt", "31"}, New String() {"recent_esb.txt", "8"}}
                File.WriteAllText(folder & "/" & old(0), "old")
                File.SetLastWriteTime(folder & "/" & old(0), Now.AddDays(-CInt(old(1))))
            Next
            h.StartSql()
            h.WriteConfig("FullDb")
            h.Show()
            h.WaitDone()
            Assert.False(File.Exists(folder & "/old.bak"))
            Assert.False(File.Exists(folder & "/old_esb.txt"))
            Assert.True(File.Exists(folder & "/recent_esb.txt"))
            ' The backup made by this run is new, so it must survive the clean-up, and it must be
            ' the only FullDb_*.bak.
            Assert.Single(Directory.GetFiles(folder, "FullDb_*.bak"))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLoginFailsEveryListedDatabase()
        Using h As New Harness()
            h.StartSql()
            h.Values("password") = "wrong"
            h.WriteConfig("FullDb", "SimpleDb")
            h.Show()
            h.WaitDone()
            Assert.Contains("FullDb failed to completed.", h.Text("tbInfoWindow"))
            Assert.Contains("SimpleDb failed to completed.", h.Text("tbInfoWindow"))
            Assert.True(Harness.LogHas("History.xml", "<dbstatus>False</dbstatus>"))
            ' Directory.GetFiles throws when the folder is missing, so this line also needs the
            ' FullDb folder to exist after a failed run.
            Assert.Empty(Directory.GetFiles(h.Work & "/backups/FullDb", "*.bak"))
        End Using
    End Sub
End Class

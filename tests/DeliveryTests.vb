' FTP upload, carbon copy and the email report, with Debian's FTP and SMTP servers.
Public Class DeliveryTests
    ''' <summary>
    ''' StartFtp must come before WriteConfig. It stores the FTP server's chosen port in
    ''' Values("ftpport"), and WriteConfig reads Values only at the moment it writes settings.xml.
    ''' </summary>
    <Fact>
    Public Sub FtpUploadsTheBackupFilesByteForByte()
        Using h As New Harness()
            h.Values("enableftp") = "True"
            h.StartSql()
            h.StartFtp()
            h.WriteConfig("FullDb")
            h.Show()
            h.WaitDone()
            ' Files ending in ".txt" are left out, which should leave two backup files. Each must
            ' match, byte for byte, the copy under ftp/uploads, the folder the default ftpfolder
            ' "uploads" names inside the FTP root.
            Dim backups As String() = Directory.GetFiles(h.Work & "/backups/FullDb").Where(Function(f) Not f.EndsWith(".txt")).ToArray()
            Assert.Equal(2, backups.Length)
            For Each backup As String In backups
                Assert.Equal(File.ReadAllBytes(backup), File.ReadAllBytes(h.Work & "/ftp/uploads/" & Path.GetFileName(backup)))
            Next
            Assert.Equal("FTP Enabled", h.Text("lblFTPEnabled"))
        End Using
    End Sub

    <Fact>
    Public Sub CarbonCopyCopiesTheBackupFolder()
        Using h As New Harness()
            h.Values("carboncopy") = "True"
            h.StartSql()
            h.WriteConfig("FullDb")
            h.Show()
            h.WaitDone()
            Dim backups As String() = Directory.GetFiles(h.Work & "/backups/FullDb")
            ' Here every file in the backup folder counts, including the text file. All three must
            ' also be in copy/FullDb, the default backupmoveto folder under Work.
            Assert.Equal(3, backups.Length)
            For Each backup As String In backups
                Assert.True(File.Exists(h.Work & "/copy/FullDb/" & Path.GetFileName(backup)), backup)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EmailReportIsMailedAndTheLogPurged()
        Using h As New Harness()
            h.Values("sendemail") = "True"
            h.StartSql()
            h.StartSmtp()
            h.WriteConfig("FullDb", "SimpleDb")
            h.Show()
            h.WaitDone()
            ' The aiosmtpd Mailbox handler writes each message as a file in the new folder under
            ' Work/mail. Single fails unless exactly one mail arrived for both databases. Carriage
            ' returns are dropped so the vbLf joins below match.
            Dim mail As String = File.ReadAllText(Directory.GetFiles(h.Work & "/mail/new").Single()).Replace(vbCr, "")
            Assert.Contains("Subject: Express SQL Backup Report - " & Environment.MachineName, mail)
            Assert.Contains("FullDb" & vbLf & "Full Backup" & vbLf & "Completed without erros", mail)
            Assert.Contains("SimpleDb" & vbLf & "Full Backup" & vbLf & "Completed without erros", mail)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutEmailNoMailGoesAndTheLogIsPurged()
        Using h As New Harness()
            h.StartSql()
            h.StartSmtp()
            h.WriteConfig("FullDb")
            h.Show()
            h.WaitDone()
            ' This passes when the new folder is missing or empty. The purged log is checked by
            ' WaitDone, which waits until Temp/emailLog.txt is gone.
            Assert.False(Directory.Exists(h.Work & "/mail/new") AndAlso Directory.GetFiles(h.Work & "/mail/new").Any())
        End Using
    End Sub
End Class

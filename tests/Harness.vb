' Runs Form1 as the program does (Application.Run on its own thread), with Bin\Config made by
' Form1.encrypt and the SQL Server stand-in, pyftpdlib and aiosmtpd as hosts on free ports.
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each instance clears the files in Bin's Config, Logs and Temp folders, makes its own work
''' folder, and builds Form1 on an STA thread that waits to run it until Show. Dispose closes the
''' window, kills the servers it started and deletes the work folder. Because the Bin folders are
''' shared, the assembly attribute above turns off parallel tests.
''' </summary>
Public Class Harness
    Implements IDisposable

    ''' <summary>
    ''' This is the domain base folder plus "Bin/". It is set after the shared constructor has added
    ''' the trailing "/" the path concatenations below rely on.
    ''' </summary>
    Public Shared ReadOnly AppBin As String
    ''' <summary>
    ''' The first entry of each array is the section element name. The rest are child element names
    ''' whose text comes from Values.
    ''' </summary>
    Private Shared ReadOnly Sections As String()() = {
        New String() {"backupsettings", "instance", "login", "password", "encryption", "encryptpass", "backupPath", "daystokeepdb", "daystokeeplog",
                      "startfullbackups", "carboncopy", "backupmoveto", "tempfolder", "incremental", "compression", "sendemail"},
        New String() {"mailsettings", "smtpserver", "smtpport", "smtpusername", "smtppassword", "smtprecipient", "smtpssl"},
        New String() {"ftpsettings", "enableftp", "ftpserver", "ftpport", "ftpusername", "ftppassword", "ftpfolder"}}
    ''' <summary>
    ''' Settings named here are written as plain text, and all others pass through Window.encrypt.
    ''' </summary>
    Private Shared ReadOnly Plain As String() = {"encryption", "backupPath", "daystokeepdb", "daystokeeplog", "startfullbackups", "carboncopy",
                                                  "backupmoveto", "tempfolder", "incremental", "compression", "sendemail", "enableftp"}
    ''' <summary>
    ''' A fresh folder name per harness keeps backups, server roots and mail apart between tests.
    ''' </summary>
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "backend-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' These are the settings by name. Changes reach the files only through a later WriteConfig.
    ''' </summary>
    Public ReadOnly Values As New Dictionary(Of String, String)
    Public Window As Form1
    ''' <summary>
    ''' created is signalled once Window exists. go holds back Application.Run until Show or
    ''' Dispose.
    ''' </summary>
    Private ReadOnly created As New ManualResetEvent(False)
    Private ReadOnly go As New ManualResetEvent(False)
    Private ReadOnly uiThread As Thread
    Private ReadOnly servers As New List(Of Process)

    ' The test runner's AppDomain names its base folder without the closing separator that the exe's
    ' own domain has and Form1's "Bin\..." paths rely on; give it one, as the exe's domain has.
    Shared Sub New()
        ' The domain's setup object is read by reflection from a non-public property, so that
        ' BaseDirectory, read two lines below, ends with the separator.
        Dim setup As AppDomainSetup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(AppDomain.CurrentDomain)
        If Not setup.ApplicationBase.EndsWith("/") Then setup.ApplicationBase &= "/"
        AppBin = AppDomain.CurrentDomain.BaseDirectory & "Bin/"
    End Sub

    Public Sub New()
        ' Only files are deleted, so subfolders and the folders themselves stay.
        For Each folder As String In {"Config", "Logs", "Temp"}
            Directory.CreateDirectory(AppBin & folder)
            For Each file As String In Directory.GetFiles(AppBin & folder)
                IO.File.Delete(file)
            Next
        Next
        Directory.CreateDirectory(Work & "/temp")
        Directory.CreateDirectory(Work & "/data")
        Directory.CreateDirectory(Work & "/ftp/uploads")
        ' The SQL server process is given Work/data as its data folder.
        IO.File.WriteAllText(Work & "/data/FullDb.mdf", "full database pages")
        IO.File.WriteAllText(Work & "/data/FullDb.ldf", "full database log")
        IO.File.WriteAllText(Work & "/data/SimpleDb.mdf", "simple database pages")
        ' These are name/value pairs; the loop below steps by two to fill Values.
        Dim defaults As String() = {"instance", "localhost,1", "login", "backup", "password", "Backup#1", "encryption", "False", "encryptpass", "Zip#Pass1",
            "backupPath", Work & "/backups", "daystokeepdb", "7", "daystokeeplog", "30", "startfullbackups", "02:00", "carboncopy", "False",
            "backupmoveto", Work & "/copy", "tempfolder", Work & "/temp", "incremental", "False", "compression", "False", "sendemail", "False",
            "smtpserver", "localhost", "smtpport", "25", "smtpusername", "", "smtppassword", "", "smtprecipient", "admin@localhost", "smtpssl", "False",
            "enableftp", "False", "ftpserver", "localhost", "ftpport", "21", "ftpusername", "backup", "ftppassword", "Backup#1", "ftpfolder", "uploads"}
        For i As Integer = 0 To defaults.Length - 1 Step 2
            Values(defaults(i)) = defaults(i + 1)
        Next
        ' Form1 is built on the thread that later runs it, so its controls belong to that thread.
        ' Test-thread access goes through Invoke.
        uiThread = New Thread(Sub()
                                  Window = New Form1()
                                  created.Set()
                                  go.WaitOne()
                                  Application.Run(Window)
                              End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        ' The constructor returns only once Window is set, so WriteConfig can call Window.encrypt
        ' before Show.
        created.WaitOne()
    End Sub

    ' settings.xml from Values and database.xml listing the given databases, encrypted by Form1.encrypt.
    Public Sub WriteConfig(ParamArray databases As String())
        Dim settings As New XElement("settings")
        For Each section As String() In Sections
            ' For backupsettings this gives, for example, an instance element holding encrypted
            ' text and a backupPath element holding the plain Work/backups path.
            settings.Add(New XElement(section(0), section.Skip(1).Select(
                Function(name) New XElement(name, If(Plain.Contains(name), Values(name), Window.encrypt(Values(name)))))))
        Next
        settings.Save(AppBin & "Config/settings.xml")
        ' Database names are encrypted too. Calling with no names writes an empty databases
        ' element.
        Dim list As New XElement("databases", databases.Select(Function(name) New XElement("database", New XElement("name", Window.encrypt(name)))))
        list.Save(AppBin & "Config/database.xml")
    End Sub

    Public Sub StartSql(Optional ByVal login As String = "backup", Optional ByVal password As String = "Backup#1")
        ' Serve fills {0} with the port, so a port of 40123 makes the instance "localhost,40123".
        Values("instance") = "localhost," & Serve("mono", """" & AppDomain.CurrentDomain.BaseDirectory & "SqlServerStandIn.exe"" {0} " & login & " " & password & " """ & Work & "/data""")
    End Sub

    Public Sub StartFtp()
        ' -w allows uploads and -d makes Work/ftp the root, which maps ftpfolder "uploads" to
        ' ftp/uploads.
        Values("ftpport") = Serve("/usr/bin/python3", "-m pyftpdlib -i localhost -p {0} -u backup -P Backup#1 -w -d """ & Work & "/ftp""")
    End Sub

    Public Sub StartSmtp()
        Values("smtpport") = Serve("/usr/bin/python3", "-m aiosmtpd -n -l localhost:{0} -c aiosmtpd.handlers.Mailbox """ & Work & "/mail""")
    End Sub

    Private Function Serve(ByVal program As String, ByVal arguments As String) As Integer
        ' Binding to port 0 lets the operating system pick a free port. The listener is stopped so
        ' the started server can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        servers.Add(Process.Start(New ProcessStartInfo(program, String.Format(arguments, port)) With {.UseShellExecute = False}))
        ' The TcpClient constructor throws while nothing listens, and WaitFor swallows that and
        ' retries. Serve therefore returns once the server accepts a connection, or fails after 60
        ' seconds.
        WaitFor(Function()
                    Using client As New TcpClient("localhost", port)
                        Return True
                    End Using
                End Function)
        Return port
    End Function

    Public Sub Show()
        go.Set()
    End Sub

    Public Function Text(ByVal control As String) As String
        ' Invoke runs the lookup on the UI thread. Find searches nested controls and takes the
        ' first match, and it throws if none exists.
        Return Window.Invoke(New Func(Of String)(Function() Window.Controls.Find(control, True)(0).Text))
    End Function

    Public Sub Click(ByVal control As String)
        ' OnClick is protected, so it is called by reflection to raise the control's Click event
        ' as a user click would.
        Window.Invoke(New MethodInvoker(Sub() GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Window.Controls.Find(control, True)(0), {EventArgs.Empty})))
    End Sub

    ' Closes the message boxes the window shows.
    Public Sub CloseDialogs()
        Window.Invoke(New MethodInvoker(Sub()
                                            ' The forms are copied with ToList first, because
                                            ' closing a form changes OpenForms during the loop.
                                            For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Window).ToList()
                                                dialog.Close()
                                            Next
                                        End Sub))
    End Sub

    Public ReadOnly Property Closed As Boolean
        Get
            ' This becomes true once Application.Run has returned and the UI thread has ended.
            Return Not uiThread.IsAlive
        End Get
    End Property

    Public Shared Function LogHas(ByVal file As String, ByVal text As String) As Boolean
        ' It gives False when the log file does not exist yet.
        Return IO.File.Exists(AppBin & "Logs/" & file) AndAlso IO.File.ReadAllText(AppBin & "Logs/" & file).Contains(text)
    End Function

    ' The backups are over and the email log, written by each backup, has been sent or purged.
    Public Sub WaitDone()
        ' Text throws until the window's handle exists. WaitFor catches that and keeps polling.
        WaitFor(Function() Text("tbInfoWindow").Contains("Manual Backup Finished.") AndAlso Not IO.File.Exists(AppBin & "Temp/emailLog.txt"))
    End Sub

    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        ' Polling every 200 ms gives about 300 tries before the timeout.
        Dim deadline As DateTime = Now.AddSeconds(60)
        Do
            Try
                If condition() Then Return
            Catch
            End Try
            If Now > deadline Then Throw New TimeoutException("Waited 60 seconds in vain.")
            Thread.Sleep(200)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' go is set so a window that was never shown can still leave its thread. Invoke failing,
        ' for instance on an already closed window, is ignored.
        go.Set()
        Try
            Window.Invoke(New MethodInvoker(AddressOf Window.Close))
        Catch
        End Try
        ' The join is limited to ten seconds, so a stuck UI thread cannot block cleanup.
        uiThread.Join(10000)
        For Each server As Process In servers.Where(Function(p) Not p.HasExited)
            server.Kill()
        Next
        Try
            ' Failure to delete, for instance on a file a server still holds, is ignored.
            Directory.Delete(Work, True)
        Catch
        End Try
    End Sub
End Class

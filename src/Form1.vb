Imports System
Imports System.Diagnostics
Imports System.Threading
Imports System.IO
Imports System.Xml
Imports System.Data.SqlClient
Imports Telerik.WinControls

Public Class Form1

    ''' <summary>
    ''' Folder that holds one database's outputs: backupDirectory plus a backslash plus the
    ''' decrypted database name. backupStarter rebuilds it for each database. SaveTextToFile,
    ''' backupMover, SaveHistory and the FTP file paths all read it, so it must be set before
    ''' backupscript starts.
    ''' </summary>
    Private pathforbackup As String
    ''' <summary>
    ''' Built once by connstring from the decrypted settings. The backup, log backup and
    ''' recovery-model queries all use it, so loadSettingsXML must run before connstring.
    ''' </summary>
    Private connectionstring As String
    Private datasource As String
    Private dbName As String
    Private backupDirectory As String
    ''' <summary>
    ''' Retention in days, kept as text. CleanUpFolder negates it, which converts it to a number.
    ''' For example, "14" becomes Today.AddDays(-14).
    ''' </summary>
    Private daysToKeepDB As String
    ''' <summary>
    ''' Retention in days for the per-run text logs, with the same conversion as daysToKeepDB. It is
    ''' applied only to paths that contain "esb.txt".
    ''' </summary>
    Private daysToKeepLog As String
    Private backupStart As String
    ''' <summary>
    ''' Destination root for copyDir's mirror of the whole backup directory.
    ''' </summary>
    Private backupMoveto As String
    ''' <summary>
    ''' Passed to nothing else in this class. loadStarter forces it to False before the run, and
    ''' each run here records a full backup.
    ''' </summary>
    Private incremental As Boolean
    Private runIncremental As Boolean
    Private useCompression As Boolean
    ''' <summary>
    ''' Working folder. SQL Server writes the .bak and .trn files here, and zipme builds the .esb
    ''' archive here. backupMover then moves whatever exists into pathforbackup.
    ''' </summary>
    Private tempFolder As String
    ''' <summary>
    ''' When True, loadStarter runs copyDir after all databases finish.
    ''' </summary>
    Private carbonCopy As Boolean
    Private userName As String
    Private password As String
    Private encryption As Boolean
    Private encryptPass As String
    Private dbIsSimple As Boolean
    Private sendEmail As Boolean
    Private smtpSendto As String
    Private smtpServer As String
    Private smtpPort As String
    Private smtpUserName As String
    Private smtpPassword As String
    Private smtpSSL As Boolean
    Private ftpServer As String
    Private ftpUsername As String
    Private ftpPassword As String
    Private ftpPort As String
    Private ftpFolder As String
    Private ftpEnabled As Boolean
    ''' <summary>
    ''' The FTP fields are filled by backupscript just before it starts the upload thread, and only
    ''' ftpUploader reads them. The second pair is set to Nothing when one archive already holds
    ''' both backups, and ftpUploader then skips the second upload.
    ''' </summary>
    Private ftpFileToSend As String
    Private ftpFileToSend2 As String
    Private ftpRemoteFilename As String
    Private ftpRemoteFilename2 As String
    ''' <summary>
    ''' Set to True once any upload has been started. backupStarter uses it to decide whether to
    ''' wait for the last upload before showing the summary.
    ''' </summary>
    Private ftpStarted As Boolean
    ''' <summary>
    ''' zipme resets this to False on entry and sets it to True only after the archive is written.
    ''' backupscript reads it after joining the zip thread to decide whether to delete the raw
    ''' backup files.
    ''' </summary>
    Private zipSucceeded As Boolean
    ''' <summary>
    ''' The three output names share dbName and one timestamp, so the .bak, .trn, .esb archive and
    ''' the _esb.txt log of one run can be matched. Each new database overwrites them.
    ''' </summary>
    Private BackedFileName As String
    Private BackedFileNameShort As String
    Private BackedupLogName As String
    ''' <summary>
    ''' Captured once when the form is created, not per database. copyDir prints its date.
    ''' </summary>
    Private currentTime As DateTime = DateTime.Now
    ''' <summary>
    ''' Running entry number for the per-run text log. backupscript resets it to 1 for each
    ''' database. It increases only after a write to the log succeeds.
    ''' </summary>
    Private lineNumber As Int16 = 1
    ''' <summary>
    ''' Collects one summary line per database, whether it succeeded or failed. finalInfoUpdate
    ''' shows these lines in place of the running log.
    ''' </summary>
    Private dbResultList As New ArrayList
    ''' <summary>
    ''' Incremented only in the encryption-only branch of backupscript.
    ''' </summary>
    Private threadCount As Integer

    ''' <summary>
    ''' These initial thread objects are only placeholders. A Thread cannot be restarted, so every
    ''' run creates a new Thread before calling Start. The first FTP thread is never started, so
    ''' IsAlive is False for the first database.
    ''' </summary>
    Private dozipnow As New Thread(AddressOf zipme)
    Private dobackup As New Thread(AddressOf backupscript)
    Private doftpnow As New Thread(AddressOf ftpUploader)
    Private domovenow As New Thread(AddressOf backupMover)

    ''' <summary>
    ''' Each delegate carries a UI update from a worker thread through Me.Invoke. Invoke waits until
    ''' the form's thread has applied the change.
    ''' </summary>
    Delegate Sub backupInfoDelegate(ByVal status As String)
    Delegate Sub InfoDelegate(ByVal status As String)
    Delegate Sub moveInfoDelegate(ByVal status As String)
    Delegate Sub gbFTPDelegate(ByVal onOff As Boolean)
    Delegate Sub gbBackupDelegate(ByVal onOff As Boolean)
    Delegate Sub ftpInfoDelegate(ByVal status As String)
    Delegate Sub gbCompressDelegate(ByVal onOff As Boolean)
    Delegate Sub zipInfoDelegate(ByVal status As String)
    Delegate Sub updateFinalInfo()

    ''' <summary>
    ''' The whole backup run starts as soon as the form loads. The progress widgets start disabled
    ''' until a worker turns them on, and the real work goes to a separate thread so the window
    ''' stays responsive.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.wbBackup.Enabled = False
            Me.lblBackupProgress.Enabled = False
            Me.wbFTP.Enabled = False
            Me.lblFTPProgress.Enabled = False
            Me.wbCompress.Enabled = False
            Me.lblCompressReady.Enabled = False
        Catch ex As Exception
        End Try
        Try
            ' Tray balloon with a 5000 ms display timeout.
            NotifyIcon1.ShowBalloonTip(5000, "Express SQL Backup Started", "Manual Backup Process Has Started", ToolTipIcon.Info)
        Catch ex As Exception
        End Try
        Try
            ' loadStarter runs off the UI thread. Every later UI change therefore has to go
            ' through Invoke.
            Dim StarterThread As New System.Threading.Thread(AddressOf loadStarter)
            StarterThread.Name = "LoadStarter"
            StarterThread.Priority = ThreadPriority.Normal
            StarterThread.Start()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the full job in a fixed order. FTP settings come first so the labels set at the end of
    ''' loadSettingsXML can show them. Main settings follow, then the connection string, which needs
    ''' the decrypted server and credentials. Then all backups, the optional mirror copy, and
    ''' finally email, so the report includes every database.
    ''' </summary>
    Public Sub loadStarter()
        Try
            Call loadFTPSettings()
        Catch ex As Exception
            Call SaveErrorLog("Load FTP Settings Component", "Failed to Load Settings)", ex.Message)
        End Try
        Try
            Call loadSettingsXML()
        Catch ex As Exception
            Call SaveErrorLog("Load Settings XML Component", "Failed to Load Settings)", ex.Message)
            ' loadSettingsXML has already logged the error and closed the form before rethrowing.
            ' Stopping here keeps the backup loop from running with an empty connection string.
            Exit Sub
        End Try
        Try
            Call connstring()
        Catch ex As Exception
            Call SaveErrorLog("Load ConnString Component", "Failed to Load Settings)", ex.Message)
        End Try
        ' Marks this run as a full (non-incremental) backup.
        Me.incremental = False
        Try
            Call backupStarter()
        Catch ex As Exception
            Call SaveErrorLog("Backup Starter Component", "Failed to Start Backup Starter)", ex.Message)
        End Try
        Try
            ' The copy runs after every backup and after CleanUpFolder, so the mirror gets the new
            ' files. Files that were removed locally are not removed from the mirror, because
            ' copying never deletes anything.
            If Me.carbonCopy = True Then
                Call copyDir()
            End If
        Catch

        End Try
        Try
            ' Email comes last, after every database has added its entry to the email log.
            Call sendEmailChecker()
        Catch ex As Exception
            Call SaveErrorLog("Email Checker Component", "Failed to Send Email)", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first element under the settings root. Fields that are stored encrypted go through
    ''' decrypt. Flag fields are given the raw text and rely on implicit string-to-Boolean
    ''' conversion. A value that cannot be converted, or a decrypt failure (decrypt rethrows), ends
    ''' up in the catch. There the error is logged, the form is closed and the exception is
    ''' rethrown, so loadStarter stops.
    ''' </summary>
    Private Sub loadSettingsXML()
        Dim instance As String
        Dim password As String
        Dim encryptPass As String
        Dim login As String
        Try
            Dim mySettingsXML As New Chilkat.Xml
            mySettingsXML.LoadXmlFile(AppDomain.CurrentDomain.BaseDirectory & "\Bin\Config\settings.xml")
            ' The main settings are taken from the root's first child. The mail and FTP blocks are
            ' looked up by tag in their own loaders.
            Dim returnedXmlNode As Chilkat.Xml = mySettingsXML.FirstChild
            instance = returnedXmlNode.GetChildContent("instance")
            Me.datasource = decrypt(instance)
            login = returnedXmlNode.GetChildContent("login")
            Me.userName = decrypt(login)
            password = returnedXmlNode.GetChildContent("password")
            Me.password = decrypt(password)
            ' Text such as "True" or "False" is converted implicitly. Any other text throws and
            ' aborts loading.
            Me.encryption = returnedXmlNode.GetChildContent("encryption")
            encryptPass = returnedXmlNode.GetChildContent("encryptpass")
            Me.encryptPass = decrypt(encryptPass)
            Me.backupDirectory = returnedXmlNode.GetChildContent("backupPath")
            Me.daysToKeepDB = returnedXmlNode.GetChildContent("daystokeepdb")
            Me.daysToKeepLog = returnedXmlNode.GetChildContent("daystokeeplog")
            Me.backupStart = returnedXmlNode.GetChildContent("startfullbackups")
            Me.carbonCopy = returnedXmlNode.GetChildContent("carboncopy")
            Me.backupMoveto = returnedXmlNode.GetChildContent("backupmoveto")
            Me.tempFolder = returnedXmlNode.GetChildContent("tempfolder")
            Me.runIncremental = returnedXmlNode.GetChildContent("incremental")
            Me.useCompression = returnedXmlNode.GetChildContent("compression")
            Me.sendEmail = returnedXmlNode.GetChildContent("sendemail")
            ' Updates the labels only after every field is loaded. ftpEnabled is already known
            ' because loadFTPSettings ran earlier.
            AccessControlConnection()
        Catch ex As Exception
            Call SaveErrorLog("Settings Component", "Failed to Load Settings)", ex.Message)
            AccessControlExit()
            ' Rethrows so the caller's Exit Sub prevents the backups from running.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Called only from sendEmailChecker. If the recipient is empty, email is switched off and the
    ''' method returns before anything is decrypted. Each value is decrypted in its own Try, so one
    ''' bad entry leaves only that field unset while the others still load.
    ''' </summary>
    Public Sub loadMailSettings()
        Try
            Dim appDirectoryPath As String = AppDomain.CurrentDomain.BaseDirectory
            Dim settingsPath As String = appDirectoryPath & "Bin\Config\settings.xml"
            Dim smtpServerText As String
            Dim smtpPassword As String
            Dim smtpUserText As String
            Dim smtpPort As String
            Dim smtpSendto As String
            Dim smtpSSL As String
            Dim settingsXML As New Chilkat.Xml
            settingsXML.LoadXmlFile(settingsPath)
            ' Looks for a mailsettings element directly under the root.
            Dim returnedXmlNode As Chilkat.Xml = settingsXML.GetChildWithTag("mailsettings")
            smtpServerText = returnedXmlNode.GetChildContent("smtpserver")
            smtpPassword = returnedXmlNode.GetChildContent("smtppassword")
            smtpUserText = returnedXmlNode.GetChildContent("smtpusername")
            smtpPort = returnedXmlNode.GetChildContent("smtpport")
            smtpSendto = returnedXmlNode.GetChildContent("smtprecipient")
            ' An empty or missing recipient turns email off for this run.
            If String.IsNullOrEmpty(smtpSendto) Then
                Me.sendEmail = False
                Exit Sub
            End If
            smtpSSL = returnedXmlNode.GetChildContent("smtpssl")
            Try
                Me.smtpSendto = decrypt(smtpSendto)
            Catch
            End Try
            Try
                Me.smtpServer = decrypt(smtpServerText)
            Catch
            End Try
            Try
                Me.smtpPort = decrypt(smtpPort)
            Catch
            End Try
            Try
                Me.smtpUserName = decrypt(smtpUserText)
            Catch
            End Try
            Try
                Me.smtpPassword = decrypt(smtpPassword)
            Catch
            End Try
            Try
                ' The decrypted text is converted implicitly to the Boolean field. If conversion
                ' fails, the field stays at its previous value.
                Me.smtpSSL = decrypt(smtpSSL)
            Catch
            End Try
        Catch ex As Exception
            Call SaveErrorLog("Settings Component", "Failed to Load Settings)", ex.Message)
            ' Any unexpected failure closes the form through the UI thread.
            AccessControlExit()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the ftpsettings block. A missing block or an unreadable enableftp value makes the
    ''' first Try fail, which disables FTP. An empty folder also disables FTP. The outer catch
    ''' swallows every other error, so the fields just keep their defaults.
    ''' </summary>
    Public Sub loadFTPSettings()

        Try
            Dim appDirectoryPath As String = AppDomain.CurrentDomain.BaseDirectory
            Dim settingsPath As String = appDirectoryPath & "Bin\Config\settings.xml"

            Dim ftpServer As String
            Dim ftpPassword As String
            Dim ftpUsername As String
            Dim ftpPort As String
            Dim ftpFolder As String

            Dim settingsXML As New Chilkat.Xml
            settingsXML.LoadXmlFile(settingsPath)

            Dim returnedXmlNode As Chilkat.Xml = settingsXML.GetChildWithTag("ftpsettings")
            Try
                ' The enableftp text is converted implicitly to Boolean. If the ftpsettings node
                ' is missing, the call throws and FTP is disabled.
                Me.ftpEnabled = returnedXmlNode.GetChildContent("enableftp")
            Catch ex As Exception
                Me.ftpEnabled = False
                Exit Sub
            End Try
            ftpServer = returnedXmlNode.GetChildContent("ftpserver")
            ftpPassword = returnedXmlNode.GetChildContent("ftppassword")
            ftpUsername = returnedXmlNode.GetChildContent("ftpusername")
            ftpPort = returnedXmlNode.GetChildContent("ftpport")
            ftpFolder = returnedXmlNode.GetChildContent("ftpfolder")
            ' ftpFolder is the value used to decide that FTP is configured. When it is empty, FTP
            ' is disabled even if enableftp was True.
            If String.IsNullOrEmpty(ftpFolder) Then
                Me.ftpEnabled = False
                Exit Sub
            End If
            Try
                Me.ftpFolder = decrypt(ftpFolder)
            Catch
            End Try
            Try
                Me.ftpServer = decrypt(ftpServer)
            Catch
            End Try
            Try
                Me.ftpPort = decrypt(ftpPort)
            Catch
            End Try
            Try
                Me.ftpUsername = decrypt(ftpUsername)
            Catch
            End Try
            Try
                Me.ftpPassword = decrypt(ftpPassword)
            Catch
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' If called from a worker thread, it runs itself again on the UI thread through Invoke. The
    ''' message box and Close then run on the form's thread. The worker stays blocked until the box
    ''' is dismissed.
    ''' </summary>
    Private Sub AccessControlExit()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf AccessControlExit))

            Else
                RadMessageBox.Show("Failed to Load Settings.")
                Me.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows the loaded settings using the same self-Invoke pattern. The compression label shows as
    ''' enabled when either compression or encryption is on, because both go through zipme.
    ''' </summary>
    Private Sub AccessControlConnection()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf AccessControlConnection))
            Else
                Me.lblServerInfo.Text = datasource
                Me.lblCredentials.Text = Environment.MachineName & "\" & userName

                If Me.sendEmail = True Then
                    Me.lblEmailEnabled.Text = "Email Enabled"
                Else
                    Me.lblEmailEnabled.Text = "Email Disabled"
                End If

                If Me.carbonCopy = True Then
                    Me.lblCarbonEnabled.Text = "Carbon Copy Enabled"
                Else
                    Me.lblCarbonEnabled.Text = "Carbon Copy Disabled"
                End If

                If Me.ftpEnabled = True Then
                    Me.lblFTPEnabled.Text = "FTP Enabled"
                Else
                    Me.lblFTPEnabled.Text = "FTP Disabled"
                End If

                If Me.useCompression = True Or Me.encryption = True Then
                    Me.lblCompress.Text = "Compress Enabled"
                Else
                    Me.lblCompress.Text = "Compress Disabled"
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. onInfoMessage sends it the progress text, and backupscript sends the
    ''' final status.
    ''' </summary>
    Public Sub updateBackupLabel(ByVal status As String)
        Try
            Me.lblBackupProgress.Text = status
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line to the running log without a leading blank line when the log is empty. It
    ''' then moves the caret to the end and scrolls, so the latest message stays visible.
    ''' </summary>
    Public Sub infoUpdateWindow(ByVal status As String)
        Try
            Dim currentText As String
            currentText = Me.tbInfoWindow.Text
            If String.IsNullOrEmpty(currentText) Then
                Me.tbInfoWindow.Text = status
            Else
                Me.tbInfoWindow.Text = Me.tbInfoWindow.Text & vbNewLine & status
            End If
            Me.tbInfoWindow.SelectionStart = Me.tbInfoWindow.Text.Length
            Me.tbInfoWindow.SelectionLength = 0
            Me.tbInfoWindow.ScrollToCaret()
            Me.tbInfoWindow.Focus()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reads dbName at the moment it is invoked, so the database shown is the one currently being
    ''' processed. Turning it off also sets the label to "Finished".
    ''' </summary>
    Public Sub backupGBController(ByVal onOff As Boolean)
        Try
            If onOff = True Then
                Me.lblDbName.Text = dbName
                Me.wbBackup.Enabled = True
                Me.wbBackup.StartWaiting()
                Me.lblBackupProgress.Enabled = True
            Else
                Me.lblDbName.Text = ""
                Me.wbBackup.Enabled = False
                Me.wbBackup.EndWaiting()
                Me.lblBackupProgress.Enabled = False
                Me.lblBackupProgress.Text = "Finished"
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Also starts or stops TimerCompressLabel, which makes the label blink. When stopping, Visible
    ''' is set back to True because the timer may have left the label hidden.
    ''' </summary>
    Public Sub compressGBController(ByVal onOff As Boolean)
        Try
            If onOff = True Then
                Me.lblCompressName.Text = dbName
                Me.wbCompress.Enabled = True
                Me.wbCompress.StartWaiting()
                Me.lblCompressReady.Enabled = True
                Me.TimerCompressLabel.Enabled = True
            Else
                Me.lblCompressName.Text = ""
                Me.wbCompress.Enabled = False
                Me.wbCompress.EndWaiting()
                Me.lblCompressReady.Enabled = False
                Me.lblCompressReady.Text = "Finished"
                Me.TimerCompressLabel.Enabled = False
                Me.lblCompressReady.Visible = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Called through Invoke once all databases are done. It replaces the running log with the
    ''' summary list. Each pass writes the text collected so far plus one entry and a newline. For
    ''' example, entries "A completed succsessfully." and "B failed to completed." give two lines,
    ''' then a closing message.
    ''' </summary>
    Public Sub finalInfoUpdate()
        Try
            tbInfoWindow.Clear()
            Dim tempOutPut As String = ""
            Dim element As Object
            Dim tempDelegate As InfoDelegate
            For Each element In dbResultList
                tbInfoWindow.Text = tempOutPut & element & vbNewLine
                tempOutPut = tbInfoWindow.Text
            Next
            tempDelegate = New InfoDelegate(AddressOf infoUpdateWindow)
            ' This already runs on the UI thread, so Invoke calls infoUpdateWindow directly. The
            ' text ends with a newline, so a blank line comes before the closing message.
            Me.Invoke(tempDelegate, New Object() {"Manual Backup Finished."})
            Me.gbComponents.Visible = False
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Run on the UI thread when an upload starts or stops. TimerFTPLabel is started here and later
    ''' watches the upload thread to turn this display off again.
    ''' </summary>
    Public Sub ftpController(ByVal onOff As Boolean)
        Try
            If onOff = True Then
                Me.lblFTPProgress.Enabled = True
                Me.lblFTPProgress.Text = "Working"
                Me.lblFTPName.Text = "Transfer in Progress"
                Me.wbFTP.Enabled = True
                Me.wbFTP.StartWaiting()
                Me.lblFTPProgress.Enabled = True
                Me.TimerFTPLabel.Enabled = True
            Else
                Me.lblFTPName.Text = ""
                Me.wbFTP.Enabled = False
                Me.wbFTP.EndWaiting()
                Me.lblFTPProgress.Enabled = False
                Me.lblFTPProgress.Text = "Ready"
                Me.TimerFTPLabel.Enabled = False
                Me.lblFTPProgress.Visible = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Encrypts with RC2 in CBC mode and gives the result as hex text. The algorithm, mode, key
    ''' length, padding, IV and key must match decrypt exactly, or values written here cannot be
    ''' read back. If the component fails to unlock, it shows a box and returns False instead of
    ''' text.
    ''' </summary>
    Public Function encrypt(ByVal sourceString As String)
        Try

            Dim crypt As New Chilkat.Crypt2

            Dim success As Boolean
            success = crypt.UnlockComponent("CHILKAT_CRYPT_UNLOCK_CODE")
            If (success = False) Then
                MsgBox("Crypt component unlock failed")
                Return False
            End If

            crypt.CryptAlgorithm = "rc2"
            crypt.CipherMode = "cbc"
            crypt.KeyLength = 128
            crypt.Rc2EffectiveKeyLength = 128
            crypt.PaddingScheme = 0
            crypt.EncodingMode = "hex"

            Dim ivHex As String
            ivHex = "0001020304050607"
            crypt.SetEncodedIV(ivHex, "hex")

            Dim keyHex As String
            keyHex = "000102030405060708090A0B0C0D0E0F101112131415161718191A1B1C1D1E1F"
            crypt.SetEncodedKey(keyHex, "hex")

            Dim encryptedString As String
            encryptedString = crypt.EncryptStringENC(sourceString)
            Return encryptedString
        Catch ex As Exception
            Call SaveErrorLog("Encrypt Component", "Failed Encryption)", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reverses encrypt using the same settings, taking hex text and returning the original string.
    ''' Errors are logged and rethrown. loadSettingsXML relies on this to abort, and the mail and
    ''' FTP loaders wrap each call so one failure does not stop the rest.
    ''' </summary>
    Public Function decrypt(ByVal sourceString As String)
        Try

            Dim crypt As New Chilkat.Crypt2

            Dim success As Boolean
            success = crypt.UnlockComponent("CHILKAT_CRYPT_UNLOCK_CODE")
            If (success = False) Then
                MsgBox("Crypt component unlock failed")
                Return False
            End If

            crypt.CryptAlgorithm = "rc2"
            crypt.CipherMode = "cbc"
            crypt.KeyLength = 128
            crypt.Rc2EffectiveKeyLength = 128

            crypt.PaddingScheme = 0
            crypt.EncodingMode = "hex"

            Dim ivHex As String
            ivHex = "0001020304050607"
            crypt.SetEncodedIV(ivHex, "hex")

            Dim keyHex As String
            keyHex = "000102030405060708090A0B0C0D0E0F101112131415161718191A1B1C1D1E1F"
            crypt.SetEncodedKey(keyHex, "hex")

            Dim plaintext As String
            plaintext = crypt.DecryptStringENC(sourceString)
            Return plaintext
        Catch ex As Exception
            Call SaveErrorLog("Decrypt Component", "Failed Decryption)", ex.Message)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' When email is on, it loads the mail settings and sends the report. When email is off, it
    ''' deletes the email log. SaveEmailLog appends to any existing file, so without this delete,
    ''' entries from runs without email would pile up in the next report.
    ''' </summary>
    Private Sub sendEmailChecker()
        Try
            If Me.sendEmail = True Then
                Call loadMailSettings()
                emailSender()
            Else
                Try
                    Dim appDirectoryPath As String = AppDomain.CurrentDomain.BaseDirectory
                    Dim emailLogPath As String = appDirectoryPath & "Bin\Temp\emailLog.txt"
                    IO.File.Delete(emailLogPath)
                Catch ex As Exception
                    Call SaveErrorLog("Mail Component", "Failed to Purge Email Log)", ex.Message)
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Processes each element under the database.xml root in turn. For each one it decrypts the
    ''' name, makes sure its folder exists, reads the recovery model, then runs backupscript on a
    ''' new thread and joins it. Databases are therefore done one at a time. After the loop it
    ''' prunes old files once for the whole tree, waits for the last upload, and shows the summary.
    ''' </summary>
    Public Sub backupStarter()
        Try
            Dim databaseXML As New Chilkat.Xml
            databaseXML.LoadXmlFile(AppDomain.CurrentDomain.BaseDirectory() & "\Bin\Config\database.xml")
            Dim returnedXmlNode As Chilkat.Xml = databaseXML.FirstChild
            Do Until returnedXmlNode Is Nothing
                ' The previous database's upload reads dbName, the path and the FTP file fields.
                ' It must finish before this iteration overwrites them.
                If doftpnow.IsAlive = True Then doftpnow.Join()
                dbIsSimple = False
                Dim encryptedDbName As String
                encryptedDbName = returnedXmlNode.GetChildContent("name")
                ' A name that fails to decrypt throws to the outer catch. That logs the error and
                ' closes the form, and the remaining databases are skipped.
                dbName = decrypt(encryptedDbName)
                pathforbackup = Me.backupDirectory & "\" & dbName

                Dim dirInfo As DirectoryInfo
                dirInfo = New DirectoryInfo(pathforbackup)
                If (dirInfo.Exists = False) Then
                    ' Create also makes any missing parent folders, including backupDirectory
                    ' itself.
                    dirInfo.Create()
                End If

                Dim recoveryModel As String
                recoveryModel = checkRecoveryMode(dbName)
                ' The value is whatever DATABASEPROPERTYEX returns, for example "SIMPLE", "FULL"
                ' or "BULK_LOGGED". "BULK_LOGGED" or an empty result matches neither branch, so
                ' dbIsSimple stays False and a log backup is attempted.
                If (recoveryModel.Contains("SIMPLE")) Then
                    dbIsSimple = True
                ElseIf (recoveryModel.Contains("FULL")) Then
                    dbIsSimple = False
                End If
                ' A fresh thread is needed because a Thread object can be started only once.
                dobackup = New Thread(AddressOf backupscript)
                Me.dobackup.Start()
                dobackup.Join()
                ' NextSibling returns Nothing after the last database element, which ends the
                ' loop.
                returnedXmlNode = returnedXmlNode.NextSibling
                Thread.Sleep(1000)
            Loop
            ' Pruning runs once after every database, across the whole backup tree.
            Call CleanUpFolder()
        Catch ex As Exception
            Call SaveErrorLog("Backup Starter Component", "Error during load starter)", ex.Message)
            Me.Close()
        End Try
        Try
            If ftpStarted = True Then
                ' Polls IsAlive until the last upload thread ends, so the summary only appears
                ' after the transfers finish.
                Do
                Loop While doftpnow.IsAlive = True
            End If
        Catch
        End Try
        Try
            Dim temp As updateFinalInfo
            temp = AddressOf finalInfoUpdate
            ' Shows the summary on the UI thread.
            Me.Invoke(temp)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Backs up one database, the one named in dbName. It does a full backup to tempFolder and then
    ''' a log backup unless the recovery model is simple. If configured, it compresses and/or
    ''' encrypts into an .esb archive and deletes the raw files. It then moves the outputs into
    ''' pathforbackup and records the result in the email log, history and summary. Finally it
    ''' starts the FTP upload without waiting for it.
    ''' </summary>
    Public Sub backupscript()
        Try
            ' Each database's text log is numbered from 1.
            lineNumber = 1
            Dim work As InfoDelegate
            work = New InfoDelegate(AddressOf infoUpdateWindow)
            Dim workGB As gbBackupDelegate
            workGB = New gbBackupDelegate(AddressOf backupGBController)
            Me.Invoke(work, New Object() {"Backup Started for " & dbName})
            Me.Invoke(workGB, New Object() {True})
            Dim backupTimestamp As String
            ' A month abbreviation, two-digit day, four-digit year, then a 24-hour time to the
            ' second. Names are unique per database as long as runs are at least a second apart.
            backupTimestamp = DateTime.Now.ToString("MMMddyyyy_HHmmss")
            Dim sqlConn As SqlConnection = New SqlConnection(Me.connectionstring)
            Dim cmdFull As New SqlCommand
            ' Zero means no command timeout in ADO.NET. A large backup can take longer than the
            ' default timeout allows.
            cmdFull.CommandTimeout = 0
            Dim cmdTrans As New SqlCommand
            cmdTrans.CommandTimeout = 0
            ' STATS = 10 makes SQL Server send a progress message about every ten percent.
            ' onInfoMessage receives these messages. The database name, file path and backup name
            ' are passed as parameters.
            Dim sqlBackUp As String = "BACKUP DATABASE @dbName TO DISK = @backupFile WITH NOFORMAT, NOINIT, NAME = @backupName, SKIP, NOREWIND, NOUNLOAD, STATS = 10"
            Dim sqlBackupLog As String = "BACKUP LOG @dbName TO DISK = @logFile"
            Me.BackedFileName = dbName & "_" & backupTimestamp & ".bak"
            Me.BackedupLogName = dbName & "_" & backupTimestamp & ".trn"
            Me.BackedFileNameShort = dbName & "_" & backupTimestamp & "_esb"
            ' The first log entry is always number 1. Date parts are not zero-padded, so a time of
            ' 9:05:03 is written as 9:5:3.
            Dim startfullBackupString As String = "Starting Backup..." & vbNewLine & vbNewLine & Me.lineNumber.ToString + ". " + "Database " & dbName & ":" + "   " & "Backup Starting" & " - " & DateTime.Now.Month.ToString & "/" & DateTime.Now.Day.ToString & "/" & DateTime.Now.Year.ToString & " " & DateTime.Now.Hour.ToString & ":" & DateTime.Now.Minute.ToString & ":" & DateTime.Now.Second.ToString
            Dim fstream As StreamWriter
            Try
                ' The StreamWriter replaces any file with the same name. From then on,
                ' SaveTextToFile extends this file by rewriting it.
                fstream = New StreamWriter(Me.pathforbackup & "\" & Me.BackedFileNameShort & ".txt")
                fstream.Write(startfullBackupString)
                fstream.Close()
                Me.lineNumber = Me.lineNumber + 1
            Catch ex As Exception
            End Try
            cmdFull.Connection = sqlConn
            cmdFull.CommandText = sqlBackUp
            cmdFull.Parameters.AddWithValue("@dbName", dbName)
            ' SQL Server opens this path itself, so tempFolder must be reachable by the server
            ' under that path.
            cmdFull.Parameters.AddWithValue("@backupFile", tempFolder & "\" & Me.BackedFileName)
            cmdFull.Parameters.AddWithValue("@backupName", dbName & "-Full Database Backup")
            cmdTrans.Connection = sqlConn
            cmdTrans.CommandText = sqlBackupLog
            cmdTrans.Parameters.AddWithValue("@dbName", dbName)
            cmdTrans.Parameters.AddWithValue("@logFile", tempFolder & "\" & Me.BackedupLogName)
            ' With this setting, errors of severity 16 or lower arrive as InfoMessage events
            ' instead of SqlException. They show up in the window and the text log, and the
            ' SqlException branch below sees only the more severe errors.
            sqlConn.FireInfoMessageEventOnUserErrors = True
            Try

                sqlConn.Open()
                ' The handler is attached before any command runs, so progress messages during
                ' ExecuteNonQuery reach onInfoMessage on this worker thread.
                AddHandler sqlConn.InfoMessage, New System.Data.SqlClient.SqlInfoMessageEventHandler(AddressOf onInfoMessage)
                Call cmdFull.ExecuteNonQuery()
                ' A log backup is not possible under simple recovery, so it is skipped and noted.
                ' No .trn file is produced, so the zip, move and FTP steps find only the .bak.
                If dbIsSimple = True Then
                    Me.Invoke(work, New Object() {"Database is in Simple Recovery Mode, Unable to Backup log file"})
                    Me.SaveTextToFile("Database is in Simple Recovery Mode, Unable to Backup log file. - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                Else
                    Call cmdTrans.ExecuteNonQuery()
                End If
                Me.Invoke(work, New Object() {"Backup Completed Successfully for " & dbName})
                Dim workInfo As backupInfoDelegate
                workInfo = New backupInfoDelegate(AddressOf updateBackupLabel)
                Me.Invoke(workInfo, New Object() {"Backup Completed Successfully."})
                Me.Invoke(workGB, New Object() {False})
                Me.SaveTextToFile("Backup Completed Successfully - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                Dim shortDbName As String = dbName
                ' Long names are trimmed for the summary. A 45-character name becomes its first 40
                ' characters plus "...". A name of exactly 40 characters keeps all 40 but still
                ' gets "..." added.
                If dbName.Length >= 40 Then
                    shortDbName = dbName.Remove(40) + "..."
                End If
                dbResultList.Add(shortDbName + " completed succsessfully.")
                ' All three branches run the same zipme thread. zipme reads the encryption flag
                ' itself, so only the messages differ. Join makes zipSucceeded final before it is
                ' read.
                If Me.useCompression = True Then
                    If Me.encryption = True Then
                        Me.Invoke(work, New Object() {"Compressing and Encrypting .bak files for " & dbName & vbNewLine & "     This process can take upto 50 minutes to complete. "})
                        Me.SaveTextToFile("Starting Compressing and Encrypting process - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                        Me.dozipnow = New Thread(AddressOf zipme)
                        Me.dozipnow.Start()
                        dozipnow.Join()
                        If Me.zipSucceeded = True Then
                            Me.Invoke(work, New Object() {"Compressing and Encrypting Completed Successfully for " & dbName})
                            Me.SaveTextToFile("Compressing and Encrypting Complete - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                            ' The raw .bak and .trn files are deleted only after the archive is
                            ' written. If the archive fails, they stay in tempFolder and
                            ' backupMover moves them instead.
                            Call cleanupbakfiles()
                        End If
                    Else
                        Me.Invoke(work, New Object() {"Compressing .bak files for " & dbName & vbNewLine & "     This process can take upto 50 minutes to complete. "})
                        Me.SaveTextToFile("Starting Compression process - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                        Me.dozipnow = New Thread(AddressOf zipme)
                        Me.dozipnow.Start()
                        dozipnow.Join()
                        If Me.zipSucceeded = True Then
                            Me.Invoke(work, New Object() {"Compressing Completed Successfully for " & dbName})
                            Me.SaveTextToFile("Compression Complete - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                            Call cleanupbakfiles()
                        End If
                    End If
                ElseIf (Me.encryption = True) Then
                    Me.Invoke(work, New Object() {"Encrypting .bak files for " & dbName & vbNewLine & "     This process can take upto 50 minutes to complete. "})
                    Me.SaveTextToFile("Starting Encrypting process - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                    Me.dozipnow = New Thread(AddressOf zipme)
                    Me.dozipnow.Start()
                    dozipnow.Join()
                    threadCount = threadCount + 1
                    If Me.zipSucceeded = True Then
                        Me.Invoke(work, New Object() {"Encryption Completed Successfully for " & dbName})
                        Me.SaveTextToFile("Encrypting Complete - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                        Call cleanupbakfiles()
                    End If
                End If
                Me.Invoke(work, New Object() {"Starting folder cleanup for " & dbName})
                Me.SaveTextToFile("Starting folder clean up - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                ' The connection is closed before the files are moved. The Finally block closes it
                ' again, which has no further effect.
                sqlConn.Close()
                ' The move runs on its own thread but is joined, so the files are in pathforbackup
                ' before history and FTP refer to them.
                Me.domovenow = New Thread(AddressOf backupMover)
                Me.domovenow.Start()
                Me.domovenow.Join()
                SaveEmailLog(dbName, False, True)
                Me.Invoke(work, New Object() {"Backup completed successfully for " & dbName})
                SaveHistory(dbName, True, "Full Backup", "Backup completed successfully")
                ' With compression or encryption on, one .esb file is uploaded. Otherwise the .bak
                ' and .trn are uploaded separately. The upload runs as a background thread, so it
                ' does not keep the process alive, and the next database's iteration joins it.
                If Me.ftpEnabled = True Then
                    Me.ftpStarted = True
                    If Me.useCompression = True Or Me.encryption = True Then
                        Me.ftpFileToSend = Me.pathforbackup & "\" & Me.BackedFileNameShort & ".esb"
                        Me.ftpRemoteFilename = Me.BackedFileNameShort & ".esb"
                        Me.ftpFileToSend2 = Nothing
                        Me.ftpRemoteFilename2 = Nothing
                    Else
                        Me.ftpFileToSend = Me.pathforbackup & "\" & Me.BackedFileName
                        Me.ftpRemoteFilename = Me.BackedFileName
                        Me.ftpFileToSend2 = Me.pathforbackup & "\" & Me.BackedupLogName
                        Me.ftpRemoteFilename2 = Me.BackedupLogName
                    End If
                    Me.doftpnow = New Thread(AddressOf ftpUploader)
                    Me.doftpnow.IsBackground = True
                    Me.doftpnow.Start()
                End If
                ' Two blank lines separate one database's messages from the next.
                Me.Invoke(work, New Object() {vbNewLine})
                Me.Invoke(work, New Object() {vbNewLine})
            Catch sqlEx As SqlException
                sqlConn.Close()
                Me.SaveTextToFile("Backup Script Done - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                SaveTextToFile(sqlEx.Message & " ")
                SaveEmailLog(dbName, False, False)
                SaveHistory(dbName, False, "Full Backup", sqlEx.Message)
                Dim shortDbName As String = dbName
                If dbName.Length >= 40 Then
                    shortDbName = dbName.Remove(40) + "..."
                End If
                dbResultList.Add(shortDbName + " failed to completed.")
                Me.Invoke(workGB, New Object() {False})
                Me.Invoke(work, New Object() {vbNewLine})
                Me.Invoke(work, New Object() {vbNewLine})
            Finally
                sqlConn.Close()
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves each possible output from tempFolder to the database folder if it exists. Which files
    ''' exist depends on the earlier steps: only the .esb after a successful archive, otherwise the
    ''' .bak plus the .trn unless the recovery model is simple. Each move has its own Try, so one
    ''' failure is logged without stopping the others.
    ''' </summary>
    Public Sub backupMover()
        Try
            Dim tempEsbFile As String = Me.tempFolder & "\" & Me.BackedFileNameShort & ".esb"
            Dim backupEsbFile As String = Me.pathforbackup & "\" & Me.BackedFileNameShort & ".esb"
            Dim tempBakFile As String = Me.tempFolder & "\" & Me.BackedFileName
            Dim backupBakFile As String = Me.pathforbackup & "\" & Me.BackedFileName
            Dim tempTrnFile As String = Me.tempFolder & "\" & Me.BackedupLogName
            Dim backupTrnFile As String = Me.pathforbackup & "\" & Me.BackedupLogName
            If IO.File.Exists(tempEsbFile) Then
                Try
                    ' File.Move throws if the destination already exists or the source is locked.
                    ' Either case is logged here.
                    IO.File.Move(tempEsbFile, backupEsbFile)
                Catch ex As Exception
                    Call SaveErrorLog("File Mover Component", "Failed to move Backups from temp directory to backup directory", ex.Message)
                End Try
            End If
            If IO.File.Exists(tempBakFile) Then
                Try
                    IO.File.Move(tempBakFile, backupBakFile)
                Catch ex As Exception
                    Call SaveErrorLog("File Mover Component", "Failed to move Backups from temp directory to backup directory", ex.Message)
                End Try

            End If
            If IO.File.Exists(tempTrnFile) Then
                Try
                    IO.File.Move(tempTrnFile, backupTrnFile)
                Catch ex As Exception
                    Call SaveErrorLog("File Mover Component", "Failed to move Backups from temp directory to backup directory", ex.Message)
                End Try

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection with the same connection string and returns the last value read,
    ''' such as "FULL". For a database name the server does not know, the property is NULL and the
    ''' result is an empty string. A connection failure returns an empty string from the outer
    ''' catch.
    ''' </summary>
    Public Function checkRecoveryMode(ByVal checkdbName As String)
        Try
            Dim sqlRecovery As String
            sqlRecovery = "SELECT DATABASEPROPERTYEX(@dbName,'Recovery')"
            Dim sqlConn As New SqlConnection()
            Dim command As New SqlCommand
            sqlConn.ConnectionString = Me.connectionstring
            sqlConn.Open()
            command.Connection = sqlConn
            command.CommandText = sqlRecovery
            command.Parameters.AddWithValue("@dbName", checkdbName)
            Try
                Dim reader As SqlDataReader
                Dim recoveryModel As String = ""
                reader = command.ExecuteReader()
                Do While reader.Read()
                    recoveryModel = reader.Item(0).ToString()
                Loop
                sqlConn.Close()
                Return recoveryModel
            Catch ex As Exception
                sqlConn.Close()
                Return False
            End Try
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs on the thread that executes the backup command. Messages that contain "percent", such
    ''' as the STATS progress lines, update both the progress label and the log window. Other
    ''' messages go only to the window. Every message is also added to the database's text log.
    ''' </summary>
    Private Sub onInfoMessage(ByVal sender As Object, ByVal e As SqlInfoMessageEventArgs)
        Try
            If e.Message.Contains("percent") Then
                Dim infoUpdate As backupInfoDelegate
                infoUpdate = New backupInfoDelegate(AddressOf updateBackupLabel)
                Me.Invoke(infoUpdate, New Object() {e.Message})
                Dim info As InfoDelegate
                info = New InfoDelegate(AddressOf infoUpdateWindow)
                Me.Invoke(info, New Object() {e.Message})
            Else
                Dim info As InfoDelegate
                info = New InfoDelegate(AddressOf infoUpdateWindow)
                Me.Invoke(info, New Object() {e.Message})
            End If
            Call SaveTextToFile(e.Message)

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Adds one numbered entry by reading the whole log and writing it back with the new text.
    ''' Entries are separated by two newlines. For example, with lineNumber 3, "Backup Completed" is
    ''' appended as "3. Backup Completed" and lineNumber becomes 4. The file is chosen from the
    ''' current pathforbackup and BackedFileNameShort, so calls made after the loop go to the last
    ''' database's log.
    ''' </summary>
    Public Function SaveTextToFile(ByVal strData As String) As Boolean
        Try
            Dim objReader As StreamReader
            Dim currentText As String
            currentText = ""
            Try
                ' If the log does not exist yet, the read fails quietly and the file is recreated
                ' holding only the new entry.
                objReader = New StreamReader(Me.pathforbackup & "\" & Me.BackedFileNameShort & ".txt")
                currentText = objReader.ReadToEnd()
                objReader.Close()
            Catch ex As Exception
            End Try
            Dim objWriter As StreamWriter
            Try
                objWriter = New StreamWriter(Me.pathforbackup & "\" & Me.BackedFileNameShort & ".txt")
                objWriter.Write(currentText & vbNewLine & vbNewLine & Me.lineNumber.ToString + ". " + strData)
                objWriter.Close()
                Me.lineNumber = Me.lineNumber + 1
            Catch ex As Exception
            End Try
            Return False
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Adds a block to Bin\Temp\emailLog.txt with the database name, backup type and outcome,
    ''' stamped with the current time. The first block in a new file has no leading blank lines, and
    ''' later blocks are preceded by two newlines. emailSender sends this file as the report body.
    ''' </summary>
    Private Function SaveEmailLog(ByVal dbName As String, ByVal incremental As Boolean, ByVal success As Boolean) As Boolean
        Try
            Dim appDirectoryPath As String = AppDomain.CurrentDomain.BaseDirectory
            Dim emailLogPath As String = appDirectoryPath & "Bin\Temp\emailLog.txt"
            Dim emailLogFile As New IO.FileInfo(emailLogPath)
            If emailLogFile.Exists Then
                Dim objReader As StreamReader
                Dim currentText As String
                currentText = ""
                Try
                    objReader = New StreamReader(emailLogPath)
                    currentText = objReader.ReadToEnd()
                    objReader.Close()
                Catch ex As Exception
                End Try
                Dim objWriter As StreamWriter
                Try
                    objWriter = New StreamWriter(emailLogPath)
                    If incremental = True Then
                        If success = True Then
                            objWriter.Write(currentText & vbNewLine & vbNewLine)
                            objWriter.Write(dbName & vbNewLine & "Incremental Backup" & vbNewLine & "Completed without erros at " & Now)
                        Else
                            objWriter.Write(currentText & vbNewLine & vbNewLine)
                            objWriter.Write(dbName & vbNewLine & "Incremental Backup" & vbNewLine & "FAILED to complete at " & Now)
                        End If
                    Else
                        If success = True Then
                            objWriter.Write(currentText & vbNewLine & vbNewLine)
                            objWriter.Write(dbName & vbNewLine & "Full Backup" & vbNewLine & "Completed without erros at " & Now)
                        Else
                            objWriter.Write(currentText & vbNewLine & vbNewLine)
                            objWriter.Write(dbName & vbNewLine & "Full Backup" & vbNewLine & "FAILED to complete at " & Now)
                        End If
                    End If
                    objWriter.Close()
                Catch ex As Exception
                End Try
            End If
            ' FileInfo caches its state on the first Exists check, so this still returns the
            ' earlier answer even after the file was written above. Exactly one of the two
            ' branches runs.
            If Not emailLogFile.Exists Then
                Dim objWriter As New StreamWriter(emailLogPath)
                If incremental = True Then
                    If success = True Then
                        objWriter.Write(dbName & vbNewLine & "Incremental Backup" & vbNewLine & "Completed without erros at " & Now)
                    Else
                        objWriter.Write(dbName & vbNewLine & "Incremental Backup" & vbNewLine & "FAILED to complete at " & Now)
                    End If
                Else
                    If success = True Then
                        objWriter.Write(dbName & vbNewLine & "Full Backup" & vbNewLine & "Completed without erros at " & Now)
                    Else
                        objWriter.Write(dbName & vbNewLine & "Full Backup" & vbNewLine & "FAILED to complete at " & Now)
                    End If
                End If
                objWriter.Close()
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Adds an error element to Bin\Logs\errorLog.xml, with the current time as its content and
    ''' four child values. If the file is missing, it starts a new document with an errorlog root.
    ''' All errors are swallowed, because callers invoke this from inside their own catch blocks.
    ''' </summary>
    Private Function SaveErrorLog(ByVal errorComponent As String, ByVal errorText As String, ByVal detailedError As String) As Boolean
        Try
            Dim appDirectoryPath As String = AppDomain.CurrentDomain.BaseDirectory
            Dim errorLogPath As String = appDirectoryPath & "Bin\Logs\errorLog.xml"
            Dim errorLogFile As New IO.FileInfo(errorLogPath)
            If errorLogFile.Exists Then
                Try
                    Dim mySettingsXML As New Chilkat.Xml
                    mySettingsXML.LoadXmlFile(errorLogPath)
                    ' NewChild adds the element directly under the loaded root, so SaveXml writes
                    ' the whole existing document plus the new entry.
                    Dim returnedXmlNode As Chilkat.Xml = mySettingsXML.NewChild("error", Now)
                    returnedXmlNode.NewChild2("component", errorComponent)
                    returnedXmlNode.NewChild2("message", errorText)
                    returnedXmlNode.NewChild2("errortime", Now)
                    returnedXmlNode.NewChild2("detailederror", detailedError)
                    mySettingsXML.SaveXml(errorLogPath)
                Catch
                End Try
            End If
            If Not errorLogFile.Exists Then
                Try
                    Dim mySettingsXML As New Chilkat.Xml
                    mySettingsXML.Tag = "errorlog"
                    ' The variable now points at the new child element.
                    mySettingsXML = mySettingsXML.NewChild("error", Now)
                    mySettingsXML.NewChild2("component", errorComponent)
                    mySettingsXML.NewChild2("message", errorText)
                    mySettingsXML.NewChild2("errortime", Now)
                    mySettingsXML.NewChild2("detailederror", detailedError)
                    ' GetRoot2 moves the reference back to the root before saving, so the whole
                    ' document is written, not just the child.
                    mySettingsXML.GetRoot2()
                    mySettingsXML.Encoding = "iso-8859-1"
                    mySettingsXML.SaveXml(errorLogPath)
                Catch
                End Try
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Uses SQL authentication against the master database. BACKUP and DATABASEPROPERTYEX can then
    ''' reach every configured database by name from a single catalog.
    ''' </summary>
    Public Sub connstring()
        Try
            Me.connectionstring = "Data Source= " & datasource & ";Initial Catalog=Master" & ";User ID=" & userName & ";Password=" & password & ""
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Connects to the database currently in dbName, using the fixed login written in this
    ''' connection string rather than the configured credentials. It marks the full-backup row of
    ''' the Script Task table as run now with result 0. SQL errors only close the connection.
    ''' </summary>
    Public Sub updateSQLlog()
        Try
            Dim varSqlConection As String = "Data Source= " & datasource & ";Initial Catalog=" & dbName & ";User ID=sa;Password=SA_PASSWORD_PLACEHOLDER"
            Dim sqlCommandString As String = "update dbo.[Script Task] set [Last Run Result]='0', [Last Run Exception]= NULL, [Last Run Date]=GETDATE(), [Current Status]='0'where [Script Name] ='task-database-backup-full'"
            Dim sqlConn As SqlConnection = New SqlConnection(varSqlConection)
            Dim command As New SqlCommand()

            command.Connection = sqlConn
            command.CommandText = sqlCommandString
            Try
                sqlConn.Open()
                command.ExecuteNonQuery()
            Catch sqlEx As SqlException
                sqlConn.Close()
            Finally
                sqlConn.Close()
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same as updateSQLlog, but for the incremental backup row.
    ''' </summary>
    Public Sub updateSQLlogIncremental()
        Try
            Dim varSqlConection As String = "Data Source= " & datasource & ";Initial Catalog=" & dbName & ";User ID=sa;Password=SA_PASSWORD_PLACEHOLDER"
            Dim sqlCommandString As String = "update dbo.[Script Task] set [Last Run Result]='0', [Last Run Exception]= NULL, [Last Run Date]=GETDATE(), [Current Status]='0'where [Script Name] ='task-database-backup-incremental'"
            Dim sqlConn As SqlConnection = New SqlConnection(varSqlConection)
            Dim command As New SqlCommand()

            command.Connection = sqlConn
            command.CommandText = sqlCommandString
            Try
                sqlConn.Open()
                command.ExecuteNonQuery()
            Catch sqlEx As SqlException
                sqlConn.Close()
            Finally
                sqlConn.Close()
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Walks the whole backup directory tree and deletes files older than the retention settings,
    ''' judged by creation time. Files are grouped by substrings of the full path. Paths that
    ''' contain "esb.txt" (the per-run logs) use daysToKeepLog. Paths that contain ".bak", ".trn" or
    ''' ".esb" use daysToKeepDB. The log check comes first.
    ''' </summary>
    Public Sub CleanUpFolder()
        Try
            Dim dirTree As Chilkat.DirTree
            dirTree = New Chilkat.DirTree
            dirTree.BaseDir = Me.backupDirectory
            dirTree.Recurse = True
            Dim success As Boolean
            success = dirTree.BeginIterate()
            If (success <> True) Then Exit Sub
            Do While (dirTree.DoneIterating <> True)
                If (dirTree.IsDirectory <> True) Then
                    If (dirTree.FullUncPath.Contains("esb.txt")) Then
                        Try
                            Dim delFileInfo As IO.FileInfo
                            delFileInfo = New IO.FileInfo(dirTree.FullPath)
                            ' The cutoff is midnight today minus the retention. With a value of
                            ' "7", a log created on any earlier day than that is deleted.
                            If (delFileInfo.CreationTime < Today.AddDays(-Me.daysToKeepLog)) Then
                                delFileInfo.Delete()
                            End If
                        Catch ex As Exception
                        End Try
                    ElseIf (dirTree.FullUncPath.Contains(".bak")) Then
                        Try
                            Dim delFileInfo As IO.FileInfo
                            delFileInfo = New IO.FileInfo(dirTree.FullPath)
                            If (delFileInfo.CreationTime < Today.AddDays(-Me.daysToKeepDB)) Then
                                delFileInfo.Delete()
                            End If
                        Catch ex As Exception
                        End Try
                    ElseIf (dirTree.FullUncPath.Contains(".trn")) Then
                        Try
                            Dim delFileInfo As IO.FileInfo
                            delFileInfo = New IO.FileInfo(dirTree.FullPath)
                            If (delFileInfo.CreationTime < Today.AddDays(-Me.daysToKeepDB)) Then
                                delFileInfo.Delete()
                            End If
                        Catch ex As Exception
                        End Try
                    ElseIf (dirTree.FullUncPath.Contains(".esb")) Then
                        Try
                            Dim delFileInfo As IO.FileInfo
                            delFileInfo = New IO.FileInfo(dirTree.FullPath)
                            If (delFileInfo.CreationTime < Today.AddDays(-Me.daysToKeepDB)) Then
                                delFileInfo.Delete()
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
                success = dirTree.AdvancePosition()
                ' Stops if advancing fails before the iteration reports that it is finished.
                If (success <> True AndAlso dirTree.DoneIterating <> True) Then Exit Sub
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes files in one folder, without recursion, whose names match the pattern and whose
    ''' creation time is before midnight today minus OlderThanDays. With the default of 1, anything
    ''' created before yesterday is removed.
    ''' </summary>
    Public Function DeleteOldFiles(ByVal sPath As String, Optional ByVal sPattern As String = "*.*", Optional ByVal OlderThanDays As Integer = 1) As Integer
        Dim sFile As String, _
        filInfo As IO.FileInfo, _
        sFiles() As String

        Try
            sFiles = IO.Directory.GetFiles(sPath, sPattern)
            Try
                '/ Iterate through the files that match the pattern held in sPattern.
                For Each sFile In sFiles
                    '/ Create a new FileInfo object and delete the file
                    '/ if it the creation date is older than x days.
                    filInfo = New IO.FileInfo(sFile)
                    If filInfo.CreationTime < Today.AddDays(-OlderThanDays) Then
                        filInfo.Delete()
                    End If
                Next
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Builds tempFolder\&lt;short name&gt;.esb from the .bak and .trn. When encryption is on, it
    ''' sets the zip encryption mode, a 256-bit key length and the password from settings.
    ''' zipSucceeded becomes True only after the archive is written and closed. Finally always turns
    ''' the compress display off, so it stops even after an early Exit Sub.
    ''' </summary>
    Public Sub zipme()
        Try
            Me.zipSucceeded = False
            Dim compressOn As gbCompressDelegate
            compressOn = New gbCompressDelegate(AddressOf compressGBController)
            Me.Invoke(compressOn, New Object() {True})
            Dim zip As New Chilkat.Zip()
            Dim success As Boolean
            success = zip.UnlockComponent("CHILKAT_ZIP_UNLOCK_CODE")
            If Not success Then
                SaveErrorLog("Compress/Encrypt Component", "Failed to unlock component", zip.LastErrorText)
                Me.Invoke(compressOn, New Object() {False})
                Exit Sub
            End If
            ' NewZip only starts an archive in memory. Nothing is written to disk until
            ' WriteZipAndClose.
            success = zip.NewZip(Me.tempFolder & "\" & Me.BackedFileNameShort & ".esb")
            If Not success Then
                SaveErrorLog("Compress/Encrypt Component", "Failed to create compress/encrypt file", zip.LastErrorText)
                Me.Invoke(compressOn, New Object() {False})
                Exit Sub
            End If
            If (Me.encryption = True) Then
                zip.Encryption = 4
                zip.EncryptKeyLength = 256
                zip.SetPassword(Me.encryptPass)
            End If
            ' The second argument asks AppendFiles to recurse. Here it is given single file paths.
            zip.AppendFiles(Me.tempFolder & "/" & Me.BackedFileName, True)
            zip.AppendFiles(Me.tempFolder & "/" & Me.BackedupLogName, True)
            success = zip.WriteZipAndClose()
            If Not success Then
                SaveErrorLog("Compress/Encrypt Component", "Failed to run compress or encrypt", zip.LastErrorText)
                Me.Invoke(compressOn, New Object() {False})
                Exit Sub
            End If
            Me.zipSucceeded = True
            Me.Invoke(compressOn, New Object() {False})
        Catch ex As Exception
            Dim compressOff As gbCompressDelegate
            compressOff = New gbCompressDelegate(AddressOf compressGBController)
            Me.Invoke(compressOff, New Object() {False})
        Finally
            Dim compressOffFinally As gbCompressDelegate
            compressOffFinally = New gbCompressDelegate(AddressOf compressGBController)
            Me.Invoke(compressOffFinally, New Object() {False})
        End Try
    End Sub

    ''' <summary>
    ''' Removes the raw backups from tempFolder once they are inside the archive, so backupMover
    ''' then finds only the .esb. A missing file is skipped.
    ''' </summary>
    Public Sub cleanupbakfiles()
        Try
            Dim tempBakFile As String = Me.tempFolder & "\" & Me.BackedFileName
            Dim tempTrnFile As String = Me.tempFolder & "\" & Me.BackedupLogName
            If IO.File.Exists(tempBakFile) Then
                IO.File.Delete(tempBakFile)
            End If
            If IO.File.Exists(tempTrnFile) Then
                IO.File.Delete(tempTrnFile)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compares only the time of day, inclusive at both ends. A window that crosses midnight, such
    ''' as a 22:00 start and a 06:00 end, never returns True, since no time is both at least 22:00
    ''' and at most 06:00.
    ''' </summary>
    Public Function IsDayTime(ByVal startTime As DateTime, ByVal endTime As DateTime) As Boolean
        Try
            Return (Now.TimeOfDay >= startTime.TimeOfDay) AndAlso _
            (Now.TimeOfDay <= endTime.TimeOfDay)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Copies a folder tree recursively and overwrites existing files. Any exception, including a
    ''' missing source, ends this call with False. A recursive call that fails returns its own
    ''' False, which is not checked, so copying carries on with the next entry.
    ''' </summary>
    Public Function CopyDirectory(ByVal Src As String, ByVal Dest As String, Optional ByVal bQuiet As Boolean = True) As Boolean
        Try
            'Make sure the Source exist.
            If Not System.IO.Directory.Exists(Src) Then
                Throw New System.IO.DirectoryNotFoundException("The directory " & Src & " does not exists")
            End If

            Dim i, z() As String
            'Add end separator
            If Dest.Substring(Dest.Length - 1, 1) <> System.IO.Path.DirectorySeparatorChar Then Dest &= System.IO.Path.DirectorySeparatorChar
            'Create tthe detination folder if not exists.
            If Not System.IO.Directory.Exists(Dest) Then System.IO.Directory.CreateDirectory(Dest)

            'Loop the directory
            z = System.IO.Directory.GetFileSystemEntries(Src)
            For Each i In z
                If System.IO.Directory.Exists(i) Then 'This is a folder loop again.
                    CopyDirectory(i, Dest & System.IO.Path.GetFileName(i), True)
                Else 'This is a file just copy it to the new location.
                    System.IO.File.Copy(i, Dest & System.IO.Path.GetFileName(i), True)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the whole backup directory to backupMoveto. Success or failure is written to the
    ''' last database's text log, with the date captured when the form was created followed by the
    ''' current time.
    ''' </summary>
    Private Sub copyDir()
        Try
            Dim copyresult As Boolean
            copyresult = CopyDirectory(Me.backupDirectory, Me.backupMoveto)
            If copyresult Then
                Me.SaveTextToFile("Finished Cloning Backup Folder - " + Me.currentTime.Date.ToString + "  " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
            Else
                Me.SaveTextToFile("Cloning Backup Folder FAILED - " + Me.currentTime.Date.ToString + "  " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the report from the machine name, the OS and the email log, then sends it over SMTP.
    ''' If the log cannot be read, nothing is sent. The log is deleted only after both the send and
    ''' the connection close succeed. After any failure it is kept, and the next run's entries are
    ''' added to it.
    ''' </summary>
    Public Sub emailSender()
        Try
            Dim emailBody As String = "Daily Backup report from: " + Environment.MachineName
            emailBody = emailBody + vbNewLine & "OS: " + Environment.OSVersion.ToString + vbNewLine & vbNewLine & "Status Report" & vbNewLine & vbNewLine
            Dim appDirectoryPath As String = AppDomain.CurrentDomain.BaseDirectory
            Dim emailLogPath As String = appDirectoryPath & "Bin\Temp\emailLog.txt"
            Dim readEmailLog As StreamReader
            Try
                Try
                    readEmailLog = New StreamReader(emailLogPath)
                    emailBody = emailBody + readEmailLog.ReadToEnd()
                    readEmailLog.Close()
                Catch ex As Exception
                    Exit Sub
                End Try
            Catch ex As Exception
                Exit Sub
            End Try
            Dim mailman As New Chilkat.MailMan()
            Dim email As Chilkat.Email
            Dim success As Boolean
            success = mailman.UnlockComponent("CHILKAT_MAIL_UNLOCK_CODE")
            If Not success Then
                SaveErrorLog("Mail Component", "Component unlock failed", mailman.LastErrorText)
                Me.SaveTextToFile("Email Log Send Failed (error: component unlock error) - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                Exit Sub
            End If
            ' Set the SMTP server.
            mailman.SmtpHost = Me.smtpServer
            ' The port text is converted implicitly to the numeric property.
            mailman.SmtpPort = Me.smtpPort
            ' Credentials are set only when SSL is on. Without SSL, the message is sent without a
            ' login.
            If (Me.smtpSSL = True) Then
                mailman.SmtpSsl = True
                mailman.SmtpUsername = Me.smtpUserName
                mailman.SmtpPassword = Me.smtpPassword
            End If
            email = New Chilkat.Email()
            email.Subject = "Express SQL Backup Report - " + Environment.MachineName
            email.Body = emailBody
            email.From = "Express SQL Backup <support@backup-vendor.example>"
            email.AddTo("Express SQL Backup", Me.smtpSendto)
            ' Call SMTP.
            success = mailman.SendEmail(email)

            If Not success Then
                SaveErrorLog("Mail Component", "Email Log Send Failed (error: send failure)", mailman.LastErrorText)
                Me.SaveTextToFile("Email Log Send Failed (error: send failure) - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                Exit Sub
            End If
            success = mailman.CloseSmtpConnection()
            If Not success Then
                SaveErrorLog("Mail Component", "Failed to close SMTP connection", mailman.LastErrorText)
                Me.SaveTextToFile("Email Log Send Failed (error: smtp close connection failure) - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                Exit Sub
            Else
                Me.SaveTextToFile("Email Log Sent Successfully - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                Try
                    IO.File.Delete(emailLogPath)
                    Me.SaveTextToFile("Purged Email Log - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                Catch ex As Exception
                    Call SaveErrorLog("Mail Component", "Failed to Purge Email Log)", ex.Message)
                    Me.SaveTextToFile("Unable Purge Email Log - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
                End Try
            End If
        Catch ex As Exception
            Call SaveErrorLog("Email Component", "Error in Email Component ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a backupcomplete element to Bin\Logs\History.xml with the database, status, type,
    ''' detail and the path of its text log. If the file is missing, it creates a new document with
    ''' a backup root. The backupday value is written as year, month, day without padding, for
    ''' example "2024, 3, 7".
    ''' </summary>
    Private Function SaveHistory(ByVal dbName As String, ByVal dbStatus As Boolean, ByVal backupType As String, ByVal details As String) As Boolean
        Dim time As DateTime = Now
        Dim appDirectoryPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim historyLogPath As String = appDirectoryPath & "Bin\Logs\History.xml"
        Dim historyLogFile As New IO.FileInfo(historyLogPath)
        If historyLogFile.Exists Then
            Try
                Dim mySettingsXML As New Chilkat.Xml
                mySettingsXML.LoadXmlFile(historyLogPath)
                Dim returnedXmlNode As Chilkat.Xml = mySettingsXML.NewChild("backupcomplete", Now)
                returnedXmlNode.NewChild2("dbname", dbName)
                returnedXmlNode.NewChild2("dbstatus", dbStatus)
                returnedXmlNode.NewChild2("backupday", time.Year & ", " & time.Month & ", " & time.Day)
                returnedXmlNode.NewChild2("backuptime", Now)
                returnedXmlNode.NewChild2("backuptype", backupType)
                returnedXmlNode.NewChild2("detail", details)
                returnedXmlNode.NewChild2("logfile", Me.pathforbackup & "\" & Me.BackedFileNameShort & ".txt")
                mySettingsXML.SaveXml(historyLogPath)
            Catch ex As Exception
            End Try
        End If
        ' FileInfo caches its state on the first Exists check, so only one of the two branches
        ' runs per call.
        If Not historyLogFile.Exists Then
            Try
                Dim mySettingsXML As New Chilkat.Xml
                mySettingsXML.Tag = "backup"
                mySettingsXML = mySettingsXML.NewChild("backupcomplete", Now)
                mySettingsXML.NewChild2("dbname", dbName)
                mySettingsXML.NewChild2("dbstatus", dbStatus)
                mySettingsXML.NewChild2("backupday", time.Year & ", " & time.Month & ", " & time.Day)
                mySettingsXML.NewChild2("backuptime", Now)
                mySettingsXML.NewChild2("backuptype", backupType)
                mySettingsXML.NewChild2("detail", details)
                mySettingsXML.NewChild2("logfile", Me.pathforbackup & "\" & Me.BackedFileNameShort & ".txt")
                ' Moves the reference back to the root so the whole new document is saved.
                mySettingsXML.GetRoot2()
                mySettingsXML.Encoding = "iso-8859-1"
                mySettingsXML.SaveXml(historyLogPath)
            Catch
            End Try
        End If
    End Function

    ''' <summary>
    ''' Runs as a background thread and uses the file and server fields set by backupscript. It
    ''' uploads the first file and then the second if one is set, disconnecting and logging on any
    ''' failure. It never turns the FTP display off itself; TimerFTPLabel does that once this thread
    ''' has ended.
    ''' </summary>
    Private Sub ftpUploader()
        Try
            ' This entry is written before the connection is opened.
            Me.SaveTextToFile("File Transfered to FTP Server - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
            Dim work As gbFTPDelegate
            work = New gbFTPDelegate(AddressOf ftpController)
            Me.Invoke(work, New Object() {True})
            Dim ftp As New Chilkat.Ftp2()
            Dim success As Boolean
            success = ftp.UnlockComponent("CHILKAT_FTP_UNLOCK_CODE")
            If success = False Then
                SaveErrorLog("FTP Component", "Component unlock failed", ftp.LastErrorText)
                Exit Sub
            End If
            ftp.Hostname = Me.ftpServer
            ftp.Username = Me.ftpUsername
            ftp.Password = Me.ftpPassword
            ' The port text is converted implicitly to the numeric property.
            ftp.Port = Me.ftpPort
            success = ftp.Connect()
            If success = False Then
                SaveErrorLog("FTP Component", "Connect and Login failed", ftp.LastErrorText)
                Exit Sub
            End If
            success = ftp.ChangeRemoteDir(Me.ftpFolder)
            If success = False Then
                SaveErrorLog("FTP Component", "Navigate to Remote Folder failed", ftp.LastErrorText)
                ftp.Disconnect()
                Exit Sub
            End If
            Try
                success = ftp.PutFile(Me.ftpFileToSend, Me.ftpRemoteFilename)
                If success = False Then
                    SaveErrorLog("FTP Component", "Transfer failed", ftp.LastErrorText)
                    ftp.Disconnect()
                    Exit Sub
                End If
            Catch ex As Exception

            End Try
            Try
                ' The second file is empty when the upload is a single .esb archive.
                If String.IsNullOrEmpty(ftpFileToSend2) Then

                Else
                    success = ftp.PutFile(Me.ftpFileToSend2, Me.ftpRemoteFilename2)
                    If success = False Then
                        SaveErrorLog("FTP Component", "Transfer failed", ftp.LastErrorText)
                        ftp.Disconnect()
                        Exit Sub
                    End If
                End If
            Catch ex As Exception

            End Try
            ftp.Disconnect()
            Me.SaveTextToFile("Finished FTP Transfer - " + DateTime.Now.Month.ToString + "/" + DateTime.Now.Day.ToString + "/" + DateTime.Now.Year.ToString + " " + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each tick toggles visibility, so the label blinks while compression runs.
    ''' compressGBController stops the timer and makes the label visible again.
    ''' </summary>
    Private Sub TimerCompressLabel_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerCompressLabel.Tick
        Try
            If Me.lblCompressReady.Visible = True Then
                Me.lblCompressReady.Visible = False
                Me.lblCompressReady.Text = "Working....."
            Else
                Me.lblCompressReady.Visible = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and polls the upload thread. While it is alive, the label blinks. Once
    ''' it has ended, the label is reset and ftpController turns the display off. The Invoke there
    ''' runs directly, since this code is already on the form's thread.
    ''' </summary>
    Private Sub TimerFTPLabel_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerFTPLabel.Tick
        Try
            If doftpnow.IsAlive = True Then
                If Me.lblFTPProgress.Visible = True Then
                    Me.lblFTPProgress.Enabled = True
                    Me.lblFTPProgress.Visible = False
                    Me.lblFTPProgress.Text = "Working....."
                Else
                    Me.lblFTPProgress.Visible = True
                End If
            Else
                Me.lblFTPProgress.Enabled = False
                Me.TimerFTPLabel.Enabled = False
                Me.lblFTPProgress.Text = "Finished"
                Me.lblFTPProgress.Visible = True
                Me.lblFTPName.Text = ""
                Dim work As gbFTPDelegate
                work = New gbFTPDelegate(AddressOf ftpController)
                Me.Invoke(work, New Object() {False})
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Closes the form. An upload still in progress does not keep the process running, because its
    ''' thread is a background thread.
    ''' </summary>
    Private Sub pbExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pbExit.Click
        Try
            Me.Close()
        Catch ex As Exception
        End Try
    End Sub
End Class

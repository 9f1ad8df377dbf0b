<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits Telerik.WinControls.UI.RadForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.RadGroupBox2 = New Telerik.WinControls.UI.RadGroupBox()
        Me.RadLabel2 = New Telerik.WinControls.UI.RadLabel()
        Me.lblServerInfo = New Telerik.WinControls.UI.RadLabel()
        Me.RadLabel5 = New Telerik.WinControls.UI.RadLabel()
        Me.lblCredentials = New Telerik.WinControls.UI.RadLabel()
        Me.lblEmailEnabled = New Telerik.WinControls.UI.RadLabel()
        Me.lblCarbonEnabled = New Telerik.WinControls.UI.RadLabel()
        Me.lblFTPEnabled = New Telerik.WinControls.UI.RadLabel()
        Me.lblCompress = New Telerik.WinControls.UI.RadLabel()
        Me.gbInformation = New Telerik.WinControls.UI.RadGroupBox()
        Me.tbInfoWindow = New Telerik.WinControls.UI.RadTextBox()
        Me.gbComponents = New Telerik.WinControls.UI.RadGroupBox()
        Me.gbBackupProgress = New Telerik.WinControls.UI.RadGroupBox()
        Me.lblDbName = New Telerik.WinControls.UI.RadLabel()
        Me.wbBackup = New Telerik.WinControls.UI.RadWaitingBar()
        Me.lblBackupProgress = New Telerik.WinControls.UI.RadLabel()
        Me.RadGroupBox5 = New Telerik.WinControls.UI.RadGroupBox()
        Me.lblCompressName = New Telerik.WinControls.UI.RadLabel()
        Me.wbCompress = New Telerik.WinControls.UI.RadWaitingBar()
        Me.lblCompressReady = New Telerik.WinControls.UI.RadLabel()
        Me.RadGroupBox1 = New Telerik.WinControls.UI.RadGroupBox()
        Me.lblFTPName = New Telerik.WinControls.UI.RadLabel()
        Me.wbFTP = New Telerik.WinControls.UI.RadWaitingBar()
        Me.lblFTPProgress = New Telerik.WinControls.UI.RadLabel()
        Me.pbExit = New System.Windows.Forms.PictureBox()
        Me.VistaTheme1 = New Telerik.WinControls.Themes.VistaTheme()
        Me.TimerCompressLabel = New System.Windows.Forms.Timer(Me.components)
        Me.TimerFTPLabel = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.RadGroupBox2.SuspendLayout()
        Me.gbInformation.SuspendLayout()
        Me.gbComponents.SuspendLayout()
        Me.gbBackupProgress.SuspendLayout()
        Me.RadGroupBox5.SuspendLayout()
        Me.RadGroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'RadGroupBox2
        '
        Me.RadGroupBox2.Controls.Add(Me.RadLabel2)
        Me.RadGroupBox2.Controls.Add(Me.lblServerInfo)
        Me.RadGroupBox2.Controls.Add(Me.RadLabel5)
        Me.RadGroupBox2.Controls.Add(Me.lblCredentials)
        Me.RadGroupBox2.Controls.Add(Me.lblEmailEnabled)
        Me.RadGroupBox2.Controls.Add(Me.lblCarbonEnabled)
        Me.RadGroupBox2.Controls.Add(Me.lblFTPEnabled)
        Me.RadGroupBox2.Controls.Add(Me.lblCompress)
        Me.RadGroupBox2.Location = New System.Drawing.Point(12, 12)
        Me.RadGroupBox2.Name = "RadGroupBox2"
        Me.RadGroupBox2.Size = New System.Drawing.Size(300, 180)
        Me.RadGroupBox2.Text = "Settings"
        '
        'RadLabel2
        '
        Me.RadLabel2.Location = New System.Drawing.Point(10, 24)
        Me.RadLabel2.Name = "RadLabel2"
        Me.RadLabel2.Text = "Server:"
        '
        'lblServerInfo
        '
        Me.lblServerInfo.Location = New System.Drawing.Point(90, 24)
        Me.lblServerInfo.Name = "lblServerInfo"
        Me.lblServerInfo.Text = ""
        '
        'RadLabel5
        '
        Me.RadLabel5.Location = New System.Drawing.Point(10, 48)
        Me.RadLabel5.Name = "RadLabel5"
        Me.RadLabel5.Text = "Login:"
        '
        'lblCredentials
        '
        Me.lblCredentials.Location = New System.Drawing.Point(90, 48)
        Me.lblCredentials.Name = "lblCredentials"
        Me.lblCredentials.Text = ""
        '
        'lblEmailEnabled
        '
        Me.lblEmailEnabled.Location = New System.Drawing.Point(10, 78)
        Me.lblEmailEnabled.Name = "lblEmailEnabled"
        Me.lblEmailEnabled.Text = ""
        '
        'lblCarbonEnabled
        '
        Me.lblCarbonEnabled.Location = New System.Drawing.Point(10, 102)
        Me.lblCarbonEnabled.Name = "lblCarbonEnabled"
        Me.lblCarbonEnabled.Text = ""
        '
        'lblFTPEnabled
        '
        Me.lblFTPEnabled.Location = New System.Drawing.Point(10, 126)
        Me.lblFTPEnabled.Name = "lblFTPEnabled"
        Me.lblFTPEnabled.Text = ""
        '
        'lblCompress
        '
        Me.lblCompress.Location = New System.Drawing.Point(10, 150)
        Me.lblCompress.Name = "lblCompress"
        Me.lblCompress.Text = ""
        '
        'gbInformation
        '
        Me.gbInformation.Controls.Add(Me.tbInfoWindow)
        Me.gbInformation.Location = New System.Drawing.Point(12, 200)
        Me.gbInformation.Name = "gbInformation"
        Me.gbInformation.Size = New System.Drawing.Size(300, 250)
        Me.gbInformation.Text = "Information"
        '
        'tbInfoWindow
        '
        Me.tbInfoWindow.Multiline = True
        Me.tbInfoWindow.ReadOnly = True
        Me.tbInfoWindow.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbInfoWindow.Location = New System.Drawing.Point(10, 20)
        Me.tbInfoWindow.Name = "tbInfoWindow"
        Me.tbInfoWindow.Size = New System.Drawing.Size(280, 220)
        '
        'gbComponents
        '
        Me.gbComponents.Controls.Add(Me.gbBackupProgress)
        Me.gbComponents.Controls.Add(Me.RadGroupBox5)
        Me.gbComponents.Controls.Add(Me.RadGroupBox1)
        Me.gbComponents.Location = New System.Drawing.Point(324, 12)
        Me.gbComponents.Name = "gbComponents"
        Me.gbComponents.Size = New System.Drawing.Size(300, 300)
        Me.gbComponents.Text = "Progress"
        '
        'gbBackupProgress
        '
        Me.gbBackupProgress.Controls.Add(Me.lblDbName)
        Me.gbBackupProgress.Controls.Add(Me.wbBackup)
        Me.gbBackupProgress.Controls.Add(Me.lblBackupProgress)
        Me.gbBackupProgress.Location = New System.Drawing.Point(10, 20)
        Me.gbBackupProgress.Name = "gbBackupProgress"
        Me.gbBackupProgress.Size = New System.Drawing.Size(280, 88)
        Me.gbBackupProgress.Text = "Backup"
        '
        'lblDbName
        '
        Me.lblDbName.Location = New System.Drawing.Point(10, 20)
        Me.lblDbName.Name = "lblDbName"
        Me.lblDbName.Text = ""
        '
        'wbBackup
        '
        Me.wbBackup.Location = New System.Drawing.Point(10, 40)
        Me.wbBackup.Name = "wbBackup"
        Me.wbBackup.Size = New System.Drawing.Size(260, 16)
        '
        'lblBackupProgress
        '
        Me.lblBackupProgress.Location = New System.Drawing.Point(10, 62)
        Me.lblBackupProgress.Name = "lblBackupProgress"
        Me.lblBackupProgress.Text = "Ready"
        '
        'RadGroupBox5
        '
        Me.RadGroupBox5.Controls.Add(Me.lblCompressName)
        Me.RadGroupBox5.Controls.Add(Me.wbCompress)
        Me.RadGroupBox5.Controls.Add(Me.lblCompressReady)
        Me.RadGroupBox5.Location = New System.Drawing.Point(10, 114)
        Me.RadGroupBox5.Name = "RadGroupBox5"
        Me.RadGroupBox5.Size = New System.Drawing.Size(280, 88)
        Me.RadGroupBox5.Text = "Compress"
        '
        'lblCompressName
        '
        Me.lblCompressName.Location = New System.Drawing.Point(10, 20)
        Me.lblCompressName.Name = "lblCompressName"
        Me.lblCompressName.Text = ""
        '
        'wbCompress
        '
        Me.wbCompress.Location = New System.Drawing.Point(10, 40)
        Me.wbCompress.Name = "wbCompress"
        Me.wbCompress.Size = New System.Drawing.Size(260, 16)
        '
        'lblCompressReady
        '
        Me.lblCompressReady.Location = New System.Drawing.Point(10, 62)
        Me.lblCompressReady.Name = "lblCompressReady"
        Me.lblCompressReady.Text = "Ready"
        '
        'RadGroupBox1
        '
        Me.RadGroupBox1.Controls.Add(Me.lblFTPName)
        Me.RadGroupBox1.Controls.Add(Me.wbFTP)
        Me.RadGroupBox1.Controls.Add(Me.lblFTPProgress)
        Me.RadGroupBox1.Location = New System.Drawing.Point(10, 208)
        Me.RadGroupBox1.Name = "RadGroupBox1"
        Me.RadGroupBox1.Size = New System.Drawing.Size(280, 88)
        Me.RadGroupBox1.Text = "FTP"
        '
        'lblFTPName
        '
        Me.lblFTPName.Location = New System.Drawing.Point(10, 20)
        Me.lblFTPName.Name = "lblFTPName"
        Me.lblFTPName.Text = ""
        '
        'wbFTP
        '
        Me.wbFTP.Location = New System.Drawing.Point(10, 40)
        Me.wbFTP.Name = "wbFTP"
        Me.wbFTP.Size = New System.Drawing.Size(260, 16)
        '
        'lblFTPProgress
        '
        Me.lblFTPProgress.Location = New System.Drawing.Point(10, 62)
        Me.lblFTPProgress.Name = "lblFTPProgress"
        Me.lblFTPProgress.Text = "Ready"
        '
        'pbExit
        '
        Me.pbExit.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbExit.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbExit.Location = New System.Drawing.Point(576, 402)
        Me.pbExit.Name = "pbExit"
        Me.pbExit.Size = New System.Drawing.Size(48, 48)
        '
        'TimerCompressLabel
        '
        Me.TimerCompressLabel.Interval = 500
        '
        'TimerFTPLabel
        '
        Me.TimerFTPLabel.Interval = 500
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = System.Drawing.SystemIcons.Application
        Me.NotifyIcon1.Text = "Manual Backup"
        Me.NotifyIcon1.Visible = True
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(636, 462)
        Me.Controls.Add(Me.RadGroupBox2)
        Me.Controls.Add(Me.gbInformation)
        Me.Controls.Add(Me.gbComponents)
        Me.Controls.Add(Me.pbExit)
        Me.Name = "Form1"
        Me.Text = "Manual Backup"
        Me.RadGroupBox2.ResumeLayout(False)
        Me.gbInformation.ResumeLayout(False)
        Me.gbComponents.ResumeLayout(False)
        Me.gbBackupProgress.ResumeLayout(False)
        Me.RadGroupBox5.ResumeLayout(False)
        Me.RadGroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents wbBackup As Telerik.WinControls.UI.RadWaitingBar
    Friend WithEvents tbInfoWindow As Telerik.WinControls.UI.RadTextBox
    Friend WithEvents lblBackupProgress As Telerik.WinControls.UI.RadLabel
    Friend WithEvents gbBackupProgress As Telerik.WinControls.UI.RadGroupBox
    Friend WithEvents gbInformation As Telerik.WinControls.UI.RadGroupBox
    Friend WithEvents RadGroupBox1 As Telerik.WinControls.UI.RadGroupBox
    Friend WithEvents wbFTP As Telerik.WinControls.UI.RadWaitingBar
    Friend WithEvents lblFTPProgress As Telerik.WinControls.UI.RadLabel
    Friend WithEvents RadLabel2 As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lblServerInfo As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lblCredentials As Telerik.WinControls.UI.RadLabel
    Friend WithEvents RadLabel5 As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lblEmailEnabled As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lblCarbonEnabled As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lblFTPEnabled As Telerik.WinControls.UI.RadLabel
    Friend WithEvents RadGroupBox2 As Telerik.WinControls.UI.RadGroupBox
    Friend WithEvents gbComponents As Telerik.WinControls.UI.RadGroupBox
    Friend WithEvents VistaTheme1 As Telerik.WinControls.Themes.VistaTheme
    Friend WithEvents wbCompress As Telerik.WinControls.UI.RadWaitingBar
    Friend WithEvents lblCompressReady As Telerik.WinControls.UI.RadLabel
    Friend WithEvents RadGroupBox5 As Telerik.WinControls.UI.RadGroupBox
    Friend WithEvents lblCompress As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lblDbName As Telerik.WinControls.UI.RadLabel
    Friend WithEvents lblCompressName As Telerik.WinControls.UI.RadLabel
    Friend WithEvents TimerCompressLabel As System.Windows.Forms.Timer
    Friend WithEvents lblFTPName As Telerik.WinControls.UI.RadLabel
    Friend WithEvents TimerFTPLabel As System.Windows.Forms.Timer
    Friend WithEvents pbExit As System.Windows.Forms.PictureBox
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
End Class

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

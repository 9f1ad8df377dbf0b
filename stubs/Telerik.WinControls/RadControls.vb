' Stand-in for the Telerik.WinControls UI library, which no registry here serves:
' thin classes over the Windows Forms controls they resemble, with only the members Form1 uses.
Imports System.Windows.Forms

Namespace Telerik.WinControls.UI
    Public Class RadForm
        Inherits Form
    End Class

    Public Class RadLabel
        Inherits Label
        Public Sub New()
            AutoSize = True
        End Sub
    End Class

    Public Class RadGroupBox
        Inherits GroupBox
    End Class

    Public Class RadTextBox
        Inherits TextBox
    End Class

    ' A waiting bar is a marquee progress bar that moves only while waiting.
    Public Class RadWaitingBar
        Inherits ProgressBar
        Public Sub StartWaiting()
            Style = ProgressBarStyle.Marquee
            MarqueeAnimationSpeed = 30
        End Sub

        Public Sub EndWaiting()
            Style = ProgressBarStyle.Blocks
            MarqueeAnimationSpeed = 0
        End Sub
    End Class
End Namespace

Namespace Telerik.WinControls.Themes
    ' The theme component only has to exist on the form; Windows Forms draws the controls.
    Public Class VistaTheme
        Inherits System.ComponentModel.Component
    End Class
End Namespace

Namespace Telerik.WinControls
    Public Class RadMessageBox
        Public Shared Function Show(ByVal text As String) As DialogResult
            Return MessageBox.Show(text)
        End Function
    End Class
End Namespace

''' <summary>
''' Runs Form1 as the main window, inside a Windows Forms message loop on a single-threaded
''' apartment thread.
''' </summary>
Module Program
    <STAThread()>
    Sub Main()
        Application.Run(New Form1)
    End Sub
End Module

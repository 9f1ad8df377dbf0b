' The window starts, shows the settings summary, and closes.
Public Class StartTests
    <Fact>
    Public Sub SummaryShowsDecryptedServerLoginAndStates()
        Using h As New Harness()
            ' WriteConfig encrypts instance and login, so these label checks show that the window
            ' decrypted them.
            h.Values("instance") = "localhost,1433"
            h.Values("login") = "operator"
            h.Values("carboncopy") = "True"
            h.Values("compression") = "True"
            ' With no names, the database list is empty.
            h.WriteConfig()
            h.Show()
            h.WaitDone()
            Assert.Equal("localhost,1433", h.Text("lblServerInfo"))
            ' The credentials label is expected as the machine name, a backslash, then the login.
            Assert.Equal(Environment.MachineName & "\operator", h.Text("lblCredentials"))
            Assert.Equal("Email Disabled", h.Text("lblEmailEnabled"))
            Assert.Equal("Carbon Copy Enabled", h.Text("lblCarbonEnabled"))
            Assert.Equal("FTP Disabled", h.Text("lblFTPEnabled"))
            Assert.Equal("Compress Enabled", h.Text("lblCompress"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingSettingsAreLoggedAndTheWindowCloses()
        Using h As New Harness()
            ' Without WriteConfig, Config is left empty by the harness constructor. The test waits
            ' for the settings error entry, closes the message boxes, then waits for the UI thread
            ' to end.
            h.Show()
            h.WaitFor(Function() Harness.LogHas("errorLog.xml", "<component>Settings Component</component>"))
            h.CloseDialogs()
            h.WaitFor(Function() h.Closed)
        End Using
    End Sub

    <Fact>
    Public Sub ClickOnExitClosesTheWindow()
        Using h As New Harness()
            h.WriteConfig()
            h.Show()
            h.WaitDone()
            ' This raises pbExit's click on the UI thread.
            h.Click("pbExit")
            h.WaitFor(Function() h.Closed)
        End Using
    End Sub
End Class

' Stand-in for Chilkat.Ftp2 (the Chilkat library is not served here), over the framework's FtpWebRequest.
' It carries no licence of its own: UnlockComponent answers that the component is ready.
Imports System.Net

Namespace Chilkat
    Public Class Ftp2
        Public Property Hostname As String
        Public Property Username As String
        Public Property Password As String
        Public Property Port As Integer = 21
        Public Property LastErrorText As String = ""
        Private remoteDir As String = ""

        Public Function UnlockComponent(ByVal unlockCode As String) As Boolean
            Return True
        End Function

        ' Logs in and lists the login folder, so a wrong host, user or password fails here.
        Public Function Connect() As Boolean
            remoteDir = ""
            Return Run(WebRequestMethods.Ftp.ListDirectory, "", Nothing)
        End Function

        Public Function ChangeRemoteDir(ByVal dir As String) As Boolean
            Dim target As String = If(dir.StartsWith("/"), dir.Trim("/"c), (remoteDir & "/" & dir).Trim("/"c))
            If Not Run(WebRequestMethods.Ftp.ListDirectory, target & "/", Nothing) Then Return False
            remoteDir = target
            Return True
        End Function

        Public Function PutFile(ByVal localFilePath As String, ByVal remoteFilename As String) As Boolean
            Return Run(WebRequestMethods.Ftp.UploadFile, (remoteDir & "/" & remoteFilename).Trim("/"c), localFilePath)
        End Function

        ''' <summary>
        ''' Does nothing here: each request opens and ends its own connection, since KeepAlive is
        ''' off, whereas Chilkat's Ftp2 keeps one session open from Connect until Disconnect.
        ''' </summary>
        Public Function Disconnect() As Boolean
            Return True
        End Function

        Private Function Run(ByVal method As String, ByVal path As String, ByVal uploadFrom As String) As Boolean
            Try
                Dim request As FtpWebRequest = WebRequest.Create("ftp://" & Hostname & ":" & Port & "/" & path)
                request.Method = method
                request.Credentials = New NetworkCredential(Username, Password)
                request.UseBinary = True
                request.KeepAlive = False
                If uploadFrom IsNot Nothing Then
                    Using source As IO.Stream = IO.File.OpenRead(uploadFrom), target As IO.Stream = request.GetRequestStream()
                        source.CopyTo(target)
                    End Using
                End If
                request.GetResponse().Close()
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function
    End Class
End Namespace

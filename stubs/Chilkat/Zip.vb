' Stand-in for Chilkat.Zip (the Chilkat library is not served here): it hands the archive on to the
' DotNetZip package, with WinZip AES encryption when Encryption is 4.
' It carries no licence of its own: UnlockComponent answers that the component is ready.
Imports Ionic.Zip

Namespace Chilkat
    Public Class Zip
        Public Property Encryption As Integer
        Public Property EncryptKeyLength As Integer = 128
        Public Property LastErrorText As String = ""
        Private zipPath As String
        Private password As String
        Private ReadOnly files As New List(Of String)

        Public Function UnlockComponent(ByVal unlockCode As String) As Boolean
            Return True
        End Function

        Public Function NewZip(ByVal path As String) As Boolean
            zipPath = path
            files.Clear()
            Return True
        End Function

        Public Sub SetPassword(ByVal value As String)
            password = value
        End Sub

        Public Function AppendFiles(ByVal filePattern As String, ByVal recurse As Boolean) As Boolean
            If Not IO.File.Exists(filePattern) Then
                LastErrorText = "No such file: " & filePattern
                Return False
            End If
            files.Add(filePattern)
            Return True
        End Function

        Public Function WriteZipAndClose() As Boolean
            Try
                Using archive As New ZipFile()
                    If Encryption = 4 Then
                        archive.Password = password
                        archive.Encryption = If(EncryptKeyLength = 256, EncryptionAlgorithm.WinZipAes256, EncryptionAlgorithm.WinZipAes128)
                    End If
                    For Each file As String In files
                        archive.AddFile(file, "")
                    Next
                    archive.Save(zipPath)
                End Using
                Return True
            Catch ex As Exception
                LastErrorText = ex.Message
                Return False
            End Try
        End Function
    End Class
End Namespace

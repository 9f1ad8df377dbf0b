' Stand-in for Chilkat.DirTree (the Chilkat library is not served here): walks a folder over System.IO.
Namespace Chilkat
    Public Class DirTree
        Public Property BaseDir As String
        Public Property Recurse As Boolean
        Private entries As String()
        Private position As Integer

        Public Function BeginIterate() As Boolean
            Try
                entries = IO.Directory.GetFileSystemEntries(BaseDir, "*", If(Recurse, IO.SearchOption.AllDirectories, IO.SearchOption.TopDirectoryOnly))
                position = 0
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Function AdvancePosition() As Boolean
            position += 1
            Return Not DoneIterating
        End Function

        Public ReadOnly Property DoneIterating As Boolean
            Get
                Return position >= entries.Length
            End Get
        End Property

        Public ReadOnly Property IsDirectory As Boolean
            Get
                Return IO.Directory.Exists(FullPath)
            End Get
        End Property

        Public ReadOnly Property FullPath As String
            Get
                Return IO.Path.GetFullPath(entries(position))
            End Get
        End Property

        Public ReadOnly Property FullUncPath As String
            Get
                ' Gives the plain full path, whereas Chilkat's FullUncPath gives the path in UNC
                ' form.
                Return FullPath
            End Get
        End Property
    End Class
End Namespace

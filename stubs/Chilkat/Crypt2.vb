' Stand-in for Chilkat.Crypt2 (the Chilkat library is not served here), over System.Security.Cryptography.
' It does what Form1's encrypt/decrypt set: RC2 in CBC mode with PKCS padding, the key cut to KeyLength,
' hex text. It carries no licence of its own: UnlockComponent answers that the component is ready.
Imports System.Security.Cryptography

Namespace Chilkat
    Public Class Crypt2
        Public Property CryptAlgorithm As String
        Public Property CipherMode As String
        Public Property KeyLength As Integer
        Public Property Rc2EffectiveKeyLength As Integer
        Public Property PaddingScheme As Integer
        Public Property EncodingMode As String
        Private iv As Byte()
        Private key As Byte()

        Public Function UnlockComponent(ByVal unlockCode As String) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The encoding argument is ignored and the text is always read as hex, whereas Chilkat
        ''' decodes it by the encoding named.
        ''' </summary>
        Public Sub SetEncodedIV(ByVal encodedIV As String, ByVal encoding As String)
            iv = FromHex(encodedIV)
        End Sub

        Public Sub SetEncodedKey(ByVal encodedKey As String, ByVal encoding As String)
            key = FromHex(encodedKey)
        End Sub

        Public Function EncryptStringENC(ByVal text As String) As String
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
            Using transform As ICryptoTransform = Cipher().CreateEncryptor()
                Return BitConverter.ToString(transform.TransformFinalBlock(data, 0, data.Length)).Replace("-", "")
            End Using
        End Function

        Public Function DecryptStringENC(ByVal encodedText As String) As String
            Dim data As Byte() = FromHex(encodedText)
            Using transform As ICryptoTransform = Cipher().CreateDecryptor()
                Return System.Text.Encoding.UTF8.GetString(transform.TransformFinalBlock(data, 0, data.Length))
            End Using
        End Function

        ''' <summary>
        ''' CryptAlgorithm, CipherMode, PaddingScheme and EncodingMode are never read here, so
        ''' setting them changes nothing, whereas Chilkat's Crypt2 follows them.
        ''' </summary>
        Private Function Cipher() As RC2
            Dim rc2 As RC2 = RC2.Create()
            rc2.KeySize = KeyLength
            rc2.EffectiveKeySize = Rc2EffectiveKeyLength
            rc2.Mode = System.Security.Cryptography.CipherMode.CBC
            rc2.Padding = PaddingMode.PKCS7
            Dim keyBytes(KeyLength \ 8 - 1) As Byte
            Array.Copy(key, keyBytes, keyBytes.Length)
            rc2.Key = keyBytes
            rc2.IV = iv
            Return rc2
        End Function

        Private Shared Function FromHex(ByVal text As String) As Byte()
            Dim data(text.Length \ 2 - 1) As Byte
            For i As Integer = 0 To data.Length - 1
                data(i) = Convert.ToByte(text.Substring(i * 2, 2), 16)
            Next
            Return data
        End Function
    End Class
End Namespace

' Stand-in for the maker's shared library LibLorbeto, which is not here: reversible AES
' encryption of the stored user names and passwords, wrapped as base64 text for an XML tag.
Imports System.Security.Cryptography
Imports System.Text

Namespace LibLorbeto

    Friend Module modCrypt

        ' Derived once, not on every encrypt or decrypt.
        Private ReadOnly Key() As Byte = DeriveKey()

        Private Function DeriveKey() As Byte()
            Using cKey As New Rfc2898DeriveBytes("LibLorbeto stand-in", Encoding.ASCII.GetBytes("AlveLix!"), 1000)
                Return cKey.GetBytes(32)
            End Using
        End Function

        Private Function NewAes() As Aes
            Dim cAes As Aes = Aes.Create()
            cAes.Key = Key
            Return cAes
        End Function

        ''' <summary>
        ''' The random IV goes in front of the cipher text. No bytes give "".
        ''' </summary>
        Friend Function Wrap(ByVal Plain() As Byte) As String
            If Plain.Length = 0 Then Return ""
            Using cAes As Aes = NewAes()
                Using cEncryptor As ICryptoTransform = cAes.CreateEncryptor()
                    Return Convert.ToBase64String(cAes.IV.Concat(cEncryptor.TransformFinalBlock(Plain, 0, Plain.Length)).ToArray())
                End Using
            End Using
        End Function

        Friend Function Unwrap(ByVal Wrapped As String) As Byte()
            If Wrapped = "" Then Return New Byte() {}
            Dim Data() As Byte = Convert.FromBase64String(Wrapped)
            Using cAes As Aes = NewAes()
                cAes.IV = Data.Take(16).ToArray()
                Using cDecryptor As ICryptoTransform = cAes.CreateDecryptor()
                    Return cDecryptor.TransformFinalBlock(Data, 16, Data.Length - 16)
                End Using
            End Using
        End Function

    End Module

    ''' <summary>
    ''' EncryptThenWrap encrypts the text's UTF-8 bytes, EncryptThenWrapW its UTF-16 bytes.
    ''' </summary>
    Public Class clsEncrypt

        Public Function EncryptThenWrap(ByVal Text As String) As String
            Return Wrap(Encoding.UTF8.GetBytes(Text))
        End Function

        Public Function EncryptThenWrapW(ByVal Text As String) As String
            Return Wrap(Encoding.Unicode.GetBytes(Text))
        End Function

    End Class

    Public Class clsDecrypt

        Public Function DecryptWithUnwrap(ByVal Wrapped As String) As String
            Return Encoding.UTF8.GetString(Unwrap(Wrapped))
        End Function

        Public Function DecryptWithUnwrapW(ByVal Wrapped As String) As String
            Return Encoding.Unicode.GetString(Unwrap(Wrapped))
        End Function

    End Class

End Namespace

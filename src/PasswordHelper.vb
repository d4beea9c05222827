Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts text for one counterpart with AES-CBC and PKCS7 padding. The 256-bit key is the SHA-256
''' of the key type's pass phrase, which the counterpart shares.
''' </summary>
Public Class PasswordHelper

    Public Enum KeyType
        DOWNLOAD_DOC_ATTACHEMENT
    End Enum

    Friend ReadOnly Key As Byte()

    Public Sub New(type As KeyType)
        Dim passPhrase As String = Nothing
        Select Case type
            Case KeyType.DOWNLOAD_DOC_ATTACHEMENT
                passPhrase = "QUARIREX.EXT:DownloadDocAttachments"
        End Select
        Using sha = SHA256.Create()
            Key = sha.ComputeHash(Encoding.UTF8.GetBytes(passPhrase))
        End Using
    End Sub

    ''' <summary>
    ''' Returns Base64 of a fresh random IV followed by the cipher text.
    ''' </summary>
    Public Function Encrypt(text As String) As String
        Using aes As Aes = Aes.Create()
            aes.Key = Key
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            aes.GenerateIV()
            Using enc = aes.CreateEncryptor()
                Dim plain = Encoding.UTF8.GetBytes(text)
                Dim cipher = enc.TransformFinalBlock(plain, 0, plain.Length)
                Dim all(aes.IV.Length + cipher.Length - 1) As Byte
                aes.IV.CopyTo(all, 0)
                cipher.CopyTo(all, aes.IV.Length)
                Return Convert.ToBase64String(all)
            End Using
        End Using
    End Function
End Class

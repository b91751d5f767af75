' Encrypts and decrypts strings with AES under one key and IV fixed when the type loads, turning
' UTF-8 text into Base64 and back, so Decrypt only reverses output from Encrypt.
Imports System.Security.Cryptography
Imports System.Text

Public Class CryptoHelper
    ''' <summary>
    ''' AES needs a 16, 24 or 32 byte key and a 16 byte IV, so other literal lengths make both
    ''' methods throw.
    ''' </summary>
    Private Shared ReadOnly Key As Byte() = Encoding.UTF8.GetBytes("REPLACE_WITH_YOUR_32_CHAR_KEY_00")
    Private Shared ReadOnly IV As Byte() = Encoding.UTF8.GetBytes("REPLACE_16CHARIV")

    Public Shared Function Encrypt(plainText As String) As String
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = Key
            aesAlg.IV = IV
            Using encryptor = aesAlg.CreateEncryptor()
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(plainText)
                Return Convert.ToBase64String(encryptor.TransformFinalBlock(bytes, 0, bytes.Length))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Input that is not Base64 throws FormatException.
    ''' </summary>
    Public Shared Function Decrypt(cipherText As String) As String
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Key = Key
            aesAlg.IV = IV
            Using decryptor = aesAlg.CreateDecryptor()
                Dim bytes As Byte() = Convert.FromBase64String(cipherText)
                Dim result As Byte() = decryptor.TransformFinalBlock(bytes, 0, bytes.Length)
                Return Encoding.UTF8.GetString(result)
            End Using
        End Using
    End Function
End Class

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class Crypto2

    Private Shared key As String = "CHANGEME"

    ''' <summary>
    ''' Both public entry points pass the class-level key, and Encrypt and Decrypt take only its
    ''' first 8 characters (as UTF-8 bytes), because DES needs an 8-byte key; a key whose bytes
    ''' don't come to 8 makes the call fail and return the exception message.
    ''' </summary>
    Public Shared Function encryptString(ByVal strtext As String) As String
        Return Encrypt(strtext, key)
    End Function

    Public Shared Function decryptString(ByVal strtext As String) As String
        Return Decrypt(strtext, key)
    End Function

    Private Shared Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String
        Dim byKey() As Byte = {}
        ' This IV has to match the one in Decrypt byte for byte, or decryption of this output
        ' fails.
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Try
            byKey = Encoding.UTF8.GetBytes(Left(strEncrKey, 8))
            Dim des As New DESCryptoServiceProvider()
            Dim inputByteArray() As Byte = Encoding.UTF8.GetBytes(strText)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' FlushFinalBlock writes the padded last block; reading ms before it would lose the
            ' final block.
            cs.FlushFinalBlock()
            ' Base64 turns the ciphertext into text, and Decrypt reverses it with
            ' FromBase64String.
            Return Convert.ToBase64String(ms.ToArray())
        Catch ex As Exception
            ' On any failure the exception message comes back as an ordinary string, so callers
            ' get a String either way.
            Return ex.Message
        End Try
    End Function

    Private Shared Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String
        Dim byKey() As Byte = {}
        Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
        Dim inputByteArray(strText.Length) As Byte
        Try
            byKey = Encoding.UTF8.GetBytes(Left(sDecrKey, 8))
            Dim des As New DESCryptoServiceProvider()
            ' The input must be Base64 as made by Encrypt; other text throws here and falls to the
            ' Catch.
            inputByteArray = Convert.FromBase64String(strText)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(byKey, IV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            ' UTF-8 matches the encoding used in Encrypt.
            Return Encoding.UTF8.GetString(ms.ToArray())
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class

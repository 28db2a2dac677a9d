Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports NLog

''' <summary>
''' Encrypts and decrypts strings with TripleDES, exchanging ciphertext as Base64 text. Both
''' directions derive key and IV from Rfc2898DeriveBytes over a fixed passphrase, the shared value
''' stored by Init, and a per-call value. Decryption only recovers the text when all three match
''' those used to encrypt. Decryption failures go to CommonUtility.HandleGeneralError and yield an
''' empty string.
''' </summary>
Public Class Crypto

    Private Shared _salt As Byte() = Encoding.UTF8.GetBytes("REPLACE_WITH_SALT")
    Private Shared _iterNo As Integer = 10
    Private Shared _p As String = "REPLACE_WITH_PASSPHRASE"
    ''' <summary>
    ''' Starts empty, so until Init runs, derivation uses only the fixed passphrase and per-call
    ''' value.
    ''' </summary>
    Private Shared _mp As String = ""

    Public Shared Sub Init(ByVal mp As String)
        _mp = mp
    End Sub

    Public Shared Function JustADummyFunction(ByVal data As String, ByVal mp As String) As String
        Return ""
    End Function

    Public Shared Function EncryptData(ByVal data As String, ByVal mp As String) As String

        Dim derivedKey As New Rfc2898DeriveBytes(_p & _mp & mp, _salt, _iterNo)
        Dim encAlg As TripleDES = TripleDES.Create()
        ' The key is drawn before the IV from the same derived stream, with the default sizes
        ' giving 24 then 8 bytes. Decryption must draw in the same order and sizes.
        encAlg.Key = derivedKey.GetBytes(CInt(encAlg.KeySize / 8))
        encAlg.IV = derivedKey.GetBytes(CInt(encAlg.BlockSize / 8))
        Dim ms As New MemoryStream()
        Dim cs As New CryptoStream(ms, encAlg.CreateEncryptor(), CryptoStreamMode.Write)
        Dim inp() As Byte = (New UTF8Encoding(False)).GetBytes(data)
        cs.Write(inp, 0, inp.Length)
        cs.FlushFinalBlock()
        cs.Close()
        Dim outp() As Byte = ms.ToArray()
        derivedKey.Reset()

        Return Convert.ToBase64String(outp)

    End Function
    Public Shared Function EncryptData(ByVal data As String) As String
        Return EncryptData(data, "")
    End Function

    Public Shared Function DecryptData(ByVal edataStr As String, ByVal mp As String) As String
        Try
            ' Null or empty input returns empty without deriving a key.
            If String.IsNullOrEmpty(edataStr) Then
                Return String.Empty
            End If

            Dim edata() As Byte = Convert.FromBase64String(edataStr)
            Dim derivedKey As New Rfc2898DeriveBytes(_p & _mp & mp, _salt, _iterNo)
            Dim encAlg As TripleDES = TripleDES.Create()
            encAlg.Key = derivedKey.GetBytes(CInt(encAlg.KeySize / 8))
            encAlg.IV = derivedKey.GetBytes(CInt(encAlg.BlockSize / 8))
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, encAlg.CreateDecryptor(), CryptoStreamMode.Write)
            cs.Write(edata, 0, edata.Length)
            cs.Flush()
            cs.Close()
            derivedKey.Reset()
            Dim edataStr2 As String = (New UTF8Encoding(False)).GetString(ms.ToArray())
            Return edataStr2
        Catch ex As Exception
            ' Catches malformed Base64 and padding errors from a mismatched key, among other
            ' failures.
            CommonUtility.HandleGeneralError(ex, False, "")
            Return String.Empty
        End Try
    End Function
    Public Shared Function DecryptData(ByVal edataStr As String) As String
        Return DecryptData(edataStr, "")
    End Function

End Class

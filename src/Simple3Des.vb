Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public NotInheritable Class Simple3Des
    Private _TripleDes As TripleDESCryptoServiceProvider

    Private Function TruncateHash(ByVal Key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider

        ' Hash the key 
        Dim keyBytes As Byte() = Encoding.Unicode.GetBytes(Key)
        Dim hash As Byte() = sha1.ComputeHash(keyBytes)

        ' Truncate or pad the hash 
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    Sub New(ByVal Key As String)
        ' Initialize the crypto provider.
        _TripleDes = New TripleDESCryptoServiceProvider
        _TripleDes.Key = TruncateHash(Key, _TripleDes.KeySize \ 8)
        _TripleDes.IV = TruncateHash("", _TripleDes.BlockSize \ 8)
    End Sub

    Public Function Encrypt(ByVal aString As String) As String
        ' Convert the plaintext string to a byte array. 
        Dim plaintextBytes() As Byte = Encoding.Unicode.GetBytes(aString)

        ' Create the stream. 
        Dim ms As New System.IO.MemoryStream
        ' Create the encoder to write to the stream. 
        Dim encStream As New CryptoStream(ms, _TripleDes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()

        ' Convert the encrypted stream to a printable string. 
        Return Convert.ToBase64String(ms.ToArray)
    End Function

    Public Function Decrypt(ByVal aEncryptedString As String) As String
        ' Convert the encrypted text string to a byte array. 
        Dim encryptedBytes() As Byte = Convert.FromBase64String(aEncryptedString)

        ' Create the stream. 
        Dim ms As New MemoryStream
        ' Create the decoder to write to the stream. 
        Dim decStream As New CryptoStream(ms, _TripleDes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

        ' Use the crypto stream to write the byte array to the stream.
        decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        decStream.FlushFinalBlock()

        ' Convert the plaintext stream to a string. 
        Return Encoding.Unicode.GetString(ms.ToArray)
    End Function

End Class

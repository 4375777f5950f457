Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Triple DES with a key and IV made from hashes of the given key. The cipher text is Base64.
''' </summary>
Public NotInheritable Class Simple3Des
    Private TripleDes As New TripleDESCryptoServiceProvider

    Sub New(ByVal key As String)
        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = SHA256.Create().ComputeHash(keyBytes)
        ' SHA-256 gives 32 bytes; ReDim Preserve keeps only the first KeySize \ 8 bytes, 24 for
        ' the default 192-bit key.
        ReDim Preserve hash(TripleDes.KeySize \ 8 - 1)
        TripleDes.Key = hash
        hash = MD5.Create().ComputeHash(keyBytes)
        ' MD5 gives 16 bytes, cut to the 8-byte block size. The same key string always gives the
        ' same Key and IV, so equal plaintexts encrypt to equal text.
        ReDim Preserve hash(TripleDes.BlockSize \ 8 - 1)
        TripleDes.IV = hash
    End Sub

    Public Function EncryptData(ByVal plaintext As String) As String
        Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)
        Dim ms As New MemoryStream
        ' End Using flushes the final padded block into ms, so ms is read only after it.
        Using encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write)
            encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        End Using
        Return Convert.ToBase64String(ms.ToArray)
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        ' Non-Base64 input throws FormatException here.
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)
        Dim ms As New MemoryStream
        Using decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write)
            decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        End Using
        ' Decodes as UTF-16 to match the Unicode encoding used in EncryptData.
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
    End Function
End Class

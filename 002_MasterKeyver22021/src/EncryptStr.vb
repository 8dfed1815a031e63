Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography

''' <summary>
''' Serves as a wrapper class for simplified encryption and decryption.
''' Uses Triple DES symmetric encryption.
''' </summary>
Public NotInheritable Class EncryptStr
    '''<summary>Object used to store encryption information and methods.</summary>
    Private TripleDes As TripleDESCryptoServiceProvider

    ''' <summary>
    ''' Hashes a string using the SHA1CryptoServiceProvider class.
    ''' </summary>
    ''' <param name="key">The string key to use a seed for the hash.</param>
    ''' <param name="length">The standard crypto length for the encryption method.</param>
    ''' <returns>A byte array containing the hashed string.</returns>
    ''' <remarks>SHA1CryptoServiceProvider can only hash bytes, not strings.</remarks>
    Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider

        ' Hash the key.
        Dim keyBytes() As Byte =
            System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)

        ' Truncate or pad the hash.
        ReDim Preserve hash(length - 1)
        Return hash
    End Function ' TruncateHash

    ''' <summary>Method to set the encryption key.</summary>
    ''' <param name="key">The string key to use a seed for the hash.</param>
    Sub New(ByVal key As String)
        TripleDes = New TripleDESCryptoServiceProvider

        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    ''' <summary>Encrypts a string.</summary>
    ''' <param name="plaintext">The string to encrypt.</param>
    ''' <returns>A string consisting of the encrypted data.</returns>
    Public Function EncryptData(ByVal plaintext As String) As String
        Dim plaintextBytes() As Byte =
            System.Text.Encoding.Unicode.GetBytes(plaintext)

        Dim ms As New System.IO.MemoryStream
        Dim encStream As New CryptoStream(ms,
           TripleDes.CreateEncryptor(),
             System.Security.Cryptography.CryptoStreamMode.Write)
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()

        Return Convert.ToBase64String(ms.ToArray)
    End Function

    ''' <summary>Decrypts an encrypted string.</summary>
    ''' <param name="encryptedtext">The encrypted string to decrypt.</param>
    ''' <returns>A string consisting of the decrypted data.</returns>
    Public Function DecryptData(ByVal encryptedtext As String) As String
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

        Dim ms As New System.IO.MemoryStream()
        Dim decStream As New CryptoStream(ms,
            TripleDes.CreateDecryptor(),
            System.Security.Cryptography.CryptoStreamMode.Write)
        decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        decStream.FlushFinalBlock()

        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
    End Function
End Class

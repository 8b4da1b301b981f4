Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Convert



Public Class LicenseCrypt
#Region "DataMember"

  Private TripleDes As New TripleDESCryptoServiceProvider

#End Region

#Region "Function"

  '<Summary>
  'This function takes any given input string and returns a key of the specified length
  'based on the Sha1 hash of the input string and the rules for expanding Sha1 to a given length.
  'This function is also used if the initialization Vector(IV) has to be truncated
  '</Summary>
  Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()

    Dim sha1 As New SHA1CryptoServiceProvider

    'Hash the key 
    Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
    Dim hash() As Byte = sha1.ComputeHash(keyBytes)

    'Truncate or pad the hash 
    ReDim Preserve hash(length - 1)
    Return hash

  End Function

#Region " New "
  ''' <summary> 
  ''' Public Constructor Requires a Key Used For Encryption And Decryption 
  ''' </summary> 
  ''' <param name="key"></param> 
  ''' <remarks> The Key Should Be Well Protected And Never Displayed </remarks> 
  Public Sub New(ByVal key As String)

    'Initialize the crypto provider
    TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)

    'Initialization vector derived from an empty string.
    TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
  End Sub

#End Region

  Public Function EncryptData(ByVal plaintext As String) As String

    'Convert the plaintext string to a byte array.             
    Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)

    'Create the stream.
    Dim ms As New System.IO.MemoryStream
    'Create the encoder to write to the stream.
    Dim encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

    'Use the crypto stream to write the byte array to the stream.
    encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
    encStream.FlushFinalBlock()

    'Convert the encrypted stream to a printable string.
    Return Convert.ToBase64String(ms.ToArray)
  End Function

  Public Function DecryptData(ByVal encryptedtext As String) As String

    'Convert the encrypted text string to a byte array. 
    Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)

    'Create the stream.
    Dim ms As New System.IO.MemoryStream
    'Create the decoder to write to the stream.
    Dim decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

    'Use the crypto stream to write the byte array to the stream.
    decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
    decStream.FlushFinalBlock()

    'Convert the plaintext stream to a string. 
    Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
  End Function

#End Region
#Region "sub"
    Public Function DoEncoding(ByVal dsource As String) As String
        Dim ES As New LicenseCrypt(pass1)
        Dim encodedstring As String
        encodedstring = ES.EncryptData(dsource)
        Return encodedstring
    End Function


    Public Function DoDecoding(ByVal esource As String) As String

        Dim EnDeCode As New LicenseCrypt(pass1)
        Dim decodestring As String
        Try
            decodestring = EnDeCode.DecryptData(esource)
            Return decodestring
        Catch ex As System.Security.Cryptography.CryptographicException
            Return Nothing
        End Try
    End Function

#End Region
End Class

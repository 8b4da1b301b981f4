Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

<AttributeUsage(AttributeTargets.All, Inherited:=True, AllowMultiple:=False), Serializable()>   _
Public NotInheritable Class encrypt

    ''' <summary>
    ''' Streams in_file through a TripleDES transform into out_file, encrypting or decrypting
    ''' according to the flag; open errors and crypto errors are passed to showmessage and end the
    ''' call.
    ''' </summary>
    Private Sub CryptFile(ByVal password As String, ByVal in_file As String, ByVal out_file As String, ByVal encrypt As Boolean)
        Dim crypto_provider As TripleDESCryptoServiceProvider
        Dim in_stream As FileStream
        Dim out_stream As FileStream

        Try
            in_stream = New FileStream(in_file, FileMode.Open, FileAccess.Read)
            out_stream = New FileStream(out_file, FileMode.Create, FileAccess.Write)
        Catch ex As Exception
            showmessage(ex.Message)
            If in_stream IsNot Nothing Then in_stream.Close()
            Return
        End Try
        Dim file_size As Long
        file_size = in_stream.Length

        Try
            crypto_provider = New TripleDESCryptoServiceProvider()

            ' Find a valid key size for this provider.
            Dim key_size_bits As Integer = 0
            ' Scanning down from 1024 keeps the largest size the provider accepts; for TripleDES
            ' that is 192 bits.
            For bits As Integer = 1024 To 1 Step -1
                If crypto_provider.ValidKeySize(bits) Then
                    key_size_bits = bits
                    Exit For
                End If
            Next
            Dim block_size_bits As Integer = crypto_provider.BlockSize

            ' Generate the key and initialization vector.
            Dim key As Byte() = Nothing
            Dim iv As Byte() = Nothing
            ' With a 192-bit key and TripleDES's 64-bit block, this yields a 24-byte key and an
            ' 8-byte IV.
            MakeKeyAndIV(password, key_size_bits, block_size_bits, key, iv)

            ' Create the stream.
            Dim crypto_stream As CryptoStream
            Dim crypto_transform As ICryptoTransform
            If encrypt Then
                crypto_transform = crypto_provider.CreateEncryptor(key, iv)
            Else
                crypto_transform = crypto_provider.CreateDecryptor(key, iv)
            End If
            ' In Write mode each chunk written is transformed and passed on to out_stream.
            crypto_stream = New CryptoStream(out_stream, _
                crypto_transform, CryptoStreamMode.Write)
            ' Read the input file and write the result.
            Const BLOCK_SIZE As Integer = 1024
            Dim bytes_in As Integer
            ' The bound is an upper index, so the array holds 1025 bytes; reads fill at most the
            ' first 1024.
            Dim bytes(BLOCK_SIZE) As Byte
            Do
                ' Read a block from the file.
                bytes_in = in_stream.Read(bytes, 0, BLOCK_SIZE)
                If bytes_in = 0 Then Exit Do

                ' Write the result into the output file.
                crypto_stream.Write(bytes, 0, bytes_in)
            Loop

            ' Close the crypto stream.
            crypto_stream.Close()

        Catch ex As Exception
            showmessage(ex.Message)
            in_stream.Close()
            out_stream.Close()
        End Try

        ' Close the I/O streams.
        in_stream.Close()
        out_stream.Close()

    End Sub

    Private Sub MakeKeyAndIV(ByVal password As String, ByVal key_size_bits As Integer, ByVal block_size_bits As Integer, ByRef key As Byte(), ByRef iv As Byte())

        ' Use PBKDF1 to make a key and initialization vector from a password.
        Dim pdb As New PasswordDeriveBytes(password, Nothing, "SHA384", 1000)
        ' With no salt, one password always derives the same bytes, so decryption rebuilds the
        ' encryption key; GetBytes continues the same stream, so the key must be taken before the
        ' IV on both sides.
        key = pdb.GetBytes(key_size_bits \ 8)
        iv = pdb.GetBytes(block_size_bits \ 8)
    End Sub

    ''' <summary>
    ''' Decrypt_File must be given the same password for its output to match the original file.
    ''' </summary>
    Public Sub Encrypt_File(ByVal pwd As String, ByVal src As String, ByVal dest As String)
        CryptFile(pwd, src, dest, True)
    End Sub
    Public Sub Decrypt_File(ByVal pwd As String, ByVal src As String, ByVal dest As String)
        CryptFile(pwd, src, dest, False)
    End Sub

End Class

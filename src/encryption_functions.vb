Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Module encryption_functions

    ' ----------------------------------------------
    ' Symmetric encryption of the saved account details, the command-line
    ' security code and the web site links: Rijndael (AES) in CBC mode, the key
    ' derived from the pass phrase and salt by the named hash over the given
    ' number of iterations.  The text comes back as base64.
    ' ----------------------------------------------
    Public Class RijndaelSimple
        ''' <summary>
        ''' Decrypt only reverses Encrypt when it is given the same six values that were used to
        ''' encrypt, as with these shared defaults.
        ''' </summary>
        Public Shared passPhrase As String = "Spc-Collector-Pass-Phrase"
        Public Shared saltValue As String = "spc-salt-value"
        Public Shared hashAlgorithm As String = "SHA1"
        Public Shared passwordIterations As Integer = 2
        ''' <summary>
        ''' Converted as ASCII, so it must give exactly 16 bytes, the 128-bit block size
        ''' RijndaelManaged uses by default.
        ''' </summary>
        Public Shared initVector As String = "@4Kd9w!Zq7Rt2Lm0"
        ''' <summary>
        ''' In bits; create_cipher divides by 8, so 256 gives a 32-byte key.
        ''' </summary>
        Public Shared keySize As Integer = 256

        Public Shared Function Encrypt(ByVal plain_text As String, ByVal pass_phrase As String, ByVal salt_value As String, ByVal hash_algorithm As String, ByVal password_iterations As Integer, ByVal init_vector As String, ByVal key_size As Integer) As String
            Dim plain_bytes As Byte() = Encoding.UTF8.GetBytes(plain_text)
            Dim memory_stream As New MemoryStream()
            Dim crypto_stream As New CryptoStream(memory_stream, create_cipher(pass_phrase, salt_value, hash_algorithm, password_iterations, init_vector, key_size).CreateEncryptor(), CryptoStreamMode.Write)
            crypto_stream.Write(plain_bytes, 0, plain_bytes.Length)
            ' FlushFinalBlock writes the padded last block into the memory stream before its bytes
            ' are read; with the default PKCS7 padding a 5-byte input becomes one 16-byte block,
            ' or 24 base64 characters.
            crypto_stream.FlushFinalBlock()
            crypto_stream.Close()
            Return Convert.ToBase64String(memory_stream.ToArray())
        End Function

        Public Shared Function Decrypt(ByVal cipher_text As String, ByVal pass_phrase As String, ByVal salt_value As String, ByVal hash_algorithm As String, ByVal password_iterations As Integer, ByVal init_vector As String, ByVal key_size As Integer) As String
            ' Input that is not base64 fails here with a FormatException, before any decryption.
            Dim cipher_bytes As Byte() = Convert.FromBase64String(cipher_text)
            Dim crypto_stream As New CryptoStream(New MemoryStream(cipher_bytes), create_cipher(pass_phrase, salt_value, hash_algorithm, password_iterations, init_vector, key_size).CreateDecryptor(), CryptoStreamMode.Read)
            Dim reader As New StreamReader(crypto_stream, Encoding.UTF8)
            ' Reading the stream decrypts and strips the padding; a key or IV that differs from
            ' the one used to encrypt usually fails here with a CryptographicException.
            Dim plain_text As String = reader.ReadToEnd()
            reader.Close()
            Return plain_text
        End Function

        Private Shared Function create_cipher(ByVal pass_phrase As String, ByVal salt_value As String, ByVal hash_algorithm As String, ByVal password_iterations As Integer, ByVal init_vector As String, ByVal key_size As Integer) As RijndaelManaged
            ' Derives key bytes from the pass phrase, salt bytes, hash name and iteration count,
            ' so the same inputs always yield the same key.
            Dim key_source As New PasswordDeriveBytes(pass_phrase, Encoding.ASCII.GetBytes(salt_value), hash_algorithm, password_iterations)
            Dim cipher As New RijndaelManaged()
            cipher.Mode = CipherMode.CBC
            cipher.Key = key_source.GetBytes(key_size \ 8)
            cipher.IV = Encoding.ASCII.GetBytes(init_vector)
            Return cipher
        End Function
    End Class

End Module

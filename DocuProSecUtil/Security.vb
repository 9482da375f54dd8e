Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace DocuProSecUtil
    ''' <summary>
    ''' Symmetric encryption of text under a key text: AES-256-CBC with a random IV, then an HMAC-SHA256 over
    ''' IV and cipher text, all as Base64. Decrypt undoes Encrypt for the same key and throws
    ''' CryptographicException for another key or for text that Encrypt did not make.
    ''' </summary>
    Public Class Security
        ''' <summary>
        ''' The AES block size is 16 bytes, so the IV at the front of the body always takes 16
        ''' bytes.
        ''' </summary>
        Private Const IvLength As Integer = 16
        ''' <summary>
        ''' An HMAC-SHA256 tag is 32 bytes, so the payload is laid out as the IV, then the cipher
        ''' text, then the 32-byte MAC.
        ''' </summary>
        Private Const MacLength As Integer = 32

        Public Function Encrypt(plainText As String, key As String) As String
            Using aes As Aes = Aes.Create()
                aes.Key = _DeriveKey("enc", key)
                aes.GenerateIV()
                Using stream As New MemoryStream()
                    ' The IV is written before the CryptoStream opens, so it stays unencrypted at
                    ' the start of the body.
                    stream.Write(aes.IV, 0, IvLength)
                    Using crypto As New CryptoStream(stream, aes.CreateEncryptor(), CryptoStreamMode.Write)
                        Dim data = Encoding.UTF8.GetBytes(plainText)
                        crypto.Write(data, 0, data.Length)
                    End Using
                    ' The CryptoStream has been disposed by this point, which flushes the final
                    ' padded block, and ToArray still works on the closed MemoryStream.
                    Dim body = stream.ToArray()
                    ' For example, a 5-byte text pads to one 16-byte block, which gives a 32-byte
                    ' body, a 64-byte payload and 88 Base64 characters, and even empty text gives
                    ' 64 bytes.
                    Return Convert.ToBase64String(body.Concat(_Mac(key, body)).ToArray())
                End Using
            End Using
        End Function

        Public Function Decrypt(cipherText As String, key As String) As String
            Dim data As Byte()
            Try
                data = Convert.FromBase64String(cipherText)
            Catch ex As FormatException
                Throw New CryptographicException("The text is not encrypted.", ex)
            End Try
            ' Below 48 bytes there is no room for both an IV and a MAC, so such text is rejected
            ' before any hashing.
            If data.Length < IvLength + MacLength Then Throw New CryptographicException("The text is not encrypted.")

            Dim body = data.Take(data.Length - MacLength).ToArray()
            ' The MAC is checked before any decryption, so a wrong key or altered text fails here
            ' instead of giving garbage or a padding error.
            If Not _Mac(key, body).SequenceEqual(data.Skip(body.Length)) Then
                Throw New CryptographicException("The text was not encrypted with this key.")
            End If
            Using aes As Aes = Aes.Create()
                aes.Key = _DeriveKey("enc", key)
                aes.IV = body.Take(IvLength).ToArray()
                Using decryptor = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(body, IvLength, body.Length - IvLength))
                End Using
            End Using
        End Function

        Private Shared Function _DeriveKey(purpose As String, key As String) As Byte()
            Using sha As SHA256 = SHA256.Create()
                ' A key of Nothing is treated as an empty string, and the "enc" and "mac" prefixes
                ' give two different keys from one key text.
                Return sha.ComputeHash(Encoding.UTF8.GetBytes(purpose & ":" & If(key, String.Empty)))
            End Using
        End Function

        Private Shared Function _Mac(key As String, body As Byte()) As Byte()
            Using hmac As New HMACSHA256(_DeriveKey("mac", key))
                Return hmac.ComputeHash(body)
            End Using
        End Function
    End Class
End Namespace

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class SDKProSecurity

    ''' <summary>
    ''' Returns Base64 of the AES-CBC ciphertext of the UTF-8 text. The key and IV are fixed, so the
    ''' same input always gives the same output.
    ''' </summary>
    Public Shared Function EncryptAES(plainText As String) As String
        Dim key As String = "<ENCRYPTION_KEY>"
        ' Preparar clave de 256 bits
        Dim sha As SHA256 = SHA256.Create()
        ' Hashing the key string yields a 32-byte digest, whatever the string's length.
        Dim hash() As Byte = sha.ComputeHash(Encoding.ASCII.GetBytes(key))
        sha.Dispose()

        ' Preparar IV vacío de 128 bits
        Dim iv(15) As Byte ' Inicializados a 0

        ' Configurar AES
        Using aesAlg As Aes = Aes.Create()
            aesAlg.Mode = CipherMode.CBC
            Dim keyAES(31) As Byte
            ' All 32 digest bytes are copied, so the cipher runs as AES-256.
            Array.Copy(hash, 0, keyAES, 0, 32)
            aesAlg.Key = keyAES
            aesAlg.IV = iv

            ' Encrypter
            Using ms As New MemoryStream()
                Using encryptor As ICryptoTransform = aesAlg.CreateEncryptor(), cs As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                    Dim inputBytes() As Byte = Encoding.UTF8.GetBytes(plainText)
                    cs.Write(inputBytes, 0, inputBytes.Length)
                    ' Writes the final padded block, so 20 input bytes become 32 output bytes and
                    ' an empty string becomes one 16-byte block.
                    cs.FlushFinalBlock()
                End Using

                Dim encryptedBytes() As Byte = ms.ToArray()

                ' Devolver el resultado encriptado en base64
                Dim res As String = Convert.ToBase64String(encryptedBytes, 0, encryptedBytes.Length)
                Return res
            End Using
        End Using
    End Function
End Class

Imports System.Security.Cryptography
Imports System.Text

Module modEncryptTripleDES

    ''' <summary>
    ''' Encrypts and decrypts strings with Triple DES; key and IV are derived from a passphrase.
    ''' </summary>
    Public NotInheritable Class classSimple3Des

        Private tripledes As New TripleDESCryptoServiceProvider

        Public Sub New(key As String)
            tripledes.Key = hashpassphrase(key, tripledes.KeySize \ 8)
            tripledes.IV = hashpassphrase(key, tripledes.BlockSize \ 8)
        End Sub

        ''' <summary>
        ''' The SHA1 hash of the passphrase, cut or zero-padded to length bytes.
        ''' </summary>
        Private Function hashpassphrase(key As String, length As Integer) As Byte()
            Dim hash() As Byte = SHA1.Create().ComputeHash(Encoding.Unicode.GetBytes(key))
            ReDim Preserve hash(length - 1)
            Return (hash)
        End Function

        ''' <summary>
        ''' Returns the cipher text of plaintext as Base64.
        ''' </summary>
        Public Function EncryptData(plaintext As String) As String
            Dim plainbytes() As Byte = Encoding.Unicode.GetBytes(plaintext)
            Dim cipherbytes() As Byte = tripledes.CreateEncryptor().TransformFinalBlock(plainbytes, 0, plainbytes.Length)
            Return (Convert.ToBase64String(cipherbytes))
        End Function

        ''' <summary>
        ''' Returns the plain text of Base64 cipher text; "" for an empty stored value.
        ''' </summary>
        Public Function DecryptData(encryptedtext As String) As String
            If String.IsNullOrEmpty(encryptedtext) Then Return ("")
            Dim cipherbytes() As Byte = Convert.FromBase64String(encryptedtext)
            Dim plainbytes() As Byte = tripledes.CreateDecryptor().TransformFinalBlock(cipherbytes, 0, cipherbytes.Length)
            Return (Encoding.Unicode.GetString(plainbytes))
        End Function

    End Class

End Module

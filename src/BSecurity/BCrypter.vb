Imports System.Security.Cryptography
Imports System.Text

Namespace BSecurity

    ''' <summary>
    ''' Cifratura dei dati dei file di licenza (AES con chiave fissa, testo in Base64)
    ''' e hash delle password
    ''' </summary>
    ''' <remarks></remarks>
    Public Class BCrypter

        Private Const K_Chiave As String = "EllaNix.BSecurity.BCrypter"

        Private Shared Function CreaAes() As Aes
            Dim a As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                Dim h As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(K_Chiave))
                a.Key = h
                a.IV = h.Take(16).ToArray()
            End Using
            Return a
        End Function

        ''' <summary>
        ''' Cifra il testo; il risultato è in Base64
        ''' </summary>
        Public Shared Function Encrypt(ByVal Testo As String) As String
            Using a As Aes = CreaAes()
                Dim b As Byte() = Encoding.UTF8.GetBytes(Testo)
                Return Convert.ToBase64String(a.CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
            End Using
        End Function

        ''' <summary>
        ''' Decifra il testo prodotto da Encrypt
        ''' </summary>
        Public Shared Function Decrypt(ByVal Testo As String) As String
            Using a As Aes = CreaAes()
                Dim b As Byte() = Convert.FromBase64String(Testo)
                Return Encoding.UTF8.GetString(a.CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
            End Using
        End Function

        ''' <summary>
        ''' Hash SHA-256 della password, in Base64
        ''' </summary>
        Public Shared Function GetSecurePassword(ByVal Password As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(Password)))
            End Using
        End Function

    End Class

End Namespace

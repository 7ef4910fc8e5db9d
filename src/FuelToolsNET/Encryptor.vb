Imports System.Security.Cryptography
Imports System.Text

Namespace FuelToolsNET

    ''' <summary>
    ''' Symmetric encryption of text under a key derived from a key text, returned as Base64.
    ''' </summary>
    Public Class Encryptor

        Public Enum Providers
            Rijndael
        End Enum

        ''' <summary>Rijndael is the one provider there is, so the choice needs no keeping.</summary>
        Public Sub New(ByVal provider As Providers)
        End Sub

        ''' <summary>
        ''' The key is the SHA-256 hash of the key text and the IV its MD5 hash, so the same text
        ''' under the same key text always gives the same cipher text.
        ''' </summary>
        Public Function Encrypt(ByVal text As String, ByVal key As String) As String
            Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
            Using algorithm As New RijndaelManaged(), sha As SHA256 = SHA256.Create(), md5 As MD5 = MD5.Create()
                algorithm.Key = sha.ComputeHash(keyBytes)
                algorithm.IV = md5.ComputeHash(keyBytes)
                Using encryptor As ICryptoTransform = algorithm.CreateEncryptor()
                    Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
                    Return Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length))
                End Using
            End Using
        End Function

    End Class

End Namespace

' Replacement for the maker's shared library (Fenmelix.Act.Controls): encryption of the stored
' database passwords.
Imports System.Security.Cryptography

Namespace Fenmelix.Act.Controls

    ''' <summary>
    ''' AES with a key derived (PBKDF2) from a fixed phrase and a random salt. The result is Base64
    ''' of salt (16 bytes), IV (16 bytes) and cipher text, so the same text encrypts differently each
    ''' time and DecryptString gives it back.
    ''' </summary>
    Public NotInheritable Class Crypto

        Private Const Phrase As String = "TriggerCalc stored database password"
        Private Const SaltLength As Integer = 16

        Private Sub New()
        End Sub

        Private Shared Function NewAes(ByVal Salt() As Byte) As Aes
            Dim Algorithm As Aes = Aes.Create()
            Using Derived As New Rfc2898DeriveBytes(Phrase, Salt, 1000)
                Algorithm.Key = Derived.GetBytes(32)
            End Using
            Return Algorithm
        End Function

        Public Shared Function EncryptString(ByVal Text As String) As String
            Dim Salt(SaltLength - 1) As Byte
            Using Rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                Rng.GetBytes(Salt)
            End Using
            Using Algorithm As Aes = NewAes(Salt)
                Algorithm.GenerateIV()
                Dim Plain() As Byte = System.Text.Encoding.UTF8.GetBytes(If(Text, ""))
                Dim Cipher() As Byte
                Using Encryptor As ICryptoTransform = Algorithm.CreateEncryptor()
                    Cipher = Encryptor.TransformFinalBlock(Plain, 0, Plain.Length)
                End Using
                Using Result As New MemoryStream
                    Result.Write(Salt, 0, Salt.Length)
                    Result.Write(Algorithm.IV, 0, Algorithm.IV.Length)
                    Result.Write(Cipher, 0, Cipher.Length)
                    Return Convert.ToBase64String(Result.ToArray())
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The text EncryptString was given; "" for Nothing or "" (no password stored).
        ''' </summary>
        Public Shared Function DecryptString(ByVal Encrypted As String) As String
            If String.IsNullOrEmpty(Encrypted) Then Return ""
            Dim Data() As Byte = Convert.FromBase64String(Encrypted)
            Dim Salt(SaltLength - 1) As Byte
            Array.Copy(Data, Salt, SaltLength)
            Using Algorithm As Aes = NewAes(Salt)
                Dim IV(Algorithm.BlockSize \ 8 - 1) As Byte
                Array.Copy(Data, SaltLength, IV, 0, IV.Length)
                Algorithm.IV = IV
                Dim Start As Integer = SaltLength + IV.Length
                Using Decryptor As ICryptoTransform = Algorithm.CreateDecryptor()
                    Return System.Text.Encoding.UTF8.GetString(Decryptor.TransformFinalBlock(Data, Start, Data.Length - Start))
                End Using
            End Using
        End Function

    End Class

End Namespace

' Stand-in for the encryption library that CheckLizenz imports and that cannot be had here, written
' from its callers alone: RC2 with key and IV derived from the password (PBKDF2 over a random salt).
' What it writes is the salt, then the cipher of a check mark and the data; a text is Base64.
Namespace Global.TMGDevelopment.Security.CryptoText

    Public Enum AlgorithmEnum
        RC2_P1
    End Enum

    Public Class Encoder

        Private Const SaltLength As Integer = 8
        Private Shared ReadOnly CheckMark As Byte() = System.Text.Encoding.ASCII.GetBytes("RC2P1:")

        ''' <summary>True: 128-bit key, False: 64-bit key.</summary>
        Public Property HighEncryption As Boolean
        Public Property Algorithm As AlgorithmEnum = AlgorithmEnum.RC2_P1

        Public Function EncryptA(Password As String, Text As String) As String
            Return Convert.ToBase64String(Encrypt(Password, System.Text.Encoding.UTF8.GetBytes(Text)))
        End Function

        ''' <summary>Throws when Text was not written by EncryptA with this password.</summary>
        Public Function DecryptA(Password As String, Text As String) As String
            Return System.Text.Encoding.UTF8.GetString(Decrypt(Password, Convert.FromBase64String(Text)))
        End Function

        Public Sub EncryptFile(Password As String, SourceFile As String, TargetFile As String)
            IO.File.WriteAllBytes(TargetFile, Encrypt(Password, IO.File.ReadAllBytes(SourceFile)))
        End Sub

        ''' <summary>Writes the plain copy and returns True; False, writing nothing, when SourceFile
        ''' was not written by EncryptFile with this password.</summary>
        Public Function DecryptFile(Password As String, SourceFile As String, TargetFile As String) As Boolean
            Dim Data As Byte()
            Try
                Data = Decrypt(Password, IO.File.ReadAllBytes(SourceFile))
            Catch ex As System.Security.Cryptography.CryptographicException
                Return False
            End Try
            IO.File.WriteAllBytes(TargetFile, Data)
            Return True
        End Function

        Private Function Encrypt(Password As String, Data As Byte()) As Byte()
            Dim Salt(SaltLength - 1) As Byte
            Using Rng = System.Security.Cryptography.RandomNumberGenerator.Create()
                Rng.GetBytes(Salt)
            End Using
            Dim Plain = CheckMark.Concat(Data).ToArray()
            Using RC2 = CreateRC2(Password, Salt), Transform = RC2.CreateEncryptor()
                Return Salt.Concat(Transform.TransformFinalBlock(Plain, 0, Plain.Length)).ToArray()
            End Using
        End Function

        Private Function Decrypt(Password As String, Data As Byte()) As Byte()
            If Data.Length <= SaltLength Then Throw New System.Security.Cryptography.CryptographicException("Data too short.")
            Dim Plain As Byte()
            Using RC2 = CreateRC2(Password, Data.Take(SaltLength).ToArray()), Transform = RC2.CreateDecryptor()
                Plain = Transform.TransformFinalBlock(Data, SaltLength, Data.Length - SaltLength)
            End Using
            If Plain.Length < CheckMark.Length OrElse Not Plain.Take(CheckMark.Length).SequenceEqual(CheckMark) Then
                Throw New System.Security.Cryptography.CryptographicException("Wrong password or data.")
            End If
            Return Plain.Skip(CheckMark.Length).ToArray()
        End Function

        Private Function CreateRC2(Password As String, Salt As Byte()) As System.Security.Cryptography.RC2
            Dim RC2 = System.Security.Cryptography.RC2.Create()
            Using Kdf As New System.Security.Cryptography.Rfc2898DeriveBytes(Password, Salt, 1000)
                RC2.KeySize = If(HighEncryption, 128, 64)
                RC2.Key = Kdf.GetBytes(RC2.KeySize \ 8)
                RC2.IV = Kdf.GetBytes(RC2.BlockSize \ 8)
            End Using
            Return RC2
        End Function

    End Class

End Namespace

Namespace CommonLibrary
    ''' <summary>Hashing and the locking (encryption) of local files.</summary>
    Public Class Crypto
        Public Class Hash
            Public Enum Methods
                ToMD5 = 1
            End Enum

            ''' <summary>The hash of a text (UTF-8) by the given method.</summary>
            Public Shared Function Compute(ByVal sText As String, ByVal eMethod As Methods) As Byte()
                Select Case eMethod
                    Case Methods.ToMD5
                        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create
                            Return md5.ComputeHash(Text.Encoding.UTF8.GetBytes(sText))
                        End Using
                End Select
                Throw New ArgumentException("Unknown hash method " & CInt(eMethod))
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Locks a local file (encrypts it in place, AES with a key hashed from the file's name) so that
    ''' it cannot be read or edited by hand, and unlocks it again to read it.
    ''' </summary>
    Public Class clsEncDec
        Private Shared ReadOnly _bytMarker As Byte() = Text.Encoding.ASCII.GetBytes("LOCKED01")

        Private Shared Function CreateAes(ByVal sFileName As String, ByVal eMethod As Crypto.Hash.Methods) As Security.Cryptography.Aes
            Dim aes As Security.Cryptography.Aes = Security.Cryptography.Aes.Create
            aes.Key = Crypto.Hash.Compute(IO.Path.GetFileName(sFileName).ToUpperInvariant, eMethod)
            Return aes
        End Function

        Private Shared Function IsLocked(ByVal bytData As Byte()) As Boolean
            Return bytData.Length >= _bytMarker.Length + 16 AndAlso bytData.Take(_bytMarker.Length).SequenceEqual(_bytMarker)
        End Function

        ''' <summary>Encrypts the file in place (a file already locked is left as it is).</summary>
        Public Sub File_Lock(ByVal sFileName As String, ByVal eMethod As Crypto.Hash.Methods)
            Dim bytData As Byte() = IO.File.ReadAllBytes(sFileName)
            If IsLocked(bytData) Then Return
            Using aes As Security.Cryptography.Aes = CreateAes(sFileName, eMethod)
                aes.GenerateIV()
                Using encryptor As Security.Cryptography.ICryptoTransform = aes.CreateEncryptor
                    Dim bytCipher As Byte() = encryptor.TransformFinalBlock(bytData, 0, bytData.Length)
                    IO.File.WriteAllBytes(sFileName, _bytMarker.Concat(aes.IV).Concat(bytCipher).ToArray)
                End Using
            End Using
        End Sub

        ''' <summary>Decrypts a locked file in place (a file that is not locked is left as it is).</summary>
        Public Sub File_UnLock(ByVal sFileName As String, ByVal eMethod As Crypto.Hash.Methods)
            Dim bytData As Byte() = IO.File.ReadAllBytes(sFileName)
            If Not IsLocked(bytData) Then Return
            Using aes As Security.Cryptography.Aes = CreateAes(sFileName, eMethod)
                aes.IV = bytData.Skip(_bytMarker.Length).Take(16).ToArray
                Using decryptor As Security.Cryptography.ICryptoTransform = aes.CreateDecryptor
                    Dim iStart As Integer = _bytMarker.Length + 16
                    IO.File.WriteAllBytes(sFileName, decryptor.TransformFinalBlock(bytData, iStart, bytData.Length - iStart))
                End Using
            End Using
        End Sub
    End Class
End Namespace

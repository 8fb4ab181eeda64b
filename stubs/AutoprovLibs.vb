' Stand-in for the maker's AutoprovLibs library (profile structures and AES): only the members the
' back end calls, doing the real work.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace AutoprovLibs.v2.Structures

    Public Class AutoprovProfile
        Public Property Scheme As AutoprovScheme
        Public Property AprParams As List(Of PhoneParams.AprParam)
    End Class

    Public Class AutoprovScheme
        Public Property GUID As String
        Public Property Description As String
    End Class

    Public Class PhoneParams
        Public Class AprParam
            Public Property Name As String
            Public Property Value As String
        End Class
    End Class

End Namespace

Namespace AutoprovLibs.v2017

    Public Module Cloud

        ''' <summary>The stand-in's own key for the provisioning data.</summary>
        Public Const AES_Encryption_SDK_INTERN_KEY As String = "sandbox-sdk-intern-key"

        ''' <summary>
        ''' AES-256 in CBC mode, its key the SHA-256 of the key text. The text is Base64 of a random IV
        ''' followed by the cipher.
        ''' </summary>
        Public Class AESCrypto

            Private Shared Function Create(key As String) As Aes
                Dim algorithm As Aes = Aes.Create()
                algorithm.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(key))
                Return algorithm
            End Function

            Public Class Encryption
                Public Shared Function String2String(text As String, key As String) As String
                    Return Bytes2String(Encoding.UTF8.GetBytes(text), key)
                End Function

                Public Shared Function Bytes2String(bytes As Byte(), key As String) As String
                    Using algorithm As Aes = Create(key), output As New MemoryStream
                        output.Write(algorithm.IV, 0, algorithm.IV.Length)
                        Using crypto As New CryptoStream(output, algorithm.CreateEncryptor(), CryptoStreamMode.Write)
                            crypto.Write(bytes, 0, bytes.Length)
                        End Using
                        Return Convert.ToBase64String(output.ToArray())
                    End Using
                End Function
            End Class

            Public Class Decryption
                ''' <summary>Throws on text that is not Base64, not this key's cipher, or not UTF-8.</summary>
                Public Shared Function String2String(text As String, key As String) As String
                    Dim data As Byte() = Convert.FromBase64String(text)
                    Using algorithm As Aes = Create(key)
                        algorithm.IV = data.Take(16).ToArray()
                        Dim plain As Byte() = algorithm.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16)
                        Return New UTF8Encoding(False, True).GetString(plain)
                    End Using
                End Function
            End Class

        End Class

    End Module

End Namespace

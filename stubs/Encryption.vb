' Stand-in for the outside symmetric encryption library that XmlEncryption calls (namespace
' Encryption), which no registry serves. Only the members XmlEncryption uses: Data holds a key,
' a text or a buffer, and Symmetric encrypts and decrypts it with Rijndael (AES) from
' System.Security.Cryptography, its key the SHA-256 hash of the given key.
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption

    Public Class Data
        Friend Value As Byte()

        Public Sub New(ByVal bytes As Byte())
            Value = bytes
        End Sub

        Public Sub New(ByVal text As String)
            Value = Encoding.UTF8.GetBytes(text)
        End Sub

        Public ReadOnly Property Bytes() As Byte()
            Get
                Return Value
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return Encoding.UTF8.GetString(Value)
            End Get
        End Property
    End Class

    Public Class Symmetric
        Public Enum Provider
            Rijndael
        End Enum

        ' Fixed, so that what one instance encrypts another decrypts later.
        Friend Shared ReadOnly DefaultInitializationVector As Byte() = Encoding.ASCII.GetBytes("FixedInitVector!")
        Friend Cipher As SymmetricAlgorithm

        Public Sub New(ByVal key As Data, ByVal provider As Provider, ByVal useDefaultInitializationVector As Boolean)
            Cipher = Rijndael.Create()
            Using hash As SHA256 = SHA256.Create()
                Cipher.Key = hash.ComputeHash(key.Bytes)
            End Using
            If useDefaultInitializationVector Then Cipher.IV = DefaultInitializationVector
        End Sub

        Public Function Encrypt(ByVal plain As Data) As Data
            Return New Data(Cipher.CreateEncryptor().TransformFinalBlock(plain.Bytes, 0, plain.Bytes.Length))
        End Function

        Public Function Decrypt(ByVal encrypted As Data) As Data
            Return New Data(Cipher.CreateDecryptor().TransformFinalBlock(encrypted.Bytes, 0, encrypted.Bytes.Length))
        End Function
    End Class

End Namespace

' Derives a symmetric key and IV from a password with Rfc2898DeriveBytes (PBKDF2), using the Salt
' and Iterations properties. Transform then pushes bytes through any ICryptoTransform, such as one
' made from the prepared algorithm. Both sides must use the same password, Salt, Iterations and
' key length to get matching output.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography

Namespace Encryption
    <LicenseProviderAttribute(GetType(j.gg))>
    Public Class SymetricEncryptionHelper
        Public Property Salt As Byte() = {&H5A, &H4C, &H9E, &H21, &H7B, &HC3, &H36, &HD8, &H0F, &H84, &H6A, &HE5, &H12, &HB7, &H4D, &H93}

        Public Property Iterations As Integer = 10000

        Shared Sub New()
            LicenseManager.Validate(GetType(SymetricEncryptionHelper))
        End Sub

        Public Function InitSymmetric(algorithm As SymmetricAlgorithm, password As String, key_bit_length As Integer) As SymmetricAlgorithm
            Using key = New Rfc2898DeriveBytes(password, Salt, Iterations)
                If Not algorithm.ValidKeySize(key_bit_length) Then
                    Throw New InvalidOperationException("")
                End If

                ' Key and IV come from one continuing derivation stream, so their order matters: a
                ' 256-bit AES key takes the first 32 bytes and its 128-bit IV the next 16.
                algorithm.Key = key.GetBytes(key_bit_length \ 8)
                algorithm.IV = key.GetBytes(algorithm.BlockSize \ 8)
            End Using
            Return algorithm
        End Function
        Public Function Transform(bytes As Byte(), selectCryptoTransform As ICryptoTransform) As Byte()
            Using ms = New MemoryStream()
                Using cryptoStream = New CryptoStream(ms, selectCryptoTransform, CryptoStreamMode.Write)
                    cryptoStream.Write(bytes, 0, bytes.Length)
                End Using
                ' Closing the CryptoStream writes the final padded block, so ToArray must come
                ' after the inner Using.
                Return ms.ToArray()
            End Using
        End Function
    End Class
End Namespace

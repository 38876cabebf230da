' Wraps RSACryptoServiceProvider around one key held as XML in Key. GenerateKeyPair fills that key
' with a new 2048-bit pair that includes the private parameters. Each operation creates a fresh
' provider and reloads the XML, so no provider state carries over between calls. Encrypt splits
' text into OAEP-sized chunks, encrypts each one, reverses its bytes and joins the Base64 pieces.
' Decrypt undoes those steps in mirror order. SignHash and VerifySignature map the HashAlgorithms
' value to an OID through GetHashAlgorithmName.
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption
    <LicenseProviderAttribute(GetType(j.gg))>
    Public Class RSAHelper

        ''' <summary>
        ''' Used only by GenerateKeyPair; Encrypt and Decrypt take block sizes from the loaded key's
        ''' KeySize, so keys of other sizes assigned through Key still work.
        ''' </summary>
        Private Const RSA_2048 As Integer = 2048

        Private _Key As String

        Shared Sub New()
            ' Runs once before the type is first used; LicenseManager.Validate throws when no
            ' valid license is granted, so the class cannot be used then.
            LicenseManager.Validate(GetType(RSAHelper))
        End Sub

        Public Sub New()
        End Sub

        Public Property Key As String
            Get
                Return _Key
            End Get
            Set(value As String)
                ' The field is reassigned only when String.Compare reports a difference.
                If String.Compare(value, _Key) <> 0 Then
                    _Key = value
                End If
            End Set
        End Property

        Public ReadOnly Property PublicKey As String
            Get
                Dim isEmpty As Boolean = String.IsNullOrEmpty(Key)

                If isEmpty Then
                    Return String.Empty
                End If

                ' Loads the full key XML and exports only the public parameters, which is enough
                ' for Encrypt and VerifySignature on another instance.
                Using provider As New RSACryptoServiceProvider
                    Const includePrivateParameters As Boolean = False
                    Dim publicKeyXml As String
                    provider.FromXmlString(Key)
                    publicKeyXml = provider.ToXmlString(includePrivateParameters)
                    Return publicKeyXml
                End Using

            End Get
        End Property

        Public Enum HashAlgorithms
            MD5 = 0
            SHA = 1
            SHA1 = 2
            SHA256 = 3
            SHA384 = 4
            SHA512 = 5
        End Enum

        Public Sub GenerateKeyPair()
            Using Provider As New RSACryptoServiceProvider(RSA_2048)
                Const includePrivateParameters As Boolean = True
                _Key = Provider.ToXmlString(includePrivateParameters)
            End Using
        End Sub

        Public Function Encrypt(data As String) As String
            Dim isEmpty As Boolean = String.IsNullOrEmpty(Key)

            If isEmpty Then
                Return String.Empty
            End If

            Using provider As New RSACryptoServiceProvider
                provider.FromXmlString(Key)
                Dim encryptKeyByteLength = provider.KeySize \ 8
                Dim paddingLength = 42 ' See: https://docs.microsoft.com/en-us/dotnet/api/system.security.cryptography.rsacryptoserviceprovider.encrypt?view=netframework-4.7.2#System_Security_Cryptography_RSACryptoServiceProvider_Encrypt_System_Byte___System_Boolean_
                ' With a 2048-bit key, 256 bytes minus 42 bytes of OAEP overhead gives 214-byte
                ' plaintext chunks.
                Dim blockSize = encryptKeyByteLength - paddingLength '42 is padding length 
                Dim dataToEncrypt = ZaltaLor.Common.String.Convert.StringToBytes(data)
                Dim length = dataToEncrypt.Length
                Dim blockCount = length \ blockSize
                Dim result = New StringBuilder()
                ' blockCount counts whole chunks, and the loop runs one extra pass for the
                ' remainder: 500 bytes gives 500\214 = 2, so the passes copy 214, 214 and 72
                ' bytes.
                For i = 0 To blockCount
                    Dim dataToProceed = New Byte(If(length - blockSize * i > blockSize, blockSize, length - blockSize * i) - 1) {}
                    Buffer.BlockCopy(dataToEncrypt, blockSize * i, dataToProceed, 0, dataToProceed.Length)
                    Dim resultBytes = provider.Encrypt(dataToProceed, True) '<---- Does not work with Win98
                    ' Decrypt reverses each fragment before decrypting it, so the two reversals
                    ' must change together.
                    Array.Reverse(resultBytes)
                    ' Each chunk yields KeySize\8 bytes of ciphertext, so every Base64 piece has
                    ' the same length. Decrypt relies on that to split the string without
                    ' separators.
                    result.Append(Convert.ToBase64String(resultBytes))
                Next
                Return result.ToString
            End Using
        End Function

        Public Function Decrypt(data As String) As String
            Dim isEmpty As Boolean = String.IsNullOrEmpty(Key)

            If isEmpty Then
                Return String.Empty
            End If

            Using provider As New RSACryptoServiceProvider
                provider.FromXmlString(Key)
                Dim encryptKeyHalfByteLength As Integer = provider.KeySize \ 8
                Dim encryptKeyHalfBase64StringLength As Integer
                ' This is the Base64 length of one ciphertext block, rounded up to a whole
                ' 4-character group: 256 bytes gives 85*4+4 = 344 characters.
                If encryptKeyHalfByteLength Mod 3 <> 0 Then
                    encryptKeyHalfBase64StringLength = (encryptKeyHalfByteLength \ 3) * 4 + 4
                Else
                    encryptKeyHalfBase64StringLength = (encryptKeyHalfByteLength \ 3) * 4
                End If
                ' Characters after the last full piece are ignored.
                Dim blockCount As Integer = data.Length \ encryptKeyHalfBase64StringLength
                Dim total = New List(Of Byte)
                For i = 0 To (blockCount - 1)
                    Dim fragment = Convert.FromBase64String(data.Substring(encryptKeyHalfBase64StringLength * i, encryptKeyHalfBase64StringLength))
                    Array.Reverse(fragment)
                    Dim decryptOne = provider.Decrypt(fragment, True)
                    total.AddRange(decryptOne)
                Next
                ' This conversion must mirror the string-to-bytes conversion used in Encrypt, or
                ' the text will not round-trip.
                Return ZaltaLor.Common.String.Convert.BytesToString(total.ToArray)
            End Using
        End Function

        Private Function GetHashAlgorithmName(hashAlgorithmUsed As RSAHelper.HashAlgorithms) As String
            Select Case hashAlgorithmUsed
                Case HashAlgorithms.MD5
                    Return "MD5"
                Case HashAlgorithms.SHA
                    Return "SHA"
                Case HashAlgorithms.SHA1
                    Return "SHA1"
                Case HashAlgorithms.SHA256
                    Return "SHA256"
                Case HashAlgorithms.SHA384
                    Return "SHA384"
                Case HashAlgorithms.SHA512
                    Return "SHA512"
                Case Else
            End Select
            ' Values outside the listed cases fall through to SHA256.
            Return "SHA256"
        End Function

        Public Function SignHash(hashedValue() As Byte, hashAlgorithmUsed As RSAHelper.HashAlgorithms) As Byte()
            Dim hashAlgoName As String
            hashAlgoName = GetHashAlgorithmName(hashAlgorithmUsed)

            Using provider As New RSACryptoServiceProvider
                ' Signing needs Key to hold the private parameters, and hashedValue must already
                ' be the digest produced by the chosen algorithm.
                provider.FromXmlString(Key)
                Return provider.SignHash(hashedValue, CryptoConfig.MapNameToOID(hashAlgoName))
            End Using
        End Function

        Public Function VerifySignature(hashedValue() As Byte, signature() As Byte, hashAlgorithmUsed As RSAHelper.HashAlgorithms) As Boolean
            Dim hashAlgoName1 As String
            hashAlgoName1 = GetHashAlgorithmName(hashAlgorithmUsed)

            Using provider As New RSACryptoServiceProvider
                ' Only the public parameters are needed here, so XML from PublicKey is enough.
                provider.FromXmlString(Key)
                Return provider.VerifyHash(hashedValue, CryptoConfig.MapNameToOID(hashAlgoName1), signature)
            End Using
        End Function
    End Class
End Namespace

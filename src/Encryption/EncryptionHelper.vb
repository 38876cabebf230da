Imports System.Security.Cryptography
Imports ZaltaLor.Common.String

Namespace Encryption
    '	Provides encryption facilities.
    Public NotInheritable Class EncryptionHelper

#Region " Constructors "
        ''' <summary>
        ''' With a private constructor the class cannot be instantiated and only its shared members
        ''' are used.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region " Methods "
        '	Provides AES256 decryption using the specified key.
        Public Shared Function DecryptAES256(cipher_text As Byte(), key As String) As Byte()
            '	Checks that the parameters are valid.
            If cipher_text Is Nothing Then Throw New ArgumentNullException("cipher_text")
            ' An empty key is rejected too and is reported as ArgumentNullException, just like a
            ' null one.
            If String.IsNullOrEmpty(key) Then Throw New ArgumentNullException("key")
            '	Initializes the helper.
            Dim sc = New SymetricEncryptionHelper()
            ' EncryptAES256 initialises the algorithm the same way, so data round-trips only when
            ' both calls pass the same key string.
            Dim algo = sc.InitSymmetric(Aes.Create, key, 256)
            '	Decrypts the data.
            Using algo
                ' Return inside Using still disposes the algorithm, after Transform has produced
                ' its result.
                Return sc.Transform(cipher_text, algo.CreateDecryptor)
            End Using
        End Function
        '	Provides AES256 decryption using the specified key.
        '	The strings are converted using Convert.
        Public Shared Function DecryptAES256(cipher_text As String, key As String) As String
            '	Checks that the parameters are valid.
            If String.IsNullOrEmpty(cipher_text) Then Throw New ArgumentNullException("cipher_text")
            ' Both checks reject empty strings, while the byte overloads accept empty arrays. The
            ' cipher text is the Base64 that EncryptAES256(String) gives, so its input should come
            ' from that overload.
            If String.IsNullOrEmpty(key) Then Throw New ArgumentNullException("key")
            '	Converts the Base64 cipher text into bytes.
            Dim buffer = System.Convert.FromBase64String(cipher_text)
            '	Decrypts the data.
            Dim decrypted = DecryptAES256(buffer, key)
            '	Converts the decrypted content back into a string.
            Return Convert.BytesToString(decrypted)
        End Function
        '	Provides AES256 encryption using the specified key.
        Public Shared Function EncryptAES256(plain_text As Byte(), key As String) As Byte()
            '	Checks that the parameters are valid.
            If plain_text Is Nothing Then Throw New ArgumentNullException("plain_text")
            If String.IsNullOrEmpty(key) Then Throw New ArgumentNullException("key")
            '	Initializes the helper.
            Dim sc = New SymetricEncryptionHelper()
            Dim algo = sc.InitSymmetric(Aes.Create, key, 256)
            '	Encrypts the data.
            Using algo
                Return sc.Transform(plain_text, algo.CreateEncryptor)
            End Using
        End Function
        '	Provides AES256 encryption using the specified key.
        '	The strings are converted using Convert.
        Public Shared Function EncryptAES256(plain_text As String, key As String) As String
            '	Checks that the parameters are valid.
            If String.IsNullOrEmpty(plain_text) Then Throw New ArgumentNullException("plain_text")
            If String.IsNullOrEmpty(key) Then Throw New ArgumentNullException("key")
            '	Converts the strings into bytes.
            Dim buffer = Convert.StringToBytes(plain_text)
            '	Encrypts the data.
            Dim encrypted = EncryptAES256(buffer, key)
            '	Converts the encrypted content into Base64, which keeps every byte.
            Return System.Convert.ToBase64String(encrypted)
        End Function
#End Region
    End Class
End Namespace

' Stands in for the Chilkat RSA component (commercial, cannot be had): it hands the two calls the
' licence engine makes on to System.Security.Cryptography.RSACryptoServiceProvider.
Imports System.Security.Cryptography

Friend Class ChilkatRsa

    Private ReadOnly rsa As RSACryptoServiceProvider

    Public Sub New(ByVal keySize As Integer)
        rsa = New RSACryptoServiceProvider(keySize)
    End Sub

    Public Sub FromXmlString(ByVal xml As String)
        rsa.FromXmlString(xml)
    End Sub

    ''' <summary>
    ''' The hash is the engine's 16-byte MD5 (q.fz.gbu).
    ''' </summary>
    Public Function VerifyHash(ByVal hash As Byte(), ByVal signature As Byte()) As Boolean
        Return rsa.VerifyHash(hash, CryptoConfig.MapNameToOID("MD5"), signature)
    End Function

End Class

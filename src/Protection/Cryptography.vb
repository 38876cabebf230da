' Wraps license-engine calls and symmetric encryption of license data. TryUpdateState and
' UpdateState pass data to LicenseEngine.GetLicense while holding the LicenseEngine.gdz lock, and
' UpdateState returns whatever that call leaves in StateBytes. Encrypt and Decrypt use the
' algorithm from CryptoProvider.gbt in CBC mode, with LicenseEngine.gel as key and gem as IV, so
' they round-trip only while those values stay the same.
Imports ZaltaLor
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text


Namespace Global.Protection


    Class LicenseCrypto

        ''' <summary>
        ''' Starts as a zero-length array; UpdateState resets it before each engine call.
        ''' </summary>
        Friend Shared StateBytes As Byte() = New Byte(-1) {}

        Public Shared Function TryUpdateState(ByVal data_to_encrypt As Byte()) As Boolean
            SyncLock LicenseEngine.gdz
                ' True when GetLicense returns any object; this call differs from UpdateState's
                ' only in its last two flags.
                Return New LicenseEngine().GetLicense(Nothing, GetType(XWC4), Nothing, True, False, False, False, "", "", data_to_encrypt, False, True, False) IsNot Nothing
            End SyncLock
        End Function

        Public Shared Function UpdateState(ByVal data_to_encrypt As Byte()) As Byte()

            ' Cleared first, so a call that sets nothing yields an empty array instead of the
            ' previous result.
            LicenseCrypto.StateBytes = New Byte(-1) {}

            SyncLock LicenseEngine.gdz
                Call New LicenseEngine().GetLicense(Nothing, GetType(XWC4), Nothing, True, False, False, False, "", "", data_to_encrypt, False, False, True)
            End SyncLock

            Return LicenseCrypto.StateBytes

        End Function

        Public Shared Function Encrypt(ByVal dataToEncrypt As Byte()) As Byte()

            Dim result As Byte() = dataToEncrypt
            Dim bytesToEncrypt As Byte() = result

            Dim RMCrypto As SymmetricAlgorithm = CryptoProvider.gbt()
            RMCrypto.Mode = CipherMode.CBC

            Dim ee As ICryptoTransform = RMCrypto.CreateEncryptor(LicenseEngine.gel, LicenseEngine.gem)
            Dim thisMs As New MemoryStream()
            Dim thisCs As New CryptoStream(thisMs, ee, CryptoStreamMode.Write)
            thisCs.Write(bytesToEncrypt, 0, bytesToEncrypt.Length)
            thisCs.FlushFinalBlock()
            ' ToArray copies the finished ciphertext, including the final block written by
            ' FlushFinalBlock.
            result = thisMs.ToArray()

            thisMs.Close()

            Return result
        End Function

        Public Shared Function Decrypt(ByVal data_to_decrypt As Byte()) As Byte()

            Dim dd As ICryptoTransform
            Dim thisMs As MemoryStream
            Dim thisCs As CryptoStream

            Try

                Dim bytesToDecrypt As Byte() = data_to_decrypt

                Dim RMCrypto As SymmetricAlgorithm = CryptoProvider.gbt()

                RMCrypto.Mode = CipherMode.CBC

                dd = RMCrypto.CreateDecryptor(LicenseEngine.gel, LicenseEngine.gem)
                thisMs = New MemoryStream()
                thisCs = New CryptoStream(thisMs, dd, CryptoStreamMode.Write)
                thisCs.Write(bytesToDecrypt, 0, bytesToDecrypt.Length)
                thisCs.FlushFinalBlock()
                Dim decryptBytes As Byte() = thisMs.ToArray()

                thisMs.Close()
                thisCs.Close()

                Return decryptBytes

            Catch

                ' Any failure, such as a wrong key or corrupt input, yields Nothing instead of an
                ' exception; Encrypt has no such guard.
                Return Nothing

            End Try

        End Function

        Public Shared Function GetKey() As Byte()

            Return CryptoProvider.gbu(GetKeySeed())

        End Function

        Friend Shared Function GetKeySeed() As Byte()

            ' Encoding.Unicode gives UTF-16 little-endian bytes, two per character; GetKey passes
            ' these through CryptoProvider.gbu.
            Return Encoding.Unicode.GetBytes(CryptoProvider.gbx(5008))

        End Function


    End Class

    Class KeyAuthorisation

        Public Shared Function Encrypt(ByVal keyAuthorisationString As String, ByVal data_to_encrypt As Byte()) As Byte()

            ' Builds a fresh ShortCrypto from the authorisation string on each call and returns
            ' its encryption of the data.
            Dim CRLcrypto As New LicenseEngine.ShortCrypto(keyAuthorisationString)
            Return CRLcrypto.Encrypt(data_to_encrypt)

        End Function


    End Class

End Namespace

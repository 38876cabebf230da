' Describes a license that can lock, unlock and find an Aegis feature against a window handle, and
' reports its lock type, its expiry date and a settable NoNags flag.
Namespace Licensing.Interfaces
    Public Interface IDMLicense

        Property NoNags As Boolean

        ReadOnly Property LockType() As String

#Region "TRIAL"
        ReadOnly Property ExpiryDate() As Date
#End Region

#Region "DONGLE"
#Region "TOOLS FOR LICENSING"

        Sub Lock(ByVal windowHandle As IntPtr, ByVal feature As ZaltaLor.Licensing.Entities.Synelin.DmLicense.AegisFeature)

        Sub Unlock()

        Function Find(ByVal windowHandle As IntPtr, ByVal feature As ZaltaLor.Licensing.Entities.Synelin.DmLicense.AegisFeature) As Boolean

#End Region
#End Region

    End Interface
End Namespace

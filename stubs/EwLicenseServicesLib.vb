' Stands in for EwLicenseServicesLib, the COM licence service of a third-party mining package
' (cannot be had). There is no licence service behind it: finding, locking or checking a licence
' always fails, and nothing is ever licensed.
Namespace Global.EwLicenseServicesLib

    Public Enum EwLicenseType
        ewLicenseTypeNone
        ewLicenseTypeViewer
        ewLicenseTypeDesigner
        ewLicenseTypeAegisAnalyser
        ewLicenseTypeAegisDispatch
        ewLicenseTypeAegisTruck
        ewLicenseTypeAegisElectronicDataCapture
        ewLicenseTypePCDV
        ewLicenseTypeAegisGeologyPlus
        ewLicenseTypeAegisGeology60
    End Enum

    Public Class EwLicenseServicesClass

        Public Property NoNags As Integer
        Public Property ParentWindow As Integer
        Public Property ProcessID As Integer

        Public ReadOnly Property LicenseType As EwLicenseType = EwLicenseType.ewLicenseTypeNone

        Public ReadOnly Property ExpiryDate As Date = Date.MinValue

        Public Sub FindLicense(ByVal address As String)
            Throw New Runtime.InteropServices.COMException("No licence service: " & address)
        End Sub

        Public Sub ApplicationLockLicense(ByVal address As String)
            Throw New Runtime.InteropServices.COMException("No licence service: " & address)
        End Sub

        Public Sub CheckLock()
            Throw New Runtime.InteropServices.COMException("No licence service")
        End Sub

        Public Sub UnlockLicense()
        End Sub

    End Class

End Namespace

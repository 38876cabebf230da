' Describes a license backed by an MLMAnyObject manager that locks and unlocks an Aegis feature,
' exposing the locked feature and whether a lock is held.
Imports MLMAnyObject

Namespace Licensing.Interfaces
    Public Interface IMineRPLicense
        ReadOnly Property LicenseManager As MLMAnyObject.MLMAnyObject

#Region "Lock / Unlock Feature"

        Sub Lock(ByVal feature As Entities.Synelin.DmLicense.AegisFeature)

        Sub Unlock()

#End Region

#Region "PROPERTIES"

        ReadOnly Property LockedFeature As Entities.Synelin.DmLicense.AegisFeature

        ReadOnly Property IsFeatureLocked As Boolean

#End Region

    End Interface
End Namespace

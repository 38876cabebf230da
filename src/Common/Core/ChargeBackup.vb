Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
Public Class ChargeBackup
    Public ReadOnly Property Charge As Charge

    Public ReadOnly Property ChargeCopy As Charge

    Public ReadOnly Property PrimingPointsBackup As List (Of PrimingPointBackup)

    ''' <summary>
    ''' Hands this backup to its charge; without a charge set, restoring throws.
    ''' </summary>
    Public Sub Restore
        If Charge Is Nothing Then Throw New Exception ("Charge not set.")
        Charge.Restore (Me)
    End Sub
End Class
End Namespace

Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
Public Class ChargeBackup
    Public ReadOnly Property Charge As Charge

    Public ReadOnly Property ChargeCopy As Charge

    Public ReadOnly Property PrimingPointsBackup As List (Of PrimingPointBackup)

    ''' <summary>
    ''' Remembers the charge, a copy of its state on the same hole, and a backup of each priming point.
    ''' </summary>
    Public Sub New(charge As Charge)
        Me.Charge = charge
        ChargeCopy = charge.Clone(charge.Hole)
        PrimingPointsBackup = charge.primingPoints.Select(Function(pp) New PrimingPointBackup(pp)).ToList()
    End Sub

    ''' <summary>
    ''' Hands this backup to its charge; without a charge set, restoring throws.
    ''' </summary>
    Public Sub Restore
        If Charge Is Nothing Then Throw New Exception ("Charge not set.")
        Charge.Restore (Me)
    End Sub
End Class
End Namespace

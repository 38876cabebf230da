' Pairs a Pivot with a Hole; both are set by the constructor and can be reassigned afterwards
' through the properties.
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry

Namespace RingGeneration
    Public Class PivotHole
        Public Sub New(pivot As Pivot, hole As Hole)
            Me.Pivot = pivot
            Me.Hole = hole
        End Sub

        Public Property Pivot As Pivot
        Public Property Hole As Hole
    End Class
End Namespace

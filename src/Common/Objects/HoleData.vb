' A plain container that pairs a list of holes with a list of pivot points.
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Objects
    Public Class HoleData
        Public Property Holes As List(Of Core.Hole)
        Public Property PivotPoints As List(Of Point3)
    End Class
End Namespace

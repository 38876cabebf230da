Namespace Common.Math.Geometry
Public Module PointFExtensions

    Public Function GetCircleOutline( _
        ByVal centerPoint As PointF, _
        ByVal radius As Single, _
        Optional ByVal numOutlinePoints As Integer = 100) _
            As PolygonF

        ' Fewer than 4 points cannot outline a closed area, so the call fails early instead of
        ' returning a degenerate polygon.
        If numOutlinePoints < 4 Then Throw New ArgumentException("Minimum of 4 output points required")

        Dim outputPoints As New List(Of PointF)
        Dim angle As Double = 0 ' Start at the 3 o'clock position
        ' For example, the default 100 points gives a step of 2π/100, about 0.0628 radians between
        ' points.
        Dim stepSize As Double = (2 * System.Math.PI) / numOutlinePoints

        Dim x As Double = 0
        Dim y As Double = 0
        ' The loop stops after the requested number of points, so the start point is never added again at the end.
        While outputPoints.Count < numOutlinePoints

            ' Calculate unit circle position...
            x = System.Math.Cos(angle) * radius + centerPoint.X
            y = System.Math.Sin(angle) * radius + centerPoint.Y

            ' Store this point and move on
            outputPoints.Add(New PointF(CSng(x), CSng(y)))
            angle += stepSize
        End While
        Return New PolygonF(outputPoints)
    End Function

End Module
End Namespace

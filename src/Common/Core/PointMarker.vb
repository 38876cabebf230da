Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
''' <summary>
''' A named point that can be plotted in a view or chart
''' </summary>
Public Class PointMarker
    ''' <summary>
    ''' Values are fixed here; all three properties are read-only afterwards.
    ''' </summary>
    Sub New(ByVal pt As Point2, ByVal name As String, ByVal seriesName As String)
        Point = pt
        Me.Name = name
        Me.SeriesName = seriesName
    End Sub
    Public ReadOnly Property Point As Point2
    Public ReadOnly Property Name As String
    Public ReadOnly Property SeriesName As String
End Class
End Namespace

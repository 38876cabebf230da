' A 2D ray is stored as an origin and a direction vector, and PointAt evaluates origin +
' t·direction; Line2 derives from it.
Imports System.ComponentModel

Namespace Common.Math.Geometry
    ''' <summary>
    ''' 2维勾股线
    ''' </summary>
    <LicenseProvider(GetType(BaseLicenseProvider))>
    Public Class Ray2
        '起点
        Protected ReadOnly _origin As Point2
        '方向
        Protected ReadOnly _direction As Vector2

        Shared Sub New()
            ' This runs once before the type is first used; if validation throws, the type fails
            ' to initialise.
            LicenseManager.Validate(GetType(Ray2))
        End Sub

        Public Sub New(origin As Point2, direction As Vector2)
            _origin = origin
            _direction = direction
        End Sub

        Public ReadOnly Property Direction As Vector2
            Get
                Return _direction
            End Get
        End Property

        Public ReadOnly Property Origin As Point2
            Get
                Return _origin
            End Get
        End Property

        Public Function PointAt(t As Double) As Point2
            ' t is unbounded and is scaled by the direction's length: direction (2,0) with t 3
            ' gives origin + (6,0).
            Return _origin + t * _direction
        End Function

    End Class
End Namespace

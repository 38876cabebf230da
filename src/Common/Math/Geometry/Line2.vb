' A bounded segment layered on Ray2: the start becomes the ray origin, the direction is
' normalised, and the end point and length are kept so that PointAt can reject parameters that
' fall off the segment.
Imports System.ComponentModel

Namespace Common.Math.Geometry
    ''' <summary>
    ''' 有限线段
    ''' </summary>
    <LicenseProvider(GetType(BaseLicenseProvider))>
    Public Class Line2
        Inherits Ray2

        Protected ReadOnly _point As Point2

        Protected ReadOnly _length As Double

        Shared Sub New()
            LicenseManager.Validate(GetType(Line2))
        End Sub

        ''' <summary>
        ''' The segment from startPoint to endPoint: a unit direction, so t runs over the distance.
        ''' </summary>
        Public Sub New(startPoint As Point2, endPoint As Point2)
            MyBase.New(startPoint, (endPoint - startPoint).norm())
            _point = endPoint
            _length = (endPoint - startPoint).magnitude()
        End Sub

        Public ReadOnly Property Point As Point2
            Get
                Return _point
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return _length
            End Get
        End Property

        ''' <summary>
        ''' This uses Shadows, not Overrides, so a Line2 referenced as a Ray2 calls the unbounded
        ''' base PointAt.
        ''' </summary>
        Public Shadows Function PointAt(t As Double) As Point2
            ' Both ends allow a tolerance of 0.0001: with Length 5, t 5.00005 still returns a
            ' point, but t 5.001 returns Nothing.
            If Length - t < -0.0001 OrElse t < -0.0001 Then
                Return Nothing
            End If
            Return _origin + t * _direction
        End Function
    End Class
End Namespace

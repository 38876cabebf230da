' Holds a 2D point on a coordinate plane plus a hole limit that is never negative, and maps the
' point into 3D world space through that plane. Equality and hashing use only the local point and
' the hole limit, so pivots on different planes or with different names compare equal.
Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
    <LicenseProviderAttribute(GetType(j.gg))>
    Partial Public Class Pivot
        Implements IEquatable(Of Pivot)
        Private myLicenser As j.gg
        Public Property LocalPoint As Point2
        Public Property PivotRegionCoordinateSystem As CoordinatePlane3
        Private _maximumHoleCount As Integer

        Public Property MaximumHoleCount As Integer
            Get
                Return _maximumHoleCount
            End Get
            Set
                ' Negative counts are clamped to zero, so -3 is stored as 0; the three-argument
                ' constructor also goes through this setter.
                _maximumHoleCount = System.Math.Max(Value, 0)
            End Set
        End Property

        Public Property Name As String

        Public Sub New(localPoint As Point2)
            Me.LocalPoint = localPoint
        End Sub

        Public Sub New(coordinate_system As CoordinatePlane3, localPoint As Point2, maximumHoleCount As Integer)
            Me.New(localPoint)
            PivotRegionCoordinateSystem = coordinate_system
            Me.MaximumHoleCount = maximumHoleCount
        End Sub


        Public Function ToWorld() As Point3

            ' A pivot built with only a local point has no plane, so this throws until
            ' PivotRegionCoordinateSystem is assigned.
            If PivotRegionCoordinateSystem Is Nothing Then
                Throw New NullReferenceException(My.Resources.CoordinatePlaneOfPivotRegionIsEmpty)
            End If

            Dim worldPoint As Point3 = PivotRegionCoordinateSystem.getPointAt(LocalPoint)

            Return worldPoint
        End Function

        Public Function Copy(coordinate_system As CoordinatePlane3) As Pivot
            ' The copy keeps the point and hole limit on the given plane but leaves Name unset.
            Return New Pivot(coordinate_system, LocalPoint, MaximumHoleCount)
        End Function

        Public Overloads Function Equals(other As Pivot) As Boolean Implements IEquatable(Of Pivot).Equals
            If other Is Nothing Then
                Return False
            End If
            If Me Is other Then
                Return True
            End If
            Return Me.LocalPoint.x = other.LocalPoint.x AndAlso Me.LocalPoint.y = other.LocalPoint.y AndAlso Me.MaximumHoleCount = other.MaximumHoleCount
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If
            Return TypeOf obj Is Pivot AndAlso Equals(DirectCast(obj, Pivot))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Only the fields that Equals compares are combined, so equal pivots hash alike.
            Dim code =
                LocalPoint.GetHashCode() Xor
                MaximumHoleCount.GetHashCode()
            Return code
        End Function

        Shared Sub New()
            ' Runs once before Pivot is first used; LicenseManager finds the provider through the
            ' class attribute and throws a LicenseException if validation fails.
            LicenseManager.Validate(GetType(Pivot))
        End Sub
    End Class
End Namespace

' Describes a rectangular drill-rig placement boundary that lies in a vertical plane through a
' plan origin and is oriented by an azimuth. The constructor builds a CoordinatePlane3 from the
' azimuth once. Both ToPath overloads map the wall, top and bottom distances onto that plane as
' plane coordinates to produce a closed five-point outline, either in the boundary plane itself or
' carried onto another plane.
Option Explicit On
Option Strict On
Imports ZaltaLor.Common.Math.Geometry
Imports System.ComponentModel
Imports iRing.Aegis.Base

Namespace Common.Core
<LicenseProvider(GetType(ComponentLicenseProvider))> _
Public Class DrillRigPlacementBoundary
    Private _PlanOrigin As Point3
    Private _PlaneAzimuth As Double
    ''' <summary>
    ''' This is derived once in the constructor from the origin and azimuth. It stays consistent
    ''' with the other fields because every field is set only there.
    ''' </summary>
    Private _BoundaryPlane As CoordinatePlane3
    Private _DistanceToLeftWall As Double
    Private _DistanceToRightWall As Double
    Private _DistanceToTop As Double
    Private _DistanceToBottom As Double

    ''' <summary>
    ''' A vertical boundary plane through the pivot origin, facing the azimuth: x runs to the right
    ''' wall and y up to the top.
    ''' </summary>
    Public Sub New(ByVal planOrigin As Point3, ByVal planeAzimuth As Double, ByVal distanceToLeftWall As Double,
                   ByVal distanceToRightWall As Double, ByVal distanceToTop As Double, ByVal distanceToBottom As Double)
        _PlanOrigin = planOrigin
        _PlaneAzimuth = planeAzimuth
        _DistanceToLeftWall = distanceToLeftWall
        _DistanceToRightWall = distanceToRightWall
        _DistanceToTop = distanceToTop
        _DistanceToBottom = distanceToBottom
        ' Crossing the facing direction with Vector3.Up gives an axis perpendicular to Up, so the
        ' plane built from that axis and Up always contains the vertical.
        Dim facing As Vector3 = Vector3.CreateNormalVector(planeAzimuth, 0)
        _BoundaryPlane = New CoordinatePlane3(planOrigin, Vector3.cross(facing, Vector3.Up), Vector3.Up)
    End Sub

    Public ReadOnly Property PlaneOrigin As Point3
        Get
            Return _PlanOrigin
        End Get
    End Property
    Public ReadOnly Property PlaneAzimuth As Double
        Get
            Return _PlaneAzimuth
        End Get
    End Property

    Public ReadOnly Property BoundaryPlane As CoordinatePlane3
        Get
            Return _BoundaryPlane
        End Get
    End Property

    Public ReadOnly Property DistanceToLeftWall As Double
        Get
            Return _DistanceToLeftWall
        End Get
    End Property

    Public ReadOnly Property DistanceToRightWall As Double
        Get
            Return _DistanceToRightWall
        End Get
    End Property

    Public ReadOnly Property DistanceToTop As Double
        Get
            Return _DistanceToTop
        End Get
    End Property

    Public ReadOnly Property DistanceToBottom As Double
        Get
            Return _DistanceToBottom
        End Get
    End Property

    Public Function ToPath() As PiecewiseLinearPath3
        ' Corners use plane coordinates, with x running from -DistanceToLeftWall to
        ' DistanceToRightWall and y from -DistanceToBottom to DistanceToTop. With left 2, right 3,
        ' top 4 and bottom 1, the rectangle is 5 wide and 5 tall, and the origin sits 2 in from
        ' the left edge and 1 up from the bottom.
        Dim __ULPoint As Point3 = _BoundaryPlane.getPointAt(-1 * _DistanceToLeftWall, -1 * _DistanceToBottom)
        Dim __LLPoint As Point3 = _BoundaryPlane.getPointAt(-1 * _DistanceToLeftWall, _DistanceToTop)
        Dim __URPoint As Point3 = _BoundaryPlane.getPointAt(_DistanceToRightWall, _DistanceToTop)
        Dim __LRPoint As Point3 = _BoundaryPlane.getPointAt(_DistanceToRightWall, -1 * _DistanceToBottom)
        ' The first corner is repeated at the end to close the outline, giving five points for
        ' four edges, in an order that goes around the rectangle without crossing itself.
        Dim __Boundary As New PiecewiseLinearPath3(New Point3() {__ULPoint, __LLPoint, __URPoint, __LRPoint, __ULPoint})
        Return __Boundary
    End Function

    Public Function ToPath(ByVal projection_plane As Plane3) As PiecewiseLinearPath3
        ' Each corner is first found in the boundary plane and then moved along the boundary
        ' plane's normal until it meets projection_plane. The result is the outline carried along
        ' that normal rather than along projection_plane's own normal.
        Dim __ULPoint As Point3 = Intersections.LineIntersectionPoint(projection_plane, New Line(_BoundaryPlane.getPointAt(-1 * _DistanceToLeftWall, -1 * _DistanceToBottom), _BoundaryPlane.normal))
        Dim __LLPoint As Point3 = Intersections.LineIntersectionPoint(projection_plane, New Line(_BoundaryPlane.getPointAt(-1 * _DistanceToLeftWall, _DistanceToTop), _BoundaryPlane.normal))
        Dim __URPoint As Point3 = Intersections.LineIntersectionPoint(projection_plane, New Line(_BoundaryPlane.getPointAt(_DistanceToRightWall, _DistanceToTop), _BoundaryPlane.normal))
        Dim __LRPoint As Point3 = Intersections.LineIntersectionPoint(projection_plane, New Line(_BoundaryPlane.getPointAt(_DistanceToRightWall, -1 * _DistanceToBottom), _BoundaryPlane.normal))
        Dim __Boundary As New PiecewiseLinearPath3(New Point3() {__ULPoint, __LLPoint, __URPoint, __LRPoint, __ULPoint})
        Return __Boundary
    End Function

    Shared Sub New()
        ' As with the other licensed types, validation runs once before first use and throws a
        ' LicenseException when no valid license is granted.
        LicenseManager.Validate(GetType(DrillRigPlacementBoundary))
    End Sub
End Class
End Namespace

Option Strict On
Option Explicit On
Option Infer On
Imports ZaltaLor.Extensions

Namespace Common.Math.Geometry

''' <summary>
''' A rotated rectangle on a plane
''' </summary>
Public Class RotatedRectangle
   Private _plane As Plane3
   Private _midpoint As Point3
   Private _height As Double
   Private _width As Double
   Private _rotation As Double

   ''' <summary>
   ''' The plane in which the rectangle is defined.
   ''' </summary>
   Public Property Plane As Plane3
      Get
         Return _plane
      End Get
      Set(value As Plane3)
         ' Is compares references, so assigning an equal but distinct plane instance still clears
         ' the cached corners.
         If value Is _plane Then Return
         _plane = value
         ' Clearing the cache makes the next GetCornerPoints call rebuild the corners; every
         ' setter does this.
         array = Nothing
      End Set
   End Property

   ''' <summary>
   ''' The location of the midpoint of the rectangle.<br></br>
   ''' <see cref="GetCornerPoints"/>
   ''' </summary>
   Public Property Midpoint As Point3
      Get
         Return _midpoint
      End Get
      Set(value As Point3)
         If value Is _midpoint Then Return
         _midpoint = value
         array = Nothing
      End Set
   End Property

   ''' <inheritdoc cref="Rectangle.Height"/>
   Public Property Height As Double
      Get
         Return _height
      End Get
      Set(value As Double)
         ' An exact comparison; assigning NaN never matches, so it always clears the cache.
         If value = _height Then Return
         _height = value
         array = Nothing
      End Set
   End Property

   ''' <inheritdoc cref="Rectangle.Width"/>
   Public Property Width As Double
      Get
         Return _width
      End Get
      Set(value As Double)
         If value = _width Then Return
         _width = value
         array = Nothing
      End Set
   End Property

   ''' <summary>
   ''' The rotation of the rectangle.<br></br>
   ''' Specified in radians, counterclockwise.
   ''' </summary>
   Public Property Rotation As Double
      Get
         Return _rotation
      End Get
      Set(value As Double)
         If value = _rotation Then Return
         _rotation = value
         array = Nothing
      End Set
   End Property

   ''' <summary>
   ''' Calculates the corner points of this <see cref="RotatedRectangle"/>.
   ''' </summary>
   Public Function GetCornerPoints() As List(Of Point3)
      If array Is Nothing Then
         Dim middle = GetMiddle()
         ' Without a midpoint an empty list is returned and nothing is cached, so a later call
         ' tries again.
         If middle Is Nothing Then Return New List(Of Point3)

         Dim rect = Plane.GetRect(middle, Width, Height, Rotation)
         array = rect.Points.ToList()
      End If


      ' The cached list itself is returned, so a caller's changes to it show in later calls until
      ' a property is set.
      Return array
   End Function
   ''' <inheritdoc cref="GetCornerPoints"/>
   Private array As List(Of Point3)


   ''' <summary>
   ''' Obtains the actual middle point of the <see cref="RotatedRectangle"/>.
   ''' </summary>
   Private Function GetMiddle() As Point3

      If Midpoint Is Nothing Then Return Nothing

      Dim middle_on_plane = Intersections.ExistsOnPlane(Plane, Midpoint)

      ' A midpoint off the plane is projected onto it; the stored Midpoint keeps its value.
      If middle_on_plane Then Return Midpoint

      Return Plane.project(Midpoint)
   End Function

   ''' <summary>
   ''' Checks if these points define a <see cref="RotatedRectangle"/>. 
   ''' </summary>
   ''' <param name="plane">The plane on which the points should lie.</param>
   ''' <param name="top_left">The top left of the rectangle.</param>
   ''' <param name="top_right">The top right of the rectangle.</param>
   ''' <param name="bottom_right">The bottom right of the rectangle.</param>
   ''' <param name="bottom_left">The bottom left of the rectangle.</param>
   Public Shared Function PointsDefineRectangleOnPlane(plane As Plane3,
                                                       top_left As Point3,
                                                       top_right As Point3,
                                                       bottom_right As Point3,
                                                       bottom_left As Point3) As Boolean

      If Not Intersections.ExistsOnPlane(plane, top_left) Then Return False
      If Not Intersections.ExistsOnPlane(plane, top_right) Then Return False
      If Not Intersections.ExistsOnPlane(plane, bottom_right) Then Return False
      If Not Intersections.ExistsOnPlane(plane, bottom_left) Then Return False

      'Check their middle and distance to middle point
      Dim middle1 = top_left.midpoint(bottom_right)
      ' Corners must be passed in order around the rectangle so that these two pairs are the
      ' diagonals.
      Dim middle2 = top_right.midpoint(bottom_left)

      ' Diagonals that bisect each other give a parallelogram; equal distances below make the
      ' diagonals equal, which gives a rectangle.
      If Not middle1.EffectivelyEqualValue(middle2, 0.00001) Then Return False

      Dim distance1 = middle1.distanceTo(top_left)
      Dim distance2 = middle1.distanceTo(top_right)
      Dim distance3 = middle1.distanceTo(bottom_right)
      Dim distance4 = middle1.distanceTo(bottom_left)


      ' (0,0), (2,0), (2,1), (0,1) give middle (1, 0.5) and all distances about 1.118. The
      ' tolerance is absolute.
      Return distance1.EffectivelyEquals(distance2, 0.00001) AndAlso
             distance1.EffectivelyEquals(distance3, 0.00001) AndAlso
             distance1.EffectivelyEquals(distance4, 0.00001)
   End Function

   ''' <summary>
   ''' Checks whether a number of points define this rectangle.
   ''' </summary>
   Private Function _PointsDefineThisRectangle(point1 As Point3,
                                               point2 As Point3,
                                               point3 As Point3,
                                               point4 As Point3) As Boolean

      Dim complete_points = New List(Of Point3)(GetCornerPoints())
      Dim points As Point3() = {point1, point2, point3, point4}

      'Check if each point is in the list of corner points
      Dim conforming_points = 0

      ' The order of the given points does not matter; each is compared axis by axis within
      ' 0.00001.
      For Each point In points
         For Each complete_point In complete_points
            If complete_point.x.EffectivelyEquals(point.x, 0.00001) AndAlso
               complete_point.y.EffectivelyEquals(point.y, 0.00001) AndAlso
               complete_point.z.EffectivelyEquals(point.z, 0.00001) Then

               conforming_points += 1
               complete_points.Remove(complete_point)
               Exit For
            End If
         Next
      Next

      ' An empty corner list, as when Midpoint is unset, always gives False.
      Return conforming_points = 4

   End Function
End Class
End Namespace

' Adds offset, point containment and boolean operations to ComplexPolygonF. Offset, union and xor
' pass straight to BooleanGeometry, while containment tests the outer polygon first and then each
' hole.
Option Strict On
Option Explicit On
Option Infer On
Imports System.Runtime.CompilerServices


Namespace Common.Math.Geometry
''' <summary>
''' Functions for the <see cref="ComplexPolygonF"/> class.
''' </summary>
Public Module ComplexPolygonFExtensions
   ''' <inheritdoc cref="PolygonFExtensions.Offset"/>
   <Extension> _
   Public Function Offset(polygon As ComplexPolygonF, distance As Double) As List(Of ComplexPolygonF)
      Return BooleanGeometry.Offset(polygon, distance)
   End Function


   ''' <inheritdoc cref="PolygonFExtensions.Contains(PolygonF, PointF, Boolean)"/>
   <Extension> _
   Public Function Contains(polygon As ComplexPolygonF, point As PointF, Optional include_boundary As Boolean = False) As Boolean
      'Not in bounds
      Dim outside = Not polygon.OutsidePolygon.Contains(point, include_boundary)

      ' A point outside the outer polygon is rejected before any hole is examined.
      If outside Then Return False


      'Inside a hole?
      For Each hole In polygon.PolygonHoles
         ' The boundary flag is inverted for holes. When boundaries count as inside, a point on a
         ' hole's edge stays in the polygon; otherwise it is excluded.
         Dim in_hole = hole.Contains(point, Not include_boundary)
         If in_hole Then Return False
      Next

      ' Reached only when the point lies within the outer polygon and in no hole. With no holes,
      ' the outer test alone decides.
      Return True
   End Function


   ''' <inheritdoc cref="Clipping.UnionPolygon"/>
   <Extension> _
   Public Function UnionPolygon(polygons As List(Of ComplexPolygonF)) As List(Of ComplexPolygonF)
      Return BooleanGeometry.Fuse(polygons)
   End Function

   ''' <inheritdoc cref="Clipping.XorPolygons"/>
   ''' <param name="polygons1"><inheritdoc/></param>
   ''' <param name="polygons2"><inheritdoc/></param>
   ''' <returns><inheritdoc/></returns>
   <Extension> _
   Public Function XorPolygons(polygons1 As List(Of ComplexPolygonF),
                               polygons2 As List(Of ComplexPolygonF)) As List(Of ComplexPolygonF)

      Return BooleanGeometry.SymmetricDifference(polygons1, polygons2)
   End Function

End Module
End Namespace

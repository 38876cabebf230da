' Extension helpers for planes and vectors. CalculateOrthoNormalBasis builds the frame that
' GetTransformationMatrix and GetInverseTransformationMatrix turn into world-to-plane and
' plane-to-world matrices. CalculatePolygons chains plane-intersection segments into closed loops,
' flattens each loop to 2D, and groups the loops into outer polygons with contained children. The
' remaining helpers build a rotated rectangle on a plane, format a plane equation, test whether
' two planes coincide, and compare vectors within a tolerance.
Imports ZaltaLor.Extensions
Imports ZaltaLor.Rendering

Namespace Common.Math.Geometry
	Public Module Plane3Extensions
		Public Function GetTransformationMatrix(plane As Plane3, origin As Point3) As Matrix4
			Dim basis As BasisVectors = CalculateOrthoNormalBasis(plane)
			' Each row is one basis vector, with translation -dot(origin, Vi). A world point p
			' therefore maps to (V1·(p−origin), V2·(p−origin), V3·(p−origin)).
			Dim retval = New Matrix4(basis.V1.x, basis.V1.y, basis.V1.z, -1.0 * Point3Extensions.dotProduct(origin, basis.V1), basis.V2.x, basis.V2.y, basis.V2.z, -1.0 * Point3Extensions.dotProduct(origin, basis.V2), basis.V3.x, basis.V3.y, basis.V3.z, -1.0 * Point3Extensions.dotProduct(origin, basis.V3), 0, 0, 0, 1)
			Return retval
		End Function
		Public Function GetInverseTransformationMatrix(plane As Plane3, origin As Point3) As Matrix4
			Dim basis As BasisVectors = CalculateOrthoNormalBasis(plane)
			' The basis vectors are the columns and origin is the translation. This undoes
			' GetTransformationMatrix only while the basis is orthonormal, which holds when
			' plane.normal has unit length.
			Dim retval = New Matrix4(basis.V1.x, basis.V2.x, basis.V3.x, origin.x, basis.V1.y, basis.V2.y, basis.V3.y, origin.y, basis.V1.z, basis.V2.z, basis.V3.z, origin.z, 0, 0, 0, 1)
			Return retval
		End Function
		<System.Runtime.CompilerServices.Extension()>
		Public Function CalculateOrthoNormalBasis(plane As Plane3) As BasisVectors
			If plane Is Nothing Then
				Return Nothing
			End If
			Dim vecOnAxis = New Vector3(0, 0, 1)
			Dim vecNormal = New Vector3(0, 0, 1)
			Dim dotProduct = vecOnAxis.dotProduct(plane.normal)
			' This treats the normal as parallel to Z when |dot| is within 1e-11 of 1, so it
			' assumes a unit normal. Both +Z and −Z normals take the fixed X/Y branch, and the
			' third vector stays +Z.
			Dim bParallel = System.Math.Abs(System.Math.Abs(dotProduct) - 1.0) <= 0.00000000001
			Dim v1 As Vector3
			Dim v2 As Vector3
			If bParallel Then
				v1 = New Vector3(1, 0, 0)
				v2 = New Vector3(0, 1, 0)
			Else
				' For normal (1,0,0), cross(Z, n) = (0,1,0) and cross(n, v1) = (0,0,1). The basis
				' is then (0,1,0), (0,0,1), (1,0,0).
				v1 = Vector3.cross(vecOnAxis, plane.normal).norm()
				v2 = Vector3.cross(plane.normal, v1).norm()
				vecNormal = plane.normal
			End If
			Return New BasisVectors(v1, v2, vecNormal)
		End Function
		Public Function CalculatePolygons(plane As Plane3, segmentsIntersectingPlane As List(Of LineSegment)) As List(Of ComplexPolygonF)
			If segmentsIntersectingPlane Is Nothing Then
				Return Nothing
			End If
			Dim polygonPoints = New List(Of PolygonF)
			Dim poly As Polyline = Nothing
			Dim planeOrthoBasisInverse As New Matrix4(plane.getXZTransform())
			If segmentsIntersectingPlane.Count > 0 Then
				Dim lastPoint As Point3
				' Segments of length 1e-5 or less are dropped before chaining, because a near-zero
				' segment would match either end of the chain.
				Dim lineSegments = segmentsIntersectingPlane.Where(Function(s) s.Length > 0.00001).ToList()
				If lineSegments.Count = 0 Then
					Return New List(Of ComplexPolygonF)()
				End If
				Dim currentLine = lineSegments.First()
				lineSegments.Remove(currentLine)
				poly = New Polyline(New List(Of Point3) From {currentLine.Point, currentLine.SecondPoint})
				lastPoint = poly.Points.Last()
				While lineSegments.Count > 0
					' A segment continues the chain when either of its endpoints lies within 1e-4
					' of the chain's current end.
					Dim closestMatches = lineSegments.Where(Function(s) Point3.distanceBetween(s.Point, lastPoint) < 0.0001 _
															  OrElse Point3.distanceBetween(s.SecondPoint, lastPoint) < 0.0001)
					If closestMatches.Count > 0 Then
						Dim nextPoint As Point3
						' The far endpoint is appended. For example, with lastPoint (1,0,0), Point
						' (1,0,0.00005) and SecondPoint (2,0,0), the chain gains (2,0,0).
						If Point3.distanceBetween(closestMatches(0).Point, lastPoint) <= Point3.distanceBetween(closestMatches(0).SecondPoint, lastPoint) Then
							nextPoint = closestMatches(0).SecondPoint
						Else
							nextPoint = closestMatches(0).Point
						End If
						Dim newPoints = New List(Of Point3)(poly.Points)
						newPoints.Add(nextPoint)
						poly = New Polyline(newPoints)
						lineSegments.Remove(closestMatches(0))
						lastPoint = poly.Points.Last()
					Else
						' With no continuation and ends more than 0.01 apart, the chain backtracks
						' one point. The segment that added that point is not returned to the
						' pool.
						If Point3.distanceBetween(poly.Points.First(), poly.Points.Last()) > 0.01 Then
							Dim tmpPoints = New List(Of Point3)(poly.Points)
							tmpPoints.Remove(tmpPoints.Last())
							poly = New Polyline(tmpPoints)
							lastPoint = poly.Points.Last()
						Else
							' A chain whose ends meet within 0.01 counts as closed. It is
							' flattened through the plane's XZ transform and stored, and a new
							' chain starts from the next remaining segment.
							Dim pts = New List(Of System.Drawing.PointF)
							For Each p In poly.Points
								pts.Add(Point3Extensions.To2d(p, planeOrthoBasisInverse.Rows))
							Next
							If pts.Count > 0 Then
								polygonPoints.Add(New PolygonF(pts))
							End If
							currentLine = lineSegments.First()
							poly = New Polyline(New List(Of Point3) From {currentLine.Point, currentLine.SecondPoint})
							lineSegments.Remove(currentLine)
							lastPoint = poly.Points.Last()
						End If
					End If
				End While
				' The last chain is kept only if it closed; an open leftover chain is discarded.
				If Point3.distanceBetween(poly.Points.First(), poly.Points.Last()) <= 0.01 Then
					Dim pts = New List(Of System.Drawing.PointF)
					For Each p In poly.Points
						pts.Add(Point3Extensions.To2d(p, planeOrthoBasisInverse.Rows))
					Next
					Dim piece1 = New PolygonF(pts)
					If pts.Count > 0 Then
						polygonPoints.Add(piece1)
					End If
				End If
			End If
			If polygonPoints.Count = 0 Then
				Return New List(Of ComplexPolygonF)()
			End If
			' A single loop becomes one complex polygon with no children.
			If polygonPoints.Count = 1 Then
				Dim compPolyF As New ComplexPolygonF(polygonPoints.First(), Nothing)
				Return New List(Of ComplexPolygonF) From {compPolyF}
			End If
			Dim complexPolygons = New List(Of ComplexPolygonF)
			Dim polygonPointsQueue = New Queue(Of PolygonF)(polygonPoints)
			Dim processedPolys As New List(Of PolygonF)
			' Each dequeued loop not already claimed becomes an outer polygon. Every loop still
			' queued that it contains and that has more than two points becomes its child and is
			' skipped when dequeued later. Only later loops can be claimed, so input order decides
			' which loop is the outer one.
			While polygonPointsQueue.Count > 0
				Dim polygon = polygonPointsQueue.Dequeue()
				If processedPolys.Contains(polygon) Then
				Else
					Dim children = polygonPointsQueue.Where(Function(s) PolygonFExtensions.Contains(polygon, s, False) AndAlso s.Points.Count > 2).ToList()
					processedPolys.AddRange(children)
					complexPolygons.Add(New ComplexPolygonF(polygon, children))
				End If
			End While
			Return complexPolygons
		End Function
		<System.Runtime.CompilerServices.Extension()>
		Public Function GetRect(plane As Plane3, center_point As Point3, width As Double, height As Double, Optional rotation As Double = 0) As Polyline
			Dim halfWidth As Double
			Dim halfHeight As Double
			Dim projection As Point3
			Dim coordinate_plane As CoordinatePlane3
			Dim p1 As Point3
			Dim p2 As Point3
			Dim p3 As Point3
			Dim p4 As Point3
			halfWidth = width / 2.0
			halfHeight = height / 2.0
			projection = plane.project(center_point)
			coordinate_plane = New CoordinatePlane3(plane, projection)
			' The corners are laid out around the local origin, counterclockwise from (+w/2,
			' +h/2). Width 4 and height 2 give (2,1), (−2,1), (−2,−1), (2,−1). They are rotated
			' about local Z and then mapped to world space at the projected centre.
			p1 = Point3.Origin + New Vector3(halfWidth, halfHeight, 0)
			p2 = Point3.Origin + New Vector3(-halfWidth, halfHeight, 0)
			p3 = Point3.Origin + New Vector3(-halfWidth, -halfHeight, 0)
			p4 = Point3.Origin + New Vector3(halfWidth, -halfHeight, 0)
			p1 = Point3Extensions.rotateAboutZ(p1, rotation)
			p2 = Point3Extensions.rotateAboutZ(p2, rotation)
			p3 = Point3Extensions.rotateAboutZ(p3, rotation)
			p4 = Point3Extensions.rotateAboutZ(p4, rotation)
			' The polyline has four points; the first is not repeated at the end.
			Return New Polyline(New List(Of Point3)(New Point3() {LocalCoordinates.To_World(coordinate_plane, p1), LocalCoordinates.To_World(coordinate_plane, p2), LocalCoordinates.To_World(coordinate_plane, p3), LocalCoordinates.To_World(coordinate_plane, p4)}))
		End Function
		Public Function GetGeneralFormEquation(plane As Plane3, display_digits As Integer, display_trailing_zeros As Boolean) As String
			Dim eQStr As String
			Dim xStr As String
			Dim yStr As String
			Dim zStr As String
			Dim dStr As String
			Dim xSign As String
			Dim zSign As String
			Dim dSign As String
			' x keeps its own sign, while y, z and d are formatted as magnitudes, so their signs
			' are carried by separate sign arguments to String.Format.
			xStr = DoubleExtensions.FormatDecimal(plane.normal.x, display_digits, display_trailing_zeros)
			yStr = DoubleExtensions.FormatDecimal(System.Math.Abs(plane.normal.y), display_digits, display_trailing_zeros)
			zStr = DoubleExtensions.FormatDecimal(System.Math.Abs(plane.normal.z), display_digits, display_trailing_zeros)
			dStr = DoubleExtensions.FormatDecimal(System.Math.Abs(plane.d), display_digits, display_trailing_zeros)
			If plane.normal.y >= 0 Then
				xSign = ""
			Else
				xSign = ""
			End If
			zSign = If(plane.normal.z < 0, "", "")
			dSign = If(plane.d < 0, "", "")
			eQStr = String.Format("", xStr, xSign, yStr, zSign, zStr, dSign, dStr)
			Return eQStr
		End Function
		Public Function IsCoincidentWith(p1 As Plane3, p2 As Plane3) As Boolean
			Dim dbIsParallel As Boolean
			Dim dbIsCoincident As Boolean
			If p1 Is Nothing OrElse p2 Is Nothing Then
				Return False
			End If
			dbIsParallel = p1.IsParallelTo(p2)
			' The result is true only when the planes are parallel and an arbitrary point of p2
			' lies on p1.
			dbIsCoincident = Intersections.ExistsOnPlane(p1, p2.arbitraryPoint())
			If dbIsParallel Then
				Return dbIsCoincident
			End If
			Return False
		End Function
	End Module
	Public Module Vector3Extensions
		Public Function To2d(vector As Vector3, transform As Double(,)) As VectorF
			Dim retVal As VectorF
			Dim bIsNothing As Boolean
			bIsNothing = vector Is Nothing
			If bIsNothing Then
				retVal = VectorF.Empty()
			Else
				vector = vector.transform(transform)
				' After the transform, the vector's x and z become the 2D coordinates and y is
				' discarded; a null vector gives VectorF.Empty.
				retVal = New VectorF(CSng(vector.x), CSng(vector.z))
			End If
			Return retVal
		End Function
		<System.Runtime.CompilerServices.Extension()>
		Public Function EffectivelyEqualValue(vector1 As Vector3, vector2 As Vector3, Optional precision As Double = 0.00001) As Boolean
			Dim bX As Boolean
			If vector1 Is Nothing AndAlso vector2 Is Nothing Then
				Return True
			End If
			If vector1 Is Nothing OrElse vector2 Is Nothing Then
				Return False
			End If
			If Object.ReferenceEquals(vector1, vector2) Then
				Return True
			End If
			' Components are compared in x, y, z order with the same tolerance, and the first
			' mismatch returns False.
			bX = Not DoubleExtensions.EffectivelyEquals(vector1.x, vector2.x, precision)
			If bX Then
				Return False
			End If
			If Not DoubleExtensions.EffectivelyEquals(vector1.y, vector2.y, precision) Then
				Return False
			End If
			If DoubleExtensions.EffectivelyEquals(vector1.z, vector2.z, precision) Then
				Return True
			End If
			Return False
		End Function
	End Module
End Namespace

' Finds a low-area bounding box for a set of 3D line segments by trying rotated frames. The
' constructor first records the plain axis-aligned box. It then tries planes through that box's
' centre whose normal turns with an angle, transforming every segment endpoint with each plane's
' XZ transform. It keeps the transform, its inverse and the transformed segments whose box covers
' the smallest XY area, and the properties only expose those results.
Namespace Common.Math.Geometry
    Public Class LineSegmentsBoundingBox
        Private _segments As IEnumerable(Of LineSegment)
        Private _transformed_segments As IEnumerable(Of LineSegment)
        Private _transformation_matrix(,) As Double
        Private _inverse_transformation_matrix(,) As Double
        Private _transformed_box As Tuple(Of Point3, Point3)
        Private _box As Tuple(Of Point3, Point3)
        Public Sub New(segments As IEnumerable(Of LineSegment))
            _segments = segments
            ptFindBetterSolution()
            ' Replaces the box left by the search, which belongs to the last angle tried, with the
            ' box of the kept lowest-area segments.
            _transformed_box = LineSegment.BoundingBox(TransformedSegments)
        End Sub
        ''' <summary>
        ''' Try to optimize the bounding box by rotating the segments
        ''' about some axis until the bounding box parallel to the 
        ''' coordinate system has its smallest area in the XY plane
        ''' </summary>
        Private Sub ptFindBetterSolution()
            ' With no segments the search sets nothing, so BoundingBox, both matrices and
            ' TransformedSegments stay Nothing.
            If Segments Is Nothing OrElse Segments.Count = 0 Then

            Else
                Dim box As Tuple(Of Point3, Point3) = LineSegment.BoundingBox(Segments)
                _box = box
                Dim midpoint_box As Point3 = Point3.midpoint(box.Item1, box.Item2)
                Dim minArea As Double = Double.PositiveInfinity
                Dim minTheta As Double = 0
                Dim theta As Double = 0
                Dim currentPlane As New CoordinatePlane3(New Plane3(midpoint_box, Vector3.CreateNormalVector(theta, 0.0)))
                Dim currentTransformedLines As IEnumerable(Of LineSegment)
                Dim currentBox As Tuple(Of Point3, Point3)
                Dim area As Double
                ' Theta runs from 0 towards π/2 in steps of π/40 (4.5 degrees), about 21 angles;
                ' whether π/2 itself is tried depends on rounding of the summed steps.
                While (theta <= System.Math.PI / 2)
                    Dim currentXZTransform(,) As Double = currentPlane.getXZTransform
                    ' This query is deferred, so the segments kept below are re-transformed each
                    ' time they are enumerated.
                    currentTransformedLines = (From s In Segments Select New LineSegment(Point3Extensions.transform(s.Point, currentXZTransform), Point3Extensions.transform(s.SecondPoint, currentXZTransform)))
                    currentBox = LineSegment.BoundingBox(currentTransformedLines)
                    ' Only the x and y extents count, and Abs makes corner order irrelevant;
                    ' corners (0,0) and (4,3) give an area of 12.
                    area = System.Math.Abs(currentBox.Item2.x - currentBox.Item1.x) * System.Math.Abs(currentBox.Item2.y - currentBox.Item1.y)
                    ' Strict comparison keeps the earliest angle on ties, and the first finite
                    ' area always beats positive infinity.
                    If area < minArea Then
                        minArea = area
                        minTheta = theta
                        _transformed_segments = currentTransformedLines
                        _transformation_matrix = currentXZTransform
                        _inverse_transformation_matrix = currentPlane.getInverseXZTransform()

                    End If
                    theta += System.Math.PI / 40.0

                    currentPlane = New CoordinatePlane3(New Plane3(midpoint_box, Vector3.CreateNormalVector(theta, 0.0)))
                End While

                _transformed_box = currentBox

            End If
        End Sub
        Public ReadOnly Property Segments As IEnumerable(Of LineSegment)
            Get
                Return _segments
            End Get
        End Property

        Public ReadOnly Property TransformedSegments As IEnumerable(Of LineSegment)
            Get
                Return _transformed_segments
            End Get
        End Property
        Public ReadOnly Property TransformationMatrix() As Double(,)
            Get
                Return _transformation_matrix
            End Get
        End Property
        Public ReadOnly Property InverseTransformationMatrix() As Double(,)
            Get
                Return _inverse_transformation_matrix
            End Get
        End Property
        Public ReadOnly Property TransformedBox As Tuple(Of Point3, Point3)
            Get
                Return _transformed_box
            End Get
        End Property
        Public ReadOnly Property BoundingBox() As Tuple(Of Point3, Point3)
            Get
                Return _box
            End Get
        End Property
    End Class
End Namespace

' Extracts a triangle mesh of the surface where a scalar grid equals a chosen level. Mesh stores
' the level and token in fields, then ComputeEdgeVertices places one interpolated vertex on each
' grid edge whose ends straddle the level and records its index in _vertlist. A second pass splits
' each cell into six tetrahedra around its main diagonal, and MarchingTetrahedra turns each
' tetrahedron into zero, one or two triangles that index those vertices. Because vertices are
' stored per edge rather than per cell, neighbouring cells reuse the same vertex. Progress is
' raised once per x slice.
Imports System.Threading

Namespace Common.Math.Geometry

    ''' <summary>
    ''' Marching tetrahedra implementation for generating a mesh from a scalar grid.
    ''' </summary>
    Public Class Mesher

        ''' <summary>
        ''' Both lists are replaced on every Mesh call and passed to the returned Mesh; Progressive
        ''' appends to _verts and MarchingTetrahedra to _triangles.
        ''' </summary>
        Private _triangles As List(Of TrianglePointIndexSet)
        Private _verts As List(Of Point3)
        Private _values As Single()
        ''' <summary>
        ''' Subtracted from every sample so that only signs matter; MarchingTetrahedra treats a
        ''' shifted value above zero as one side and anything else as the other.
        ''' </summary>
        Private _isolevel As Single
        Private _origin As Point3
        Private _numx As Integer
        Private _numy As Integer
        Private _numz As Integer
        ''' <summary>
        ''' Positions are built only by adding multiples of these steps, so they need not be
        ''' axis-aligned or orthogonal.
        ''' </summary>
        Private _dx As Vector3
        Private _dy As Vector3
        Private _dz As Vector3
        ''' <summary>
        ''' Seven slots per grid point, starting at 7 * point index, hold vertex indices for edges
        ''' leaving that point: 0 the +dx+dy+dz diagonal, 1 the +dy edge, 2 the +dy+dz diagonal, 3
        ''' the +dz edge, 4 the +dx edge, 5 the +dx+dy diagonal and 6 the +dx+dz diagonal; -1 means
        ''' no vertex.
        ''' </summary>
        Private _vertlist As Integer()
        ''' <summary>
        ''' Checked once per x slice, so cancellation takes effect at slice granularity.
        ''' </summary>
        Private _ct As CancellationToken

        ''' <summary>
        ''' A field of values at numx x numy x numz grid points, x fastest, then y, then z; point
        ''' (x, y, z) lies at origin + x dx + y dy + z dz.
        ''' </summary>
        Public Sub New(origin As Point3, dx As Vector3, dy As Vector3, dz As Vector3, numx As Integer, numy As Integer, numz As Integer, values As Single())
            ' The array is kept by reference and read on each Mesh call; the index arithmetic in
            ' both passes assumes it holds numx * numy * numz samples.
            _origin = origin
            _dx = dx
            _dy = dy
            _dz = dz
            _numx = numx
            _numy = numy
            _numz = numz
            _values = values
        End Sub

        ''' <summary>
        ''' Reports progress out of 1
        ''' </summary>
        Public Event Progress(value As Double)

        '------------------------------------------------------------------------------------------------
        Private Sub ComputeEdgeVertices()
            ' Every slot starts at -1. Afterwards an edge has a vertex exactly when the product of
            ' its shifted end values is <= 0, which covers every edge whose ends fall on different
            ' sides of the > 0 test in MarchingTetrahedra, so triangulation never reads an unset
            ' slot.
            _vertlist = New Integer(7 * _numx * _numy * _numz - 1) {}
            For n As Integer = 0 To 7 * _numx * _numy * _numz - 1
                _vertlist(n) = -1
            Next

            '
            ' Edges leaving each corner into its cell
            '
            For x As Integer = 0 To _numx - 2
                If _ct.IsCancellationRequested Then
                    Exit For
                End If
                For y As Integer = 0 To _numy - 2
                    For z As Integer = 0 To _numz - 2
                        ' Corner numbers act as bit patterns: bit 0 adds dx, bit 1 dy and bit 2
                        ' dz, so p7 is the opposite corner, and pv0..pv7 read samples at the
                        ' matching offsets +1, +numx and +numx*numy.
                        Dim p0 = _origin + x * _dx + y * _dy + z * _dz
                        Dim p1 = p0 + _dx
                        Dim p2 = p0 + _dy
                        Dim p3 = p1 + _dy
                        Dim p4 = p0 + _dz
                        Dim p5 = p4 + _dx
                        Dim p6 = p4 + _dy
                        Dim p7 = p5 + _dy

                        Dim cornerIndex = x + y * _numx + z * _numx * _numy
                        Dim pv0 = _values(cornerIndex) - _isolevel
                        Dim pv1 = _values(cornerIndex + 1) - _isolevel
                        Dim pv2 = _values(cornerIndex + _numx) - _isolevel
                        Dim pv3 = _values(cornerIndex + _numx + 1) - _isolevel
                        Dim pv4 = _values(cornerIndex + _numy * _numx) - _isolevel
                        Dim pv5 = _values(cornerIndex + _numy * _numx + 1) - _isolevel
                        Dim pv6 = _values(cornerIndex + (_numy + 1) * _numx) - _isolevel
                        Dim pv7 = _values(cornerIndex + (_numy + 1) * _numx + 1) - _isolevel
                        Dim i = 7 * cornerIndex

                        ' A product <= 0 means the ends lie on opposite sides or one touches the
                        ' level; pv0 = -2 and pv7 = 1 give -2, so slot i, the body diagonal, gets
                        ' a vertex.
                        If pv0 * pv7 <= 0 Then
                            Progressive(p0, pv0, p7, pv7, i)
                        End If
                        If pv0 * pv2 <= 0 Then Progressive(p0, pv0, p2, pv2, i + 1)
                        If pv0 * pv6 <= 0 Then Progressive(p0, pv0, p6, pv6, i + 2)
                        If pv0 * pv4 <= 0 Then Progressive(p0, pv0, p4, pv4, i + 3)
                        If pv0 * pv1 <= 0 Then
                            Progressive(p0, pv0, p1, pv1, i + 4)
                        End If
                        If pv0 * pv3 <= 0 Then Progressive(p0, pv0, p3, pv3, i + 5)
                        If pv0 * pv5 <= 0 Then Progressive(p0, pv0, p5, pv5, i + 6)
                    Next
                Next
            Next
            ' An early return leaves later slots at -1; Mesh throws before reading them.
            If _ct.IsCancellationRequested Then Return

            '
            ' Face at the last x
            '
            For y As Integer = 0 To _numy - 2
                For z As Integer = 0 To _numz - 2
                    Dim p0 = _origin + (_numx - 1) * _dx + y * _dy + z * _dz
                    Dim p2 = p0 + _dy
                    Dim p4 = p0 + _dz
                    Dim p6 = p4 + _dy
                    Dim cornerIndex = _numx - 1 + y * _numx + z * _numx * _numy
                    Dim pv0 = _values(cornerIndex) - _isolevel
                    Dim pv2 = _values(cornerIndex + _numx) - _isolevel
                    Dim pv4 = _values(cornerIndex + _numy * _numx) - _isolevel
                    Dim pv6 = _values(cornerIndex + (_numy + 1) * _numx) - _isolevel
                    Dim i = 7 * cornerIndex
                    If pv0 * pv2 <= 0 Then
                        Progressive(p0, pv0, p2, pv2, i + 1)
                    End If
                    If pv0 * pv6 <= 0 Then Progressive(p0, pv0, p6, pv6, i + 2)
                    If pv0 * pv4 <= 0 Then Progressive(p0, pv0, p4, pv4, i + 3)
                Next
            Next
            If _ct.IsCancellationRequested Then Return

            '
            ' Face at the last y
            '
            For x As Integer = 0 To _numx - 1
                For z As Integer = 0 To _numz - 2
                    Dim p0 = _origin + x * _dx + (_numy - 1) * _dy + z * _dz
                    Dim p1 = p0 + _dx
                    Dim p4 = p0 + _dz
                    Dim p5 = p4 + _dx
                    Dim cornerIndex = x + (_numy - 1) * _numx + z * _numx * _numy
                    Dim pv0 = _values(cornerIndex) - _isolevel
                    Dim pv4 = _values(cornerIndex + _numy * _numx) - _isolevel
                    Dim i = 7 * cornerIndex
                    If pv0 * pv4 <= 0 Then Progressive(p0, pv0, p4, pv4, i + 3)
                    If x < _numx - 1 Then
                        Dim pv5 = _values(cornerIndex + _numy * _numx + 1) - _isolevel
                        Dim pv1 = _values(cornerIndex + 1) - _isolevel
                        If pv0 * pv5 <= 0 Then
                            Progressive(p0, pv0, p5, pv5, i + 6)
                        End If
                        If pv0 * pv1 <= 0 Then
                            Progressive(p0, pv0, p1, pv1, i + 4)
                        End If
                    End If
                Next
            Next
            If _ct.IsCancellationRequested Then Return

            '
            ' Face at the last z
            '
            For x As Integer = 0 To _numx - 1
                For y As Integer = 0 To _numy - 1
                    Dim p0 = _origin + x * _dx + y * _dy + (_numz - 1) * _dz
                    Dim p1 = p0 + _dx
                    Dim p2 = p0 + _dy
                    Dim p3 = p1 + _dy
                    Dim cornerIndex = x + y * _numx + (_numz - 1) * _numx * _numy
                    Dim i = 7 * cornerIndex
                    Dim pv0 = _values(cornerIndex) - _isolevel
                    If x < _numx - 1 Then
                        Dim pv1 = _values(cornerIndex + 1) - _isolevel
                        If pv0 * pv1 <= 0 Then Progressive(p0, pv0, p1, pv1, i + 4)
                    End If
                    If y < _numy - 1 Then
                        Dim pv2 = _values(cornerIndex + _numx) - _isolevel
                        If pv0 * pv2 <= 0 Then
                            Progressive(p0, pv0, p2, pv2, i + 1)
                        End If
                    End If
                    If x < _numx - 1 And y < _numy - 1 Then
                        Dim pv3 = _values(cornerIndex + _numx + 1) - _isolevel
                        If pv0 * pv3 <= 0 Then Progressive(p0, pv0, p3, pv3, i + 5)
                    End If
                Next
            Next
        End Sub

        '------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Linearly interpolate the position where an isosurface cuts an edge between two vertices, each with their own scalar value
        ''' </summary>
        Private Sub Progressive(a As Point3, valA As Single, b As Point3, valB As Single, edgeIndex As Integer)
            _vertlist(edgeIndex) = _verts.Count
            ' frac is where the linear blend of the shifted values reaches zero: valA = -1 and
            ' valB = 3 give 0.25, a quarter of the way from a to b. Given the product <= 0 test,
            ' equal values can only both be zero, and frac = 0 then places the vertex at a instead
            ' of dividing by zero.
            Dim frac As Double = If(valA = valB, 0.0, valA / (valA - valB))

            _verts.Add(New Point3(
                (1 - frac) * a.x + frac * b.x,
                (1 - frac) * a.y + frac * b.y,
                (1 - frac) * a.z + frac * b.z))
        End Sub

        ''' <summary>
        ''' Can be called repeatedly with different levels on the same grid, since the edge table
        ''' and both lists are rebuilt each time; throws OperationCanceledException when the token
        ''' is cancelled during either pass.
        ''' </summary>
        Public Function Mesh(isolevel As Single, cancellationToken As CancellationToken) As Mesh
            _ct = cancellationToken

            _isolevel = isolevel
            _verts = New List(Of Point3)()
            _triangles = New List(Of TrianglePointIndexSet)()
            '
            ' Calculate contours
            '
            ComputeEdgeVertices()
            ' ComputeEdgeVertices may have returned with an incomplete edge table, so it must not
            ' be triangulated.
            _ct.ThrowIfCancellationRequested()

            '
            ' Begin triangulation
            '
            For x As Integer = 0 To _numx - 2
                If _ct.IsCancellationRequested Then
                    Exit For
                End If
                For y As Integer = 0 To _numy - 2
                    For z As Integer = 0 To _numz - 2
                        '
                        ' Get cell values and vertex list
                        '
                        Dim cornerIndex = x + y * _numx + z * _numx * _numy
                        Dim pv0 = _values(cornerIndex) - _isolevel
                        Dim pv1 = _values(cornerIndex + 1) - _isolevel
                        Dim pv2 = _values(cornerIndex + _numx) - _isolevel
                        Dim pv3 = _values(cornerIndex + _numx + 1) - _isolevel
                        Dim pv4 = _values(cornerIndex + _numy * _numx) - _isolevel
                        Dim pv5 = _values(cornerIndex + _numy * _numx + 1) - _isolevel
                        Dim pv6 = _values(cornerIndex + (_numy + 1) * _numx) - _isolevel
                        Dim pv7 = _values(cornerIndex + (_numy + 1) * _numx + 1) - _isolevel

                        ' The e names give the two corner numbers of an edge; edges not owned by
                        ' corner 0 are read from their lower corner's slots, for example e13 is
                        ' the +dy edge (slot 1) of corner 1 at i + 7.
                        Dim i = 7 * (x + y * _numx + z * _numx * _numy)
                        Dim e01 = _vertlist(i + 4)
                        Dim e02 = _vertlist(i + 1)
                        Dim e03 = _vertlist(i + 5)
                        Dim e04 = _vertlist(i + 3)
                        Dim e05 = _vertlist(i + 6)
                        Dim e06 = _vertlist(i + 2)
                        Dim e07 = _vertlist(i)
                        Dim e13 = _vertlist(i + 7 + 1)
                        Dim e15 = _vertlist(i + 7 + 3)
                        Dim e17 = _vertlist(i + 7 + 2)
                        Dim e23 = _vertlist(i + 7 * _numx + 4)
                        Dim e26 = _vertlist(i + 7 * _numx + 3)
                        Dim e27 = _vertlist(i + 7 * _numx + 6)
                        Dim e37 = _vertlist(i + 7 * (1 + _numx) + 3)
                        Dim e45 = _vertlist(i + 7 * _numx * _numy + 4)
                        Dim e46 = _vertlist(i + 7 * _numx * _numy + 1)
                        Dim e47 = _vertlist(i + 7 * _numx * _numy + 5)
                        Dim e57 = _vertlist(i + 7 * (_numx * _numy + 1) + 1)
                        Dim e67 = _vertlist(i + 7 * _numx * (_numy + 1) + 4)

                        ' All six tetrahedra contain the diagonal 0-7 and take consecutive corners
                        ' from the ring 1, 3, 2, 6, 4, 5, so together they fill the cell. Each
                        ' face is cut along the diagonal from its lowest corner, the same cut the
                        ' neighbouring cell makes on that face, so the triangles of adjacent cells
                        ' meet along shared edges.
                        MarchingTetrahedra(pv0, pv3, pv1, pv7, e03, e01, e07, e13, e37, e17)
                        MarchingTetrahedra(pv0, pv2, pv3, pv7, e02, e03, e07, e23, e27, e37)
                        MarchingTetrahedra(pv0, pv6, pv2, pv7, e06, e02, e07, e26, e67, e27)
                        MarchingTetrahedra(pv0, pv4, pv6, pv7, e04, e06, e07, e46, e47, e67)
                        MarchingTetrahedra(pv0, pv5, pv4, pv7, e05, e04, e07, e45, e57, e47)
                        MarchingTetrahedra(pv0, pv1, pv5, pv7, e01, e05, e07, e15, e17, e57)
                    Next
                Next
                ' Visual Basic's / on integers yields a Double, so the value rises to exactly 1 on
                ' the last slice.
                RaiseEvent Progress((x + 1) / (_numx - 1))
            Next

            ' Cancellation seen inside the triangulation loop only exits the loop, so it is turned
            ' into an exception here.
            _ct.ThrowIfCancellationRequested()
            Dim refMesh = New Mesh(_verts, _triangles)

            Return refMesh
        End Function

        ''' <summary>
        ''' A value exactly at the level counts with the non-positive side. One vertex differing
        ''' from the other three gives one triangle on the three edges meeting there; a two-two
        ''' split gives a quad on the four crossing edges, emitted as two triangles. Mirror cases
        ''' use reversed winding, for example only v3 non-positive gives (e23, e13, e03) and only v3
        ''' positive gives (e13, e23, e03), so facing stays consistent relative to the positive
        ''' side.
        ''' </summary>
        Private Sub MarchingTetrahedra(v0 As Single, v1 As Single, v2 As Single, v3 As Single,
            e01 As Integer, e02 As Integer, e03 As Integer,
            e12 As Integer, e13 As Integer, e23 As Integer)

            ' Find which vertices are inside of the surface and which are outside
            If v0 > 0 Then
                If v1 > 0 Then
                    If v2 > 0 Then
                        If v3 > 0 Then Return
                        _triangles.Add(New TrianglePointIndexSet(e23, e13, e03))
                    Else
                        If v3 > 0 Then
                            _triangles.Add(New TrianglePointIndexSet(e12, e23, e02))
                        Else
                            ' v0 and v1 positive, v2 and v3 not: the crossing edges 02, 03, 12 and
                            ' 13 form a quad split along e02 to e13.
                            _triangles.Add(New TrianglePointIndexSet(e13, e03, e02))
                            _triangles.Add(New TrianglePointIndexSet(e02, e12, e13))
                        End If
                    End If
                Else
                    If v2 > 0 Then
                        If v3 > 0 Then
                            _triangles.Add(New TrianglePointIndexSet(e13, e12, e01))
                        Else
                            _triangles.Add(New TrianglePointIndexSet(e23, e12, e03))
                            _triangles.Add(New TrianglePointIndexSet(e03, e12, e01))
                        End If
                    Else
                        If v3 > 0 Then
                            _triangles.Add(New TrianglePointIndexSet(e23, e01, e13))
                            _triangles.Add(New TrianglePointIndexSet(e02, e01, e23))
                        Else
                            _triangles.Add(New TrianglePointIndexSet(e03, e02, e01))
                        End If
                    End If
                End If
            Else
                If v1 > 0 Then
                    If v2 > 0 Then
                        If v3 > 0 Then
                            _triangles.Add(New TrianglePointIndexSet(e02, e03, e01))
                        Else
                            _triangles.Add(New TrianglePointIndexSet(e23, e13, e01))
                            _triangles.Add(New TrianglePointIndexSet(e02, e23, e01))
                        End If
                    Else
                        If v3 > 0 Then
                            _triangles.Add(New TrianglePointIndexSet(e23, e03, e12))
                            _triangles.Add(New TrianglePointIndexSet(e03, e01, e12))
                        Else
                            _triangles.Add(New TrianglePointIndexSet(e12, e13, e01))
                        End If
                    End If
                Else
                    If v2 > 0 Then
                        If v3 > 0 Then
                            _triangles.Add(New TrianglePointIndexSet(e13, e02, e03))
                            _triangles.Add(New TrianglePointIndexSet(e02, e13, e12))
                        Else
                            _triangles.Add(New TrianglePointIndexSet(e23, e12, e02))
                        End If
                    Else
                        If v3 > 0 Then
                            _triangles.Add(New TrianglePointIndexSet(e13, e23, e03))
                        End If
                    End If
                End If
            End If
        End Sub
    End Class
End Namespace

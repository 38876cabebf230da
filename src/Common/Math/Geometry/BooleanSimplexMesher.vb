' Builds a triangle mesh of the boundary inside a voxel grid: each cube is split into six
' tetrahedra around its diagonal from corner 0 to corner 7, and each bit of a cell's code byte
' marks one of those tetrahedra as filled. Mesh walks every cell and sets the cell cursor
' iI/iJ/iK. It calls AddTriangle for each tetrahedron face that separates a filled tetrahedron
' from an empty one, reading the cells below, to the left and behind for faces on the cube's
' sides. AddTriangle turns corner numbers into shared grid vertices through iMapPtIndexes and
' appends to iPoints and iTris, so Mesh must reset those first. An optional smoothing step then
' moves the vertices before the points and triangles are returned as a Mesh.
Imports System.Threading
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Math.Geometry
Public Class BooleanSimplexMesher
    ''' <summary>
    ''' Triangles collected by AddTriangle, whose indices point into iPoints.
    ''' </summary>
    Dim iTris As List(Of TrianglePointIndexSet)
    Dim iPoints As List(Of Point3)
    Dim iOrigin As Point3
    Dim iNumX As Integer, iNumY As Integer, iNumZ As Integer
    Dim iSpacing As Double
    Dim iProgress As CancellationToken
    ''' <summary>
    ''' Code byte per cell, read at x + y*numX + z*numX*numY; bits 1, 2, 4, 8, 16, 32 flag the
    ''' tetrahedra with corners (0,1,3,7), (0,2,3,7), (0,2,6,7), (0,4,6,7), (0,4,5,7), (0,1,5,7),
    ''' where corner bit 1 is +x, bit 2 is +y and bit 4 is +z.
    ''' </summary>
    Dim iMap() As Byte
    ''' <summary>
    ''' One slot per grid vertex, (numX+1)(numY+1)(numZ+1) of them with x fastest, holding that
    ''' vertex's index in iPoints, or -1 while no triangle has used it.
    ''' </summary>
    Dim iMapPtIndexes() As Integer
    Dim iDX As Vector3, iDY As Vector3, iDZ As Vector3
    ''' <summary>
    ''' Current cell, set by Mesh before each AddTriangle call and read by AddTriangle as the base
    ''' corner.
    ''' </summary>
    Dim iI As Integer, iJ As Integer, iK As Integer

    ''' <summary>
    ''' One code byte per cell of a numX x numY x numZ grid of cubes spacing wide, x fastest, then
    ''' y, then z, starting at origin.
    ''' </summary>
    Public Sub New(ByVal origin As Point3, ByVal numX As Integer, ByVal numY As Integer, ByVal numZ As Integer, ByVal spacing As Double, ByVal map As Byte())
        iOrigin = origin
        iNumX = numX
        iNumY = numY
        iNumZ = numZ
        iSpacing = spacing
        iMap = map
    End Sub

    Public Function Mesh(ByVal cancellationToken As CancellationToken, ByVal relax As Boolean) As Mesh
        iPoints = New List(Of Point3)
        iTris = New List(Of TrianglePointIndexSet)
        ' Every vertex slot starts at -1, so AddTriangle creates each point on first use;
        ' rebuilding the array on each call keeps it in step with the fresh iPoints.
        Dim count As Integer = (iNumX + 1) * (iNumY + 1) * (iNumZ + 1)
        ReDim iMapPtIndexes(count - 1)
        For n As Integer = 0 To count - 1
            iMapPtIndexes(n) = -1
        Next
        Dim c As Double = System.Math.Sqrt(3) / 2
        ' d maps (1,1,1) to (1,1,1)/√3, since (5/6 − 2/6)/c = 1/√3, and it scales any vector whose
        ' components sum to zero by (5/6 + 1/6)/c = 2/√3; the last row and column leave the fourth
        ' component alone.
        Dim d(,) As Double = {{5 / 6 / c, -1 / 6 / c, -1 / 6 / c, 0}, {-1 / 6 / c, 5 / 6 / c, -1 / 6 / c, 0}, {-1 / 6 / c, -1 / 6 / c, 5 / 6 / c, 0}, {0, 0, 0, 1}}
        ' Vertex (x,y,z) is placed at iOrigin + x*iDX + y*iDY + z*iDZ, so these three steps fix
        ' the shape of every cell.
        iDX = iSpacing * Vector3.East.transform(d)
        iDY = iSpacing * Vector3.North.transform(d)
        iDZ = iSpacing * Vector3.Up.transform(d)

        ' index follows the same x-fastest order as iMap, so index − 1, index − iNumX and index −
        ' iNumX*iNumY are the cells at x−1, y−1 and z−1.
        Dim index As Integer = 0
        For iz As Integer = 0 To iNumZ - 1
            iK = iz
            For iy As Integer = 0 To iNumY - 1
                iJ = iy
                For ix As Integer = 0 To iNumX - 1
                    iI = ix
                    Dim code As Byte = iMap(index)
                    Dim c1 As Boolean = (code And 1) > 0
                    Dim c2 As Boolean = (code And 2) > 0
                    Dim c3 As Boolean = (code And 4) > 0
                    Dim c4 As Boolean = (code And 8) > 0
                    Dim c5 As Boolean = (code And 16) > 0
                    Dim c6 As Boolean = (code And 32) > 0
                    ' Neighbours outside the grid read as 255 (all filled), so on the low sides
                    ' only empty tetrahedra emit a face; the tests against iNumX−1, iNumY−1 and
                    ' iNumZ−1 below do the same on the high sides, closing the surface at the
                    ' grid's edge.
                    Dim belowCode As Byte = 255
                    If iz > 0 Then belowCode = iMap(index - iNumX * iNumY)
                    Dim leftCode As Byte = 255
                    If ix > 0 Then leftCode = iMap(index - 1)
                    Dim backCode As Byte = 255
                    If iy > 0 Then backCode = iMap(index - iNumX)

                    ' Each block handles one tetrahedron: a filled one emits faces toward empty
                    ' neighbours, and an empty one emits the same face with reversed winding
                    ' toward filled ones. E.g. c1 filled and c2 empty gives (0,7,3), while c1
                    ' empty and c2 filled gives (0,3,7), so each boundary face appears once.
                    If c1 Then
                        ' Face 0,1,3 lies on z = 0 and touches face 4,5,7 of the cell below, which
                        ' belongs to that cell's bit-16 tetrahedron.
                        If (belowCode And 16) = 0 Then AddTriangle(0, 3, 1)
                        If Not c2 Then AddTriangle(0, 7, 3)
                    Else
                        If (belowCode And 16) > 0 Then AddTriangle(0, 1, 3)
                        If ix = iNumX - 1 Then AddTriangle(1, 7, 3)
                        If c2 Then AddTriangle(0, 3, 7)
                    End If

                    If c2 Then
                        ' Bottom face 0,2,3 touches 4,6,7 of the cell below, its bit-8
                        ' tetrahedron.
                        If (belowCode And 8) = 0 Then AddTriangle(0, 2, 3)
                        If Not c3 Then AddTriangle(0, 7, 2)
                    Else
                        If (belowCode And 8) > 0 Then AddTriangle(0, 3, 2)
                        If iy = iNumY - 1 Then AddTriangle(2, 3, 7)
                        If c3 Then AddTriangle(0, 2, 7)
                    End If

                    If c3 Then
                        ' Face 0,2,6 on x = 0 touches 1,3,7 of the cell to the left, its bit-1
                        ' tetrahedron.
                        If (leftCode And 1) = 0 Then AddTriangle(0, 6, 2)
                        If Not c4 Then AddTriangle(0, 7, 6)
                    Else
                        If (leftCode And 1) > 0 Then AddTriangle(0, 2, 6)
                        If iy = iNumY - 1 Then AddTriangle(2, 7, 6)
                        If c4 Then AddTriangle(0, 6, 7)
                    End If

                    If c4 Then
                        ' Face 0,4,6 touches 1,5,7 of the left cell, its bit-32 tetrahedron.
                        If (leftCode And 32) = 0 Then AddTriangle(0, 4, 6)
                        If Not c5 Then AddTriangle(0, 7, 4)
                    Else
                        If (leftCode And 32) > 0 Then AddTriangle(0, 6, 4)
                        If iz = iNumZ - 1 Then AddTriangle(4, 6, 7)
                        If c5 Then AddTriangle(0, 4, 7)
                    End If

                    If c5 Then
                        ' Face 0,4,5 on y = 0 touches 2,6,7 of the cell behind, its bit-4
                        ' tetrahedron.
                        If (backCode And 4) = 0 Then AddTriangle(0, 5, 4)
                        If Not c6 Then AddTriangle(0, 7, 5)
                    Else
                        If (backCode And 4) > 0 Then AddTriangle(0, 4, 5)
                        If iz = iNumZ - 1 Then AddTriangle(4, 7, 5)
                        If c6 Then AddTriangle(0, 5, 7)
                    End If

                    If c6 Then
                        ' Face 0,1,5 touches 2,3,7 of the cell behind, its bit-2 tetrahedron.
                        If (backCode And 2) = 0 Then AddTriangle(0, 1, 5)
                        If Not c1 Then AddTriangle(0, 7, 1)
                    Else
                        If (backCode And 2) > 0 Then AddTriangle(0, 5, 1)
                        If ix = iNumX - 1 Then AddTriangle(1, 5, 7)
                        If c1 Then AddTriangle(0, 1, 7)
                    End If

                    index += 1
                Next
            Next
        Next

        ' Four smoothing passes; each pass reads only current and writes nextPoints, and the lists
        ' swap afterwards, so moves within one pass don't see each other.
        If relax Then
            Dim current As New List(Of Point3)(iPoints)
            Dim nextPoints As New List(Of Point3)(iPoints)
            Dim rowStep As Integer = iNumX + 1
            Dim layerStep As Integer = (iNumX + 1) * (iNumY + 1)
            For pass As Integer = 1 To 4
                For pz As Integer = 0 To iNumZ
                    For py As Integer = 0 To iNumY
                        For px As Integer = 0 To iNumX
                            ' Every entry of iPoints has a vertex slot, so each point is rewritten
                            ' on every pass; slots still at -1 are skipped.
                            Dim e As Integer = px + py * (iNumX + 1) + pz * (iNumX + 1) * (iNumY + 1)
                            If iMapPtIndexes(e) <> -1 Then
                                ' Sums offsets to up to 14 used neighbours linked by tetrahedron
                                ' edges: six along the axes plus (±1,±1,0), (±1,0,±1), (0,±1,±1)
                                ' and (±1,±1,±1) with equal signs. Bounds checks keep e from
                                ' wrapping into another row or layer.
                                Dim sum As New Vector3(0, 0, 0)
                                Dim center As Point3 = current(iMapPtIndexes(e))
                                If px > 0 AndAlso iMapPtIndexes(e - 1) <> -1 Then sum += current(iMapPtIndexes(e - 1)) - center
                                If px < iNumX AndAlso iMapPtIndexes(e + 1) <> -1 Then sum += current(iMapPtIndexes(e + 1)) - center
                                If py > 0 AndAlso iMapPtIndexes(e - rowStep) <> -1 Then sum += current(iMapPtIndexes(e - rowStep)) - center
                                If py < iNumY AndAlso iMapPtIndexes(e + rowStep) <> -1 Then sum += current(iMapPtIndexes(e + rowStep)) - center
                                If pz > 0 AndAlso iMapPtIndexes(e - layerStep) <> -1 Then sum += current(iMapPtIndexes(e - layerStep)) - center
                                If pz < iNumZ AndAlso iMapPtIndexes(e + layerStep) <> -1 Then sum += current(iMapPtIndexes(e + layerStep)) - center
                                If px < iNumX AndAlso py < iNumY AndAlso iMapPtIndexes(e + 1 + rowStep) <> -1 Then sum += current(iMapPtIndexes(e + 1 + rowStep)) - center
                                If px < iNumX AndAlso pz < iNumZ AndAlso iMapPtIndexes(e + 1 + layerStep) <> -1 Then sum += current(iMapPtIndexes(e + 1 + layerStep)) - center
                                If py < iNumY AndAlso pz < iNumZ AndAlso iMapPtIndexes(e + rowStep + layerStep) <> -1 Then sum += current(iMapPtIndexes(e + rowStep + layerStep)) - center
                                If px < iNumX AndAlso py < iNumY AndAlso pz < iNumZ AndAlso iMapPtIndexes(e + 1 + rowStep + layerStep) <> -1 Then sum += current(iMapPtIndexes(e + 1 + rowStep + layerStep)) - center
                                If px > 0 AndAlso py > 0 AndAlso iMapPtIndexes(e - 1 - rowStep) <> -1 Then sum += current(iMapPtIndexes(e - 1 - rowStep)) - center
                                If px > 0 AndAlso pz > 0 AndAlso iMapPtIndexes(e - 1 - layerStep) <> -1 Then sum += current(iMapPtIndexes(e - 1 - layerStep)) - center
                                If py > 0 AndAlso pz > 0 AndAlso iMapPtIndexes(e - rowStep - layerStep) <> -1 Then sum += current(iMapPtIndexes(e - rowStep - layerStep)) - center
                                If px > 0 AndAlso py > 0 AndAlso pz > 0 AndAlso iMapPtIndexes(e - 1 - rowStep - layerStep) <> -1 Then sum += current(iMapPtIndexes(e - 1 - rowStep - layerStep)) - center

                                Dim magnitude As Double = sum.magnitude()
                                ' The step is a quarter of sum while |sum| ≤ spacing and is capped
                                ' at length spacing/4 beyond that; with spacing 1, |sum| = 0.4
                                ' moves 0.1 and |sum| = 2 moves 0.25.
                                Dim target As Point3 = center + 0.25 * iSpacing / System.Math.Max(iSpacing, magnitude) * sum
                                ' The offset is taken from the unrelaxed position and clamped to
                                ' spacing/2, so no vertex drifts more than half a spacing from its
                                ' grid spot, however many passes run.
                                Dim original As Point3 = iPoints(iMapPtIndexes(e))
                                Dim offset As Vector3 = target - original
                                If offset.magnitude() > iSpacing / 2 Then offset = iSpacing / 2 * offset.norm()
                                nextPoints(iMapPtIndexes(e)) = original + offset
                            End If
                        Next
                    Next
                Next
                ' After the swap current holds the newest positions, which replace iPoints once
                ' all passes end.
                Dim swap As List(Of Point3) = current
                current = nextPoints
                nextPoints = swap
            Next
            iPoints = current
        End If

        Return New Mesh(iPoints, iTris)
    End Function

    ''' <summary>
    ''' Adds a triangle of three corners of cell (iI,iJ,iK) in the order given, which fixes its
    ''' winding. Corner bits 1, 2, 4 add one to x, y, z; e.g. corner 7 of cell (2,0,1) is vertex
    ''' (3,1,2), slot 3 + 1·(numX+1) + 2·(numX+1)(numY+1).
    ''' </summary>
    Private Sub AddTriangle(ByVal corner1 As Byte, ByVal corner2 As Byte, ByVal corner3 As Byte)
        Dim x1 As Integer = iI
        Dim y1 As Integer = iJ
        Dim z1 As Integer = iK
        If (corner1 And 1) > 0 Then x1 += 1
        If (corner1 And 2) > 0 Then y1 += 1
        If (corner1 And 4) > 0 Then z1 += 1
        Dim index1 As Integer = x1 + y1 * (iNumX + 1) + z1 * (iNumX + 1) * (iNumY + 1)
        Dim pt1 As Integer = -1
        ' A new point and its slot entry are written together so iMapPtIndexes and iPoints stay in
        ' step and later triangles reuse the same point; the other two corners follow the same
        ' pattern.
        If iMapPtIndexes(index1) = -1 Then
            pt1 = iPoints.Count
            iMapPtIndexes(index1) = pt1
            iPoints.Add(iOrigin + x1 * iDX + y1 * iDY + z1 * iDZ)
        Else
            pt1 = iMapPtIndexes(index1)
        End If

        Dim x2 As Integer = iI
        Dim y2 As Integer = iJ
        Dim z2 As Integer = iK
        If (corner2 And 1) > 0 Then x2 += 1
        If (corner2 And 2) > 0 Then y2 += 1
        If (corner2 And 4) > 0 Then z2 += 1
        Dim index2 As Integer = x2 + y2 * (iNumX + 1) + z2 * (iNumX + 1) * (iNumY + 1)
        Dim pt2 As Integer = -1
        If iMapPtIndexes(index2) = -1 Then
            pt2 = iPoints.Count
            iMapPtIndexes(index2) = pt2
            iPoints.Add(iOrigin + x2 * iDX + y2 * iDY + z2 * iDZ)
        Else
            pt2 = iMapPtIndexes(index2)
        End If

        Dim x3 As Integer = iI
        Dim y3 As Integer = iJ
        Dim z3 As Integer = iK
        If (corner3 And 1) > 0 Then x3 += 1
        If (corner3 And 2) > 0 Then y3 += 1
        If (corner3 And 4) > 0 Then z3 += 1
        Dim index3 As Integer = x3 + y3 * (iNumX + 1) + z3 * (iNumX + 1) * (iNumY + 1)
        Dim pt3 As Integer = -1
        If iMapPtIndexes(index3) = -1 Then
            pt3 = iPoints.Count
            iMapPtIndexes(index3) = pt3
            iPoints.Add(iOrigin + x3 * iDX + y3 * iDY + z3 * iDZ)
        Else
            pt3 = iMapPtIndexes(index3)
        End If

        iTris.Add(New TrianglePointIndexSet(pt1, pt2, pt3))
    End Sub
End Class
End Namespace

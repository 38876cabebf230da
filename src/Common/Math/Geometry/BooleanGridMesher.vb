' Turns a packed 3D grid of bits into a triangle mesh of the faces that separate set cells from
' unset cells, then smooths that mesh. The constructor copies the grid's origin, cell counts, axis
' vectors and bit array into fields. Mesh scans every cell and calls MakeQuad for each face where
' a set cell meets an unset one, and for border faces chosen by BoundaryMeshingMethod. MakeQuad
' shares corners between quads through _grid, a lookup from lattice corner to point index. The
' relaxation pass uses the same lookup to find each point's lattice neighbours, and the Progress
' event reports both phases.
Namespace Common.Math.Geometry

	''' <summary>
	''' Represent a grid of boolean data using a mesh.
	''' </summary>
	Partial Public Class BooleanGridMesher

#Region "Members"

		' The triangles that define the mesh
		Private _vertices As List(Of TrianglePointIndexSet)
		' The list of points in the mesh
		Private _points As List(Of Point3)
		' Real-world coordinates of the lower-left corner of the grid
		Private _gridOrg As Point3
		' The number of cells along each axis of the grid
		Private _i As Integer
		Private _j As Integer
		Private _k As Integer
		''' <summary>
		''' Step from one cell to the next along the column axis (grid U); _widthVector steps rows
		''' (V) and _heightVector steps slices (W).
		''' </summary>
		Private _pointVector As Vector3
		Private _widthVector As Vector3
		Private _heightVector As Vector3
		''' <summary>
		''' Cell bits packed least significant bit first, each row padded to whole bytes, rows of a
		''' slice stored one after another, then slices.
		''' </summary>
		Private _bitData() As Byte
		''' <summary>
		''' Maps each lattice corner, indexed col + row*(_i+1) + slice*(_i+1)*(_j+1), to its index
		''' in _points, or holds -1 until MakeQuad first uses that corner.
		''' </summary>
		Private _grid() As Integer

#End Region

#Region "Properties"

#End Region

#Region "Event Declarations"

		''' <summary>
		''' Indicates progress when making this BooleanGridMesher
		''' </summary>
		Public Event Progress(sender As BooleanGridMesher, e As ProgressEventArgs)

		Partial Public Class ProgressEventArgs
			Inherits EventArgs

#Region "Members"

			Private _ratio As Double
			Private _message As String

#End Region


			Public Sub New(ratio As Double, message As String)
				_ratio = ratio
				_message = message
			End Sub

#Region "Properties"

			Public ReadOnly Property Ratio As Double
				Get
					Return _ratio
				End Get
			End Property

			Public ReadOnly Property Message As String
				Get
					Return _message
				End Get
			End Property

#End Region

		End Class

#End Region

#Region "Nested Types"

		''' <summary>
		''' Chooses which cells get faces on the grid border: with OutsideIsSolid unset border cells
		''' do, with OutsideIsEmpty set border cells do, and DoNotMeshBoundary adds none.
		''' </summary>
		Public Enum BoundaryMeshingMethod

			''' <summary>
			''' Outside is filled
			''' </summary>
			OutsideIsSolid = 0

			''' <summary>
			''' Outside is empty
			''' </summary>
			OutsideIsEmpty = 1

			''' <summary>
			''' Don't mesh the boundaries at all
			''' </summary>
			DoNotMeshBoundary = 2

		End Enum

#End Region

#Region "Constructor Summary"

		Public Sub New(grid As BooleanGrid)
			_gridOrg = grid.Origin
			_i = grid.URes
			_j = grid.VRes
			_k = grid.WRes
			_pointVector = grid.UVector
			_widthVector = grid.VVector
			_heightVector = grid.WVector
			_bitData = grid.Data
		End Sub

#End Region

#Region "Method Summary"

		''' <summary>
		''' Builds the mesh of the faces between set and unset cells of the grid, then relaxes its points.
		''' </summary>
		''' <param name="meshingMethod">How the faces on the boundary of the grid are meshed</param>
		''' <param name="relaxIterations">The number of iterations to relax the mesh</param>
		''' <param name="cancellationToken">Cancels the meshing</param>
		''' <returns>The mesh</returns>
		Public Function Mesh(meshingMethod As BoundaryMeshingMethod, relaxIterations As Integer, cancellationToken As System.Threading.CancellationToken) As Mesh

			_points = New List(Of Point3)()
			_vertices = New List(Of TrianglePointIndexSet)()
			' Without bit data the result is an empty mesh and no progress is raised.
			If _bitData Is Nothing Then
				Return New Mesh(_points, _vertices)

			End If

			' Corners outnumber cells by one per axis, so a 2x2x2 grid needs 3*3*3 = 27 entries.
			Dim numIndexes As Integer = (_i + 1) * (_j + 1) * (_k + 1)
			ReDim _grid(0 To numIndexes - 1)
			Dim index As Integer = numIndexes - 1

			' -1 marks a corner with no point yet, which both MakeQuad and the relaxation loop
			' test for.
			For k As Integer = 0 To index
				_grid(k) = -1
			Next

			' For example, _i = 10 gives (10 + 7) \ 8 = 2 bytes per row.
			Dim byteAddressCoeff As Integer = (_i + 7) \ 8 'Bytes per row: one byte holds 8 bits.
			Dim byteAddress As Integer
			Dim maxRow As Integer = _j - 1
			Dim row As Integer
			Dim z As Integer

			For z = 0 To _k - 1
				' use a very primitive approach to heart beat to signal the progress via the Progress event

				RaiseEvent Progress(Me, New ProgressEventArgs(z / _k, Global.q.fz.gbx(2600)))
				' Stopping here leaves the mesh partial, but the token stays cancelled, so each
				' relaxation step exits at once and the call throws at the end instead of
				' returning.
				If cancellationToken.IsCancellationRequested Then Exit For
				row = 0

				While row <= maxRow
					' Start of this row in the packed data, e.g. with 2 bytes per row and _j = 3,
					' row 1 of slice 2 starts at 2 * (1 + 2*3) = 14.
					byteAddress = byteAddressCoeff * (row + z * _j)
					Dim mask As Integer = 1
					Dim col As Integer = 0
					' Holds the previous column's bit; its starting value is never read because
					' every test of it also requires col > 0.
					Dim onesBefore As Boolean = True

					While col < _i
						Dim currentBool As Boolean = (_bitData(byteAddress) And mask) > 0
						If currentBool Then

							' Interior faces are emitted only by the cell on their higher side,
							' comparing with the neighbour at col - 1, row - 1 or slice - 1, so
							' each face between two cells appears once.
							If col > 0 AndAlso Not onesBefore Then
								MakeQuad(col, row, z, col, row + 1, z, col, row + 1, z + 1, col, row, z + 1)
							End If
							' The row below lies one row's bytes back and the slice below lies _j
							' rows back; the same mask selects the same column in both.
							If row > 0 AndAlso Not ((_bitData(byteAddress - byteAddressCoeff) And mask) > 0) Then
								MakeQuad(col, row, z, col, row, z + 1, col + 1, row, z + 1, col + 1, row, z)
							End If
							If z > 0 AndAlso Not ((_bitData(byteAddress - byteAddressCoeff * _j) And mask) > 0) Then
								MakeQuad(col, row, z, col + 1, row, z, col + 1, row + 1, z, col, row + 1, z)
							End If

							' A set cell on the border faces the empty outside; column, row and
							' slice are tested separately so a corner cell gets one face for each
							' side it touches.
							If meshingMethod = BoundaryMeshingMethod.OutsideIsEmpty Then

								If col = 0 Then
									MakeQuad(col, row, z, col, row + 1, z, col, row + 1, z + 1, col, row, z + 1)
								ElseIf col = _i - 1 Then
									MakeQuad(col + 1, row, z, col + 1, row, z + 1, col + 1, row + 1, z + 1, col + 1, row + 1, z)
								End If
								If row = 0 Then
									MakeQuad(col, row, z, col, row, z + 1, col + 1, row, z + 1, col + 1, row, z)
								ElseIf row = _j - 1 Then
									MakeQuad(col, row + 1, z, col + 1, row + 1, z, col + 1, row + 1, z + 1, col, row + 1, z + 1)
								End If
								If z = 0 Then
									MakeQuad(col, row, z, col + 1, row, z, col + 1, row + 1, z, col, row + 1, z)
								ElseIf z = _k - 1 Then
									MakeQuad(col, row, z + 1, col, row + 1, z + 1, col + 1, row + 1, z + 1, col + 1, row, z + 1)
								End If

							End If

						Else

							' The same transitions seen from an unset cell, with the corner order
							' reversed relative to the set-cell case so the triangles face the
							' other way.
							If col > 0 AndAlso onesBefore Then
								MakeQuad(col, row, z, col, row, z + 1, col, row + 1, z + 1, col, row + 1, z)
							End If
							If row > 0 AndAlso (_bitData(byteAddress - byteAddressCoeff) And mask) > 0 Then
								MakeQuad(col, row, z, col + 1, row, z, col + 1, row, z + 1, col, row, z + 1)
							End If
							If z > 0 AndAlso (_bitData(byteAddress - byteAddressCoeff * _j) And mask) > 0 Then
								MakeQuad(col, row, z, col, row + 1, z, col + 1, row + 1, z, col + 1, row, z)
							End If

							' Under OutsideIsSolid an unset border cell gets a face toward the
							' solid outside.
							If meshingMethod = BoundaryMeshingMethod.OutsideIsSolid Then

								If col = 0 Then
									MakeQuad(col, row, z, col, row, z + 1, col, row + 1, z + 1, col, row + 1, z)
								ElseIf col = _i - 1 Then
									MakeQuad(col + 1, row, z, col + 1, row + 1, z, col + 1, row + 1, z + 1, col + 1, row, z + 1)
								End If
								If row = 0 Then
									MakeQuad(col, row, z, col + 1, row, z, col + 1, row, z + 1, col, row, z + 1)
								ElseIf row = _j - 1 Then
									MakeQuad(col, row + 1, z, col, row + 1, z + 1, col + 1, row + 1, z + 1, col + 1, row + 1, z)
								End If
								If z = 0 Then
									MakeQuad(col, row, z, col, row + 1, z, col + 1, row + 1, z, col + 1, row, z)
								ElseIf z = _k - 1 Then
									MakeQuad(col, row, z + 1, col + 1, row, z + 1, col + 1, row + 1, z + 1, col, row + 1, z + 1)
								End If

							End If

						End If

						' Advance to the next bit; after bit 7 (mask &H80) the next column is bit
						' 0 of the following byte.
						If mask = &H80 Then
							mask = 1
							byteAddress += 1
						Else
							mask <<= 1
						End If
						onesBefore = currentBool
						col += 1

					End While
					row += 1

				End While

			Next

			' Two buffers so each pass reads only positions from the previous pass; they are
			' swapped after every step.
			Dim relaxedPoints As List(Of Point3) = New List(Of Point3)(_points)
			Dim newPoints As List(Of Point3) = New List(Of Point3)(_points)
			Dim widthSpacing As Integer = _i + 1
			Dim sliceSpacing As Integer = (_i + 1) * (_j + 1)
			Dim sliceLowPlane As Plane3
			Dim sliceHighPlane As Plane3
			Dim rowLowPlane As Plane3
			Dim rowHighPlane As Plane3
			Dim colLowPlane As Plane3
			Dim colHighPlane As Plane3
			Dim vertIndex As Integer

			' With relaxIterations of 0 or less this loop is skipped and the unrelaxed lattice
			' points are returned.
			For stepNumber As Integer = 0 To relaxIterations - 1

				' Slices run to _k inclusive because they index lattice corners, not cells.
				' Progress spans 0 to 1 over all steps, e.g. step 1 of 2 at slice 5 of 10 reports
				' 0.5 + 0.25 = 0.75.
				For sliceNumber As Integer = 0 To _k
					' use a very primitive approach to heart beat to signal the progress via the Progress event

					RaiseEvent Progress(Me, New ProgressEventArgs(stepNumber / relaxIterations + sliceNumber / _k / relaxIterations, String.Format(Global.q.fz.gbx(2604), (stepNumber + 1).ToString(), relaxIterations.ToString())))
					If cancellationToken.IsCancellationRequested Then Exit For
					' Planes half a cell either side of this corner's lattice position, with
					' normals pointing inward, bound a box that the relaxed point is clamped into.
					sliceLowPlane = New Plane3(_gridOrg + (sliceNumber - 0.5) * _heightVector, _heightVector)
					sliceHighPlane = New Plane3(_gridOrg + (sliceNumber + 0.5) * _heightVector, -1 * _heightVector)

					For h As Integer = 0 To _j
						rowLowPlane = New Plane3(_gridOrg + (h - 0.5) * _widthVector, _widthVector)
						rowHighPlane = New Plane3(_gridOrg + (h + 0.5) * _widthVector, -1 * _widthVector)

						For width As Integer = 0 To _i
							colLowPlane = New Plane3(_gridOrg + (width - 0.5) * _pointVector, _pointVector)
							colHighPlane = New Plane3(_gridOrg + (width + 0.5) * _pointVector, -1 * _pointVector)

							' Same corner index formula as MakeQuad; corners that no quad used are
							' skipped.
							vertIndex = width + h * (_i + 1) + sliceNumber * (_i + 1) * (_j + 1)
							If _grid(vertIndex) = -1 Then
								Continue For

							End If

							' Up to six existing lattice-adjacent corners; the list is never empty
							' because each quad corner shares an edge with two other corners of
							' that quad.
							Dim neighbors As New List(Of Point3)()

							If width > 0 AndAlso Not _grid(vertIndex - 1) = -1 Then
								neighbors.Add(relaxedPoints(_grid(vertIndex - 1)))

							End If
							If width < _i AndAlso Not _grid(vertIndex + 1) = -1 Then
								neighbors.Add(relaxedPoints(_grid(vertIndex + 1)))

							End If
							If h > 0 AndAlso Not _grid(vertIndex - widthSpacing) = -1 Then
								neighbors.Add(relaxedPoints(_grid(vertIndex - widthSpacing)))

							End If
							If h < _j AndAlso Not _grid(vertIndex + widthSpacing) = -1 Then
								neighbors.Add(relaxedPoints(_grid(vertIndex + widthSpacing)))

							End If
							If sliceNumber > 0 AndAlso Not _grid(vertIndex - sliceSpacing) = -1 Then
								neighbors.Add(relaxedPoints(_grid(vertIndex - sliceSpacing)))

							End If
							If sliceNumber < _k AndAlso Not _grid(vertIndex + sliceSpacing) = -1 Then
								neighbors.Add(relaxedPoints(_grid(vertIndex + sliceSpacing)))

							End If
							Dim cela = neighbors.Centroid()
							Dim orgPoint As Point3 = relaxedPoints(_grid(vertIndex))
							' Move 90% of the way to the centroid, e.g. from x = 0 toward a
							' centroid at x = 1 lands at x = 0.9.
							Dim newPoint As Point3 = orgPoint + 0.9 * (cela - orgPoint)
							' A negative signed distance means the point lies outside the box on
							' that axis, so it is projected back onto that plane; each axis is
							' clamped on its own.
							If sliceLowPlane.signedDistanceTo(newPoint) < 0 Then
								newPoint = sliceLowPlane.project(newPoint)

							ElseIf sliceHighPlane.signedDistanceTo(newPoint) < 0 Then
								newPoint = sliceHighPlane.project(newPoint)

							End If
							If rowLowPlane.signedDistanceTo(newPoint) < 0 Then
								newPoint = rowLowPlane.project(newPoint)

							ElseIf rowHighPlane.signedDistanceTo(newPoint) < 0 Then
								newPoint = rowHighPlane.project(newPoint)

							End If
							If colLowPlane.signedDistanceTo(newPoint) < 0 Then
								newPoint = colLowPlane.project(newPoint)

							ElseIf colHighPlane.signedDistanceTo(newPoint) < 0 Then
								newPoint = colHighPlane.project(newPoint)

							End If
							newPoints(_grid(vertIndex)) = newPoint

						Next
					Next
					' Cancellation requested during a slice ends the pass here with an exception.
					cancellationToken.ThrowIfCancellationRequested()

				Next

				Dim temp As List(Of Point3)
				temp = relaxedPoints
				relaxedPoints = newPoints
				newPoints = temp

			Next

			_points = relaxedPoints
			' Cancellation during either phase ends here as an exception rather than a partial
			' mesh.
			cancellationToken.ThrowIfCancellationRequested()
			Return New Mesh(_points, _vertices)

		End Function

		''' <summary>
		''' Adds the face whose four corners are given as (col, row, slice) triples, A (a,b,c), B
		''' (d,e,f), C (g,h,i) and D (k,m,n), as two triangles sharing the diagonal A–C.
		''' </summary>
		Private Sub MakeQuad(a As Integer, '0-origin
			b As Integer,
			c As Integer,
			d As Integer,
			e As Integer,
			f As Integer,
			g As Integer,
			h As Integer,
			i As Integer,
			k As Integer,
			m As Integer,
			n As Integer)

			' Lattice index, e.g. with _i = 3 and _j = 2 the corner (1, 2, 1) is 1 + 2*4 + 1*4*3 =
			' 21.
			Dim IndexA As Integer = a + (b * (_i + 1)) + (c * (_i + 1) * (_j + 1))
			Dim IndexB As Integer = d + (e * (_i + 1)) + (f * (_i + 1) * (_j + 1))
			Dim IndexC As Integer = g + (h * (_i + 1)) + (i * (_i + 1) * (_j + 1))
			Dim IndexD As Integer = k + (m * (_i + 1)) + (n * (_i + 1) * (_j + 1))

			Dim VecA As Integer = -1
			Dim VecB As Integer = -1
			Dim VecC As Integer = -1
			Dim VecD As Integer = -1

			' The first use of a corner creates its point at the unrelaxed lattice position and
			' records it in _grid; later uses reuse that index.
			If _grid(IndexA) = -1 Then

				VecA = _points.Count
				_grid(IndexA) = VecA
				_points.Add(_gridOrg + a * _pointVector + b * _widthVector + c * _heightVector)

			Else

				VecA = _grid(IndexA)

			End If

			If _grid(IndexB) = -1 Then

				VecB = _points.Count
				_grid(IndexB) = VecB
				_points.Add(_gridOrg + d * _pointVector + e * _widthVector + f * _heightVector)

			Else

				VecB = _grid(IndexB)

			End If

			If _grid(IndexC) = -1 Then

				VecC = _points.Count
				_grid(IndexC) = VecC
				_points.Add(_gridOrg + g * _pointVector + h * _widthVector + i * _heightVector)

			Else

				VecC = _grid(IndexC)

			End If

			If _grid(IndexD) = -1 Then

				VecD = _points.Count
				_grid(IndexD) = VecD
				_points.Add(_gridOrg + k * _pointVector + m * _widthVector + n * _heightVector)

			Else

				VecD = _grid(IndexD)

			End If

			' Triangles (B, A, C) and (C, A, D) share one winding, so the order the corners are
			' passed in decides which side the face points to.
			_vertices.Add(New TrianglePointIndexSet(VecB, VecA, VecC))
			_vertices.Add(New TrianglePointIndexSet(VecC, VecA, VecD))

		End Sub

#End Region

	End Class

End Namespace

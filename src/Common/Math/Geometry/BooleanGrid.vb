' Holds a three-dimensional grid of solid or empty cells laid out along three edge vectors from an
' origin, builds such grids from meshes, and combines them cell by cell. Cells are packed one bit
' each into rows of (uRes + 7) \ 8 bytes. A Nothing data array stands for a grid whose cells all
' share the state in _allSolid. CreateGrid fills each row by the parity of its mesh crossings,
' while CreateGridFaultTollerant marks crossings on all three axes and flood-fills the outside
' from the first cell. The set operations require matching size and geometry, take shortcuts for
' uniform operands, and return either new grids or one of the operands unchanged; SolidCount is
' computed lazily and cached.
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports System.Threading
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.CsgUtils

Namespace Common.Math.Geometry

    ''' <summary>
    ''' Class that represents a boolean grid of solid/empty
    ''' 
    ''' E.g. 101 size (3,2,1) grid:
    ''' 
    ''' 00 -> - - -   10 -> X - -
    '''       - - -         - - -
    ''' 
    ''' Data is ordered by Z, then by Y, then by X
    ''' </summary>
    Partial Public Class BooleanGrid
        Implements IEquatable(Of BooleanGrid)

        ''' <summary>
        ''' Corner of the grid's box; cell centres lie half a cell along each vector from it, as
        ''' both CreateGrid methods compute.
        ''' </summary>
        Private _origin As Point3
        ''' <summary>
        ''' Edge vectors of one cell. The grid spans uRes, vRes and wRes of them, and their lengths
        ''' set the cell size used to turn crossing distances into cell indices.
        ''' </summary>
        Private _uVector As Vector3
        Private _vVector As Vector3
        Private _wVector As Vector3
        ''' <summary>
        ''' Cell counts along each vector. A row of uRes cells takes (uRes + 7) \ 8 bytes, so 10
        ''' cells take 2 bytes with 6 unused bits.
        ''' </summary>
        Private _uRes As Integer
        Private _vRes As Integer
        Private _wRes As Integer
        ''' <summary>
        ''' Packed cells, one row per (j, k) pair at byte offset j * bytesPerRow + k * bytesPerRow *
        ''' vRes. Cell i of a row is in bit i Mod 8 of byte i \ 8, lowest bit first. Unused high
        ''' bits of a row's last byte may hold any value, so SolidCount and Equals1 mask them.
        ''' Nothing means a uniform grid.
        ''' </summary>
        Private _data As Byte()
        ''' <summary>
        ''' Set by CreateGrid when some row had an odd number of crossings; the packed results of
        ''' the binary operations Or the flags of both operands.
        ''' </summary>
        Private _potentialErrors As Boolean
        ''' <summary>
        ''' State of every cell when _data is Nothing. The byte-array constructor leaves it False.
        ''' </summary>
        Private _allSolid As Boolean
        ''' <summary>
        ''' Cached number of solid cells; -1 until SolidCount first computes it.
        ''' </summary>
        Private _solidCount As Long
        ''' <summary>
        ''' Largest Euclidean distance at which two origins or two vectors still count as the same
        ''' in ValidateMatchingGrids and Equals1.
        ''' </summary>
        Private Const Tolerance As Double = 0.000001

        ''' <summary>
        ''' A uniform grid: every cell solid or every cell empty.
        ''' </summary>
        Public Sub New(ByVal origin As Point3, ByVal uVector As Vector3, ByVal vVector As Vector3, ByVal wVector As Vector3, ByVal uRes As Integer, ByVal vRes As Integer, ByVal wRes As Integer, ByVal allSolid As Boolean)
            ' Casting Nothing to Byte() binds this call to the byte-array constructor, which
            ' leaves _data Nothing so the grid is uniform.
            Me.New(origin, uVector, vVector, wVector, uRes, vRes, wRes, CType(Nothing, Byte()))
            ' Must be set after the chained call, which does not assign it.
            _allSolid = allSolid
        End Sub

        ''' <summary>
        ''' Stores the array as given, without copying, so the caller and this grid share it. The
        ''' packed loops elsewhere read ((uRes + 7) \ 8) * vRes * wRes bytes from it.
        ''' </summary>
        Public Sub New(ByVal origin As Point3, ByVal uVector As Vector3, ByVal vVector As Vector3, ByVal wVector As Vector3, ByVal uRes As Integer, ByVal vRes As Integer, ByVal wRes As Integer, ByVal data As Byte(), Optional ByVal potentialErrors As Boolean = False)
            _origin = origin
            _uVector = uVector
            _vVector = vVector
            _wVector = wVector
            _uRes = uRes
            _vRes = vRes
            _wRes = wRes
            _data = data
            _potentialErrors = potentialErrors
            _solidCount = -1
        End Sub

        Public ReadOnly Property Origin As Point3
            Get
                Return _origin
            End Get
        End Property

        Public ReadOnly Property UVector As Vector3
            Get
                Return _uVector
            End Get
        End Property

        Public ReadOnly Property VVector As Vector3
            Get
                Return _vVector
            End Get
        End Property

        Public ReadOnly Property WVector As Vector3
            Get
                Return _wVector
            End Get
        End Property

        Public ReadOnly Property URes As Integer
            Get
                Return _uRes
            End Get
        End Property

        Public ReadOnly Property VRes As Integer
            Get
                Return _vRes
            End Get
        End Property

        Public ReadOnly Property WRes As Integer
            Get
                Return _wRes
            End Get
        End Property

        ''' <summary>
        ''' Hands out the internal array itself, unlike getData, so Friend code sees the grid's own
        ''' cells and Nothing for uniform grids.
        ''' </summary>
        Friend ReadOnly Property Data As Byte()
            Get
                Return _data
            End Get
        End Property

        ''' <summary>
        ''' For a uniform grid the length matches a packed grid of the same size; for example, uRes
        ''' 10, vRes 3, wRes 2 gives 2 * 3 * 2 = 12 bytes, and the 255 filler also sets the unused
        ''' high bits.
        ''' </summary>
        Public Function getData() As Byte()
            ' Returns a copy, so callers cannot change this grid's cells. A uniform grid gives its
            ' rows filled with its one state.
            If _data Is Nothing Then Return Enumerable.Repeat(If(_allSolid, CByte(255), CByte(0)), ((_uRes + 7) \ 8) * _vRes * _wRes).ToArray()
            Return _data.ToArray()
        End Function

        ''' <summary>
        ''' Computes the count on first read and caches it in _solidCount; uniform grids need no
        ''' scan.
        ''' </summary>
        Public ReadOnly Property SolidCount As Long
            Get
                If _solidCount < 0 Then
                    If _data Is Nothing Then
                        ' No bits exist to scan, so the count is the whole cell count for a solid
                        ' grid and zero for an empty one.
                        _solidCount = If(_allSolid, _uRes * _vRes * _wRes, 0)
                    Else
                        _solidCount = 0
                        ' When uRes is a multiple of 8, every bit of every byte is a cell and
                        ' bytes are counted straight through; otherwise each row's last byte
                        ' carries padding.
                        Dim wholeBytes As Boolean = _uRes Mod 8 = 0

                        If wholeBytes Then
                            ' Here uRes * vRes * wRes \ 8 equals the packed length because no row
                            ' has padding, e.g. 16 * 2 * 1 \ 8 - 1 = 3 for four bytes.
                            Dim lastByte As Integer = _uRes * _vRes * _wRes \ 8 - 1

                            For index As Integer = 0 To lastByte
                                Dim value As Byte = _data(index)
                                'Count the set bits with nibble lookup tables
                                Dim bitCount As Long = (&H876543210L >> (CInt((&H4332322132212110L >> ((value And 15) << 2)) And 15L) << 2) >> (CInt((&H4332322132212110L >> ((value And 240) >> 2)) And 15L) << 2)) And 15L
                                _solidCount += bitCount
                            Next
                        Else
                            Dim uResPer8 As Integer = (_uRes + 7) \ 8
                            ' Keeps the low uRes Mod 8 bits, the cells actually used in a row's
                            ' last byte; for uRes 10 it is 255 >> 6 = 3.
                            Dim lastByteMask As Byte = CByte(255) >> (8 - _uRes Mod 8)
                            Dim lastByte As Integer = uResPer8 * _vRes * _wRes - 1

                            For index As Integer = 0 To lastByte
                                Dim value As Byte = _data(index)
                                ' A row's last byte is the one at index Mod bytesPerRow =
                                ' bytesPerRow - 1. Masking it drops padding bits, which Compliment
                                ' sets to 1.
                                If index Mod uResPer8 = uResPer8 - 1 Then value = value And lastByteMask
                                'Count the set bits with nibble lookup tables
                                Dim bitCount As Long = (&H876543210L >> (CInt((&H4332322132212110L >> ((value And 15) << 2)) And 15L) << 2) >> (CInt((&H4332322132212110L >> ((value And 240) >> 2)) And 15L) << 2)) And 15L
                                _solidCount += bitCount
                            Next
                        End If
                    End If
                End If

                Return _solidCount
            End Get
        End Property

        Public ReadOnly Property PotentialErrors As Boolean
            Get
                Return _potentialErrors
            End Get
        End Property

        Public Function Transform(ByVal transformation As Double(,)) As BooleanGrid
            ' Maps the origin and all three vectors by the matrix and keeps the cell counts. The
            ' new grid shares this grid's byte array rather than copying it. _allSolid is copied
            ' through the initializer because the byte-array constructor does not set it, and the
            ' new grid computes its own solid count when read.
            Return New BooleanGrid(Point3Extensions.transform(_origin, transformation), _uVector.transform(transformation), _vVector.transform(transformation), _wVector.transform(transformation), _uRes, _vRes, _wRes, _data, _potentialErrors) With {._allSolid = _allSolid}
        End Function

        ''' <summary>
        ''' Delegates to BooleanGridMesher with the region beyond the grid treated as solid;
        ''' MeshAroundSolid differs only in treating it as empty.
        ''' </summary>
        Public Function MeshAroundEmpty(ByVal cancellationToken As CancellationToken) As Mesh
            Dim mesher As New BooleanGridMesher(Me)
            Return mesher.Mesh(BooleanGridMesher.BoundaryMeshingMethod.OutsideIsSolid, 0, cancellationToken)
        End Function

        Public Function MeshAroundSolid(ByVal cancellationToken As CancellationToken) As Mesh
            Dim mesher As New BooleanGridMesher(Me)
            Return mesher.Mesh(BooleanGridMesher.BoundaryMeshingMethod.OutsideIsEmpty, 0, cancellationToken)
        End Function

        ''' <summary>
        ''' Cells solid in both grids. An all-solid operand returns the other grid itself, and an
        ''' all-empty one yields a new uniform empty grid, so the result may be an operand instance
        ''' carrying only its own PotentialErrors flag. Otherwise the bytes are ANDed, padding bits
        ''' included.
        ''' </summary>
        Public Function Intersection(ByVal other As BooleanGrid) As BooleanGrid
            ValidateMatchingGrids(Me, other)

            If _data Is Nothing Then
                If _allSolid Then
                    Return other
                End If
                Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, False)
            End If

            If other._data Is Nothing Then
                If other._allSolid Then
                    Return Me
                End If
                Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, False)
            End If

            ' Packed length shared by both grids, since ValidateMatchingGrids has confirmed equal
            ' resolutions; e.g. uRes 10, vRes 4, wRes 3 gives 2 * 4 * 3 = 24 bytes.
            Dim numBytes As Integer = ((_uRes + 7) \ 8) * _vRes * _wRes
            Dim result As Byte() = New Byte(numBytes - 1) {}

            For i As Integer = 0 To numBytes - 1
                result(i) = _data(i) And other._data(i)
            Next

            Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, result, _potentialErrors Or other.PotentialErrors)
        End Function

        ''' <summary>
        ''' Cells solid in either grid. A uniform solid operand gives a new uniform solid grid, and
        ''' a uniform empty one returns the other grid unchanged.
        ''' </summary>
        Public Function Union(ByVal other As BooleanGrid) As BooleanGrid
            ValidateMatchingGrids(Me, other)

            If _data Is Nothing Then
                If _allSolid Then
                    Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, True)
                End If
                Return other
            End If

            If other._data Is Nothing Then
                If other._allSolid Then
                    Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, True)
                End If
                Return Me
            End If

            Dim numBytes As Integer = ((_uRes + 7) \ 8) * _vRes * _wRes
            Dim result As Byte() = New Byte(numBytes - 1) {}

            For i As Integer = 0 To numBytes - 1
                result(i) = _data(i) Or other._data(i)
            Next

            Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, result, _potentialErrors Or other.PotentialErrors)
        End Function

        ''' <summary>
        ''' Cells solid in exactly one grid. XOR with all-solid is the complement, so a uniform
        ''' solid operand returns the Compliment of the other grid. XOR with all-empty is the
        ''' identity, so the other grid is returned as is.
        ''' </summary>
        Public Function SymmetricDifference(ByVal other As BooleanGrid) As BooleanGrid
            ValidateMatchingGrids(Me, other)

            If _data Is Nothing Then
                If _allSolid Then
                    Return other.Compliment()
                End If
                Return other
            End If

            If other._data Is Nothing Then
                If other._allSolid Then
                    Return Compliment()
                End If
                Return Me
            End If

            Dim numBytes As Integer = ((_uRes + 7) \ 8) * _vRes * _wRes
            Dim result As Byte() = New Byte(numBytes - 1) {}

            For i As Integer = 0 To numBytes - 1
                result(i) = _data(i) Xor other._data(i)
            Next

            Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, result, _potentialErrors Or other.PotentialErrors)
        End Function

        ''' <summary>
        ''' Cells solid here but not in other, computed as this AND NOT other. A Nothing other
        ''' returns this grid, checked before validation reads other's resolutions.
        ''' </summary>
        Public Function Minus(ByVal other As BooleanGrid) As BooleanGrid
            If other Is Nothing Then
                Return Me
            End If

            ValidateMatchingGrids(Me, other)

            If _data Is Nothing Then
                ' All solid minus other leaves exactly the cells other lacks, which is its
                ' complement.
                If _allSolid Then
                    Return other.Compliment()
                End If
                Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, False)
            End If

            If other._data Is Nothing Then
                ' Removing an all-solid grid empties everything; removing an all-empty one changes
                ' nothing.
                If other._allSolid Then
                    Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, False)
                End If
                Return Me
            End If

            Dim numBytes As Integer = ((_uRes + 7) \ 8) * _vRes * _wRes
            Dim result As Byte() = New Byte(numBytes - 1) {}

            For i As Integer = 0 To numBytes - 1
                result(i) = _data(i) And Not other._data(i)
            Next

            Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, result, _potentialErrors Or other.PotentialErrors)
        End Function

        ''' <summary>
        ''' Flips every cell and keeps the PotentialErrors flag. For packed grids NOT also flips the
        ''' padding bits of each row's last byte, so those bits become set, and SolidCount and
        ''' Equals1 mask them out.
        ''' </summary>
        Public Function Compliment() As BooleanGrid
            If _data Is Nothing Then
                Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, Not _allSolid)
            End If

            Dim numBytes As Integer = ((_uRes + 7) \ 8) * _vRes * _wRes
            Dim result As Byte() = New Byte(numBytes - 1) {}

            For i As Integer = 0 To numBytes - 1
                result(i) = Not _data(i)
            Next

            Return New BooleanGrid(_origin, _uVector, _vVector, _wVector, _uRes, _vRes, _wRes, result, _potentialErrors)
        End Function

        ''' <summary>
        ''' Throws unless both grids have identical cell counts and their origins and three vectors
        ''' each lie within Tolerance of the other's. The checks run in that order, so the message
        ''' names the first mismatch found.
        ''' </summary>
        Private Shared Sub ValidateMatchingGrids(ByVal a As BooleanGrid, ByVal b As BooleanGrid)
            If a.URes <> b.URes OrElse a.VRes <> b.VRes OrElse a.WRes <> b.WRes Then
                Throw New Exception("Grid sizes do not match")
            End If

            Dim doCheckOrigin As Boolean = (a.Origin - b.Origin).magnitude() > Tolerance

            If doCheckOrigin Then
                Throw New Exception("Grid origins do not match")
            End If

            If (a.UVector - b.UVector).magnitude() > Tolerance Then
                Throw New Exception("Grid uVectors do not match")
            End If

            If (a.VVector - b.VVector).magnitude() > Tolerance Then
                Throw New Exception("Grid vVectors do not match")
            End If

            If (a.WVector - b.WVector).magnitude() > Tolerance Then
                Throw New Exception("Grid wVectors do not match")
            End If
        End Sub

        ''' <summary>
        ''' Create a boolean grid from the specified mesh.  The grid
        ''' specifies at each point whether or not it is inside the mesh
        ''' </summary>
        ''' <param name="origin">The origin of the grid</param>
        ''' <param name="uVector">The U vector of the grid - each cell is of size (U.magnitude(),V.magnitude(),W.magnitude())</param>
        ''' <param name="vVector">The V vector of the grid - each cell is of size (U.magnitude(),V.magnitude(),W.magnitude())</param>
        ''' <param name="wVector">The W vector of the grid - each cell is of size (U.magnitude(),V.magnitude(),W.magnitude())</param>
        ''' <param name="uRes">The number of cells in the grid along the U vector</param>
        ''' <param name="vRes">The number of cells in the grid along the V vector</param>
        ''' <param name="wRes">The number of cells in the grid along the W vector</param>
        Public Shared Function CreateGrid(ByVal origin As Point3, ByVal uVector As Vector3, ByVal vVector As Vector3, ByVal wVector As Vector3, ByVal uRes As Integer, ByVal vRes As Integer, ByVal wRes As Integer, ByVal mesh As Mesh) As BooleanGrid
            ' Builds the grid's eight box corners. Bits 0, 1 and 2 of i choose whether uRes *
            ' uVector, vRes * vVector and wRes * wVector are added, so i = 5 gives origin + uRes *
            ' uVector + wRes * wVector.
            Dim cornersList As New List(Of Point3)()

            For i As Integer = 0 To 7
                cornersList.Add(origin +
                                If((i And 1) <> 0, uRes * uVector, Vector3.Zero) +
                                If((i And 2) <> 0, vRes * vVector, Vector3.Zero) +
                                If((i And 4) <> 0, wRes * wVector, Vector3.Zero))
            Next

            ' An axis-aligned box around the corners, which also covers skewed vectors. A mesh
            ' whose own bounds miss it on any axis cannot touch a cell, so an empty uniform grid
            ' is returned at once.
            Dim cornersBoundingBox As Tuple(Of Point3, Point3) = Point3ListExtensions.boundingBox(cornersList)

            If mesh.XMin > cornersBoundingBox.Item2.x OrElse
               mesh.XMax < cornersBoundingBox.Item1.x OrElse
               mesh.YMin > cornersBoundingBox.Item2.y OrElse
               mesh.YMax < cornersBoundingBox.Item1.y OrElse
               mesh.ZMin > cornersBoundingBox.Item2.z OrElse
               mesh.ZMax < cornersBoundingBox.Item1.z Then
                Return New BooleanGrid(origin, uVector, vVector, wVector, uRes, vRes, wRes, False)
            End If

            Dim oneResEmpty As Boolean = False
            Dim oneResSolid As Boolean = False
            'Store about 8 cells in each byte
            Dim uResPer8 As Integer = (uRes + 7) \ 8
            ' Packed cell buffer with one row of uResPer8 bytes per (j, k), laid out as _data.
            Dim numBytes As Byte() = New Byte(uResPer8 * vRes * wRes - 1) {}
            Dim uVectorSize As Double = uVector.magnitude()
            ' Centre of cell (0, 0, 0). Slice planes and row lines pass through cell centres, so a
            ' crossing's distance along a row maps to the cells before and after it.
            Dim realOrigin As Point3 = origin + 0.5 * uVector + 0.5 * vVector + 0.5 * wVector
            Dim oddRowCount As Integer = 0

            For k As Integer = 0 To wRes - 1
                ' One plane per w layer through that layer's cell centres, built from wVector. Its
                ' segments with the mesh are reused for every row of the layer.
                Dim uvIntersections As List(Of LineSegment) = mesh.intersect(New Plane3(realOrigin + k * wVector, wVector), True)

                For j As Integer = 0 To vRes - 1
                    ' Byte offset of row (j, k) in the packed buffer; it advances one byte each
                    ' time eight cells are flushed.
                    Dim outerIndex As Integer = j * uResPer8 + k * uResPer8 * vRes
                    ' Sorted positions, measured from the row's first cell centre, at which the
                    ' row meets the layer's mesh segments.
                    Dim uIntersections As List(Of Double) = gridIntersections(New Line(realOrigin + j * vVector + k * wVector, uVector), uvIntersections)

                    ' An odd count means the crossings cannot pair into inside spans; it is
                    ' counted for PotentialErrors before the list is repaired.
                    If uIntersections.Count Mod 2 = 1 Then oddRowCount += 1
                    ' A lone crossing is dropped entirely, leaving the row all empty.
                    If uIntersections.Count = 1 Then uIntersections.Clear()

                    If uIntersections.Count Mod 2 = 1 Then
                        'Drop the first of the two closest intersections so that the row opens and closes
                        Dim smallestGap As Double = Double.PositiveInfinity
                        Dim smallestGapIndex As Integer = -1

                        ' Scans adjacent pairs of the sorted list. For [1.0, 3.0, 3.1] the gaps
                        ' are 2.0 and 0.1, so index 1 is removed, leaving [1.0, 3.1].
                        For index As Integer = 0 To uIntersections.Count - 2
                            Dim gap As Double = uIntersections(index + 1) - uIntersections(index)

                            If gap < smallestGap Then
                                smallestGap = gap
                                smallestGapIndex = index
                            End If
                        Next

                        uIntersections.RemoveAt(smallestGapIndex)
                    End If

                    ' The row is assumed to begin outside. Crossings at or before the first cell
                    ' centre (position 0 or less) only toggle that starting state.
                    Dim intersectionEnumerator As List(Of Double).Enumerator = uIntersections.GetEnumerator()
                    Dim inside As Boolean = False
                    Dim hasStart As Boolean = False

                    While intersectionEnumerator.MoveNext()
                        If intersectionEnumerator.Current > 0 Then
                            hasStart = True
                            Exit While
                        End If

                        inside = Not inside
                    End While

                    If Not hasStart Then
                        'The whole row is on one side
                        If inside Then
                            oneResSolid = True
                        Else
                            oneResEmpty = True
                        End If

                        ' 255 also fills a solid row's padding bits; the masked reads ignore them.
                        Dim fillValue As Byte = CByte(If(inside, 255, 0))

                        For index As Integer = outerIndex To outerIndex + uResPer8 - 1
                            numBytes(index) = fillValue
                        Next
                    Else
                        ' Walks the row in runs: cells startIndex to endIndex take the current
                        ' state, then the state flips. CInt(d / cellSize - 0.5) is roughly the
                        ' last cell whose centre lies before position d, e.g. d = 2.3 cells gives
                        ' CInt(1.8) = 2.
                        Dim startIndex As Integer = 0
                        Dim currentByte As Byte = 0
                        Dim endIndex As Integer = CInt(intersectionEnumerator.Current / uVectorSize - 0.5)

                        ' For example, with uRes 10, cell size 1 and crossings [2.3, 6.6], cells 0
                        ' to 2 are empty and cells 3 to 6 are solid (CInt(6.1) = 6). Cells 7 to 9
                        ' are then empty, which gives bytes &H78 and 0.
                        Do
                            ' Clamped so a crossing beyond the last cell still fills the row to
                            ' its end.
                            Dim lastIndex As Integer = System.Math.Min(endIndex, uRes - 1)

                            For i As Integer = startIndex To lastIndex
                                If inside Then
                                    oneResSolid = True
                                Else
                                    oneResEmpty = True
                                End If

                                ' New cells enter at bit 7 and are shifted down once per cell, so
                                ' after eight cells the first one sits in bit 0.
                                If inside Then currentByte = currentByte Or CByte(&H80)

                                ' Every eighth cell completes a byte, which is stored before the
                                ' next byte is begun.
                                If i Mod 8 = 7 Then
                                    numBytes(outerIndex) = currentByte
                                    outerIndex += 1
                                    currentByte = 0
                                End If

                                currentByte >>= 1 'Shift one cell type.
                            Next

                            inside = Not inside
                            startIndex = endIndex + 1
                            ' uRes stands for no further crossing, which fills to the end of the
                            ' row.
                            endIndex = uRes

                            ' Crossings that fall in cells already filled only flip the state, so
                            ' two crossings inside one cell cancel out.
                            While intersectionEnumerator.MoveNext()
                                endIndex = CInt(intersectionEnumerator.Current / uVectorSize - 0.5)
                                If endIndex >= startIndex Then Exit While
                                inside = Not inside
                            End While

                            If endIndex < startIndex Then endIndex = uRes
                        Loop While startIndex < uRes

                        ' With r = uRes Mod 8, the final shift leaves a partial byte's cells in
                        ' bits 7 - r to 6. Shifting by 7 - r moves them down to bits 0 to r - 1;
                        ' for example, r = 2 shifts by 5.
                        If uRes Mod 8 <> 0 Then
                            currentByte >>= (7 - uRes Mod 8)
                            numBytes(outerIndex) = currentByte
                        End If
                    End If
                Next
            Next

            ' A grid with no empty cell collapses to a uniform solid grid, and one with no solid
            ' cell to a uniform empty grid, dropping the buffer. Only mixed grids keep their bytes
            ' and the odd-row flag.
            If Not oneResEmpty Then
                Return New BooleanGrid(origin, uVector, vVector, wVector, uRes, vRes, wRes, True)
            ElseIf Not oneResSolid Then
                Return New BooleanGrid(origin, uVector, vVector, wVector, uRes, vRes, wRes, False)
            Else
                Return New BooleanGrid(origin, uVector, vVector, wVector, uRes, vRes, wRes, numBytes, oddRowCount > 0)
            End If
        End Function

        ''' <summary>
        ''' Builds the grid from several meshes without relying on crossing parity. It records where
        ''' any mesh surface passes between neighbouring cells along u, v and w, then flood-fills
        ''' from cell (0, 0, 0) through faces with no crossing. Reached cells are empty and all
        ''' others are solid, so enclosed pockets count as solid. meshes is enumerated again for
        ''' every slice, from two tasks at once.
        ''' </summary>
        Public Shared Function CreateGridFaultTollerant(ByVal origin As Point3, ByVal uVector As Vector3, ByVal vVector As Vector3, ByVal wVector As Vector3, ByVal uRes As Integer, ByVal vRes As Integer, ByVal wRes As Integer, ByVal meshes As IEnumerable(Of Mesh), ByVal cancellationToken As CancellationToken) As BooleanGrid
            Dim realOrigin As Point3 = origin + 0.5 * uVector + 0.5 * vVector + 0.5 * wVector

            Dim cornersList As New List(Of Point3)()

            For i As Integer = 0 To 7
                cornersList.Add(origin +
                                If((i And 1) <> 0, uRes * uVector, Vector3.Zero) +
                                If((i And 2) <> 0, vRes * vVector, Vector3.Zero) +
                                If((i And 4) <> 0, wRes * wVector, Vector3.Zero))
            Next

            ' Meshes whose bounds miss this box are skipped per slice below. Unlike CreateGrid,
            ' there is no early return for an empty result.
            Dim cornersBoundingBox As Tuple(Of Point3, Point3) = Point3ListExtensions.boundingBox(cornersList)

            'This routine is designed to be called in a parallel/threaded way, so all linear intersection calculations are done in parrallel.
            Dim uwIntersections As Task(Of List(Of LineSegment()))
            Dim vwIntersections As Task(Of List(Of LineSegment()))
            ' Slices through each v layer of cell centres, built from vVector, with one segment
            ' array per j; the u rows and w rows of that layer lie in it.
            uwIntersections = Task(Of List(Of LineSegment())).Factory.StartNew(Function()
                                                                                   'Done as a list of arrays since we intend to paralize in future.
                                                                                   Dim uwIntersectionsList As New List(Of LineSegment())

                                                                                   For sliceJ As Integer = 0 To vRes - 1
                                                                                       ' On cancellation the list is cut short; the
                                                                                       ' ThrowIfCancellationRequested after both Results
                                                                                       ' keeps it from being indexed.
                                                                                       If cancellationToken.IsCancellationRequested Then
                                                                                           Exit For 'this will jump to cancel exception check
                                                                                       End If

                                                                                       'While thousands of separate plane/triangle intersections can occur they are broken down into each triangle to handle insideness detection properly.
                                                                                       Dim uwIntersectionsList_j As New List(Of LineSegment)()
                                                                                       For Each t In meshes
                                                                                           If t.XMin > cornersBoundingBox.Item2.x OrElse
                                                                                              t.XMax < cornersBoundingBox.Item1.x OrElse
                                                                                              t.YMin > cornersBoundingBox.Item2.y OrElse
                                                                                              t.YMax < cornersBoundingBox.Item1.y OrElse
                                                                                              t.ZMin > cornersBoundingBox.Item2.z OrElse
                                                                                              t.ZMax < cornersBoundingBox.Item1.z Then
                                                                                               Continue For
                                                                                           End If
                                                                                           uwIntersectionsList_j.AddRange(t.intersect(New Plane3(realOrigin + sliceJ * vVector, vVector), True))
                                                                                       Next
                                                                                       uwIntersectionsList.Add(uwIntersectionsList_j.ToArray())
                                                                                   Next
                                                                                   Return uwIntersectionsList
                                                                               End Function)

            ' Slices through each u layer of cell centres, built from uVector, with one array per
            ' i, used by the v rows.
            vwIntersections = Task(Of List(Of LineSegment())).Factory.StartNew(Function()
                                                                                   Dim vwIntersectionsList As New List(Of LineSegment())
                                                                                   For sliceI As Integer = 0 To uRes - 1
                                                                                       If cancellationToken.IsCancellationRequested Then
                                                                                           Exit For 'this will jump to cancel exception check
                                                                                       End If
                                                                                       Dim vwIntersectionsList_i As New List(Of LineSegment)()
                                                                                       For Each t In meshes
                                                                                           If t.XMin > cornersBoundingBox.Item2.x OrElse
                                                                                              t.XMax < cornersBoundingBox.Item1.x OrElse
                                                                                              t.YMin > cornersBoundingBox.Item2.y OrElse
                                                                                              t.YMax < cornersBoundingBox.Item1.y OrElse
                                                                                              t.ZMin > cornersBoundingBox.Item2.z OrElse
                                                                                              t.ZMax < cornersBoundingBox.Item1.z Then
                                                                                               Continue For
                                                                                           End If
                                                                                           vwIntersectionsList_i.AddRange(t.intersect(New Plane3(realOrigin + sliceI * uVector, uVector), True))
                                                                                       Next
                                                                                       vwIntersectionsList.Add(vwIntersectionsList_i.ToArray())
                                                                                   Next
                                                                                   Return vwIntersectionsList
                                                                               End Function)

            ' Result blocks until each task ends, and both slice sets must be complete before the
            ' crossing tasks index them by layer.
            Dim uwSlices As List(Of LineSegment()) = uwIntersections.Result
            Dim vwSlices As List(Of LineSegment()) = vwIntersections.Result

            cancellationToken.ThrowIfCancellationRequested()

            ' Crossings use one Boolean per cell at flat index i + j * uRes + k * uRes * vRes. A
            ' flag at cell c on an axis means a surface lies between c and its next neighbour
            ' along that axis.
            Dim lastIndex As Integer = uRes * vRes * wRes - 1

            ' Each u row (j, k) is cut against slice j, which contains it.
            Dim uCrossingsTask As Task(Of Boolean()) = Task(Of Boolean()).Factory.StartNew(Function()
                                                                                               Dim crossings As Boolean() = New Boolean(lastIndex) {}
                                                                                               For lineJ As Integer = 0 To vRes - 1
                                                                                                   If cancellationToken.IsCancellationRequested Then
                                                                                                       Exit For
                                                                                                   End If
                                                                                                   For lineK As Integer = 0 To wRes - 1
                                                                                                       Dim uLine As New Line(realOrigin + lineJ * vVector + lineK * wVector, uVector)
                                                                                                       Dim lineIntersections As List(Of Double) = gridIntersections(uLine, uwSlices(lineJ))
                                                                                                       Dim rowIndex As Integer = lineJ * uRes + lineK * uRes * vRes
                                                                                                       For Each intersection As Double In lineIntersections
                                                                                                           ' As in CreateGrid, CInt(d / size - 0.5) picks the
                                                                                                           ' cell before the crossing. Crossings just before
                                                                                                           ' the first centre give -1 and are dropped, as are
                                                                                                           ' those past the row's end.
                                                                                                           Dim cellIndex As Integer = CInt(intersection / uVector.magnitude() - 0.5)
                                                                                                           If cellIndex < 0 Or cellIndex >= uRes Then Continue For
                                                                                                           crossings(rowIndex + cellIndex) = True
                                                                                                       Next
                                                                                                   Next
                                                                                               Next
                                                                                               Return crossings
                                                                                           End Function)

            Dim vCrossingsTask As Task(Of Boolean()) = Task(Of Boolean()).Factory.StartNew(Function()
                                                                                               Dim crossings As Boolean() = New Boolean(lastIndex) {}
                                                                                               For lineI As Integer = 0 To uRes - 1
                                                                                                   If cancellationToken.IsCancellationRequested Then
                                                                                                       Exit For
                                                                                                   End If
                                                                                                   For lineK As Integer = 0 To wRes - 1
                                                                                                       Dim vLine As New Line(realOrigin + lineI * uVector + lineK * wVector, vVector)
                                                                                                       Dim lineIntersections As List(Of Double) = gridIntersections(vLine, vwSlices(lineI))
                                                                                                       ' Cells of a v row are uRes apart in the flat index,
                                                                                                       ' hence cellIndex * uRes.
                                                                                                       Dim rowIndex As Integer = lineI + lineK * uRes * vRes
                                                                                                       For Each intersection As Double In lineIntersections
                                                                                                           Dim cellIndex As Integer = CInt(intersection / vVector.magnitude() - 0.5)
                                                                                                           If cellIndex < 0 Or cellIndex >= vRes Then Continue For
                                                                                                           crossings(rowIndex + cellIndex * uRes) = True
                                                                                                       Next
                                                                                                   Next
                                                                                               Next
                                                                                               Return crossings
                                                                                           End Function)

            Dim wCrossingsTask As Task(Of Boolean()) = Task(Of Boolean()).Factory.StartNew(Function()
                                                                                               Dim crossings As Boolean() = New Boolean(lastIndex) {}
                                                                                               For lineI As Integer = 0 To uRes - 1
                                                                                                   If cancellationToken.IsCancellationRequested Then
                                                                                                       Exit For
                                                                                                   End If
                                                                                                   For lineJ As Integer = 0 To vRes - 1
                                                                                                       Dim wLine As New Line(realOrigin + lineI * uVector + lineJ * vVector, wVector)
                                                                                                       ' A w row (i, j) also lies in uw slice j, so it
                                                                                                       ' reuses that slice's segments; its cells are uRes *
                                                                                                       ' vRes apart.
                                                                                                       Dim lineIntersections As List(Of Double) = gridIntersections(wLine, uwSlices(lineJ))
                                                                                                       Dim rowIndex As Integer = lineI + lineJ * uRes
                                                                                                       For Each intersection As Double In lineIntersections
                                                                                                           Dim cellIndex As Integer = CInt(intersection / wVector.magnitude() - 0.5)
                                                                                                           If cellIndex < 0 Or cellIndex >= wRes Then Continue For
                                                                                                           crossings(rowIndex + cellIndex * uRes * vRes) = True
                                                                                                       Next
                                                                                                   Next
                                                                                               Next
                                                                                               Return crossings
                                                                                           End Function)

            Dim uCrossings As Boolean() = uCrossingsTask.Result
            Dim vCrossings As Boolean() = vCrossingsTask.Result
            Dim wCrossings As Boolean() = wCrossingsTask.Result

            ' Crossing tasks that stopped early return partial arrays, so cancellation is checked
            ' before the fill reads them.
            cancellationToken.ThrowIfCancellationRequested()

            'Flood fill outside atmosphere
            Dim outsideAtmosphere As New Queue(Of Integer)
            ' Cell (0, 0, 0) seeds the fill as outside, whatever the meshes contain there.
            outsideAtmosphere.Enqueue(0) 'seed point
            ' Marks cells already queued, so each is enqueued at most once; when the fill finishes
            ' it holds exactly the cells reachable from the seed.
            Dim atmosphereset As Boolean() = New Boolean(lastIndex) {}
            Dim setcount As Integer = 0
            atmosphereset(0) = True

            ' The loop stops early on cancellation, and the check after it throws rather than
            ' packing a partial fill.
            While outsideAtmosphere.Count > 0 And Not cancellationToken.IsCancellationRequested
                Dim _flatIndex As Integer = outsideAtmosphere.Dequeue()
                ' Recovers (i, j, k) from the flat index. For example, uRes 4, vRes 3 and index 29
                ' give i = 1, j = (28 / 4) Mod 3 = 1 and k = (29 - 1 - 4) / 3 / 4 = 2.
                Dim i As Integer = _flatIndex Mod uRes
                Dim j As Integer = CInt((_flatIndex - i) / uRes) Mod vRes
                Dim k As Integer = CInt((_flatIndex - i - (j * uRes)) / vRes / uRes)

                ' A move between neighbours is blocked by the crossing flag of the lower cell.
                ' Stepping to i - 1 reads index - 1, and stepping to i + 1 reads this cell's own
                ' flag; v and w follow the same rule with strides uRes and uRes * vRes.
                If i > 0 AndAlso Not uCrossings(_flatIndex - 1) AndAlso Not atmosphereset(_flatIndex - 1) Then
                    outsideAtmosphere.Enqueue(_flatIndex - 1)
                    atmosphereset(_flatIndex - 1) = True
                End If

                If i < uRes - 1 AndAlso Not uCrossings(_flatIndex) AndAlso Not atmosphereset(_flatIndex + 1) Then
                    outsideAtmosphere.Enqueue(_flatIndex + 1)
                    atmosphereset(_flatIndex + 1) = True
                End If

                If j > 0 AndAlso Not vCrossings(_flatIndex - uRes) AndAlso Not atmosphereset(_flatIndex - uRes) Then
                    outsideAtmosphere.Enqueue(_flatIndex - uRes)
                    atmosphereset(_flatIndex - uRes) = True
                End If

                If j < vRes - 1 AndAlso Not vCrossings(_flatIndex) AndAlso Not atmosphereset(_flatIndex + uRes) Then
                    outsideAtmosphere.Enqueue(_flatIndex + uRes)
                    atmosphereset(_flatIndex + uRes) = True
                End If

                If k > 0 AndAlso Not wCrossings(_flatIndex - (uRes * vRes)) AndAlso Not atmosphereset(_flatIndex - (uRes * vRes)) Then
                    outsideAtmosphere.Enqueue(_flatIndex - (uRes * vRes))
                    atmosphereset(_flatIndex - (uRes * vRes)) = True
                End If

                If k < wRes - 1 AndAlso Not wCrossings(_flatIndex) AndAlso Not atmosphereset(_flatIndex + (uRes * vRes)) Then
                    outsideAtmosphere.Enqueue(_flatIndex + (uRes * vRes))
                    atmosphereset(_flatIndex + (uRes * vRes)) = True
                End If
            End While

            cancellationToken.ThrowIfCancellationRequested()

            'Store about 8 cells in each byte
            Dim uResPer8 As Integer = (uRes + 7) \ 8
            ' setcount is reused as a flat index that walks atmosphereset in the same k, j, i
            ' order as the packing loops.
            setcount = 0

            Dim numBytes As Byte() = New Byte(uResPer8 * vRes * wRes - 1) {}

            For k As Integer = 0 To wRes - 1

                If cancellationToken.IsCancellationRequested Then
                    Exit For 'this will jump to cancel exception check
                End If

                For j As Integer = 0 To vRes - 1
                    Dim resultIndex As Integer = j * uResPer8 + k * uResPer8 * vRes
                    Dim outsideValue As Byte = 0

                    For i As Integer = 0 To uRes - 1
                        ' Cells the fill never reached become solid.
                        If Not atmosphereset(setcount) Then
                            outsideValue = outsideValue Or CByte(&H80)
                        End If
                        setcount += 1

                        If (i Mod 8) = 7 Then
                            numBytes(resultIndex) = outsideValue
                            resultIndex += 1
                            outsideValue = 0
                        End If

                        outsideValue = outsideValue >> 1 'Shift one cell type.
                    Next

                    'Fix razor's edge case exactly 8 wide grids up front with the above function.
                    If (uRes Mod 8) <> 0 Then
                        ' Aligns a partial last byte the same way as CreateGrid; for example, uRes
                        ' 10 shifts by 5.
                        outsideValue = outsideValue >> (7 - (uRes Mod 8))
                        numBytes(resultIndex) = outsideValue
                    End If
                Next
            Next

            cancellationToken.ThrowIfCancellationRequested()

            ' The result is never collapsed to a uniform grid, and PotentialErrors is left False.
            Return New BooleanGrid(origin, uVector, vVector, wVector, uRes, vRes, wRes, numBytes)
        End Function

        ''' <summary>
        ''' Collects, for each segment, the position along line a returned by skewComponent,
        ''' skipping NaN for segments it does not meet. The list is sorted ascending so callers can
        ''' walk crossings in order along the row.
        ''' </summary>
        Private Shared Function gridIntersections(ByVal a As Line, ByVal others As IEnumerable(Of LineSegment)) As List(Of Double)
            Dim results As New List(Of Double)

            For Each segment As LineSegment In others
                Dim uo As Double = segment.skewComponent(a)

                If Not Double.IsNaN(uo) Then results.Add(uo)
            Next

            results.Sort()
            Return results
        End Function

        ''' <summary>
        ''' Anything that is not a BooleanGrid, Nothing included, is unequal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is BooleanGrid Then
                Return False
            End If

            Return Equals1(CType(obj, BooleanGrid))
        End Function

        ''' <summary>
        ''' Grids are equal when their cell counts match exactly, origin and vectors agree within
        ''' Tolerance, _allSolid matches and the cells match. Representation counts: a uniform grid
        ''' never equals a byte-backed one, even when every cell agrees.
        ''' </summary>
        Public Function Equals1(ByVal other As BooleanGrid) As Boolean Implements IEquatable(Of BooleanGrid).Equals
            If _uRes <> other._uRes OrElse _vRes <> other._vRes OrElse _wRes <> other._wRes Then
                Return False
            End If

            Dim originsDiffer As Boolean = (_origin - other._origin).magnitude() > Tolerance

            If originsDiffer Then Return False
            If (_uVector - other._uVector).magnitude() > Tolerance Then Return False
            If (_vVector - other._vVector).magnitude() > Tolerance Then Return False
            If (_wVector - other._wVector).magnitude() > Tolerance Then Return False
            If _allSolid <> other._allSolid Then Return False

            If Data Is Nothing AndAlso other.Data Is Nothing Then
                Return True
            End If

            If Data Is Nothing OrElse other.Data Is Nothing Then
                Return False
            End If

            ' Without padding the bytes compare directly; otherwise each row's last byte is
            ' compared through the same mask SolidCount uses.
            Dim wholeBytes As Boolean = _uRes Mod 8 = 0

            If wholeBytes Then
                Dim lastByte As Integer = _uRes * _vRes * _wRes \ 8 - 1

                For i As Integer = 0 To lastByte
                    If _data(i) <> other._data(i) Then
                        Return False
                    End If
                Next
            Else
                Dim uResPer8 As Integer = (_uRes + 7) \ 8
                Dim lastByteMask As Byte = CByte(255) >> (8 - _uRes Mod 8)
                Dim lastByte As Integer = uResPer8 * _vRes * _wRes - 1

                For i As Integer = 0 To lastByte
                    If i Mod uResPer8 = uResPer8 - 1 Then
                        'Only the cells in use of the last byte of a row count
                        If (_data(i) And lastByteMask) <> (other._data(i) And lastByteMask) Then Return False
                    ElseIf _data(i) <> other._data(i) Then
                        Return False
                    End If
                Next
            End If

            Return True
        End Function

        ''' <summary>
        ''' Reads SolidCount, so the first call on a packed grid scans every byte.
        ''' </summary>
        Public Function IsEmpty() As Boolean
            Return SolidCount = 0
        End Function

    End Class
End Namespace

' Turns closed surface meshes into a voxel grid of rock, in which each voxel is void, ore or other
' material. The constructor moves the meshes into a local frame, takes their bounding box, pads it
' by one voxel and fixes the grid size. Slicing (compute or ComputeInBackground) fills one y slice
' at a time by crossing vertical lines with the meshes' cross-sections, then releases the meshes.
' Each column along z is stored as run-length pairs; unpackSlice and unpackSliceAsBitmap expand a
' slice, and writeToStream with the stream constructor save and restore the grid, bounds and
' matrices.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports ZaltaLor.Common.Math.Geometry
Imports iRing.Utilities.Serialization.Binary

Namespace FragmentationCalculation
Public Class VoxelRockDefinition
    ''' <summary>
    ''' Values are stored as Short in the voxel columns; Err fills a whole column whose crossing
    ''' counts were odd.
    ''' </summary>
    Public Enum VoxelType
        Void = 0
        Ore = 1
        Other = 2
        [Err] = Short.MaxValue
    End Enum

    ''' <summary>
    ''' Grid bounds in the transformed frame; after applyMargins each extent is a whole number of
    ''' voxels.
    ''' </summary>
    Private rockXMin As Double
    Private rockXMax As Double
    Private rockYMin As Double
    Private rockYMax As Double
    Private rockZMin As Double
    Private rockZMax As Double
    ''' <summary>
    ''' Centre of the first voxel along each axis; voxel i along x has its centre at _x0 + i *
    ''' _delta.
    ''' </summary>
    Private _x0 As Double
    Private _y0 As Double
    Private _z0 As Double
    Private _xRes As Integer
    Private _yRes As Integer
    Private _zRes As Integer
    Private _delta As Double
    ''' <summary>
    ''' Matrices indexed (row, column); only rows 0 to 2 are saved, and reading restores row 3 as 0,
    ''' 0, 0, 1.
    ''' </summary>
    Private tran As Double(,)
    Private inv As Double(,)

    ''' <summary>
    ''' Indexed (x, y); each entry is one z column of alternating type and run-length values, whose
    ''' lengths sum to _zRes.
    ''' </summary>
    Private voxels As Short(,)()

    ''' <summary>
    ''' Set only after a full slicing pass ends without cancellation or error, or after a grid is
    ''' read from a stream.
    ''' </summary>
    Private _computed As Boolean
    ''' <summary>
    ''' Meshes bounding void regions, in the transformed frame; crossing one flips the void state,
    ''' and the field is set to Nothing after slicing.
    ''' </summary>
    Private meshes As IEnumerable(Of Mesh)
    ''' <summary>
    ''' The original surface meshes
    ''' </summary>
    Private originalMeshes As IEnumerable(Of Mesh)
    ''' <summary>
    ''' The BackgroundWorker used for the slicing process
    ''' </summary>
    Private cbw As BackgroundWorker

    ''' <summary>
    ''' Meshes whose cross-section gave an odd crossing count on some vertical line; compute clears
    ''' it first, background slicing does not.
    ''' </summary>
    Private _errorMeshes As List(Of Mesh)

    ''' <summary>
    ''' Written as the stream header; on reading it is checked against the version found in the
    ''' stream.
    ''' </summary>
    Private fileFormatVersion As Integer

    ''' <summary>
    ''' Carries the index of the finished slice; in background mode it arrives through
    ''' ProgressChanged.
    ''' </summary>
    Public Event SliceComputed(ByVal sliceIndex As Integer)

    Private Const CurrentFileFormatVersion As Integer = 2

    ''' <summary>
    ''' The rock around the voids inside meshes, with ore inside originalMeshes, both taken into the frame of transformation
    ''' (inverseTransformation takes that frame back to the world), in voxels of size delta with a margin of one voxel.
    ''' Nothing is sliced until compute or ComputeInBackground runs.
    ''' </summary>
    Public Sub New(meshes As IEnumerable(Of Mesh), originalMeshes As IEnumerable(Of Mesh), delta As Double, transformation As Double(,), inverseTransformation As Double(,), dontApplyBottomMargin As Boolean)
        ' Meshes are transformed before the bounds are taken, so the box and the grid lie in the
        ' local frame.
        fileFormatVersion = CurrentFileFormatVersion
        _delta = delta
        tran = transformation
        inv = inverseTransformation
        Me.meshes = transformationOverList(meshes, tran)
        Me.originalMeshes = transformationOverList(originalMeshes, tran)
        _errorMeshes = New List(Of Mesh)()
        ' Infinite starting bounds let the first point set both the minimum and maximum of each
        ' axis.
        initMinMax()
        For Each m As Mesh In Me.meshes.Concat(Me.originalMeshes)
            For Each p As Point3 In m.points
                initMinMaxWithPoint(p)
            Next
        Next
        ' Must run after all points are seen, because it sizes the grid and allocates the column
        ' array from the final bounds.
        applyMargins(delta, dontApplyBottomMargin)
    End Sub

    ''' <summary>
    ''' A computed rock, as writeToStream wrote it.
    ''' </summary>
    Public Sub New(inputStream As Stream)
        ' The version is set first because readFromStream checks the stream against it; a read
        ' grid counts as computed.
        fileFormatVersion = CurrentFileFormatVersion
        readFromStream(inputStream)
        _computed = True
    End Sub

    Public ReadOnly Property ErrorMeshes As List(Of Mesh)
        Get
            Return _errorMeshes
        End Get
    End Property

    Public ReadOnly Property XMin As Double
        Get
            Return rockXMin
        End Get
    End Property

    Public ReadOnly Property XMax As Double
        Get
            Return rockXMax
        End Get
    End Property

    Public ReadOnly Property YMin As Double
        Get
            Return rockYMin
        End Get
    End Property

    Public ReadOnly Property YMax As Double
        Get
            Return rockYMax
        End Get
    End Property

    Public ReadOnly Property ZMin As Double
        Get
            Return rockZMin
        End Get
    End Property

    Public ReadOnly Property ZMax As Double
        Get
            Return rockZMax
        End Get
    End Property

    Public ReadOnly Property XRes As Integer
        Get
            Return _xRes
        End Get
    End Property

    Public ReadOnly Property YRes As Integer
        Get
            Return _yRes
        End Get
    End Property

    Public ReadOnly Property ZRes As Integer
        Get
            Return _zRes
        End Get
    End Property

    Public ReadOnly Property Transformation As Double(,)
        Get
            Return tran
        End Get
    End Property

    Public ReadOnly Property InverseTransformation As Double(,)
        Get
            Return inv
        End Get
    End Property

    Public ReadOnly Property Delta As Double
        Get
            Return _delta
        End Get
    End Property

    Public ReadOnly Property X0 As Double
        Get
            Return _x0
        End Get
    End Property

    Public ReadOnly Property Y0 As Double
        Get
            Return _y0
        End Get
    End Property

    Public ReadOnly Property Z0 As Double
        Get
            Return _z0
        End Get
    End Property

    Public ReadOnly Property Computed As Boolean
        Get
            Return _computed
        End Get
    End Property

    Private Sub initMinMax()
        rockXMin = Double.PositiveInfinity
        rockXMax = Double.NegativeInfinity
        rockYMin = Double.PositiveInfinity
        rockYMax = Double.NegativeInfinity
        rockZMin = Double.PositiveInfinity
        rockZMax = Double.NegativeInfinity
    End Sub

    ''' <summary>
    ''' Pads the box, rounds it up to whole voxels and allocates columns. Example with delta 1 and x
    ''' points from 0 to 2.5: padding gives -1 to 3.5, xRes = Ceiling(4.5) = 5, the extra 0.5 is
    ''' split on both sides, giving -1.25 to 3.75 and _x0 = -0.75.
    ''' </summary>
    Private Sub applyMargins(delta As Double, dontApplyBottomMargin As Boolean)
        ' Without the bottom margin, rockYMin stays at the lowest mesh point.
        If Not dontApplyBottomMargin Then
            rockYMin -= delta
        End If
        rockYMax += delta
        rockXMin -= delta
        rockXMax += delta
        rockZMin -= delta
        rockZMax += delta
        ' Max(1, ...) keeps at least one voxel on an axis whose extent is zero.
        _xRes = CInt(Math.Max(1, Math.Ceiling((rockXMax - rockXMin) / _delta)))
        _yRes = CInt(Math.Max(1, Math.Ceiling((rockYMax - rockYMin) / _delta)))
        _zRes = CInt(Math.Max(1, Math.Ceiling((rockZMax - rockZMin) / _delta)))
        ' round the sizes to whole voxels
        rockXMin -= (_delta * _xRes - (rockXMax - rockXMin)) / 2
        rockXMax = rockXMin + _delta * _xRes
        ' Along y the extra length all goes on top, so rockYMin is kept as set above.
        rockYMax += (_delta * _yRes - (rockYMax - rockYMin))
        rockZMin -= (_delta * _zRes - (rockZMax - rockZMin)) / 2
        rockZMax = rockZMin + _delta * _zRes
        _x0 = rockXMin + _delta / 2
        _y0 = rockYMin + _delta / 2
        _z0 = rockZMin + _delta / 2

        ' Only the (x, y) array is made here; computeSlice fills each entry with a column.
        voxels = New Short(_xRes - 1, _yRes - 1)() {}
    End Sub

    Private Sub initMinMaxWithPoint(ByVal p As Point3)
        rockXMax = Math.Max(rockXMax, p.x)
        rockXMin = Math.Min(rockXMin, p.x)
        rockYMax = Math.Max(rockYMax, p.y)
        rockYMin = Math.Min(rockYMin, p.y)
        rockZMax = Math.Max(rockZMax, p.z)
        rockZMin = Math.Min(rockZMin, p.z)
    End Sub

    ''' <summary>
    ''' Compute a slice of the model
    ''' </summary>
    ''' <param name="y">the index of the slice</param>
    Public Sub computeSlice(ByVal y As Integer)
        ' plane of the slice
        Dim slicePlane As Plane3 = New Plane3(New Point3(_x0, _y0 + y * _delta, _z0), New Vector3(0, 1, 0))
        ' Cross-sections of the void meshes and of the ore meshes with the plane through this
        ' slice's voxel centres.
        Dim vStructure As Dictionary(Of Mesh, List(Of LineSegment)) = getVerticalStructure(meshes, slicePlane)
        Dim vStructure2 As Dictionary(Of Mesh, List(Of LineSegment)) = getVerticalStructure(originalMeshes, slicePlane)
        Dim xMax As Integer = _xRes - 1
        For x As Integer = 0 To xMax
            Dim slice As New List(Of Short)()
            ' vertical line through the voxel column
            Dim vLine As Line = New Line(New Point3(_x0 + x * _delta, _y0 + y * _delta, 0), New Vector3(0, 0, 1))
            Dim intersections As List(Of Double) = computeIntersections(vLine, vStructure)
            Dim intersections2 As List(Of Double) = computeIntersections(vLine, vStructure2)
            ' An odd count means some cross-section is not closed along this line, so the whole
            ' column is marked Err with length _zRes.
            If intersections.Count Mod 2 = 0 And intersections2.Count Mod 2 = 0 Then
                Dim kStart As Integer = 0
                Dim iEnum As List(Of Double).Enumerator = intersections.GetEnumerator()
                Dim iEnum2 As List(Of Double).Enumerator = intersections2.GetEnumerator()
                Dim iCanMove As Boolean = iEnum.MoveNext()
                Dim i2CanMove As Boolean = iEnum2.MoveNext()
                Dim inVoid As Boolean = False
                Dim inOre As Boolean = False
                ' With no ore meshes at all, every non-void voxel counts as ore.
                If originalMeshes.Count() = 0 Then
                    inOre = True
                End If
                ' skip the intersections below the first voxel
                While iEnum.Current < _z0 AndAlso iCanMove
                    iCanMove = iEnum.MoveNext()
                    inVoid = Not inVoid
                End While
                While iEnum2.Current < _z0 AndAlso i2CanMove
                    i2CanMove = iEnum2.MoveNext()
                    inOre = Not inOre
                End While
                ' Merges the two sorted crossing lists: each step closes a run at the lower
                ' crossing and flips the void or ore state it belongs to, until both lists are
                ' used up or lie above the last voxel centre.
                While (iEnum.Current < rockZMax - _delta / 2 AndAlso iCanMove) OrElse (iEnum2.Current < rockZMax - _delta / 2 AndAlso i2CanMove)
                    If (iCanMove And Not i2CanMove) OrElse (iCanMove AndAlso i2CanMove AndAlso iEnum.Current < iEnum2.Current) Then
                        ' The run ends at the nearest voxel edge. Example with rockZMin 0 and
                        ' delta 1: a crossing at 2.3 gives kEnd 2, so voxels 0 and 1 (centres 0.5
                        ' and 1.5) take the current state. Two crossings in one voxel give a run
                        ' of length 0.
                        Dim kEnd As Integer = CInt((iEnum.Current - rockZMin) / _delta)
                        Dim voxLen As Integer = kEnd - kStart
                        slice.Add(CShort(If(inVoid, VoxelType.Void, If(inOre, VoxelType.Ore, VoxelType.Other))))
                        slice.Add(CShort(voxLen))
                        kStart += voxLen
                        iCanMove = iEnum.MoveNext()
                        inVoid = Not inVoid
                    Else
                        Dim kEnd As Integer = CInt((iEnum2.Current - rockZMin) / _delta)
                        Dim voxLen As Integer = kEnd - kStart
                        slice.Add(CShort(If(inVoid, VoxelType.Void, If(inOre, VoxelType.Ore, VoxelType.Other))))
                        slice.Add(CShort(voxLen))
                        kStart += voxLen
                        i2CanMove = iEnum2.MoveNext()
                        inOre = Not inOre
                    End If
                End While
                ' The last run reaches the top of the column, so every column's lengths sum to
                ' _zRes.
                slice.Add(CShort(If(inVoid, VoxelType.Void, If(inOre, VoxelType.Ore, VoxelType.Other))))
                slice.Add(CShort(_zRes - kStart))
            Else
                slice.Add(CShort(VoxelType.[Err]))
                slice.Add(CShort(_zRes))
            End If
            voxels(x, y) = slice.ToArray()
        Next
    End Sub

    ''' <summary>
    ''' Gives the sorted crossings of one mesh's segments with the line; NaN from skewComponent
    ''' means a segment does not meet it and is skipped.
    ''' </summary>
    Private Function computeIntersections(ByVal line As Line, ByVal vStrSegs As List(Of LineSegment)) As List(Of Double)
        Dim intersections As New List(Of Double)()
        For Each ls As LineSegment In vStrSegs
            Dim i As Double = ls.skewComponent(line)
            If Not Double.IsNaN(i) Then
                intersections.Add(i)
            End If
        Next
        intersections.Sort()
        Return intersections
    End Function

    ''' <summary>
    ''' Keeps each mesh's segments apart so an odd crossing count can be traced to one mesh.
    ''' </summary>
    Private Function getVerticalStructure(ByVal models As IEnumerable(Of Mesh), ByVal componentPlane As Plane3) As Dictionary(Of Mesh, List(Of LineSegment))
        Dim result As New Dictionary(Of Mesh, List(Of LineSegment))()

        For Each cm As Mesh In models
            Dim line1 As List(Of LineSegment) = Mesh.getSegments(componentPlane, New List(Of Mesh)(New Mesh() {cm}))
            result.Add(cm, line1)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Joins the crossings of all meshes into one sorted list, noting each mesh whose own count on
    ''' this line is odd.
    ''' </summary>
    Private Function computeIntersections(ByVal line As Line, ByVal [structure] As Dictionary(Of Mesh, List(Of LineSegment))) As List(Of Double)

        Dim result As New List(Of Double)()
        ' for each component
        For Each cm As Mesh In [structure].Keys
            ' intersect it with a line
            Dim ts As List(Of LineSegment) = [structure](cm)
            Dim inter As List(Of Double) = computeIntersections(line, ts)
            result.AddRange(inter)
            If inter.Count Mod 2 <> 0 Then
                If Not _errorMeshes.Contains(cm) Then
                    _errorMeshes.Add(cm)
                End If

            End If
        Next
        result.Sort()
        Return result
    End Function

    ''' <summary>
    ''' Expands the runs of slice y into a dense xRes by zRes array; the Do loop reads at least one
    ''' pair per column, and computeSlice always writes at least one.
    ''' </summary>
    Public Function unpackSlice(ByVal y As Integer) As Short(,)
        Dim result As Short(,)
        If y >= _yRes Then
            Throw New Exception(String.Format("Slice index {0} exceeds the maximum {1}", y.ToString(), _yRes.ToString()))
        End If

        result = New Short(_xRes - 1, _zRes - 1) {}

        For x As Integer = 0 To _xRes - 1
            Dim v As Short() = voxels(x, y)
            Dim kStart As Integer = 0
            Dim vi As Integer = 0
            Do
                Dim vType As Short = v(vi)
                Dim voxelLen As Short = v(vi + 1)
                Dim kStartVox As Integer
                Dim kEndVox As Integer

                kStartVox = kStart
                ' A run of length 0 makes this range empty, so no voxel is written.
                kEndVox = kStart + voxelLen - 1
                For k As Integer = kStartVox To kEndVox
                    result(x, k) = vType
                Next
                kStart += voxelLen
                vi += 2
            Loop While v.Count() > vi
        Next

        Return result

    End Function

    ''' <summary>
    ''' Runs on the worker thread; the argument is this instance, passed by ComputeInBackground.
    ''' Cancellation is checked only after a slice is finished.
    ''' </summary>
    Private Sub cbw_DoWork(sender As Object, e As DoWorkEventArgs)
        Dim rock As VoxelRockDefinition = DirectCast(e.Argument, VoxelRockDefinition)
        For j As Integer = 0 To rock.YRes - 1
            rock.computeSlice(j)

            cbw.ReportProgress(j)

            If cbw.CancellationPending Then
                e.Cancel = True
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Detaches the handlers and drops the worker; meshes are released even after a cancelled or
    ''' failed run.
    ''' </summary>
    Private Sub cbw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        RemoveHandler cbw.DoWork, AddressOf cbw_DoWork
        RemoveHandler cbw.RunWorkerCompleted, AddressOf cbw_RunWorkerCompleted
        RemoveHandler cbw.ProgressChanged, AddressOf cbw_ProgressChanged
        cbw = Nothing
        ' A cancelled or failed run leaves Computed false, and the meshes are released either way.
        If Not e.Cancelled AndAlso e.Error Is Nothing Then _computed = True
        meshes = Nothing
        originalMeshes = Nothing
    End Sub

    ''' <summary>
    ''' The progress value is the slice index, not a percentage.
    ''' </summary>
    Private Sub cbw_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)
        RaiseEvent SliceComputed(e.ProgressPercentage)
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises ProgressChanged and RunWorkerCompleted on the starting thread's
    ''' synchronization context when it has one, so SliceComputed may arrive there.
    ''' </summary>
    Public Sub ComputeInBackground()
        cbw = New BackgroundWorker()
        cbw.WorkerSupportsCancellation = True
        cbw.WorkerReportsProgress = True
        AddHandler cbw.DoWork, AddressOf cbw_DoWork
        AddHandler cbw.RunWorkerCompleted, AddressOf cbw_RunWorkerCompleted
        AddHandler cbw.ProgressChanged, AddressOf cbw_ProgressChanged
        cbw.RunWorkerAsync(Me)
    End Sub

    ''' <summary>
    ''' Only asks the worker to stop; the completion handler later leaves Computed false.
    ''' </summary>
    Public Sub CancelComputation()
        If cbw Is Nothing Then Return
        If cbw.IsBusy Then cbw.CancelAsync()
    End Sub

    Public Sub compute()
        ' Nothing here is the default CancellationToken, which is never cancelled.
        Me.compute(Nothing)
    End Sub

    ''' <summary>
    ''' Performs the computation of the voxels structure for the defined rock with the given meshes
    ''' </summary>
    ''' <param name="cancellationToken">
    ''' The cancellation token corresponding to the slice process
    ''' </param>
    ''' <exception cref="OperationCanceledException">
    ''' If the slice process is canceled using the cancellation token.
    ''' </exception>
    Public Sub compute(cancellationToken As CancellationToken)
        ' Clearing first makes the list hold only this pass's faulty meshes.
        If _errorMeshes Is Nothing Then
            _errorMeshes = New List(Of Mesh)()
        End If
        _errorMeshes.Clear()
        For i As Integer = 0 To _yRes - 1

            If cancellationToken.IsCancellationRequested Then
                ' Leaving the loop leads to the throw below, so a cancelled run keeps Computed
                ' false and keeps the meshes.
                Exit For
            End If

            computeSlice(i)

            ' slice made, launch the associated event
            ' ***** only one thread here so no synchro needed *****
            RaiseEvent SliceComputed(i)

        Next
        cancellationToken.ThrowIfCancellationRequested()
        Me._computed = True
        Me.meshes = Nothing
        Me.originalMeshes = Nothing
    End Sub

    ''' <summary>
    ''' The result is a list built now, so the transform runs once and later Count, Concat and
    ''' repeated slicing reuse it.
    ''' </summary>
    Private Function transformationOverList(ByVal components As IEnumerable(Of Mesh), ByVal tr As Double(,)) As IEnumerable(Of Mesh)
        Dim result As New List(Of Mesh)()
        For Each cm As Mesh In components
            result.Add(cm.transform(tr))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Unpacks the given slice into an 8 bit indexed image
    ''' </summary>
    ''' <param name="y">the index of the slice</param>
    ''' <returns>the image of the slice</returns>
    Public Function unpackSliceAsBitmap(ByVal y As Integer) As Bitmap
        ' Width is padded to a multiple of 4 because 8-bit GDI+ rows are 4-byte aligned; the copy
        ' below treats the stride as the padded width. Example: xRes 10 gives width 12, and
        ' columns 10 and 11 stay 0.
        Dim result As Bitmap
        Dim voxels As Short(,) = Me.unpackSlice(y)
        Dim width As Integer = Me._xRes
        If width Mod 4 <> 0 Then
            width += 4 - (width Mod 4)
        End If
        result = New Bitmap(width, Me._zRes, Imaging.PixelFormat.Format8bppIndexed)
        ' some array to store the image pixels
        Dim dump As Byte() = New Byte((width * Me._zRes)) {}
        For i As Integer = 0 To Me._xRes - 1
            For k As Integer = 0 To Me._zRes - 1
                ' Rows are flipped so that k = 0, the lowest z, is at the bottom of the image. The
                ' voxel type is used as the palette index; Err, which does not fit a byte, takes 255.
                dump(i + ((Me._zRes - k - 1) * width)) = If(voxels(i, k) = CShort(VoxelType.[Err]), Byte.MaxValue, CByte(voxels(i, k)))
            Next
        Next
        ' lock it with the required format
        Dim dd As BitmapData = result.LockBits(New Rectangle(0, 0, _xRes, _zRes), Imaging.ImageLockMode.ReadWrite, result.PixelFormat)
        'Scan0 is a ptr to the first element to be locked
        ' copy pixels from dump byte array to the Scan0 associated pointer
        Runtime.InteropServices.Marshal.Copy(dump, 0, dd.Scan0, width * Me._zRes)
        ' unlock
        result.UnlockBits(dd)
        Return result
    End Function

    ''' <summary>
    ''' Reads fields in the order writeToStream writes them.
    ''' </summary>
    Private Sub readFromStream(ByVal inputStream As Stream)
        Dim reader As BinaryReader = New BinaryReader(inputStream)
        Dim ver As Integer = reader.ReadInt32()
        VersionHelpers.CheckVersion(fileFormatVersion, ver, Me.GetType().Name)
        _delta = reader.ReadDouble()

        ' Version 1 files hold one more value, right after delta.
        If ver = 1 Then
            ' version 1 files hold one more value, skipped here
            reader.ReadDouble()
        End If

        rockXMin = reader.ReadDouble()
        rockXMax = reader.ReadDouble()
        rockYMin = reader.ReadDouble()
        rockYMax = reader.ReadDouble()
        rockZMin = reader.ReadDouble()
        rockZMax = reader.ReadDouble()
        _x0 = reader.ReadDouble()
        _y0 = reader.ReadDouble()
        _z0 = reader.ReadDouble()
        _xRes = reader.ReadInt32()
        _yRes = reader.ReadInt32()
        _zRes = reader.ReadInt32()
        If _xRes < 0 OrElse _yRes < 0 OrElse _zRes < 0 Then
            Throw New InvalidDataException("Negative voxel grid resolution")
        End If

        ' Only three rows are stored, so row 3 is set to 0, 0, 0, 1 here.
        tran = New Double(3, 3) {}
        inv = New Double(3, 3) {}
        For i2 As Integer = 0 To 2
            For j2 As Integer = 0 To 3
                tran(i2, j2) = reader.ReadDouble()
                inv(i2, j2) = reader.ReadDouble()
            Next
        Next
        tran(3, 0) = 0.0
        inv(3, 0) = 0.0
        tran(3, 1) = 0.0
        inv(3, 1) = 0.0
        tran(3, 2) = 0.0
        inv(3, 2) = 0.0
        tran(3, 3) = 1.0
        inv(3, 3) = 1.0

        ' read all columns first so that allocations follow the data actually present
        Dim columnCount As Long = CLng(_xRes) * _yRes
        Dim columns As New List(Of Short())(CInt(Math.Min(columnCount, 4096L)))
        For c As Long = 0 To columnCount - 1
            columns.Add(readColumn(reader))
        Next

        voxels = New Short(_xRes - 1, _yRes - 1)() {}

        Dim ci As Integer = 0
        ' x outer and y inner, the same order writeToStream uses.
        For j As Integer = 0 To _xRes - 1
            For k As Integer = 0 To _yRes - 1
                voxels(j, k) = columns(ci)
                ci += 1
            Next
        Next
    End Sub

    ''' <summary>
    ''' The length prefix counts Short values, twice the number of runs.
    ''' </summary>
    Private Shared Function readColumn(ByVal reader As BinaryReader) As Short()
        Dim slen As Integer = reader.ReadInt32()
        If slen < 0 Then
            Throw New InvalidDataException("Negative voxel column length")
        End If
        Dim column As New List(Of Short)(Math.Min(slen, 4096))
        For vi As Integer = 0 To slen - 1
            column.Add(reader.ReadInt16())
        Next
        Return column.ToArray()
    End Function

    ''' <summary>
    ''' Writes the version, delta, six bounds, three centres, three resolutions, rows 0 to 2 of both
    ''' matrices interleaved, then each column as a count and its values, x outer and y inner. The
    ''' writer is flushed, not disposed, so the stream stays open.
    ''' </summary>
    Public Sub writeToStream(ByVal outputStream As Stream)

        Dim writer As BinaryWriter = New BinaryWriter(outputStream)
        writer.Write(fileFormatVersion)
        writer.Write(_delta)
        writer.Write(rockXMin)
        writer.Write(rockXMax)
        writer.Write(rockYMin)
        writer.Write(rockYMax)
        writer.Write(rockZMin)
        writer.Write(rockZMax)
        writer.Write(_x0)
        writer.Write(_y0)
        writer.Write(_z0)
        writer.Write(_xRes)
        writer.Write(_yRes)
        writer.Write(_zRes)

        For j As Integer = 0 To 2
            For j2 As Integer = 0 To 3
                writer.Write(tran(j, j2))
                writer.Write(inv(j, j2))
            Next
        Next

        For j As Integer = 0 To _xRes - 1
            For k As Integer = 0 To _yRes - 1
                Dim vlen As Integer = voxels(j, k).Count()
                writer.Write(vlen)
                For vi As Integer = 0 To vlen - 1
                    writer.Write(voxels(j, k)(vi))
                Next
            Next
        Next

        writer.Flush()
    End Sub

End Class
End Namespace

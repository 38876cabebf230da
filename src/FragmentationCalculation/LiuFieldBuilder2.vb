' Computes a scalar field over a voxel grid from a set of explosive charges, keeping at each voxel
' the largest value produced by any single charge. Compute first turns each charge into a
' ChargeComputeData. That record holds the transformed collar and toe, the axis direction, length
' and radius, and two coefficients built from explosive and rock properties with the six
' constructor constants. It then fills the inherited _data array in parallel. When the voxel rock
' definition is present it works slice by slice along v using that definition's mask; otherwise it
' works layer by layer along w from the grid axes. Progress is reported per finished slice or
' layer, and the error flag and cancellation are settled after the parallel loop.
Imports System.IO.MemoryMappedFiles
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Geometry
Imports System.Threading
Imports System.Threading.Tasks
Imports ZaltaLor.FragmentationCalculation

Namespace FragmentationCalculation
Public Class LiuFieldBuilder2
    Inherits FieldBuilder

    ''' <summary>
    ''' Charges are read by index in Compute; an empty collection yields no compiled charges, so
    ''' every computed voxel stays at 0.
    ''' </summary>
    Private _charges As IEnumerable(Of Charge)
    ''' <summary>
    ''' _a_1, _b_1 and _c_1 form each charge's hField coefficient and _a_2, _b_2 and _c_2 its Slope
    ''' coefficient; see Compute.
    ''' </summary>
    Private _a_1 As Double
    Private _a_2 As Double
    Private _b_1 As Double
    Private _b_2 As Double
    Private _c_1 As Double
    Private _c_2 As Double
    ''' <summary>
    ''' Supplies the density and P-wave velocity shared by every charge's coefficients.
    ''' </summary>
    Private _rock As Rock


    ''' <summary>
    ''' Builds the grid from a VoxelRockDefinition; all other arguments are stored unchanged for
    ''' Compute.
    ''' </summary>
    Sub New(vrd As VoxelRockDefinition, charges As IEnumerable(Of Charge), a_1 As Double, a_2 As Double, b_1 As Double, b_2 As Double, c_1 As Double, c_2 As Double, rock As Rock)
        MyBase.New(vrd)
        Me._charges = charges
        Me._a_1 = a_1
        Me._a_2 = a_2
        Me._b_1 = b_1
        Me._b_2 = b_2
        Me._c_1 = c_1
        Me._c_2 = c_2
        Me._rock = rock
    End Sub

    ''' <summary>
    ''' Builds the grid from an explicit origin, three axis vectors and per-axis resolutions instead
    ''' of a VoxelRockDefinition; charge and coefficient arguments are stored as in the other
    ''' overload.
    ''' </summary>
    Sub New(origin As Point3, u As Vector3, v As Vector3, w As Vector3, uRes As Integer, vRes As Integer, wRes As Integer, charges As IEnumerable(Of Charge), a_1 As Double, a_2 As Double, b_1 As Double, b_2 As Double, c_1 As Double, c_2 As Double, rock As Rock)
        MyBase.New(origin, u, v, w, uRes, vRes, wRes)
        Me._charges = charges
        Me._a_1 = a_1
        Me._a_2 = a_2
        Me._b_1 = b_1
        Me._b_2 = b_2
        Me._c_1 = c_1
        Me._c_2 = c_2
        Me._rock = rock
    End Sub

    ''' <summary>
    ''' Returns _data with one value per voxel at index u + v * _uRes + w * _uRes * _vRes, so u
    ''' varies fastest; with uRes 4 and vRes 3, voxel (1, 2, 1) lands at 1 + 8 + 12 = 21. A charge
    ''' with zero VOD throws before any voxel is written.
    ''' </summary>
    Public Overrides Function Compute(cancellationToken As System.Threading.CancellationToken) As Single()
        Dim transformMatrix As Double(,) = Me.Transform
        ' Sized Count - 1, so an empty charge set gives an empty array and the voxel loops below
        ' find no charges.
        Dim compiledCharges(_charges.Count - 1) As ChargeComputeData
        For i As Integer = 0 To _charges.Count - 1
            ' Collar and toe are moved into the grid's frame with the base Transform matrix; the
            ' radius is passed on untransformed.
            Dim collar As Point3 = _charges(i).collar.transform(transformMatrix)
            Dim toe As Point3 = _charges(i).toe.transform(transformMatrix)
            ' Both velocities are divided by 1000, which leaves the vp/VOD ratios unchanged but
            ' scales the VOD ^ 2 factor by one millionth; a VOD of 5000 becomes 5.
            Dim VOD As Double = _charges(i).VOD / 1000

            ' Checked before VOD is used as a divisor in the power terms below; one such charge
            ' aborts the whole computation.
            If VOD = 0 Then Throw New LiuFieldBuilderVODException("No VOD data found. Liu equation cannot be evaluated for " & _charges(i).Explosive.ID & ".")
            Dim vp As Double = _rock.PWaveVelocity / 1000

            ' hField coefficient: _a_1 times explosive density times VOD ^ 2, scaled by the
            ' rock-to-explosive density ratio to the power _b_1 and by vp/VOD to the power _c_1;
            ' with VOD 5 and vp 4 the last factor is 0.8 ^ _c_1.
            Dim PIh As Double = _a_1 * _charges(i).Explosive.LoadedDensity * (VOD ^ 2) * ((_rock.Density / _charges(i).Explosive.LoadedDensity) ^ _b_1) * ((vp / VOD) ^ _c_1)
            ' Slope coefficient uses the inverse ratios, explosive-to-rock density to the power
            ' _b_2 and VOD/vp to the power _c_2, times _a_2; it becomes the exponent applied to
            ' distance at every voxel.
            Dim PIs As Double = _a_2 * ((_charges(i).Explosive.LoadedDensity / _rock.Density) ^ _b_2) * ((VOD / vp) ^ _c_2)

            ' Values are narrowed to Single here, so the per-voxel math reads them at single
            ' precision.
            compiledCharges(i) = New ChargeComputeData(collar, toe, CSng(_charges(i).Radius), CSng(PIh), CSng(PIs))

        Next

        ' These three are shared by all parallel iterations and are only updated inside the
        ' SyncLock on lockObject.
        Dim progress As Integer = 0
        Dim lockObject As Object = New Object
        Dim blastErrors As Integer = 0

        If _vrd IsNot Nothing Then
            ' One iteration per v slice on at most ceil(ProcessorCount * 2 / 3) threads, e.g. 6 on
            ' an 8-core machine; each iteration writes only indices with its own v, so iterations
            ' never touch the same _data element.
            Parallel.For(0, _vRes, New ParallelOptions With {.MaxDegreeOfParallelism = Convert.ToInt32(Math.Ceiling(Environment.ProcessorCount * 2 / 3))},
                Sub(v As Integer)
                    ' The slice mask is indexed (u, w); a value of 0 marks a voxel that is set to
                    ' NaN and skips all charge work.
                    Dim slice As Short(,) = _vrd.unpackSlice(v)
                    Dim sliceErrors As Integer = 0
                    Dim uVoxelCenterCharge, vVoxelCenterCharge, wVoxelCenterCharge As Double 'Iterators over the modelspace voxel centers
                    Dim udc, vdc, wdc, udcCollar, vdcCollar, wdcCollar, inhDistance, computedFrag, fHLim As Double 'Variables used in Liu assesment
                    Dim wToChargeDC As Double 'Variables used in Liu assembly

                    For w As Integer = 0 To _wRes - 1
                        ' Returning leaves the rest of this slice unwritten and skips its progress
                        ' update; the throw after Parallel.For then reports the cancellation.
                        If cancellationToken.IsCancellationRequested Then Return
                        For u As Integer = 0 To _uRes - 1
                            If slice(u, w) = 0 Then
                                _data(u + v * _uRes + w * _uRes * _vRes) = Single.NaN
                                Continue For
                            End If
                            ' 32767 is only counted toward the error flag; the voxel is still
                            ' computed normally.
                            If slice(u, w) = 32767 Then
                                sliceErrors += 1
                            End If

                            ' Reset per voxel; starting at 0 means the stored value is never below
                            ' 0, even if every charge yields a negative value.
                            fHLim = 0
                            For Each compiledchargecomputeData As ChargeComputeData In compiledCharges
                                inhDistance = 0
                                ' In this branch voxel coordinates are the grid indices times one
                                ' uniform scale factor, with no origin added.
                                uVoxelCenterCharge = u * _orthogonalBasisOrthonormalScalingFactor
                                vVoxelCenterCharge = v * _orthogonalBasisOrthonormalScalingFactor
                                wVoxelCenterCharge = w * _orthogonalBasisOrthonormalScalingFactor

                                'Liu Assesment
                                wToChargeDC = uVoxelCenterCharge * compiledchargecomputeData.chargeVecX + vVoxelCenterCharge * compiledchargecomputeData.chargeVecY + wVoxelCenterCharge * compiledchargecomputeData.chargeVecZ
                                ' wToChargeDC is the voxel's projection on the charge axis,
                                ' directly comparable to the endpoint projections toewDC and
                                ' collarwDC. At or past toewDC the distance is to the toe point,
                                ' at or below collarwDC it is to the collar point, and only in
                                ' between is the perpendicular distance to the axis used.
                                If wToChargeDC >= compiledchargecomputeData.toewDC Then
                                    'Before We Compute the distance to  The toe
                                    inhDistance = Math.Sqrt((uVoxelCenterCharge - compiledchargecomputeData.toeX) ^ 2 + (vVoxelCenterCharge - compiledchargecomputeData.toeY) ^ 2 + (wVoxelCenterCharge - compiledchargecomputeData.toeZ) ^ 2)
                                ElseIf wToChargeDC <= compiledchargecomputeData.collarwDC Then
                                    'After we Compute the Distance to The collar
                                    inhDistance = Math.Sqrt((uVoxelCenterCharge - compiledchargecomputeData.collarX) ^ 2 + (vVoxelCenterCharge - compiledchargecomputeData.collarY) ^ 2 + (wVoxelCenterCharge - compiledchargecomputeData.collarZ) ^ 2)
                                Else
                                    '!!Here We Compute the PI to The Line!!
                                    udc = uVoxelCenterCharge - compiledchargecomputeData.toeX
                                    ' Together with the collar offsets below, these give two
                                    ' vectors from the axis ends to the voxel; their cross product
                                    ' has magnitude equal to charge length times perpendicular
                                    ' distance.
                                    vdc = vVoxelCenterCharge - compiledchargecomputeData.toeY
                                    wdc = wVoxelCenterCharge - compiledchargecomputeData.toeZ
                                    udcCollar = uVoxelCenterCharge - compiledchargecomputeData.collarX
                                    vdcCollar = vVoxelCenterCharge - compiledchargecomputeData.collarY
                                    wdcCollar = wVoxelCenterCharge - compiledchargecomputeData.collarZ

                                    ' Cross product components; e.g. toe (0,0,0), collar (0,0,10)
                                    ' and voxel (3,0,5) give offsets (3,0,5) and (3,0,-5), so Yi =
                                    ' 15 + 15 = 30 and the others are 0.
                                    Dim xi As Double = vdc * wdcCollar - vdcCollar * wdc
                                    Dim Yi As Double = udcCollar * wdc - udc * wdcCollar
                                    Dim zi As Double = udc * vdcCollar - udcCollar * vdc

                                    ' Dividing by chargeLength recovers the perpendicular
                                    ' distance: 30 / 10 = 3 in the example.
                                    inhDistance = (Math.Sqrt(xi ^ 2 + Yi ^ 2 + zi ^ 2)) / compiledchargecomputeData.chargeLength
                                End If

                                ' Distances inside the charge radius are raised to the radius, so
                                ' such voxels get exactly hField and the ratio below is never
                                ' under 1.
                                inhDistance = Math.Max(compiledchargecomputeData.chargeRadiusInVoxelBases, inhDistance)
                                'Determine the field intensity Based on Liu
                                computedFrag = compiledchargecomputeData.hField * ((inhDistance) / compiledchargecomputeData.chargeRadiusInVoxelBases) ^ compiledchargecomputeData.Slope
                                ' computedFrag is hField * (distance / radius) ^ Slope; with
                                ' hField 100, distance 2, radius 0.5 and Slope -1 it is 100 * 4 ^
                                ' -1 = 25. Only the largest value over all charges is kept;
                                ' charges never add.
                                fHLim = Math.Max(fHLim, computedFrag) 'Defer to value till after Charge Assesment
                            Next
                            ' Written once per voxel, after every charge has been assessed.
                            _data(u + v * _uRes + w * _uRes * _vRes) = CType(fHLim, Single)
                        Next
                    Next

                    ' Progress counts finished slices, so OnProgress receives a fraction from 0 to
                    ' 1; calls come from worker threads but are serialized by the lock.
                    SyncLock lockObject
                        progress += 1
                        blastErrors += sliceErrors
                        OnProgress(progress / _vRes)
                    End SyncLock
                End Sub)
        Else
            'New Style Builder
            Parallel.For(0, _wRes, New ParallelOptions With {.MaxDegreeOfParallelism = Convert.ToInt32(Math.Ceiling(Environment.ProcessorCount * 2 / 3))},
                Sub(w As Integer)
                    'New Style Iterative UV Function
                    Dim uVoxelCenterCharge, vVoxelCenterCharge, wVoxelCenterCharge As Double 'Iterators over the modelspace voxel centers
                    ' This branch splits work over w layers and has no mask, so every voxel gets a
                    ' computed value and none is set to NaN or counted as an error.
                    Dim udc, vdc, wdc, udcCollar, vdcCollar, wdcCollar, inhDistance, computedFrag, fHLim As Double 'Variables used in Liu assesment
                    Dim wToChargeDC As Double 'Variables used in Liu assembly

                    For v As Integer = 0 To _vRes - 1
                        ' Checked per v row; a cancelled layer leaves its remaining rows unwritten
                        ' and reports no progress.
                        If cancellationToken.IsCancellationRequested Then Return
                        For u As Integer = 0 To _uRes - 1
                            ' Voxel position is the integer combination of the three axis vectors,
                            ' so skewed or unequal axes are followed; the origin is not added.
                            Dim voxelCenter As Vector3 = u * _u + v * _v + w * _w
                            uVoxelCenterCharge = voxelCenter.x
                            vVoxelCenterCharge = voxelCenter.y
                            wVoxelCenterCharge = voxelCenter.z
                            fHLim = 0

                            ' Same endpoint-or-axis distance and running maximum as the sliced
                            ' branch; a change to the formula has to be made in both loops.
                            For Each compiledchargecomputeData As ChargeComputeData In compiledCharges
                                inhDistance = 0

                                'Liu Assesment
                                wToChargeDC = uVoxelCenterCharge * compiledchargecomputeData.chargeVecX + vVoxelCenterCharge * compiledchargecomputeData.chargeVecY + wVoxelCenterCharge * compiledchargecomputeData.chargeVecZ
                                If wToChargeDC >= compiledchargecomputeData.toewDC Then
                                    'Before We Compute the distance to  The toe
                                    inhDistance = Math.Sqrt((uVoxelCenterCharge - compiledchargecomputeData.toeX) ^ 2 + (vVoxelCenterCharge - compiledchargecomputeData.toeY) ^ 2 + (wVoxelCenterCharge - compiledchargecomputeData.toeZ) ^ 2)
                                ElseIf wToChargeDC <= compiledchargecomputeData.collarwDC Then
                                    'After we Compute the Distance to The collar
                                    inhDistance = Math.Sqrt((uVoxelCenterCharge - compiledchargecomputeData.collarX) ^ 2 + (vVoxelCenterCharge - compiledchargecomputeData.collarY) ^ 2 + (wVoxelCenterCharge - compiledchargecomputeData.collarZ) ^ 2)
                                Else
                                    '!!Here We Compute the PI to The Line!!
                                    udc = uVoxelCenterCharge - compiledchargecomputeData.toeX
                                    vdc = vVoxelCenterCharge - compiledchargecomputeData.toeY
                                    wdc = wVoxelCenterCharge - compiledchargecomputeData.toeZ
                                    udcCollar = uVoxelCenterCharge - compiledchargecomputeData.collarX
                                    vdcCollar = vVoxelCenterCharge - compiledchargecomputeData.collarY
                                    wdcCollar = wVoxelCenterCharge - compiledchargecomputeData.collarZ

                                    Dim xi As Double = vdc * wdcCollar - vdcCollar * wdc
                                    Dim Yi As Double = udcCollar * wdc - udc * wdcCollar
                                    Dim zi As Double = udc * vdcCollar - udcCollar * vdc

                                    inhDistance = (Math.Sqrt(xi ^ 2 + Yi ^ 2 + zi ^ 2)) / compiledchargecomputeData.chargeLength
                                End If

                                inhDistance = Math.Max(compiledchargecomputeData.chargeRadiusInVoxelBases, inhDistance)
                                'Determine the field intensity Based on Liu
                                computedFrag = compiledchargecomputeData.hField * ((inhDistance) / compiledchargecomputeData.chargeRadiusInVoxelBases) ^ compiledchargecomputeData.Slope
                                fHLim = Math.Max(fHLim, computedFrag) 'Defer to value till after Charge Assesment
                            Next
                            ' Each layer owns the indices with its own w, so parallel layers never
                            ' overlap.
                            _data(u + v * _uRes + w * _uRes * _vRes) = CType(fHLim, Single)
                        Next
                    Next

                    SyncLock lockObject
                        progress += 1
                        ' Here the fraction is finished layers over _wRes.
                        OnProgress(progress / _wRes)
                    End SyncLock
                End Sub)
        End If

        ' Only the sliced branch adds to blastErrors, so the layer branch always leaves _errors
        ' False.
        _errors = blastErrors > 0
        ' Throws if cancellation was requested at any point, even after every slice finished, so a
        ' partly filled array is never returned.
        cancellationToken.ThrowIfCancellationRequested()
        ' Returns the inherited array itself, so later writes to _data are visible to the caller.
        Return Me._data
    End Function

    ''' <summary>
    ''' Per-charge constants flattened to Single fields so the inner voxel loop reads plain values
    ''' instead of geometry objects.
    ''' </summary>
    Private Structure ChargeComputeData
        Public collarX As Single
        Public collarY As Single
        Public collarZ As Single
        Public toeX As Single
        Public toeY As Single
        Public toeZ As Single
        Public chargeVecX As Single
        Public chargeVecY As Single
        Public chargeVecZ As Single
        Public chargeLength As Single
        Public chargeRadiusInVoxelBases As Single
        Public toewDC As Single
        Public collarwDC As Single
        Public hField As Single
        Public Slope As Single

        ''' <summary>
        ''' Derives axis length, direction and endpoint projections from a LineSegment built from
        ''' collar to toe; radius, hFieldValue and slopeValue are stored unchanged.
        ''' </summary>
        Public Sub New(collar As Point3, toe As Point3, radius As Single, hFieldValue As Single, slopeValue As Single)
            Dim chargeLine As New LineSegment(collar, toe)
            collarX = CSng(collar.x)
            collarY = CSng(collar.y)
            collarZ = CSng(collar.z)
            toeX = CSng(toe.x)
            toeY = CSng(toe.y)
            toeZ = CSng(toe.z)
            chargeLength = CSng(chargeLine.Length)
            chargeVecX = CSng(chargeLine.Direction.x)
            chargeVecY = CSng(chargeLine.Direction.y)
            chargeVecZ = CSng(chargeLine.Direction.z)
            chargeRadiusInVoxelBases = radius
            ' Endpoint projections on the axis direction, the thresholds each voxel's projection
            ' is compared against in Compute.
            toewDC = CSng(toe.dotProduct(chargeLine.Direction))
            collarwDC = CSng(collar.dotProduct(chargeLine.Direction))
            hField = hFieldValue
            Slope = slopeValue
        End Sub
    End Structure

    ''' <summary>
    ''' Thrown by Compute when a charge's VOD is zero; the message carries the explosive's ID.
    ''' </summary>
    Public Class LiuFieldBuilderVODException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class
End Class
End Namespace

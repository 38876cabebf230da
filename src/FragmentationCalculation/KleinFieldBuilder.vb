' Computes a charge-induced field over a grid by summing, at each cell, a closed-form contribution
' from every charge modelled as a line segment with a radius. Compute first moves each charge's
' collar and toe into the frame given by Transform and packs them into single-precision
' structures. It then fills the shared buffer in parallel, one slice per iteration. With a rock
' definition it works slice by slice along v, skips empty voxels and counts flagged ones;
' otherwise it walks whole w layers of the given axes. Progress and error counts are merged under
' a lock, and cancellation ends in an exception.
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.VolumeObject

Namespace FragmentationCalculation

    Public Class KleinFieldBuilder
        Inherits FieldBuilder

        ''' <summary>
        ''' An empty sequence gives an empty lineCharges array, so every computed cell is 0.
        ''' </summary>
        Private _charges As IEnumerable(Of Charge)

        Public Sub New(vrd As VoxelRockDefinition, charges As IEnumerable(Of Charge))
            MyBase.New(vrd)
            _charges = charges
        End Sub

        Public Sub New(origin As Point3, u As Vector3, v As Vector3, w As Vector3, uRes As Integer, vRes As Integer, wRes As Integer, charges As IEnumerable(Of Charge))
            MyBase.New(origin, u, v, w, uRes, vRes, wRes)
            _charges = charges
        End Sub

        Public Overrides Function Compute(cancellationToken As Threading.CancellationToken) As Single()
            Dim p As Integer = 0
            Dim lockObject As Object = New Object()
            Dim totalErrorCount As Integer = 0
            Dim lineCharges(_charges.Count - 1) As LinearUnitChargeForKF
            ' Read once so that every charge is mapped with the same matrix.
            Dim transformMatrix As Double(,) = Transform
            For i = 0 To _charges.Count - 1
                Dim collar As Point3 = _charges(i).collar.transform(transformMatrix)
                Dim toe As Point3 = _charges(i).toe.transform(transformMatrix)
                ' Unit direction from collar to toe; with lambda set to the segment length, a
                ' point's projection onto this direction runs from 0 at the collar to lambda at
                ' the toe.
                Dim direction As Vector3 = (toe - collar).norm()
                lineCharges(i) = New LinearUnitChargeForKF(CSng(collar.x), CSng(collar.y), CSng(collar.z), CSng(direction.x), CSng(direction.y), CSng(direction.z), CSng((collar - toe).magnitude()), CSng(_charges(i).linearChargeConcentration), CSng(_charges(i).Radius ^ 2))
            Next

            If _vrd IsNot Nothing Then
                ' Worker cap is two thirds of the processors rounded up: 8 processors give
                ' ceil(5.33) = 6, and 1 processor gives 1.
                Dim po As New ParallelOptions With {.MaxDegreeOfParallelism = Convert.ToInt32(Math.Ceiling(Environment.ProcessorCount * 2 / 3))}
                ' Each iteration owns one v index and writes only cells with that v, so the buffer
                ' needs no lock.
                Parallel.For(0, _vRes, po, Sub(v As Integer)
                                               Dim errorCount As Integer = 0
                                               ' The slice for this v is indexed (u, w).
                                               Dim slice As Short(,) = _vrd.unpackSlice(v)
                                               For w = 0 To _wRes - 1
                                                   ' Returning ends only this iteration and skips its
                                                   ' progress report; the check after the loops turns
                                                   ' cancellation into an OperationCanceledException.
                                                   If cancellationToken.IsCancellationRequested Then Return
                                                   For u = 0 To _uRes - 1
                                                       ' Zero-valued voxels get NaN instead of a field
                                                       ' value.
                                                       If slice(u, w) = 0 Then
                                                           _data(u + v * _uRes + w * _uRes * _vRes) = Single.NaN
                                                       Else
                                                           ' Cells holding 32767 still get a field value but
                                                           ' add to the error count behind Errors.
                                                           Dim mapped As Boolean = slice(u, w) = 32767
                                                           If mapped Then
                                                               errorCount += 1
                                                           End If

                                                           Dim legendreSum As Double = 0R
                                                           For Each charge As LinearUnitChargeForKF In lineCharges
                                                               ' Every index is scaled by the u length, which puts
                                                               ' the cell in the same distance units Transform gave
                                                               ' the charges, relative to the grid origin.
                                                               Dim xMinX0 As Double = u * _orthogonalBasisOrthonormalScalingFactor - charge.x0
                                                               Dim yMinY0 As Double = v * _orthogonalBasisOrthonormalScalingFactor - charge.y0
                                                               Dim zMinZ0 As Double = w * _orthogonalBasisOrthonormalScalingFactor - charge.z0
                                                               Dim OPdotAB As Double = xMinX0 * charge.a + yMinY0 * charge.b + zMinZ0 * charge.c
                                                               ' Squared perpendicular distance to the charge line
                                                               ' by Pythagoras: squared distance to the collar
                                                               ' minus the squared projection.
                                                               Dim packedDenomSquared As Double = xMinX0 * xMinX0 + yMinY0 * yMinY0 + zMinZ0 * zMinZ0 - OPdotAB * OPdotAB
                                                               ' Abs absorbs small negative results from rounding,
                                                               ' and the radius-squared floor keeps points on or
                                                               ' inside the charge from dividing by a near-zero
                                                               ' distance.
                                                               Dim distanceToChargeCylinderSquared As Double = Math.Max(CDbl(charge.packedRadiusSquared), Math.Abs(packedDenomSquared))
                                                               ' Closed form of the contribution along the segment
                                                               ' from projection 0 to lambda; with d² = 1, lambda =
                                                               ' 2, projection 1 and concentration 1 it gives
                                                               ' 0.75·(1/√2 + 1/√2) ≈ 1.06.
                                                               legendreSum += 3 * charge.packedLinearChargeConcentration / (4 * distanceToChargeCylinderSquared) * (OPdotAB / Math.Sqrt(distanceToChargeCylinderSquared + OPdotAB * OPdotAB) - (OPdotAB - charge.lambda) / Math.Sqrt(distanceToChargeCylinderSquared + (OPdotAB - charge.lambda) ^ 2))
                                                           Next
                                                           _data(u + v * _uRes + w * _uRes * _vRes) = CSng(legendreSum)
                                                       End If
                                                   Next
                                               Next
                                               ' p counts finished slices, so the ratio reaches 1
                                               ' whatever order they finish in; the per-slice error
                                               ' count is merged here to keep lock traffic to once
                                               ' per slice.
                                               SyncLock lockObject
                                                   p += 1
                                                   OnProgress(p / _vRes)
                                                   totalErrorCount += errorCount
                                               End SyncLock
                                           End Sub)
            Else
                Dim po As New ParallelOptions With {.MaxDegreeOfParallelism = Convert.ToInt32(Math.Ceiling(Environment.ProcessorCount * 2 / 3))}
                ' Without a rock definition every cell is computed, no cell is set to NaN and no
                ' errors are counted.
                Parallel.For(0, _wRes, po, Sub(w As Integer)
                                               For v = 0 To _vRes - 1
                                                   If cancellationToken.IsCancellationRequested Then Return
                                                   For u = 0 To _uRes - 1
                                                       ' Position relative to the origin, matching the
                                                       ' translation-only Transform used in this case.
                                                       Dim position As Vector3 = u * _u + v * _v + w * _w
                                                       Dim x As Double = position.x
                                                       Dim y As Double = position.y
                                                       Dim z As Double = position.z
                                                       Dim legendreSum As Double = 0R
                                                       For Each charge As LinearUnitChargeForKF In lineCharges
                                                           Dim xMinX0 As Double = x - charge.x0
                                                           Dim yMinY0 As Double = y - charge.y0
                                                           Dim zMinZ0 As Double = z - charge.z0
                                                           Dim OPdotAB As Double = xMinX0 * charge.a + yMinY0 * charge.b + zMinZ0 * charge.c
                                                           Dim packedDenomSquared As Double = xMinX0 * xMinX0 + yMinY0 * yMinY0 + zMinZ0 * zMinZ0 - OPdotAB * OPdotAB
                                                           Dim distanceToChargeCylinderSquared As Double = Math.Max(CDbl(charge.packedRadiusSquared), Math.Abs(packedDenomSquared))
                                                           legendreSum += 3 * charge.packedLinearChargeConcentration / (4 * distanceToChargeCylinderSquared) * (OPdotAB / Math.Sqrt(distanceToChargeCylinderSquared + OPdotAB * OPdotAB) - (OPdotAB - charge.lambda) / Math.Sqrt(distanceToChargeCylinderSquared + (OPdotAB - charge.lambda) ^ 2))
                                                       Next
                                                       _data(u + v * _uRes + w * _uRes * _vRes) = CSng(legendreSum)
                                                   Next
                                               Next
                                               SyncLock lockObject
                                                   p += 1
                                                   OnProgress(p / _wRes)
                                               End SyncLock
                                           End Sub)
            End If

            ' Throws if cancellation was requested, so a partly filled buffer is not returned.
            cancellationToken.ThrowIfCancellationRequested()
            ' Stays False on the path without a rock definition, since that path adds nothing to
            ' the total.
            _errors = totalErrorCount > 0
            ' The field's own array is returned, so a later Compute overwrites the values the
            ' caller holds.
            Return _data
        End Function

        ''' <summary>
        ''' Single-precision copy of one charge in grid coordinates: start point, unit direction a,
        ''' b, c, length lambda, linear concentration and squared radius.
        ''' </summary>
        Private Structure LinearUnitChargeForKF

            Public x0, y0, z0, a, b, c, lambda, packedLinearChargeConcentration, packedRadiusSquared As Single

            Public Sub New(x0 As Single, y0 As Single, z0 As Single, a As Single, b As Single, c As Single, lambda As Single, packedLinearChargeConcentration As Single, packedRadiusSquared As Single)
                Me.x0 = x0
                Me.y0 = y0
                Me.z0 = z0
                Me.a = a
                Me.b = b
                Me.c = c
                Me.lambda = lambda
                Me.packedLinearChargeConcentration = packedLinearChargeConcentration
                Me.packedRadiusSquared = packedRadiusSquared
            End Sub

        End Structure

    End Class

End Namespace

Imports System.ComponentModel
Imports System.Threading
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry

Namespace FragmentationCalculation

    <LicenseProvider(GetType(AegisLicenseProvider))>
    Public Class HolmbergFieldBuilder : Inherits FieldBuilder

        Private _charges As IEnumerable(Of Charge)
        'ExplosiveID, Radius, Tuple(Q, nf, exp)
        Private _holmbergMap As Dictionary(Of Tuple(Of String, Double), Tuple(Of Double, Double, Double))

        Public Sub New(ByVal vrd As VoxelRockDefinition, ByVal charges As IEnumerable(Of Charge), ByVal holmbergMap As Dictionary(Of Tuple(Of String, Double), Tuple(Of Double, Double, Double)))
            MyBase.New(vrd)
            _charges = charges
            _holmbergMap = holmbergMap
        End Sub

        Public Sub New(ByVal origin As Point3, ByVal u As Vector3, ByVal v As Vector3, ByVal w As Vector3, ByVal uRes As Integer, ByVal vRes As Integer, ByVal wRes As Integer, ByVal charges As IEnumerable(Of Charge), ByVal holmbergMap As Dictionary(Of Tuple(Of String, Double), Tuple(Of Double, Double, Double)))
            MyBase.New(origin, u, v, w, uRes, vRes, wRes)
            _charges = charges
            _holmbergMap = holmbergMap
        End Sub

        Public Overrides Function Compute(ByVal cancellationToken As CancellationToken) As Single()
            Dim trans = Me.Transform
            ' Charge geometry is resolved once into this array so the per-cell loops read only
            ' plain fields.
            Dim holmbergCharges(0 To _charges.Count - 1) As HolmbergField

            For i = 0 To _charges.Count - 1
                Dim collar = _charges(i).collar.transform(trans)
                Dim toe = _charges(i).toe.transform(trans)
                ' dir is the unit vector from collar to toe, and l is their distance. Both the
                ' step count and the acuity divide by l, so a charge needs distinct collar and
                ' toe.
                Dim dir = (toe - collar).norm
                Dim explosiveID = _charges(i).Explosive.ID
                Dim radius = _charges(i).Radius
                ' The lookup needs an exact match of explosive ID and Double radius. A pair
                ' missing from the map makes the Dictionary indexer throw KeyNotFoundException.
                Dim holmbergProps = _holmbergMap(New Tuple(Of String, Double)(explosiveID, radius))

                holmbergCharges(i) = New HolmbergField(collar.x, collar.y, collar.z,
                                                       dir.x, dir.y, dir.z,
                                                       (toe - collar).magnitude,
                                                       _charges(i).linearChargeConcentration,
                                                       _charges(i).Radius,
                                                       holmbergProps.Item1, holmbergProps.Item2, holmbergProps.Item3)
            Next

            Dim nSamples As Integer = 0
            Dim nErrors As Integer = 0
            Dim lck As New Object
            If _vrd IsNot Nothing Then
                ' Uses two thirds of the processors, rounded up: 8 cores give 6 workers, 1 core
                ' gives 1.
                Dim maximumConcurrency As Integer = Convert.ToInt32(Math.Ceiling((Environment.ProcessorCount * 2) / 3))
                Dim options As New ParallelOptions() With {.MaxDegreeOfParallelism = maximumConcurrency}
                ' One iteration per v slice. Each writes only its own indices of _data, where u
                ' varies fastest, then v, then w, so the writes need no lock.
                Parallel.For(0, _vRes, options, Sub(v As Integer)
                                                    Dim slice(,) As Short = _vrd.unpackSlice(v)
                                                    Dim errCount As Integer = 0
                                                    Dim [wEnd] As Integer = _wRes - 1
                                                    For w As Integer = 0 To [wEnd]
                                                        ' Cancellation is checked once per w row. Returning
                                                        ' leaves the rest of the slice unwritten and skips
                                                        ' its progress report.
                                                        Dim errFlag As Boolean = cancellationToken.IsCancellationRequested
                                                        If errFlag Then Return
                                                        For u As Integer = 0 To _uRes - 1
                                                            ' A zero voxel is outside the rock. It gets NaN and
                                                            ' no charge is evaluated for it. A 32767 voxel is
                                                            ' counted as an error but is still computed.
                                                            If slice(u, w) = 0 Then
                                                                _data(u + v * _uRes + w * _uRes * _vRes) = Single.NaN
                                                                Continue For
                                                            ElseIf slice(u, w) = 32767 Then
                                                                errCount += 1
                                                            End If
                                                            ' The maximum starts at 0, so a rock cell with no
                                                            ' charges gets 0.
                                                            Dim maxSpecificEnergy As Double = 0
                                                            For Each charge In holmbergCharges
                                                                ' Grid positions here are indices times one scaling
                                                                ' factor. The collars transformed above must be in
                                                                ' this same frame.
                                                                Dim x = CDbl(u) * Me._orthogonalBasisOrthonormalScalingFactor - charge.xCollar
                                                                Dim y = CDbl(v) * Me._orthogonalBasisOrthonormalScalingFactor - charge.yCollar
                                                                Dim z = CDbl(w) * Me._orthogonalBasisOrthonormalScalingFactor - charge.zCollar

                                                                Dim xp = x * charge.xProjectionDelta + y * charge.yProjectionDelta + z * charge.zProjectionDelta
                                                                ' The perpendicular distance to the hole axis is
                                                                ' clamped to at least the charge radius rf. This
                                                                ' keeps cells on or near the axis from producing an
                                                                ' infinite or huge value. Abs absorbs a slightly
                                                                ' negative difference caused by rounding.
                                                                Dim rp2 = System.Math.Max(charge.rf, Math.Sqrt(Math.Abs(x * x + y * y + z * z - xp * xp)))

                                                                ' This seeds the first trapezoid node at xps = 0
                                                                ' using the clamped axis distance rp2, as the later
                                                                ' nodes do. That is r^(-exp/nf) written as
                                                                ' (r²)^(-exp/(2*nf)).
                                                                Dim specificEnergyFar = (rp2 ^ 2 + xp ^ 2) ^ (-charge.exp / 2 / charge.nf)
                                                                Dim specificEnergy2 = 0.0
                                                                Dim specificEnergy = 0.0

                                                                'Using xps instead of actual xp results in its own numerical error, as xps
                                                                'has different coefficients for each term in the sum.
                                                                'Assuming xps = (xp * cp) instead of ((xp-i) * cp) results in this error:
                                                                'Assuming xps = (xp * cp) results in significant numerical error close to the z axis
                                                                'that moves with increasing acuity as we go down the length of the hole.
                                                                'Assuming xps = ((xp-i) * cp) results in very minimal numerical error, like moving
                                                                'even closer to the axis until very near the source.
                                                                'The reason for this is that the distance to the axis actually varies based
                                                                'on where we are along xps, so if we want to integrate along that curve we
                                                                'need to arbitrarily select a representative distance to the axis. Using the 
                                                                'distance to the axis at xps = (xp * cp) doesn't give as good a result as using
                                                                'xps = ((xp-i) * cp)
                                                                Dim acuity = Math.Max(Math.Min(Math.Abs(xp - charge.l), Math.Abs(xp)) / charge.l * 2, 1.0)
                                                                ' The step count is the hole length over the axis
                                                                ' distance, reduced by acuity, with at least 4
                                                                ' steps. Example: l = 10 and rp2 = 0.5 give 20 steps
                                                                ' with cp = 0.5. Acuity stays 1 while xp lies inside
                                                                ' the hole. It rises when the cell is past an end:
                                                                ' xp = -10 gives acuity 2 and so 10 steps.
                                                                Dim acuitySteps = Math.Max(Math.Ceiling(charge.l / rp2 / acuity), 4.0)
                                                                Dim cp As Double = charge.l / acuitySteps
                                                                Dim lastI As Double = cp

                                                                ' Node 0 is already in specificEnergyFar, so the
                                                                ' loop starts at cp and runs acuitySteps times. The
                                                                ' 0.0001 slack keeps the node at xps = l despite
                                                                ' rounding in the step sum.
                                                                For xps = lastI To charge.l + 0.0001 Step cp
                                                                    specificEnergy2 = (rp2 ^ 2 + (xp - xps) ^ 2) ^ (-charge.exp / 2 / charge.nf)

                                                                    'Use Trapezoid rule for integration, since we're using a small number of steps
                                                                    specificEnergy += specificEnergyFar + specificEnergy2
                                                                    ' The current node becomes the left edge of the next
                                                                    ' trapezoid.
                                                                    specificEnergyFar = specificEnergy2

                                                                    'Simpson rule isn't good because we need an even number of intervals or we can't
                                                                    'apply it, and this causes us to end up with no sample points for pretty much
                                                                    'all charges
                                                                Next

                                                                ' The sum is a trapezoid rule over the hole:
                                                                ' integral ≈ cp / 2 * Σ(f(k-1) + f(k)). That
                                                                ' integral is scaled by h, raised to nf and
                                                                ' multiplied by q. Each cell keeps the highest
                                                                ' charge value, so overlapping charges are not added
                                                                ' together.
                                                                maxSpecificEnergy = Math.Max(maxSpecificEnergy, charge.q * (charge.h * cp * specificEnergy / 2) ^ charge.nf)
                                                            Next

                                                            _data(u + v * _uRes + w * _uRes * _vRes) = maxSpecificEnergy
                                                        Next
                                                    Next

                                                    ' The shared counters and progress callback are
                                                    ' updated under the lock. Slices finish in any
                                                    ' order, so progress is the fraction of slices done.
                                                    SyncLock lck
                                                        nSamples += 1
                                                        nErrors += errCount
                                                        Me.OnProgress(CDbl(nSamples) / CDbl(_vRes))
                                                    End SyncLock
                                                End Sub)
            Else
                Dim maximumConcurrency As Integer = Convert.ToInt32(Math.Ceiling((Environment.ProcessorCount * 2) / 3))
                Dim options As New ParallelOptions() With {.MaxDegreeOfParallelism = maximumConcurrency}
                ' Without a rock definition, iterations run over w slices. Every cell is computed
                ' and no error cells are counted.
                Parallel.For(0, _wRes, options, Sub(w As Integer)
                                                    Dim vEnd As Integer = _vRes - 1
                                                    For v As Integer = 0 To vEnd
                                                        If cancellationToken.IsCancellationRequested Then Return
                                                        For u As Integer = 0 To _uRes - 1
                                                            ' The cell position is built from the three grid
                                                            ' basis vectors.
                                                            Dim point As Vector3 = (CDbl(u) * Me._u) + (CDbl(v) * Me._v) + (CDbl(w) * Me._w)

                                                            Dim maxSpecificEnergy As Double = 0
                                                            For Each charge In holmbergCharges
                                                                Dim x = CDbl(point.x) - charge.xCollar
                                                                Dim y = CDbl(point.y) - charge.yCollar
                                                                Dim z = CDbl(point.z) - charge.zCollar

                                                                Dim xp = x * charge.xProjectionDelta + y * charge.yProjectionDelta + z * charge.zProjectionDelta
                                                                Dim rp2 = System.Math.Max(charge.rf, Math.Sqrt(Math.Abs(x * x + y * y + z * z - xp * xp)))

                                                                Dim specificEnergyFar = (rp2 ^ 2 + xp ^ 2) ^ (-charge.exp / 2 / charge.nf)
                                                                Dim specificEnergy2 = 0.0
                                                                Dim specificEnergy = 0.0

                                                                'Using xps instead of actual xp results in its own numerical error, as xps
                                                                'has different coefficients for each term in the sum.
                                                                'Assuming xps = (xp * cp) instead of ((xp-i) * cp) results in this error:
                                                                'Assuming xps = (xp * cp) results in significant numerical error close to the z axis
                                                                'that moves with increasing acuity as we go down the length of the hole.
                                                                'Assuming xps = ((xp-i) * cp) results in very minimal numerical error, like moving
                                                                'even closer to the axis until very near the source.
                                                                'The reason for this is that the distance to the axis actually varies based
                                                                'on where we are along xps, so if we want to integrate along that curve we
                                                                'need to arbitrarily select a representative distance to the axis. Using the 
                                                                'distance to the axis at xps = (xp * cp) doesn't give as good a result as using
                                                                'xps = ((xp-i) * cp)
                                                                Dim acuity = Math.Max(Math.Min(Math.Abs(xp - charge.l), Math.Abs(xp)) / charge.l * 2, 1.0)
                                                                Dim acuitySteps = Math.Max(Math.Ceiling(charge.l / rp2 / acuity), 4.0)
                                                                Dim cp As Double = charge.l / acuitySteps
                                                                Dim lastI As Double = cp

                                                                For xps = lastI To charge.l + 0.0001 Step cp
                                                                    specificEnergy2 = (rp2 ^ 2 + (xp - xps) ^ 2) ^ (-charge.exp / 2 / charge.nf)

                                                                    'Use Trapezoid rule for integration, since we're using a small number of steps
                                                                    specificEnergy += specificEnergyFar + specificEnergy2
                                                                    specificEnergyFar = specificEnergy2

                                                                    'Simpson rule isn't good because we need an even number of intervals or we can't
                                                                    'apply it, and this causes us to end up with no sample points for pretty much
                                                                    'all charges
                                                                Next

                                                                maxSpecificEnergy = Math.Max(maxSpecificEnergy, charge.q * (charge.h * cp * specificEnergy / 2) ^ charge.nf)
                                                            Next

                                                            _data(u + v * _uRes + w * _uRes * _vRes) = maxSpecificEnergy
                                                        Next
                                                    Next

                                                    SyncLock lck
                                                        nSamples += 1
                                                        Me.OnProgress(CDbl(nSamples) / CDbl(_wRes))
                                                    End SyncLock
                                                End Sub)
            End If

            ' Set when at least one voxel held 32767.
            _errors = nErrors > 0
            ' This throws after a cancellation, so partly filled data is never returned.
            cancellationToken.ThrowIfCancellationRequested()
            Return _data
        End Function

        ''' <summary>
        ''' Holds one charge in the grid frame: the collar, the unit direction stored in the
        ''' ProjectionDelta fields, length l, linear charge concentration h, radius rf, and q, nf
        ''' and exp from the map. All values are held as Single.
        ''' </summary>
        Private Structure HolmbergField
            Dim xCollar As Single
            Dim yCollar As Single
            Dim zCollar As Single
            Dim xProjectionDelta As Single
            Dim yProjectionDelta As Single
            Dim zProjectionDelta As Single
            Dim l As Single
            Dim h As Single
            Dim rf As Single
            Dim q As Single
            Dim nf As Single
            Dim exp As Single

            Public Sub New(ByVal xCollar As Single,
                           ByVal yCollar As Single,
                           ByVal zCollar As Single,
                           ByVal dirX As Single,
                           ByVal dirY As Single,
                           ByVal dirZ As Single,
                           ByVal l As Single,
                           ByVal h As Single,
                           ByVal rf As Single,
                           ByVal q As Single,
                           ByVal nf As Single,
                           ByVal exp As Single)
                Me.xCollar = xCollar
                Me.yCollar = yCollar
                Me.zCollar = zCollar
                Me.xProjectionDelta = dirX
                Me.yProjectionDelta = dirY
                Me.zProjectionDelta = dirZ
                Me.l = l
                Me.h = h
                Me.rf = rf
                Me.q = q
                Me.nf = nf
                Me.exp = exp
            End Sub
        End Structure

    End Class

End Namespace

Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.VolumeObject

Namespace FragmentationCalculation

    Partial Public MustInherit Class FieldBuilder
        ''' <summary>
        ''' _data holds one value per grid point, flattened with u fastest: index u + v*_uRes +
        ''' w*_uRes*_vRes, so it needs _uRes*_vRes*_wRes entries.
        ''' </summary>
        Protected _origin As Point3
        Protected _u, _v, _w As Vector3
        Protected _uRes, _vRes, _wRes As Integer
        Protected _data() As Single
        Protected _vrd As Common.VolumeObject.VoxelRockDefinition
        Protected _orthogonalBasisOrthonormalScalingFactor As Double
        Protected _errors As Boolean

        Private Const _tolerance As Double = 0.000001

        Public MustOverride Function Compute(cancellationToken As Threading.CancellationToken) As Single()

        ''' <summary>
        ''' KleinFieldBuilder raises this from worker threads, with a ratio rising from 0 to 1 as
        ''' slices finish.
        ''' </summary>
        Public Event Progress(ratio As Double)

        ''' <summary>
        ''' Maps a world point p into the grid frame. With a rock definition, each row gives (p -
        ''' _origin)·axis / _orthogonalBasisOrthonormalScalingFactor. Without one, it only shifts by
        ''' -_origin.
        ''' </summary>
        Protected ReadOnly Property Transform As Double(,)
            Get
                Dim res As Double(,)
                If _vrd IsNot Nothing Then
                    res = {{_u.x / _orthogonalBasisOrthonormalScalingFactor, _u.y / _orthogonalBasisOrthonormalScalingFactor, _u.z / _orthogonalBasisOrthonormalScalingFactor, -_origin.dotProduct(_u) / _orthogonalBasisOrthonormalScalingFactor},
                        {_v.x / _orthogonalBasisOrthonormalScalingFactor, _v.y / _orthogonalBasisOrthonormalScalingFactor, _v.z / _orthogonalBasisOrthonormalScalingFactor, -_origin.dotProduct(_v) / _orthogonalBasisOrthonormalScalingFactor},
                        {_w.x / _orthogonalBasisOrthonormalScalingFactor, _w.y / _orthogonalBasisOrthonormalScalingFactor, _w.z / _orthogonalBasisOrthonormalScalingFactor, -_origin.dotProduct(_w) / _orthogonalBasisOrthonormalScalingFactor},
                        {0, 0, 0, 1}}
                Else
                    res = {{1, 0, 0, -_origin.x},
                        {0, 1, 0, -_origin.y},
                        {0, 0, 1, -_origin.z},
                        {0, 0, 0, 1}}
                End If
                Return res
            End Get
        End Property

        ''' <summary>
        ''' Reflects only the last completed Compute. A cancelled run throws before this is updated.
        ''' </summary>
        Public ReadOnly Property Errors As Boolean
            Get
                Return _errors
            End Get
        End Property

        Protected Overridable Sub OnProgress(ratio As Double)
            RaiseEvent Progress(ratio)
        End Sub

    End Class

End Namespace

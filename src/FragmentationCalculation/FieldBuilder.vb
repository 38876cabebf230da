' Holds the shared state for builders that fill a regular 3D grid with a scalar field: an origin,
' three step vectors, per-axis resolutions and a flat Single buffer sized to the grid. One
' constructor derives the grid from a voxel rock definition and the other takes it directly. A
' subclass's Compute uses Transform to bring world points into the grid frame, fills the buffer,
' reports through OnProgress and sets the error flag.
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.VolumeObject

Namespace FragmentationCalculation

    Partial Public MustInherit Class FieldBuilder
        Protected _origin As Point3
        Protected _u, _v, _w As Vector3
        Protected _uRes, _vRes, _wRes As Integer
        ''' <summary>
        ''' One value per cell, uRes*vRes*wRes long; subclasses index it as u + v*uRes +
        ''' w*uRes*vRes.
        ''' </summary>
        Protected _data() As Single
        Protected _vrd As VoxelRockDefinition
        ''' <summary>
        ''' Length of the u step; only the voxel-definition constructor sets it, so it stays 0 when
        ''' the grid is given directly.
        ''' </summary>
        Protected _orthogonalBasisOrthonormalScalingFactor As Double
        Protected _errors As Boolean

        Private Const _tolerance As Double = 0.000001

        ''' <summary>
        ''' A grid over the voxels of the rock definition: u, v and w step one voxel along its x, y and z in world space.
        ''' </summary>
        Protected Sub New(vrd As VoxelRockDefinition)
            ' A chained constructor call must be the first statement, so _vrd and the scaling
            ' factor are assigned after it has stored the axes.
            Me.New(New Point3(vrd.X0, vrd.Y0, vrd.Z0).transform(vrd.InverseTransformation),
                   New Vector3(vrd.Delta, 0, 0).transform(vrd.InverseTransformation),
                   New Vector3(0, vrd.Delta, 0).transform(vrd.InverseTransformation),
                   New Vector3(0, 0, vrd.Delta).transform(vrd.InverseTransformation),
                   vrd.XRes, vrd.YRes, vrd.ZRes)
            _vrd = vrd
            _orthogonalBasisOrthonormalScalingFactor = _u.magnitude
        End Sub

        Protected Sub New(origin As Point3, u As Vector3, v As Vector3, w As Vector3, uRes As Integer, vRes As Integer, wRes As Integer)
            _origin = origin
            _u = u
            _v = v
            _w = w
            _uRes = uRes
            _vRes = vRes
            _wRes = wRes
            _data = New Single(uRes * vRes * wRes - 1) {}
        End Sub

        Public MustOverride Function Compute(cancellationToken As Threading.CancellationToken) As Single()

        Public Event Progress(ratio As Double)

        Protected ReadOnly Property Transform As Double(,)
            Get
                Dim res As Double(,)
                If _vrd IsNot Nothing Then
                    ' Each row divides an axis by the u length, so a point p maps to (p -
                    ' origin)·axis/|u|; with Delta = 2 and p = origin + 3u the u row gives 3·4/2 =
                    ' 6, a distance rather than a voxel index.
                    res = {{_u.x / _orthogonalBasisOrthonormalScalingFactor, _u.y / _orthogonalBasisOrthonormalScalingFactor, _u.z / _orthogonalBasisOrthonormalScalingFactor, -_origin.dotProduct(_u) / _orthogonalBasisOrthonormalScalingFactor},
                        {_v.x / _orthogonalBasisOrthonormalScalingFactor, _v.y / _orthogonalBasisOrthonormalScalingFactor, _v.z / _orthogonalBasisOrthonormalScalingFactor, -_origin.dotProduct(_v) / _orthogonalBasisOrthonormalScalingFactor},
                        {_w.x / _orthogonalBasisOrthonormalScalingFactor, _w.y / _orthogonalBasisOrthonormalScalingFactor, _w.z / _orthogonalBasisOrthonormalScalingFactor, -_origin.dotProduct(_w) / _orthogonalBasisOrthonormalScalingFactor},
                        {0, 0, 0, 1}}
                Else
                    ' Without a rock definition the origin is only subtracted, with no rotation or
                    ' scaling, so points keep world axes relative to the origin.
                    res = {{1, 0, 0, -_origin.x},
                        {0, 1, 0, -_origin.y},
                        {0, 0, 1, -_origin.z},
                        {0, 0, 0, 1}}
                End If
                Return res
            End Get
        End Property

        Public ReadOnly Property Errors As Boolean
            Get
                Return _errors
            End Get
        End Property

        ''' <summary>
        ''' Overridable so a subclass can intercept ratios before the event is raised.
        ''' </summary>
        Protected Overridable Sub OnProgress(ratio As Double)
            RaiseEvent Progress(ratio)
        End Sub

    End Class

End Namespace

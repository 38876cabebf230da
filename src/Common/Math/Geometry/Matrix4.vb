Namespace Common.Math.Geometry

    ''' <summary>
    ''' A 4x4 homogeneous transformation, stored by rows; a point maps as the column (x, y, z, 1).
    ''' </summary>
    Public Class Matrix4

        Private ReadOnly _rows As Double(,)

        Public Sub New(m00 As Double, m01 As Double, m02 As Double, m03 As Double,
                       m10 As Double, m11 As Double, m12 As Double, m13 As Double,
                       m20 As Double, m21 As Double, m22 As Double, m23 As Double,
                       m30 As Double, m31 As Double, m32 As Double, m33 As Double)
            _rows = New Double(,) {{m00, m01, m02, m03}, {m10, m11, m12, m13}, {m20, m21, m22, m23}, {m30, m31, m32, m33}}
        End Sub

        Public Sub New(rows As Double(,))
            _rows = CType(rows.Clone(), Double(,))
        End Sub

        Public ReadOnly Property Rows As Double(,)
            Get
                Return _rows
            End Get
        End Property

        ''' <summary>
        ''' The inverse transformation; a singular matrix throws.
        ''' </summary>
        Public Shared Function Inverse(m As Matrix4) As Matrix4
            Dim a As New NumericalMethods.SquareMatrix(4)
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    a(r, c) = m._rows(r, c)
                Next
            Next
            a = NumericalMethods.SquareMatrix.Inverse(a)
            Dim inv(3, 3) As Double
            For r As Integer = 0 To 3
                For c As Integer = 0 To 3
                    inv(r, c) = a(r, c)
                Next
            Next
            Return New Matrix4(inv)
        End Function

        Public Shared Operator *(m As Matrix4, p As Point3) As Point3
            Return Point3Factory.CreateTransformedPoint(p, m._rows)
        End Operator

        ''' <summary>
        ''' A vector is only rotated and scaled; the translation column does not apply.
        ''' </summary>
        Public Shared Operator *(m As Matrix4, v As Vector3) As Vector3
            Return v.transform(m._rows)
        End Operator

    End Class

End Namespace

' Holds a coordinate frame as a basis and reference point and converts points and vectors between
' world coordinates and that frame. Matrix is built lazily from Basis and Reference, and
' InverseMatrix lazily from Matrix; the To... methods apply one or the other. Nothing shown
' changes the basis or reference after construction, so the cached matrices stay valid.
Namespace Common.Math.Geometry
Public Class Frame
    Dim iBasis As BasisVectors
    Dim iReference As Point3
    Dim iMatrix As Matrix4
    Dim iInverseMatrix As Matrix4

    ''' <summary>
    ''' The identity frame: world axes about the origin.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal basis As BasisVectors, ByVal reference As Point3)
        iBasis = basis
        iReference = reference
    End Sub

    Public ReadOnly Property Basis As BasisVectors
        Get
            ' A frame built without a basis gets a default one on first read, which Matrix and
            ' Equals then use.
            If iBasis Is Nothing Then iBasis = New BasisVectors
            Return iBasis
        End Get
    End Property
    Public ReadOnly Property Reference As Point3
        Get
            If iReference Is Nothing Then iReference = New Point3(0, 0, 0)
            Return iReference
        End Get
    End Property
    Public ReadOnly Property Matrix As Matrix4
        Get
            If iMatrix Is Nothing Then
                ' Rows are the basis vectors with translation −(reference·Vi), so point p maps to
                ' (V1·(p−ref), V2·(p−ref), V3·(p−ref)); with basis (1,0,0),(0,1,0),(0,0,1) and
                ' reference (1,2,3), p = (4,2,3) gives (3,0,0).
                iMatrix = New Matrix4(Basis.V1.x, Basis.V1.y, Basis.V1.z, - Point3Extensions.dotProduct(Reference, Basis.V1), Basis.V2.x, Basis.V2.y, Basis.V2.z, -Point3Extensions.dotProduct(Reference, Basis.V2), Basis.V3.x, Basis.V3.y, Basis.V3.z, -Point3Extensions.dotProduct(Reference, Basis.V3), 0, 0, 0, 1)
            End If
            Return iMatrix
        End Get
    End Property
    Public ReadOnly Property InverseMatrix As Matrix4
        Get
            If iInverseMatrix Is Nothing Then
                ' Inverse of Matrix, so ToWorld undoes ToCoordinateSystem.
                iInverseMatrix = Matrix4.Inverse(Matrix)
            End If
            Return iInverseMatrix
        End Get
    End Property

    Public Function ToCoordinateSystem(ByVal point As Point3) As Point3
        Return Matrix * point
    End Function
    Public Function ToCoordinateSystem(ByVal vector As Vector3) As Vector3
        Return Matrix * vector
    End Function
    Public Function ToWorld(ByVal point As Point3) As Point3
        Return InverseMatrix * point
    End Function
    Public Function ToWorld(ByVal vector As Vector3) As Vector3
        Return InverseMatrix * vector
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Compares through the Basis and Reference properties, so unset fields take their defaults
        ' first; an object of a derived type never equals a plain Frame.
        If Object.ReferenceEquals(Me, obj) Then Return True
        If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False

        Dim f As Frame = DirectCast(obj, Frame)
        If Not Object.Equals(f.Basis, Me.Basis) Then Return False
        If Not Object.Equals(Reference, f.Reference) Then Return False
        Return True
    End Function
End Class
End Namespace

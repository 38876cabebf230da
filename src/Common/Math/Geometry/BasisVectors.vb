' Holds three basis vectors and tests them for near-orthogonality and equality. A vector left as
' Nothing is filled in on its first read with the matching unit axis: (1,0,0), (0,1,0) or (0,0,1).
Namespace Common.Math.Geometry
Public Class BasisVectors
    ''' <summary>
    ''' The first basis vector.
    ''' </summary>
    Dim _v1 As Vector3

    ''' <summary>
    ''' The second basis vector.
    ''' </summary>
    Dim _v2 As Vector3

    ''' <summary>
    ''' The third basis vector.
    ''' </summary>
    Dim _v3 As Vector3

    ''' <summary>
    ''' Any argument passed as Nothing falls back to its unit axis when the matching property is
    ''' first read.
    ''' </summary>
    Public Sub New(v1 As Vector3, v2 As Vector3, v3 As Vector3)
        _v1 = v1
        _v2 = v2
        _v3 = v3
    End Sub

    ''' <summary>
    ''' The world axes East, North and Up.
    ''' </summary>
    Public Sub New()
    End Sub

    Public ReadOnly Property V1() As Vector3
        Get
            If (Not _v1 Is Nothing) Then
                Return _v1
            End If

            ' Stores the default so later reads return the same instance.
            _v1 = New Vector3(1.0, 0.0, 0.0)

            Return _v1
        End Get
    End Property

    Public ReadOnly Property V2() As Vector3
        Get
            If (Not _v2 Is Nothing) Then
                Return _v2
            End If

            _v2 = New Vector3(0.0, 1.0, 0.0)

            Return _v2
        End Get
    End Property

    Public ReadOnly Property V3() As Vector3
        Get
            If (Not _v3 Is Nothing) Then
                Return _v3
            End If

            _v3 = New Vector3(0.0, 0.0, 1.0)

            Return _v3
        End Get
    End Property

    ''' <summary>
    ''' Each pairwise dot product must be under 0.01 in magnitude, but lengths are not checked, so
    ''' (2,0,0), (0,3,0), (0,0,1) passes.
    ''' </summary>
    Public Function isOrthonormal() As Boolean
        If (System.Math.Abs(V1.dotProduct(V2)) >= 0.01) Then
            Return False
        End If

        If (System.Math.Abs(V1.dotProduct(V3)) >= 0.01) Then
            Return False
        End If

        Return (System.Math.Abs(V2.dotProduct(V3)) < 0.01)
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If (Me Is obj) Then
            Return True
        End If
        ' Comparing exact runtime types means a subclass instance never equals a BasisVectors.
        If (obj Is Nothing OrElse Not Me.GetType() Is obj.GetType()) Then
            Return False
        End If
        Dim basisVector As BasisVectors = DirectCast(obj, BasisVectors)

        ' Reading through the properties compares unset fields as their default axes rather than
        ' as Nothing.
        If (Not Object.Equals(basisVector.V1, V1)) Then
            Return False
        End If
        If (Not Object.Equals(basisVector.V2, V2)) Then
            Return False
        End If

        Return (Object.Equals(basisVector.V3, V3))
    End Function
End Class
End Namespace

Namespace Common.Math.Geometry

    ''' <summary>
    ''' How a triangle lies against a plane.
    ''' </summary>
    Public Enum TrianglePlaneRelation
        NoIntersection
        Coplanar
        Crossing
        VertexOnPlane
        EdgeOnPlane
    End Enum

    ''' <summary>
    ''' The same relations under the names the cut code uses; each value equals its
    ''' <see cref="TrianglePlaneRelation"/> counterpart.
    ''' </summary>
    Public Enum TrianglePlaneIntersectionKind
        None = TrianglePlaneRelation.NoIntersection
        Coplanar = TrianglePlaneRelation.Coplanar
        CrossesTwoEdges = TrianglePlaneRelation.Crossing
        VertexInPlane = TrianglePlaneRelation.VertexOnPlane
        EdgeInPlane = TrianglePlaneRelation.EdgeOnPlane
    End Enum

    ''' <summary>
    ''' A triangle classified against a plane, with its vertex indexes in the order the relation
    ''' gives them: for a crossing, index3 is the vertex alone on its side; for an edge on the
    ''' plane, index1 and index2 lie on it; for a vertex on the plane, index3 lies on it.
    ''' </summary>
    Public Class TrianglePlaneIntersection

        Public ReadOnly Property kind As TrianglePlaneRelation
        Public ReadOnly Property index1 As Integer
        Public ReadOnly Property index2 As Integer
        Public ReadOnly Property index3 As Integer

        Public Sub New(relation As TrianglePlaneRelation)
            Me.New(relation, -1, -1, -1)
        End Sub

        Public Sub New(relation As TrianglePlaneRelation, i1 As Integer, i2 As Integer, i3 As Integer)
            kind = relation
            index1 = i1
            index2 = i2
            index3 = i3
        End Sub

        Public ReadOnly Property Vertex1 As Integer
            Get
                Return index1
            End Get
        End Property

        Public ReadOnly Property Vertex2 As Integer
            Get
                Return index2
            End Get
        End Property

        Public ReadOnly Property Vertex3 As Integer
            Get
                Return index3
            End Get
        End Property

    End Class

End Namespace

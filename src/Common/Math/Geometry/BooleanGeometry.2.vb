Namespace Common.Math.Geometry
Partial Module BooleanGeometry

    End Module
End Namespace

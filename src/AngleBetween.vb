' Measures the angle between two vectors, or between a vector and a plane, using the geometry
' library's angleBetween.
Imports GeometryAegis = ZaltaLor.Common.Math.Geometry

Public Module AngleBetween
    Public Function Vector_Plane(ByVal v As GeometryAegis.Vector3, ByVal p As GeometryAegis.Plane3) As Double
        ' Comparing v with its own projection onto p gives the vector-to-plane angle.
        Dim proj = p.project(v)
        Return GeometryAegis.Vector3.angleBetween(proj, v)
    End Function

    Public Function Vector_Vector(ByVal v1 As GeometryAegis.Vector3, ByVal v2 As GeometryAegis.Vector3) As Double
        Return GeometryAegis.Vector3.angleBetween(v1, v2)
    End Function
End Module

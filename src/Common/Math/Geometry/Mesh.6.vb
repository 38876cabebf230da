Namespace Common.Math.Geometry
Partial Public Class Mesh
End Class
End Namespace

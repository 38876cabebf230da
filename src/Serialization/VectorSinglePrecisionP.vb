Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Serialization

Namespace Serialization

End Namespace

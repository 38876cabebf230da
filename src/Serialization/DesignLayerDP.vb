Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Serialization

Namespace Serialization

End Namespace

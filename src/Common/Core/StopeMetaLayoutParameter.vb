' Groups the loading, drilling, stope layout and priming parameter sets with a drill start and end
' angle under one name, as a plain container with settable properties.
Namespace Common.Core
Public Class StopeMetaLayoutParameter
    Public Property LoadingParameters As ZaltaLor.RingGeneration.LoadingParameters
    Public Property DrillingParameters As ZaltaLor.RingGeneration.DrillingParameters
    Public Property StopeLayoutParameters As ZaltaLor.RingGeneration.StopeLayoutParameters
    Public Property PrimingParameters As ZaltaLor.RingGeneration.PrimingParameters
    Public Property DrillStartAngle As Double
    Public Property DrillEndAngle As Double
    Public Property Name As String
End Class
End Namespace

' Event data that carries the single PointMarker that was added.
Namespace Common.Core
Public Class MarkerAddedEventArgs : Inherits EventArgs
    Public Property Marker As PointMarker
End Class
End Namespace

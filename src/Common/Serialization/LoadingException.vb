Namespace Common.Serialization
''' <summary>
''' Thrown when an object of type T cannot be read back from its saved form.
''' </summary>
Public Class LoadingException(Of T)
    Inherits Exception
End Class
End Namespace

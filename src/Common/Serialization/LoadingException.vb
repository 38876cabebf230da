Namespace Common.Serialization
''' <summary>
''' Thrown when an object of type T cannot be read back from its saved form.
''' </summary>
Public Class LoadingException(Of T)
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class
End Namespace

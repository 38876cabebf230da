' Stands in for the hidden string table behind Resources.getExceptionString(id): its strings stay
' undecoded, so every id gives String.Empty.
Namespace RingGeneration
    Friend Module Resources
        Friend Function getExceptionString(id As Integer) As String
            Return String.Empty
        End Function
    End Module
End Namespace

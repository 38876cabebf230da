' Turns an error code, given as any enum value, into display text.
Namespace Commands
    Public Interface IErrorCodeMessageFormatter

        Function GetErrorString(ByVal errorCode As System.Enum) As String

    End Interface
End Namespace

' Exposes a readable and writable string ID for identifying objects.
Namespace Common.Interfaces

    Public Interface IDentifiable

        Property ID() As String

    End Interface

End Namespace

' Exposes two read-only identities: an integer UniqueID and a string GUID.
Namespace Common.Core.Interfaces
    Public Interface IUnique

        ReadOnly Property UniqueID() As Integer

        ReadOnly Property GUID() As String

    End Interface
End Namespace

' Declares change tracking through IsDirty, Reset and Revert operations.
Namespace Common.Core.Interfaces

    Public Interface IDirty

        Sub Reset()
        Sub Revert()
        Function IsDirty() As Boolean

    End Interface

End Namespace

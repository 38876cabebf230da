' Lets callers set an object's integer unique identifier through a method.
Namespace Common.Core.Interfaces

    Public Interface IModifyUnique

        Sub SetUniqueID(ByVal value As Integer)

    End Interface

End Namespace

' Declares a typed deep copy that returns T rather than Object.
Namespace Common.Core.Interfaces
    Public Interface IDeepCloneable(Of T)

        Function DeepClone() As T

    End Interface

End Namespace

Namespace Serialization
    ''' <summary>
    ''' Type names that data packages are written under in JSON.
    ''' </summary>
    Public Module KeyNames
        Public Const FillStyle As String = "FillStyle"
        Public Const Mesh As String = "Mesh"
        Public Const PrimingRuleList As String = "PrimingRuleList"
        Public Const TrianglePointIndexSet As String = "TrianglePointIndexSet"
    End Module
End Namespace

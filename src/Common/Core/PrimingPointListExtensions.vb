' Sums per-point primer and detonator counts over any sequence of priming points; a null or empty
' sequence yields 0.
Namespace Common.Core
Public Module PrimingPointListExtensions

    <Runtime.CompilerServices.Extension()>
    Public Function CountPrimers(pp As IEnumerable(Of PrimingPoint)) As Integer
        ' Count enumerates the sequence, so the sequence is read twice.
        If pp Is Nothing OrElse pp.Count = 0 Then Return 0
        Return (From p In pp Select p.NumberOfPrimers()).Sum()
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function CountDetonators(pp As IEnumerable(Of PrimingPoint)) As Integer
        If pp Is Nothing OrElse pp.Count = 0 Then Return 0
        Return (From p In pp Select p.NumberOfDetonators()).Sum()
    End Function

End Module
End Namespace

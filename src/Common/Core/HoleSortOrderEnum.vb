' Defines integer codes 0 and 1 for ascending or descending hole sort order.
Namespace Common.Core
Public Module HoleSortOrderEnum
    Public Enum HoleSortOrderReference As Integer
        ascending = 0
        descending = 1
    End Enum

End Module
End Namespace

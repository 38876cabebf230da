' Plain settable properties hold a slot pattern's ID, description, boundary and holes for saving.
Namespace Common.Core
Public Class SlotPatternSaveClass
    Public Property ID As String
    Public Property Description As String
    Public Property boundary As PathFSaveClass
    Public Property Holes As List(Of SlotPatternHoleSaveClass)

End Class
End Namespace

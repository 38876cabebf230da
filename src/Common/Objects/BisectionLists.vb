' Bundles a left list, a right list and a center object, all set by the constructor and kept as
' settable properties.
Namespace Common.Objects
Public Class BisectionLists
    Public Property LeftSide As List(Of Object)
    Public Property RightSide As List(Of Object)
    Public Property Center As Object

    Public Sub New(ByVal left As List(Of Object), ByVal right As List(Of Object), ByVal center As Object)
        LeftSide = left
        RightSide = right
        Me.Center = center
    End Sub
End Class
End Namespace

' Stands in for the maker's iRing.Settings (outside code that cannot be had): product-wide
' switches the project reads.
Namespace Global.iRing.Settings

    Public NotInheritable Class Product
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Set while a model is imported.
        ''' </summary>
        Public Shared Property FireEventsAtModelImport As Boolean
    End Class

End Namespace

Namespace Common.ObjectStyles
    ''' <summary>
    ''' Switch read by ViewportStyle.Equals: while Invalidate is set, no style compares equal, so
    ''' every assignment counts as a change. Off until set.
    ''' </summary>
    Public NotInheritable Class PropertyContext
        Private Sub New()
        End Sub

        Public Shared Property Invalidate As Boolean
    End Class
End Namespace

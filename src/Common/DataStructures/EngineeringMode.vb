Namespace Common.DataStructures
    ''' <summary>
    ''' Engineering-mode switch, off until set. ExtendedBindingList's AddRange and RemoveRange act
    ''' only while it is on.
    ''' </summary>
    Public NotInheritable Class EngineeringMode
        Private Shared _value As Boolean

        Private Sub New()
        End Sub

        Public Shared Function GetValue() As Boolean
            Return _value
        End Function

        Public Shared Sub SetValue(ByVal value As Boolean)
            _value = value
        End Sub
    End Class
End Namespace

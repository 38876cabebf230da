' Records the outcome of a named check and renders it as text.
Namespace Common
    Public Class OperationResult
        Public Property Description As String
        Public Property Pass As Boolean
        Public Property Name As String
        ''' <summary>
        ''' Declared with Overloads rather than Overrides, so a call through an Object reference
        ''' gets the default ToString.
        ''' </summary>
        Public Overloads Function ToString() As String
            If Pass Then
                Return String.Format("{0}", Name)
            Else
                Return String.Format("{0} - {1}", Name, Description)
            End If
        End Function
    End Class
End Namespace

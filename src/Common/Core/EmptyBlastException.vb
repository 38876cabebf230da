Namespace Common.Core
''' <summary>
''' Thrown when a blast with no charges is asked for a result that needs charges.
''' </summary>
Public Class EmptyBlastException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
End Namespace

Namespace Common.Core
''' <summary>
''' Thrown when a blast with no charges is asked for a result that needs charges.
''' </summary>
Public Class EmptyBlastException
    Inherits Exception
End Class
End Namespace

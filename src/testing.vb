''' <summary>
''' Validates the license in the shared constructor before any shared member runs, and
''' ThrowAnException throws a three-level nested exception chain.
''' </summary>
<System.ComponentModel.LicenseProvider(GetType(UULicense))>
Public Class testing
    Private Sub New()
    End Sub
    Shared Sub New()
        System.ComponentModel.LicenseManager.Validate(GetType(testing))
    End Sub
    Public Shared Sub ThrowAnException()
        Throw New ArgumentNullException("null argument", New Exception("exception w/ inner", New ArgumentOutOfRangeException()))
    End Sub
End Class

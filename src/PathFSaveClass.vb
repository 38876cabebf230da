' Holds a list of points and checks the component license on first use of the type.
Imports System.ComponentModel

<LicenseProvider(GetType(ComponentLicenseProvider))>
Public Class PathFSaveClass
    Public Property Points As List(Of PointF)

    ''' <summary>
    ''' Runs once, before first use; a failed validation throws a LicenseException.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(PathFSaveClass))
    End Sub
End Class

Imports System.ComponentModel

''' <summary>
''' LicenseManager.Validate finds the licence provider through this attribute.
''' </summary>
<LicenseProvider(GetType(j.gg))> _
Public Module ProductInformation
    ''' <summary>
    ''' The version of the assembly to display on the splash screen and about box.
    ''' </summary>
    Public Const VERSION As String = "2023.2.7.0"
    ''' <summary>
    ''' Release date on the form YYYY-MM-DD.
    ''' </summary>
    Public Const ReleaseDate As String = "2023-03-08"
    ''' <summary>
    ''' Integer version to display on the splash screen and about box.
    ''' </summary>
    Public Const IntegerVersion As Integer = 84
    ''' <summary>
    ''' String version to display on the splash screen and about box.
    ''' </summary>
    Public Const ReleaseName As String = "2023.2"

    ''' <summary>
    ''' Constants are copied into calling code at compile time, so reading them never runs this
    ''' licence check.
    ''' </summary>
    Sub New()
        LicenseManager.Validate(GetType(ProductInformation))
    End Sub
End Module

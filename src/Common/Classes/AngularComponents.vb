Imports System.ComponentModel
Namespace Common.Classes
''' <summary>
''' Class used to describe a angular measurement with prefixs and postfix.
''' </summary>
<LicenseProvider(GetType(j.gg))> _
Public Class AngularComponents
    Public Property Angle As Double
    Public Property Prefix As String
    Public Property Postfix As String

    ''' <summary>
    ''' Runs once, before first use; a failed check leaves the type unusable afterwards.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(AngularComponents))
    End Sub
End Class
End Namespace

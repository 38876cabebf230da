' Signals that a stored version marker is zero or less, or is newer than the reader supports;
' CheckVersion throws it, and its constructors only forward to Exception.
Namespace Common.Serialization
<ComponentModel.LicenseProvider(GetType(CustomLicenseContext2))>
Public Class NotSupportedVersionException
    Inherits Exception

    Shared Sub New()
        ComponentModel.LicenseManager.Validate(GetType(NotSupportedVersionException))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class
End Namespace

Namespace Licensing.Exceptions

    ''' <summary>
    ''' A third-party licence could not be found or locked; the message says why.
    ''' </summary>
    Public Class LicenseException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class

End Namespace

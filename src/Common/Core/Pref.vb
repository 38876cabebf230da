Namespace Common.Core
    ''' <summary>
    ''' Program-wide calculation preferences.
    ''' </summary>
    Public NotInheritable Class Pref
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Set while figures are calculated on demand; view models then drop cached figures when
        ''' their source changes.
        ''' </summary>
        Public Shared Property DeferredCalculationInProgress As Boolean
    End Class
End Namespace

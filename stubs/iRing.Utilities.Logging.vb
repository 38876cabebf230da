' Stands in for the maker's iRing.Utilities.Logging (outside code that cannot be had): the default
' logger is Serilog's shared logger.
Namespace Global.iRing.Utilities.Logging

    Public NotInheritable Class LogManager
        Private Sub New()
        End Sub

        Public Shared Function GetDefaultContextLogger() As Serilog.ILogger
            Return Serilog.Log.Logger
        End Function
    End Class

End Namespace

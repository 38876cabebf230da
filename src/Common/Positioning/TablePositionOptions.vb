' Holds the timing positioning choices (priming point, toe and collar), each tagged with a
' localizable description key used for display.
Namespace Common.Positioning
    Public Module TablePositionOptions
#Region " TimingPositioning "
        Public Enum TimingPositioning
            <LocalizableDescription("str_Priming_Point")>
            PrimingPoint
            <LocalizableDescription("str_Toe")>
            Toe
            <LocalizableDescription("str_Collar")>
            Collar
        End Enum
#End Region

    End Module
End Namespace

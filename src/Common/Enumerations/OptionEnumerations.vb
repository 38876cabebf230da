Namespace Common.Enumerations
''' <summary>
''' Holds enumerations that represent different options
''' </summary>
Public Module OptionEnumerations
    ''' <summary>
    ''' Represents the yes = true no = false state
    ''' </summary>
    Public Enum YesNoOptions
        ''' <summary>
        ''' Yes is 0 and No is 1, so casting a value to Boolean does not give yes = true.
        ''' </summary>
        <LocalizableDescription("str_Yes")>
        Yes = 0
        <LocalizableDescription("str_No")>
        No = 1
    End Enum
End Module
End Namespace

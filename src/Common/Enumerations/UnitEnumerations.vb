Namespace Common.Enumerations
''' <summary>
''' Holds enumerations associated with geological unit values
''' </summary>
Public Module UnitEnumerations

    ''' <summary>
    ''' Determines the unit system to be used when displaying values/prompts etc.
    ''' </summary>
    Public Enum DisplayUnitType
        ''' <summary>
        ''' Values are implicit and follow declaration order, Project being 0, so inserting or
        ''' reordering members renumbers the ones after them.
        ''' </summary>
        <LocalizableDescription("str_Project")>
        Project
        <LocalizableDescription("str_Metric")>
        Metric
        <LocalizableDescription("str_Imperial")>
        Imperial
        <LocalizableDescription("str_Control_Specific")>
        ControlSpecific
    End Enum
End Module
End Namespace

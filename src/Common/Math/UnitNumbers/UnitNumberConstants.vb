Namespace Common.Math.UnitNumbers
''' <summary>
''' Prefixes and unit kinds of the UnitNumbers classes. A prefix value is its power of ten, and its
''' symbol is the first letter of its name (None prints nothing).
''' </summary>
Public Module UnitNumberConstants

    ''' <summary>
    ''' Multiplication sign between the parts of a unit string, as in N·m.
    ''' </summary>
    Public Const SEPARATOR As String = "·"

    ''' <summary>
    ''' Message key of a comparison between numbers whose units differ.
    ''' </summary>
    Public Const IsGreaterThanUnit As String = "IsGreaterThanUnit"

    Public Enum UnitPrefix
        Giga = 9
        Mega = 6
        kilo = 3
        hecto = 2
        None = 0
        deci = -1
        centi = -2
        milli = -3
        nano = -9
    End Enum

    Public Enum UnitType
        Length
        Mass
        Time
    End Enum

    Public Function GetCastorConversionException(ByVal fromUnit As Object, ByVal toUnit As Object, ByVal message As String) As InvalidCastException
        Return New InvalidCastException(String.Format("{0} -> {1}: {2}", fromUnit, toUnit, message))
    End Function

    Public Function GetBaseUnitCastorConversionException(ByVal fromUnit As AbstractBaseUnit, ByVal toUnit As AbstractBaseUnit, ByVal message As String) As InvalidCastException
        Return GetCastorConversionException(fromUnit, toUnit, message)
    End Function

End Module
End Namespace

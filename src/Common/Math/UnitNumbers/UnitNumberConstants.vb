Namespace Common.Math.UnitNumbers
''' <summary>
''' Prefixes and unit kinds of the UnitNumbers classes. A prefix value is its power of ten, and its
''' symbol is the first letter of its name (None prints nothing).
''' </summary>
Public Module UnitNumberConstants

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

    Public Function GetCastorConversionException(ByVal fromUnit As Unit, ByVal toUnit As Unit, ByVal message As String) As InvalidCastException
        Return New InvalidCastException(String.Format("{0} -> {1}: {2}", fromUnit, toUnit, message))
    End Function

    Public Function GetBaseUnitCastorConversionException(ByVal fromUnit As AbstractBaseUnit, ByVal toUnit As AbstractBaseUnit, ByVal message As String) As InvalidCastException
        Return New InvalidCastException(String.Format("{0} -> {1}: {2}", fromUnit, toUnit, message))
    End Function

End Module
End Namespace

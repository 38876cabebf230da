' Lists length units, metric then imperial, valued 0 to 7 in order.
Namespace Common.Math.UnitNumbers.Units
    Public Enum LenghtUnits

        milimeter
        centimeter
        meter
        kilometer

        inch
        foot
        mile
        yard

    End Enum
End Namespace

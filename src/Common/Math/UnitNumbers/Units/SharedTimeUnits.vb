' Declares three enums for base, velocity and acceleration time units, each listing the same five
' units in the same order, so equal positions share the values 0 to 4.
Namespace Common.Math.UnitNumbers.Units

    Public Enum TimeUnits_Base

        s 'by default
        ms
        min
        h
        dy

    End Enum

    Public Enum TimeUnits_Velocity

        s_n1
        ms_n1
        min_n1
        h_n1
        dy_n1

    End Enum

    Public Enum TimeUnits_Acceleration

        s_n2
        ms_n2
        min_n2
        h_n2
        dy_n2

    End Enum

End Namespace

' Lists energy units, joule multiples then calories, valued 0 to 5.
Namespace Common.Math.UnitNumbers.Units
    Public Enum Energy
        J
        kJ
        MJ
        GJ
        cal
        kcal
    End Enum
End Namespace

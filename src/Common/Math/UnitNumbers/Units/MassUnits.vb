' Lists eleven mass units; kg comes first, so it is 0 and the default.
Namespace Common.Math.UnitNumbers.Units


    Public Enum MassUnits

        kg
        g
        lb
        stone
        tonne
        ton
        ounce
        slug
        Mega_g
        Giga_g
        Terra_g

    End Enum

End Namespace

' Lists force units, newton multiples then poundForce, valued 0 to 3.
Namespace Common.Math.UnitNumbers.Units
    Public Enum Force
        N
        kN
        MN
        poundForce
    End Enum
End Namespace

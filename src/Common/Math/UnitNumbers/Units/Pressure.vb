' Lists pressure units, pascal multiples then psi, valued 0 to 3.
Namespace Common.Math.UnitNumbers.Units
    Public Enum Pressure
        pa
        MPa
        GPa
        psi
    End Enum
End Namespace

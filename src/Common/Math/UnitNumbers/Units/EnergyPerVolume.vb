' Holds one energy-per-volume unit, MJperM3, whose value is 0.
Namespace Common.Math.UnitNumbers.Units
    Public Enum EnergyPerVolume
        MJperM3
    End Enum
End Namespace

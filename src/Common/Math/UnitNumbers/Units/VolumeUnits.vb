' Lists volume units, metric then imperial, valued 0 to 7 in order.
Namespace Common.Math.UnitNumbers.Units
    Public Enum VolumeUnits

        cb_mm
        cb_cm
        cb_m
        cb_km

        cb_in
        cb_ft
        cb_mi
        cb_yd

    End Enum
End Namespace

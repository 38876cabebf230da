' Lists area units, metric then imperial, valued 0 to 7 in order.
Namespace Common.Math.UnitNumbers.Units
    Public Enum AreaUnits

        sq_mm
        sq_cm
        sq_m
        sq_km

        sq_in
        sq_ft
        sq_mi
        sq_yd

    End Enum
End Namespace

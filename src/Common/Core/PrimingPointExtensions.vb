' Extension helpers for a single priming point. They convert between a detonator delay number and
' PrimeTime, which is kept in seconds while the detonator works in milliseconds. They turn
' relativePosition into distances from the charge collar, hole collar and hole toe, and into a
' world point on the charge polyline. They also clamp positions, clone points through JSON and
' build display ids ranked by position within the charge.
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Geometry
Namespace Common.Core
Public Module PrimingPointExtensions

#Region "DataPackages"

    <Runtime.CompilerServices.Extension()>
    Public Function GetDataPackage(pp As PrimingPoint) As ZaltaLor.Serialization.PrimingPointDP
        Return ZaltaLor.Serialization.PrimingPointDP.GetDataPackage(pp)
    End Function

#End Region

#Region "Delay - Number"

    <Runtime.CompilerServices.Extension()>
    Public Function GetDelayNumber(pp As PrimingPoint) As Double

        ' With no detonator there is no delay table, so NaN is returned.
        If pp Is Nothing OrElse pp.Detonator Is Nothing Then Return Double.NaN

        Return pp.Detonator.GetDelayNumberFromDelayTime(Units.Time.Convert(pp.PrimeTime, Units.Time.unit.second, Units.Time.unit.millisecond))

    End Function

    <Runtime.CompilerServices.Extension()>
    Public Sub UpdateDelayNumber(pp As PrimingPoint, ByVal delay_number As Double)

        If pp Is Nothing OrElse pp.Detonator Is Nothing Then Return

        Dim delay_s = Units.Time.Convert(
            pp.Detonator.GetDelayFromDelayNumber(delay_number),
            Units.Time.unit.millisecond,
            Units.Time.unit.second)

        ' A real delay number the detonator cannot map leaves PrimeTime untouched; a NaN input
        ' still writes through.
        If Double.IsNaN(delay_s) AndAlso Not Double.IsNaN(delay_number) Then Return

        pp.PrimeTime = delay_s

    End Sub

    <Runtime.CompilerServices.Extension()>
    Public Function Clone(pp As PrimingPoint, Optional parent As Charge = Nothing) As PrimingPoint

        ' Deep copy by JSON round-trip; the copy is then attached to parent, or detached when none
        ' is given.
        Dim pp_res_o = PrimingPointFactory.JSONClone(pp)
        pp_res_o.Charge = parent
        Return pp_res_o

    End Function

#End Region

#Region "Positions"

    <Runtime.CompilerServices.Extension()>
    Public Function CalculateWorldPosition(pp As PrimingPoint) As Math.Geometry.Point3
        If pp Is Nothing _
            OrElse pp.Charge Is Nothing OrElse pp.Charge.chargePolyline Is Nothing Then Return Nothing

        Dim rel_pos = pp.CalculateComponentRelativeToChargeCollar()
        Return pp.Charge.chargePolyline.GetPointOnPolyline(rel_pos)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function CalculateComponentRelativeToChargeCollar(pp As PrimingPoint) As Double

        ' Throws rather than returning NaN, so callers such as
        ' CalculateComponentRelativeToHoleCollar inherit this check.
        If pp Is Nothing OrElse pp.Charge Is Nothing OrElse pp.Charge.chargePolyline Is Nothing Then Throw New Exception(My.str_Internal_exc)

        ' relativePosition is measured from the far end of the polyline. Example: length 10,
        ' relativePosition 3 gives 7.
        Return pp.Charge.chargePolyline.Length - pp.relativePosition
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function CalculateComponentRelativeToHoleCollar(pp As PrimingPoint) As Double
        Dim pp_pos_s_c = pp.CalculateComponentRelativeToChargeCollar()
        ' Example: 7 from the charge collar plus From 2 gives 9.
        Return pp_pos_s_c + pp.Charge.From
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function CalculationComponentRelativeToHoleToe(pp As PrimingPoint) As Double
        Dim pp_pos_s_c = pp.relativePosition
        ' No null checks here. Example: hole length 20, To 12, relativePosition 3 gives 11.
        Return pp_pos_s_c + (pp.Charge.Hole.length - pp.Charge.To)
    End Function

#End Region

    <Runtime.CompilerServices.Extension()>
    Public Function GetId(pp As PrimingPoint, Optional includeChargeId As Boolean = True, Optional includeHoleId As Boolean = True) As String
        If pp Is Nothing _
            OrElse pp.Charge Is Nothing OrElse pp.Charge.Hole Is Nothing Then Return SR.str_Priming_Point
        Dim charge_id As String = If(includeChargeId, String.Format("{0}", pp.Charge.GetId(False)), String.Empty)
        Dim hole_id As String = If(includeHoleId, String.Format("{0}", pp.Charge.Hole.GetId()), String.Empty)
        ' 1-based rank by descending relativePosition; a point missing from its charge's list gets
        ' 0.
        Dim idx_pp As Integer = (From pp_i As PrimingPoint In pp.Charge.primingPoints
            Order By pp_i.relativePosition Descending Select pp_i).ToList().IndexOf(pp) + 1
        ' Excluded ids become empty strings, but the separators stay.
        Return String.Format("{0} - {1} {2} #{3}", hole_id, charge_id, SR.str_Priming_Point, idx_pp)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetRelativePositionOnTheCharge(pp As PrimingPoint, relativePosition As Double) As Double
        If pp Is Nothing Then Return Double.NaN

        Dim ch = pp.Charge?.Hole()
        ' Needs a hole even though only the charge length is used for clamping.
        If ch Is Nothing Then Return Double.NaN

        ' Example: charge length 4 clamps 5 to 4 and -1 to 0.
        Return System.Math.Min(System.Math.Max(relativePosition, 0), pp.Charge.length)

    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetRelativePositionFromDistanceToHoleCollar(pp As PrimingPoint, distance As Double) As Double

        Dim ch = pp?.Charge?.Hole()
        If ch Is Nothing Then Return Double.NaN

        Dim length = pp.Charge.From + pp.Charge.length
        ' Not clamped. Example: From 2, length 4, distance 3 gives 3.
        Dim radial_pos = length - distance

        Return radial_pos
    End Function
End Module
End Namespace

' Extension methods on Charge that answer questions about a charge in its hole and blast: whether
' it is in a blast, its priming-point delays and their text forms, where its collar and toe may
' move, its timing, and its explosive amounts. Positions are depths along the hole, with From
' nearer the collar and To nearer the toe. The range helpers look at sibling charges in
' c.Hole.Charges, and the TryGetValid methods clamp a proposed value to those ranges. Delay
' helpers read each priming point's PrimeTime as seconds and convert to milliseconds for display.
Imports System.Runtime.CompilerServices
Imports iRing.Utilities
Imports iRing.Utilities.Strings
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Extensions
Imports ZaltaLor.Serialization

Namespace Common.Core
Public Module ChargeExtensions

  <Extension()>
  Public Function isInBlast(c As Charge, blast_id As Integer, Optional require_priming_points As Boolean = True) As Boolean
    If c Is Nothing OrElse c.BlastId <> blast_id Then Return False
    If require_priming_points AndAlso blast_id <> -1 Then
      If c.primerCount <= 0 Then Return False
      Return c.detonatorCount > 0
    Else
      Return True
    End If
  End Function

  <Extension()>
  Public Function isInBlast(c As Charge) As Boolean
    Return c IsNot Nothing AndAlso c.BlastId <> -1
  End Function

  <Extension()>
  Public Function CanDelayBeChanged(charge As Charge, blast_id As Integer) As Boolean
    Dim not_existing = charge Is Nothing
    If not_existing Then Return False
    If charge.BlastId = -1 Then Return True
    Return charge.BlastId = blast_id
  End Function


  <Extension()>
  Public Function GetPrimerDelayList(c As Charge) As List(Of Double)
    If c Is Nothing OrElse c.primingPoints Is Nothing OrElse c.primingPoints.Count = 0 Then Return New List(Of Double)
    Return c.primingPoints.Select(Function(pp) pp.PrimeTime).ToList
  End Function

  <Extension()>
  Public Function GetPrimerDelayListInMillisecond(c As Charge) As List(Of Double)
    If c Is Nothing OrElse c.primingPoints Is Nothing OrElse c.primingPoints.Count = 0 Then Return New List(Of Double)
    Dim ds As List(Of Double) = GetPrimerDelayList(c)
    Dim toMs As New List(Of Double)
    ds.ToList.ForEach(Sub(delay) toMs.Add(Time.Convert(delay, Time.unit.second, Time.unit.millisecond)))
    Return toMs
  End Function

  <Extension()>
  Public Function GetValidChargeToeRange(c As Charge, minimum_charge_length As Double, Optional min_distance_between_charge_and_hole_toe As Double = 0, Optional min_distance_between_charges As Double = 0d) As Tuple(Of Double, Double)
    If c Is Nothing OrElse c.Hole Is Nothing Then Return Nothing
    Dim min_toe As Double = c.From + minimum_charge_length
    Dim max_toe As Double = min_toe
    ' The query is deferred, so Count and Min each enumerate the hole's charges again.
    Dim other_charges_below = (From other In c.Hole.Charges Where other IsNot c AndAlso other.From > c.From)
    If other_charges_below Is Nothing OrElse other_charges_below.Count = 0 Then
      max_toe = c.Hole.length - min_distance_between_charge_and_hole_toe
    Else
      max_toe = other_charges_below.Min(Function(other) other.From) - min_distance_between_charges
    End If
    If max_toe < min_toe Then Return Nothing
    Return New Tuple(Of Double, Double)(min_toe, max_toe)
  End Function

  <Extension()>
  Public Function GetValidChargeCollarRange(c As Charge, minimum_charge_length As Double, Optional min_distance_between_charge_and_hole_collar As Double = 0, Optional min_distance_between_charges As Double = 0d) As Tuple(Of Double, Double)
    If c Is Nothing OrElse c.Hole Is Nothing Then Return Nothing
    Dim min_toe As Double = Double.NaN
    Dim max_toe As Double = c.To - minimum_charge_length
    Dim other_charges_above = (From other In c.Hole.Charges Where other IsNot c AndAlso other.To < c.To)
    If other_charges_above Is Nothing OrElse other_charges_above.Count = 0 Then
      min_toe = min_distance_between_charge_and_hole_collar
    Else
      min_toe = other_charges_above.Max(Function(other) other.To) + min_distance_between_charges
    End If
    If max_toe < min_toe Then Return Nothing
    Return New Tuple(Of Double, Double)(min_toe, max_toe)
  End Function

  <Extension()>
  Public Function TryGetValidCollar(charge As Charge, newCollar As Double, ByRef validCollar As Double, Optional minimumChargeLength As Double = 0.001, Optional minDistanceBetweenChargeAndHoleCollar As Double = 0, Optional minDistanceBetweenCharges As Double = 0, Optional tolerance As Double = 0.00001) As Boolean
    If charge Is Nothing OrElse charge.Hole Is Nothing Then
      validCollar = Double.NaN
      Return False
    End If
    Dim r = GetValidChargeCollarRange(charge, minimumChargeLength, minDistanceBetweenChargeAndHoleCollar, minDistanceBetweenCharges)
    If r Is Nothing Then
      validCollar = Double.NaN
      Return False
    End If
    If newCollar < r.Item1 AndAlso System.Math.Abs(newCollar - r.Item1) > tolerance Then
      validCollar = r.Item1
      Return False
    End If
    If newCollar > r.Item2 AndAlso System.Math.Abs(r.Item2 - newCollar) > tolerance Then
      validCollar = r.Item2
      Return False
    End If
    validCollar = newCollar
    Return True
  End Function

  <Extension()>
  Public Function TryGetValidToe(charge As Charge, newToe As Double, ByRef validToe As Double, Optional minimum_charge_length As Double = 0.001, Optional min_distance_between_charge_and_hole_collar As Double = 0, Optional min_distance_between_charges As Double = 0) As Boolean
    If charge Is Nothing OrElse charge.Hole Is Nothing Then
      validToe = Double.NaN
      Return False
    End If
    Dim r = GetValidChargeToeRange(charge, minimum_charge_length, min_distance_between_charge_and_hole_collar, min_distance_between_charges)
    If r Is Nothing Then
      validToe = Double.NaN
      Return False
    End If
    If newToe < r.Item1 Then
      validToe = r.Item1
      Return False
    End If
    If newToe > r.Item2 Then
      validToe = r.Item2
      Return False
    End If
    validToe = newToe
    Return True
  End Function

  <Extension()>
  Public Function GetDataPackage(c As Charge) As ChargeDP
    Return ChargeDP.GetDataPackage(c)
  End Function


  <Extension()>
  Public Function Clone(c As Charge, Optional parent As Hole = Nothing) As Charge
    Dim nc As Charge = ChargeFactory.JSONClone(c)
    nc.Hole = parent
    Return nc
  End Function

  <Extension()>
  Public Function GetChargeDetonator(c As Charge) As Detonator
    If c Is Nothing OrElse c.primingPoints.Count = 0 Then Return Nothing
    Dim det As Detonator = c.primingPoints.First.Detonator
    For Each pp In c.primingPoints
      If pp Is c.primingPoints.First Then Continue For
      If Object.Equals(det, pp.Detonator) Then Continue For
      Return Nothing
    Next
    Return det
  End Function

  <Extension()>
  Public Function GetIndexFromHoleToeToHoleCollar(c As Charge) As Integer
    Dim cc As ChargeCollection = Nothing
    If c IsNot Nothing Then
      Dim h As Hole = c.Hole
      If h IsNot Nothing Then
        cc = h.Charges
      End If
    End If
    If cc Is Nothing OrElse Not c.Hole.Charges.Contains(c) Then Return -1
    Return (From charge As Charge In c.Hole.Charges Order By charge.From Descending).ToList.IndexOf(c)
  End Function

  <Extension()>
  Public Function GetId(c As Charge, Optional includeHoleId As Boolean = True) As String
    If c Is Nothing OrElse c.Hole Is Nothing OrElse c.Hole.Charges Is Nothing Then Return SR.str_Charge
    Dim holestr As String = If(includeHoleId, $"{c.Hole.GetId()}-", String.Empty)
    Dim index As Integer = GetIndexFromHoleToeToHoleCollar(c) + 1 ' not zero-indexed
    Return $"{holestr}{SR.str_Charge} {index}"
  End Function

  <Extension()>
  Public Function startTime(c As Charge) As Double
    If c Is Nothing Then Return Double.NaN
    If c.primingPoints Is Nothing OrElse c.primingPoints.Count = 0 Then Return Double.NaN
    Dim first_time As Double = Double.PositiveInfinity
    For Each pp As PrimingPoint In c.primingPoints
      If pp.PrimeTime < first_time Then first_time = pp.PrimeTime
    Next
    Return first_time
  End Function

  <Extension()>
  Public Function duration(c As Charge) As Double
    If c Is Nothing OrElse c.primingPoints Is Nothing OrElse c.primingPoints.Count = 0 Then Return 0
    Dim length As Double = System.Math.Max(c.primingPoints(0).relativePosition, c.length - c.primingPoints(0).relativePosition)
    Dim vod_in_ms As Double = length / c.VOD
    Return vod_in_ms
  End Function

  <Extension()>
  Public Function endTime(c As Charge) As Double
    If c.primingPoints.Count = 0 Then
      Return Double.PositiveInfinity
    End If
    Return c.primingPoints(0).PrimeTime + duration(c)
  End Function

  <Extension()>
  Public Function HasNoDelays(c As Charge) As Boolean
    If c Is Nothing OrElse c.primingPoints Is Nothing OrElse c.primingPoints.Count = 0 Then Return True
    Return (From pp As PrimingPoint In c.primingPoints Where Double.IsNaN(pp.PrimeTime)).Count = c.primingPoints.Count
  End Function

  <Extension()>
  Public Function GetPrimerDelayNumberList(c As Charge) As List(Of Double)
    If c Is Nothing Then Return New List(Of Double)
    Return c.primingPoints.Select(Function(pp) GetDelayNumber(pp)).ToList
  End Function

  <Extension()>
  Public Function GetDelayTimesString(c As Charge, unique As Boolean, delimiter As Char) As String
    Dim n As IEnumerable(Of Double) = If(unique, GetPrimerDelayList(c).Distinct(New iRing.Utilities.EqualityComparers.DoubleEqualityComparer(0.0001)), GetPrimerDelayList(c))
    Dim ms_list As IEnumerable(Of Double) = n.Select(Function(s) Time.Convert(s, Time.unit.second, Time.unit.millisecond))
    Dim ms_list_to_csv As IEnumerable(Of String) = ms_list.Select(Function(d) If(Double.IsNaN(d), String.Empty, d.ToString))
    Return ms_list_to_csv.ToCsvString(delimiter)
  End Function

  <Extension()>
  Public Function GetDelayNumbersString(c As Charge, unique As Boolean, delimiter As Char) As String
    Dim n As IEnumerable(Of Double) = If(unique, GetPrimerDelayNumberList(c).Distinct(New iRing.Utilities.EqualityComparers.DoubleEqualityComparer(0.0001)), GetPrimerDelayNumberList(c))
    Dim strs As IEnumerable(Of String) = (From d As Double In n Select d.FormatDecimal(0, False))
    Return strs.ToCsvString(delimiter)
  End Function

  <Extension()>
  Public Function CalculateMass(c As Charge) As Double
    If c Is Nothing OrElse c.Explosive Is Nothing Then Return Double.NaN
    Return CalculateVolume(c) * c.Explosive.LoadedDensity * 1000 ' kg
  End Function

  <Extension()>
  Public Function CalculateMassRelativeToAnfo(c As Charge) As Double
    If c Is Nothing OrElse c.Explosive Is Nothing Then Return Double.NaN
    Return CalculateMass(c) * c.Explosive.WeightStrength
  End Function

  <Extension()>
  Public Function CalculateVolume(c As Charge) As Double
    If c Is Nothing Then Return Double.NaN
    Return System.Math.PI * c.Radius ^ 2 * c.length ' m3
  End Function

  <Extension()>
  Public Function CalculateLinearChargeConcentration(c As Charge) As Double
    If c Is Nothing OrElse c.Explosive Is Nothing Then Return Double.NaN
    Return System.Math.PI * c.Radius ^ 2 * c.Explosive.LoadedDensity * 1000 ' kg/m
  End Function

  <Extension()>
  Public Function CalculateVOD(c As Charge) As Double
    If c Is Nothing OrElse c.Explosive Is Nothing Then Return Double.NaN
    Return c.Explosive.GetVOD(c.Radius * 2000) ' m/s
  End Function

End Module
End Namespace

' Extension functions that summarize a sequence of charges: detonator and primer IDs, diameters,
' primer delays, masses, bulk energy, lengths and counts, plus checks for missing primers and for
' delays that may be changed or cleared. Most of them return an empty collection, zero or False
' when the sequence is Nothing or empty. Several read the priming points of each charge and
' flatten them across charges. The comparer class orders charges by ascending From value and
' builds a sorted copy of a hole's charges.
Imports System.Runtime.CompilerServices
Imports iRing.Utilities.EqualityComparers

Namespace Common.Core
Public Module ChargeListExtensions
    <Extension()>
    Public Function GetUniqueDetonatorNames(charges As IEnumerable(Of Charge)) As HashSet(Of String)
        ' Count on an IEnumerable may walk the whole sequence once before the loop walks it again.
        If (charges Is Nothing OrElse charges.Count = 0) Then
            Return New HashSet(Of String)
        End If

        Dim hashset As New HashSet(Of String)
        For Each c As Charge In charges
            For Each pp As PrimingPoint In c.primingPoints
                ' A single priming point without a detonator makes the whole result Nothing rather
                ' than a partial set, so callers must tell Nothing apart from the empty set
                ' returned for no charges.
                If pp.Detonator Is Nothing Then Return Nothing
                ' Add ignores duplicates, so priming points sharing one detonator ID give a single
                ' entry.
                hashset.Add(pp.Detonator.ID)
            Next
        Next

        Return hashset
    End Function

    <Extension()>
    Public Function ContainsEmptyPrimers(charges As IEnumerable(Of Charge)) As Boolean
        If charges Is Nothing OrElse Not charges.Any Then Return False
        ' Flattens every priming point of every charge; a charge with no priming points adds
        ' nothing and so cannot make the result True.
        Dim primers = charges.SelectMany(Function(c) c.primingPoints.Select(Function(pp) pp.Primer))
        Return primers.Where(Function(p) p Is Nothing).Any
    End Function

    <Extension()>
    Public Function GetUniquePrimerNames(charges As IEnumerable(Of Charge)) As HashSet(Of String)
        If (charges Is Nothing OrElse charges.Count = 0) Then
            Return New HashSet(Of String)
        End If

        Dim hashset As New HashSet(Of String)
        For Each c As Charge In charges
            For Each pp As PrimingPoint In c.primingPoints
                ' As with detonators, one priming point without a primer turns the whole result
                ' into Nothing.
                If pp.Primer Is Nothing Then Return Nothing
                hashset.Add(pp.Primer.ID)
            Next
        Next

        Return hashset
    End Function

    <Extension()>
    Public Function GetChargeDiameters(charges As List(Of Charge)) As List(Of Double)
        If charges Is Nothing Then Return New List(Of Double)

        ' Radius is in meters (the energy calculation below converts it from meters), so times
        ' 2000 gives the diameter in millimeters, e.g. 0.0445 m becomes 89 mm. The comparer built
        ' with 0.0001 decides which diameters count as duplicates, and Distinct keeps the first of
        ' each in charge order.
        Return charges.Select(Function(c) c.Radius * 2000).Distinct(New iRing.Utilities.EqualityComparers.DoubleEqualityComparer(0.0001)).ToList
    End Function

#Region "Primer Delay"
    <Extension()>
    Public Function GetPrimerDelayList(charges As IEnumerable(Of Charge)) As List(Of Double)
        If (charges Is Nothing OrElse charges.Count = 0) Then
            Return New List(Of Double)
        End If
        ' One delay per priming point, duplicates kept, ordered by charge and then by priming
        ' point.
        Dim primer_delays = charges.SelectMany(Function(c) c.primingPoints.Select(Function(pp) pp.PrimeTime))
        If primer_delays Is Nothing Then Return New List(Of Double)
        Return primer_delays.ToList
    End Function
    <Extension()>
    Public Function GetPrimerDelayListInMillisecond(charges As IEnumerable(Of Charge)) As List(Of Double)
        If (charges Is Nothing OrElse charges.Count = 0) Then
            Return New List(Of Double)
        End If

        Dim primer_delays = charges.GetPrimerDelayList
        Dim result As New List(Of Double)
        ' Delays are read as seconds, so 0.025 becomes 25.
        primer_delays.ToList.ForEach(Sub(delay) result.Add(Common.Math.Units.Time.Convert(delay, Common.Math.Units.Time.unit.second, Common.Math.Units.Time.unit.millisecond)))
        Return result
    End Function

#End Region

    ''' <summary>
    ''' Gets the lowest charge that is closest to the toe of the hole
    ''' </summary>
    ''' <param name="charges"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function GetClosestToeCharge(charges As IEnumerable(Of Charge)) As Charge
        If charges Is Nothing OrElse charges.Count = 0 Then Return Nothing
        ' Keeps whichever charge has the larger From; because the test is strict, on equal From
        ' the later charge wins. Example: From values 2, 5, 5 return the second charge at 5.
        Dim closestToe = charges.Aggregate(Function(c1, c2) IIf(c1.From > c2.From, c1, c2))
        Return closestToe
    End Function

    <Extension()>
    Public Function CalculateMassByExplosive(charges As IEnumerable(Of Charge)) As Dictionary(Of Explosive, Double)
        Dim result As New Dictionary(Of Explosive, Double)
        If charges Is Nothing Then Return result

        For Each charge As Charge In charges
            If charge Is Nothing OrElse charge.Explosive Is Nothing Then
                Continue For
            End If

            ' Charges are grouped by the Explosive key's own equality; Nothing charges and charges
            ' without an explosive are skipped above, so they add no mass.
            If Not result.ContainsKey(charge.Explosive) Then
                result.Add(charge.Explosive, charge.mass)
            Else
                result(charge.Explosive) += charge.mass
            End If
        Next

        Return result
    End Function

    <Extension>
    Public Function CalculateMassOfExplosives(charges As IEnumerable(Of Charge)) As Double
        If (charges Is Nothing OrElse charges.Count = 0) Then
            Return 0.0
        End If

        Return charges.Select(Function(c) c.mass).Sum
    End Function

    <Extension>
    Public Function CalculateMassOfExplosivesRelativeToAnfo(charges As IEnumerable(Of Charge)) As Double
        If (charges Is Nothing OrElse charges.Count = 0) Then
            Return 0.0
        End If

        Return charges.Select(Function(c) c.massRelativeToAnfo).Sum
    End Function

    <Extension>
    Public Function CalculateBulkInternalEnergyOfExplosives(charges As IEnumerable(Of Charge)) As Double
        If (charges Is Nothing OrElse charges.Count = 0) Then
            Return 0.0
        End If

        ' GetVOD receives the radius converted from meters to millimeters, its result feeds
        ' CalculateBulkInternalEnergy, and that is scaled by the charge volume; charges without an
        ' explosive add 0.
        Return charges.Select(Function(c) If(c.Explosive Is Nothing, 0.0, c.volume * c.Explosive.CalculateBulkInternalEnergy(c.Explosive.GetVOD(Common.Math.Units.Length.Convert(c.Radius, Common.Math.Units.Length.Unit.Meters, Common.Math.Units.Length.Unit.Millimeters))))).Sum
    End Function

    ''' <summary>
    ''' Calculates the total length of the charges in meters.
    ''' </summary>
    ''' <param name="charges"></param>
    ''' <returns></returns>
    <Extension>
    Public Function CalculateTotalChargeLength(charges As IEnumerable(Of Charge)) As Double
        If charges Is Nothing OrElse charges.Count = 0 Then Return 0
        ' Adds each charge's own length with no check for overlapping intervals.
        Dim totalChargeLength = charges.Sum(Function(c) c.length)
        Return totalChargeLength
    End Function

    <Extension>
    Public Function GetPrimerCount(ByVal charges As IEnumerable(Of Charge)) As Integer
        If charges Is Nothing OrElse charges.Count = 0 Then Return 0
        ' Uses each charge's stored primerCount rather than counting its priming points.
        Return charges.Select(Function(c) c.primerCount).Sum
    End Function

    <Extension>
    Public Function GetDetonatorCount(ByVal charges As IEnumerable(Of Charge)) As Integer
        If charges Is Nothing OrElse charges.Count = 0 Then Return 0
        Return charges.Select(Function(c) c.detonatorCount).Sum
    End Function

    <Extension()>
    Public Function ContainsChargesWhoseDelayCanBeChanged(charges As IEnumerable(Of Charge), blast_id As Integer) As Boolean
        If charges Is Nothing OrElse charges.Count = 0 Then Return False
        ' blast_id is passed unchanged to each charge's check, and Any stops at the first charge
        ' that passes.
        Return charges.Where(Function(c) c.CanDelayBeChanged(blast_id)).Any
    End Function

    <Extension>
    Public Function ContainsChargesWhoseDelayCanBeCleared(charges As IEnumerable(Of Charge), blast_id As Integer) As Boolean
        If charges Is Nothing OrElse charges.Count = 0 Then Return False
        ' Keeps only charges whose own GetPrimerDelayList has at least one entry, then applies the
        ' same changeable-delay test to them.
        Dim filteredCharges = charges.Where(Function(c) c.GetPrimerDelayList.Any)
        Return filteredCharges.ContainsChargesWhoseDelayCanBeChanged(blast_id)
    End Function

End Module


''' <summary>
''' Sort by position in hole so first charge is at the top and last charge close to the toe of the hole
''' </summary>
Public Class ChargePositionComparer
    Implements IComparer(Of Charge)
    Public Function Compare(c1 As Charge, c2 As Charge) As Integer Implements IComparer(Of Charge).Compare
        ' Ascending From; equal From returns 0, and List.Sort is not stable, so such charges may
        ' swap order.
        Return c1.From.CompareTo(c2.From)
    End Function

    Public Shared Function GetHoleSortedCharges(h As Hole, Optional reverse As Boolean = False) As List(Of Charge)
        If h Is Nothing OrElse h.Charges Is Nothing OrElse h.Charges.Count = 0 Then Return New List(Of Charge)
        ' Sorting a new list leaves the order of h.Charges itself untouched.
        Dim list As New List(Of Charge)(h.Charges.ToList)
        list.Sort(New ChargePositionComparer)
        ' Reversing gives descending From, so the charge with the largest From comes first.
        If reverse Then list.Reverse()
        Return list
    End Function
End Class
End Namespace

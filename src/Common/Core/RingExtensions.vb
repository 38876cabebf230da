' Extension functions on Ring that total drilled length, charge length, explosive mass and
' stemming volume, find particular holes by index, collect hole lists and build a text summary of
' charges. Most functions first check for a null ring or null Holes and return a neutral value (0,
' -1, an empty list or Nothing). They then either loop over ring.Holes directly or hand the hole
' collection to an extension method of the same name. Slot holes are kept apart from the ring's
' own holes and are counted only where a function reads ring.Slot. In the index-returning
' functions, -1 means no hole was found and -2 means the pick came from the slot.
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
Public Module RingExtensions


#Region "HoleSpacing"
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateTotalChargeLength(ring As Ring) As Double

        ' A null ring or null Holes gives 0, otherwise the collection's own
        ' CalculateTotalChargeLength does the summing; slot holes are not included.
        If ring Is Nothing OrElse ring.Holes Is Nothing Then Return 0

        Return ring.Holes.CalculateTotalChargeLength

    End Function

    ''' <summary>
    ''' Sums up the length drilled in each ring hole that is part of 
    ''' the ring access (not slot)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateLengthDrilledInHoles(ring As Ring) As Double
        ' Reads only ring.Holes, so slot holes are left out; a null or empty collection yields 0.
        If ring Is Nothing OrElse ring.Holes Is Nothing OrElse ring.Holes.Count = 0 Then Return 0
        Return ring.Holes.CalculateLengthDrilled
    End Function

    ''' <summary>
    ''' Gets the total length drilled in the slot. If a slot does not exist
    ''' or there are no slot holes then 0 is returned.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateLengthDrilledInSlot(ring As Ring) As Double

        ' Each link in the chain is checked in turn, so a missing slot or empty slot gives 0
        ' rather than an exception.
        If ring Is Nothing OrElse ring.Slot Is Nothing OrElse ring.Slot.Holes Is Nothing OrElse ring.Slot.Holes.Count = 0 Then
            Return 0
        End If

        'Get lenght drilled for the slot
        Return ring.Slot.Holes.Select(Function(h) h.length).Sum

    End Function

    ''' <summary>
    ''' Sums up the length drilled in each hole that has been drilled in a ring, 
    ''' including all access holes and the slot holes
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateTotalLengthDrilled(ring As Ring) As Double

        If ring Is Nothing Then Return 0

        ' Both parts guard their own nulls, so a ring without a slot returns just the access-hole
        ' length; e.g. 120 in holes plus 30 in the slot gives 150.
        Return ring.CalculateLengthDrilledInHoles + ring.CalculateLengthDrilledInSlot

    End Function

    ''' <summary>
    ''' Sums up the mass of explosives of each charge in each hole in the ring.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateMassOfExplosives(ring As Ring) As Double

        If ring Is Nothing Then Return 0

        ' Only the ring's own holes are summed, not slot holes; ring.Holes and each hole's Charges
        ' must be non-null, and with no charges Sum returns 0.
        Return ring.Holes.
            SelectMany(Function(h) h.Charges.Select(Function(c) c.mass)).
            Sum

    End Function

    ''' <summary>
    ''' Gets the centroid of the hole collars for a ring
    ''' </summary>
    ''' <returns>If a ring has no holes null is returned</returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateCollarCentroid(ring As Ring) As Point3

        ' Callers must handle Nothing when there are no holes, unlike the numeric functions that
        ' return 0.
        If ring Is Nothing OrElse ring.Holes Is Nothing OrElse ring.Holes.Count = 0 Then Return Nothing

        'Each point is weighted equally by the number of holes in the ring
        Dim ringHoleCollars As New List(Of Point3)
        ' Slot hole collars are not included; each collar counts once in the Centroid extension.
        For Each h As Hole In ring.Holes
            ringHoleCollars.Add(h.Collar)
        Next

        Return ringHoleCollars.Centroid

    End Function

    ''' <summary>
    ''' Gets the total stemming Volume in the ring
    ''' </summary>
    ''' <param name="ring"></param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateStemmingVolume(ring As Ring) As Double
        ' Stemming is taken as the part of each hole not covered by charges, summed over the
        ' ring's own holes.
        If ring Is Nothing OrElse ring.Holes Is Nothing OrElse ring.Holes.Count = 0 Then Return 0

        Dim stemmingVolume As Double = 0
        For Each hole As Hole In ring.Holes
            Dim chargeLength As Double = 0
            For Each charge As Charge In hole.Charges
                chargeLength += charge.length
            Next
            ' E.g. a 10 long hole with charges of 3 and 4 leaves 3 of stemming; with radius 0.05
            ' that adds PI*0.0025*3, about 0.0236. No clamp is applied, so charges longer than the
            ' hole give a negative contribution.
            Dim stemmingLength As Double = hole.length - chargeLength
            stemmingVolume += System.Math.PI * (hole.Radius ^ 2) * stemmingLength
        Next

        Return stemmingVolume
    End Function

#End Region

#Region "CalculateNormalAndBasisVectors"
    ''' <summary>
    ''' Creates an orthonormal basis for the ring. Throws an exception
    ''' if the ring or its plane is null.
    ''' </summary>
    ''' <param name="r"></param>
    ''' <returns>Tuple containing the basis vectors in (X,Y,Z) order.</returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function CalculateOrthoNormalBasis(ByVal r As Ring) As BasisVectors
        ' Unlike the other functions, this one throws instead of returning a neutral value,
        ' because a basis cannot be built without the plane.
        If r Is Nothing Then Throw New Exception("Ring is null. Cannot create basis.")
        If r.plane Is Nothing Then Throw New Exception("Ring is not oriented. Orient ring before calculating basis vector.")

        Return r.plane.CalculateOrthoNormalBasis

    End Function




#End Region

#Region "Holes"


    <Runtime.CompilerServices.Extension()> _
    Public Function GetLongestHoleIndex(ring As Ring, Optional include_slot As Boolean = False, Optional include_uncharged_holes As Boolean = True) As Integer

        ' -1 means no qualifying hole; -2 means a slot hole was longest, and the slot hole's own
        ' position is not reported.
        Dim holeIndex As Integer = -1
        If ring Is Nothing Then Return holeIndex

        Dim h As Integer
        Dim holeLength As Double = 0.0
        ' ring.Holes must be non-null here; with an empty collection holeCount is -1 and the loop
        ' does not run.
        Dim holeCount As Integer = ring.Holes.Count - 1

        For h = 0 To holeCount

            ' Strictly greater, so ties keep the earlier index and zero-length holes are never
            ' chosen, since the running length starts at 0.
            If ring.Holes(h).length > holeLength Then
                ' The uncharged test comes after the length test, so a skipped uncharged hole does
                ' not raise holeLength.
                If Not include_uncharged_holes Then
                    If ring.Holes(h).Charges Is Nothing OrElse ring.Holes(h).Charges.Count = 0 Then
                        Continue For
                    End If
                End If
                holeLength = ring.Holes(h).length
                holeIndex = h
            End If

        Next

        ' Slot holes must beat the longest ring hole found so far; e.g. ring holes of 12 and 15
        ' with a slot hole of 18 give -2, but a slot hole of 15 leaves index 1.
        If ring.Slot IsNot Nothing AndAlso ring.Slot.Holes.Count > 0 AndAlso include_slot Then

            Dim slotHoleCount As Integer = ring.Slot.Holes.Count - 1

            For t = 0 To slotHoleCount

                Dim slotHole As Hole = ring.Slot.Holes(t)
                If slotHole.length > holeLength Then
                    If Not include_uncharged_holes Then
                        If slotHole.Charges Is Nothing OrElse slotHole.Charges.Count = 0 Then
                            Continue For
                        End If
                    End If
                    holeLength = slotHole.length
                    holeIndex = -2
                End If

            Next

        End If

        Return holeIndex

    End Function


    <Runtime.CompilerServices.Extension()> _
    Public Function GetMiddleHoleNumericallyIndex(ring As Ring, Optional include_slot As Boolean = False) As Integer

        If ring Is Nothing OrElse ring.Holes Is Nothing Then Return -1

        ' Middle of the zero-based list rounded away from zero: 4 holes gives 1.5 then 2, 5 holes
        ' gives 2, and 0 holes gives -0.5 then -1.
        If Not include_slot OrElse ring.Slot Is Nothing OrElse ring.Slot.Holes Is Nothing Then
            Dim middle As Double = (ring.Holes.Count - 1) / 2
            Return CInt(System.Math.Round(middle, MidpointRounding.AwayFromZero))
        End If

        ' The slot counts as one extra position; e.g. 5 holes plus a slot gives count 6 and mid 3.
        Dim count As Double = ring.holes.Count
        If include_slot AndAlso Not ring.slot Is Nothing Then count += 1
        Dim mid As Integer = CInt(System.Math.Round(count / 2, MidpointRounding.AwayFromZero))
        ' If the slot's index equals that middle position, the slot itself is reported as the
        ' middle with -2.
        If Not ring.slot Is Nothing AndAlso mid = ring.slot.index Then
            If include_slot Then Return -2
        End If
        ' Otherwise Count/2 is rounded, not (Count-1)/2 as above; e.g. 5 holes gives 3 here but 2
        ' in the no-slot branch.
        Return CInt(System.Math.Round(ring.Holes.Count / 2, MidpointRounding.AwayFromZero))

    End Function

    <Runtime.CompilerServices.Extension()> _
    Public Function GetLongestBreakThroughHoleIndex(ring As Ring, Optional include_slot As Boolean = False) As Integer

        If ring Is Nothing OrElse (ring.Holes Is Nothing AndAlso ring.slot Is Nothing) Then Return -1

        Dim output As Integer = -1
        Dim longest_hole_length As Double = 0.0

        If ring.Holes.Count > 0 Then
            Dim hole_count As Integer = ring.holes.Count - 1

            For h = 0 To hole_count
                ' Only holes flagged Breakthrough qualify, and a strictly longer length is needed,
                ' so the first of equal-length holes wins.
                If ring.Holes(h).Length > longest_hole_length AndAlso ring.Holes(h).Breakthrough Then
                    longest_hole_length = ring.holes(h).Length
                    output = h
                End If
            Next
        End If

        ' A qualifying slot hole longer than every ring breakthrough hole replaces the result with
        ' -2.
        If include_slot AndAlso Not ring.slot Is Nothing AndAlso ring.slot.Holes.Count > 0 Then
            Dim slot_hole_count As Integer = ring.slot.Holes.Count - 1
            For h = 0 To slot_hole_count
                If ring.Slot.holes(h).length > longest_hole_length AndAlso ring.Slot.Holes(h).Breakthrough Then
                    longest_hole_length = ring.slot.Holes(h).Length
                    output = -2
                End If
            Next
        End If

        Return output

    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetRingAndSlotHoles(r As Ring) As List(Of Hole)

        If r Is Nothing OrElse r.Holes Is Nothing Then Return New List(Of Hole)

        ' A new list is built so that adding slot holes leaves ring.Holes unchanged; the Hole
        ' objects themselves are shared. Ring holes come first, then slot holes.
        Dim holes As New List(Of Hole)(r.Holes)
        If r.slot IsNot Nothing AndAlso r.slot.Holes IsNot Nothing Then
            holes.AddRange(r.slot.Holes)
        End If

        Return holes

    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetHolesWithNoCharge(ring As Ring) As List(Of Hole)
        Dim holes As New List(Of Hole)
        ' Expects ring, ring.Holes and each hole's Charges to be non-null; only the ring's own
        ' holes are checked.
        If ring.Holes.Count = 0 Then Return holes

        For Each h As Hole In ring.Holes
            If h.Charges.Count = 0 Then
                holes.Add(h)
            End If
        Next
        Return holes

    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetHolesWithMissingPrimers(ring As Ring) As List(Of Hole)
        Dim holes As New List(Of Hole)
        If ring.Holes.Count = 0 Then Return holes

        ' A hole is added once for every charge with no primers, so a hole with two unprimed
        ' charges appears twice in the result.
        For Each hole In ring.Holes
            For Each Charge In hole.Charges
                If Charge.primerCount = 0 Then
                    holes.Add(hole)
                End If
            Next
        Next
        Return holes
    End Function

#End Region

#Region "Charges"

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetRingInfo(ring As Ring) As String
        ' Two-level tally: explosive, then charge radius, then a tuple of (charge count, total
        ' mass). Grouping depends on how Explosive compares as a dictionary key.
        Dim rargestomers As New Dictionary(Of ZaltaLor.Common.Core.Explosive, Dictionary(Of Double, Tuple(Of Integer, Double)))
        Dim Output As String
        For Each Hole As Hole In ring.Holes
            For Each Charge As Charge In Hole.Charges
                Dim Radius As Dictionary(Of Double, Tuple(Of Integer, Double)) = Nothing
                If rargestomers.ContainsKey(Charge.Explosive) Then
                    Radius = rargestomers(Charge.Explosive)
                Else
                    Radius = New Dictionary(Of Double, Tuple(Of Integer, Double))
                    rargestomers.Add(Charge.Explosive, Radius)
                End If

                Dim item As Tuple(Of Integer, Double) = Nothing
                If Not Radius.ContainsKey(Charge.Radius) Then
                    item = New Tuple(Of Integer, Double)(0, 0.0)
                Else
                    item = Radius(Charge.Radius)
                End If

                ' Tuples are immutable, so a new one replaces the entry; e.g. (2, 10.0) plus a 4.5
                ' charge becomes (3, 14.5).
                Radius(Charge.Radius) = New Tuple(Of Integer, Double)(item.Item1 + 1, item.Item2 + Charge.mass)


            Next
        Next


        Output = String.Empty
        For Each emx In rargestomers.Keys
            Output += emx.ToString()
            Dim radiusTotals As Dictionary(Of Double, Tuple(Of Integer, Double)) = rargestomers(emx)
            For Each radiu As Double In radiusTotals.Keys


                Dim values As Tuple(Of Integer, Double) = radiusTotals(radiu)
                ' Radius is multiplied by 2000 and labelled mm, so a radius of 0.0255 prints as
                ' 51. Each explosive's text is followed directly by its radius lines, each ending
                ' with a tab and a newline.
                Output += String.Format("Fogall. {0}mm ""{1}"", {2} u.; {3}kg{4}{5}", (radiu * 2000).ToString(), vbTab, values.Item1.ToString(), values.Item2.ToString("0.00"), vbTab, Environment.NewLine)
            Next
        Next

        Return Output
    End Function

#End Region

#Region "Survey"
    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetSurveyedHoleCount(ring As Ring) As Integer
        If ring Is Nothing OrElse ring.Holes Is Nothing Then Return 0
        ' Counts only the ring's own holes, through the collection's GetSurveyedHoleCount.
        Return ring.Holes.GetSurveyedHoleCount
    End Function

#End Region

#Region "Detonator"

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetDetonatorCount(ring As Ring) As Integer
        If ring Is Nothing OrElse ring.Holes Is Nothing Then Return 0
        ' Delegates to the hole collection; slot holes are not counted.
        Return ring.Holes.GetDetonatorCount
    End Function

#End Region

#Region "Primer"
    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetPrimerCount(ring As Ring) As Integer
        If ring Is Nothing OrElse ring.Holes Is Nothing Then Return 0
        ' Same pattern as above: ring holes only, with 0 for a null ring or null Holes.
        Return ring.holes.GetPrimerCount
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetPrimingPoints(ring As Ring, includeSlot As Boolean) As List(Of PrimingPoint)
        If ring Is Nothing OrElse ring.Holes Is Nothing Then Return New List(Of PrimingPoint)
        ' The list from the ring holes is appended to directly when the slot is included.
        Dim list As List(Of PrimingPoint) = ring.Holes.GetPrimingPoints

        If includeSlot AndAlso ring?.Slot IsNot Nothing Then
            ' ring.Slot.Holes must be non-null here; slot priming points follow the ring-hole
            ' points.
            list.AddRange(ring.Slot.Holes.GetPrimingPoints)
        End If

        Return list
    End Function
#End Region

#Region "Charges"

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetChargeCount(ring As Ring) As Integer
        If ring Is Nothing OrElse ring.Holes Is Nothing Then Return 0
        Return ring.holes.GetChargeCount
    End Function


    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetPivotCount(ring As Ring) As Integer
        ' Counts pivot points, not holes; a null collection gives 0.
        If ring Is Nothing OrElse ring.PivotPoints Is Nothing Then Return 0
        Return ring.PivotPoints.Count
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetHoleCount(ring As Ring) As Integer
        If ring Is Nothing OrElse ring.Holes Is Nothing Then Return 0
        Return ring.Holes.Count
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetBreakthroughCount(ring As Ring) As Integer
        If ring Is Nothing OrElse ring.Holes Is Nothing Then Return 0
        ' Delegates to the collection's GetBreakthroughCount over the ring's own holes.
        Return ring.Holes.GetBreakthroughCount
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ContainsLockedHoles(ring As Ring) As Boolean
        ' Expects ring and ring.Holes to be non-null; returns True on the first locked hole, and
        ' slot holes are not checked.
        For Each hole As Hole In ring.Holes
            If hole.IsLocked Then
                Return True
            End If
        Next

        ' Any entry in UnDrilledHoles also counts as locked content, even if no hole is flagged
        ' IsLocked.
        If ring.UnDrilledHoles IsNot Nothing Then
            If ring.UnDrilledHoles.Count > 0 Then
                Return True
            End If
        End If

        Return False
    End Function

#End Region

    <System.Runtime.CompilerServices.Extension()> _
    Public Sub ClearHoleLoadingParameters(r As Ring)

        ' Only the ring's own holes are cleared; slot holes keep their loading parameters.
        If r Is Nothing OrElse r.Holes Is Nothing Then Exit Sub

        For Each hole As Hole In r.Holes
            ' Null entries in the collection are skipped rather than raising an exception.
            If hole IsNot Nothing Then hole.LoadingParameters = Nothing
        Next

    End Sub

End Module
End Namespace

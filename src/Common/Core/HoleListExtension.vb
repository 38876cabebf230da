Imports System.Runtime.CompilerServices
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Extensions

Namespace Common.Core
Public Module HoleListExtension
#Region "SortHoleByPosition"
    ''' <summary>
    ''' Sorts holes based on some reference vector and ring_plane but places slot on either end of the list based on the angle between
    ''' the reference vector and the plane normal.  If reference vector is pointing in the same direction as the normal then the sorted list will have the slot at the
    ''' end, otherwise it will have the slot at the beginning.  The maximum angle around the slot between two holes will be less than 
    ''' 180 degree but the angle between two adjacent holes may be more than 180 degrees if consecutive holes are more than 180 degrees apart.
    ''' </summary>
    ''' <param name="holes"></param>
    ''' <param name="ring_plane"></param>
    ''' <param name="reference_vector"></param>
    ''' <param name="slot"></param>
    ''' <returns></returns>
    <Extension>
    Public Function SortHolesByPosition(ByVal holes As IEnumerable(Of Hole), ByVal ring_plane As CoordinatePlane3, ByVal reference_vector As Vector3, ByVal slot As Slot) As List(Of Hole)
        If ring_plane Is Nothing Then Throw New Exception("Expecting a non-null coordinate system")
        If reference_vector Is Nothing Then Throw New Exception("Expecting a non-null reference vector")

        ' The slot sits at the end when reference_vector points within 90 degrees of the plane's
        ' vVector, and at the start otherwise.
        Dim reference_angle = Vector3.angleBetween(ring_plane.vVector, reference_vector)
        If reference_angle < System.Math.PI / 2 Then
            Return SortHolesByPosition(holes, ring_plane, reference_vector, HoleSortOrderEnum.HoleSortOrderReference.ascending, slot)
        Else
            Return SortHolesByPosition(holes, ring_plane, reference_vector, HoleSortOrderEnum.HoleSortOrderReference.descending, slot)
        End If
    End Function

    ''' <summary>
    ''' Sorts holes based on some reference vector and ring_plane.
    ''' The maximum angle around the slot between two holes will be less than 180 degree but the angle between two adjacent holes may be more than 180 degrees if consecutive holes are more than 180 degrees apart.
    ''' </summary>
    ''' <param name="holes"></param>
    ''' <param name="ring_plane"></param>
    ''' <param name="reference_vector"></param>
    ''' <param name="slot"></param>
    ''' <returns></returns>
    <Extension>
    Public Function SortHolesByPosition(ByVal holes As IEnumerable(Of Hole), ByVal ring_plane As CoordinatePlane3, ByVal reference_vector As Vector3, ByVal sort_order As HoleSortOrderEnum.HoleSortOrderReference, ByRef slot As Slot) As List(Of Hole)
        ' An empty or null input returns Nothing, not an empty list. A null plane or vector also
        ' returns Nothing here, while the overload above throws. Count enumerates holes once
        ' before the loop enumerates them again.
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return Nothing
        ElseIf ring_plane Is Nothing Then
            Return Nothing
        ElseIf reference_vector Is Nothing Then
            Return Nothing
        End If

        ' Each entry holds (toe angle, collar angle, hole or slot). The slot is stored as Object
        ' so it can be sorted in the same list as the holes.
        Dim sorted_list As New List(Of Tuple(Of Double, Double, Object))
        Dim ps = ring_plane.origin

        For Each h In holes
            Dim toe_angle = h.GetSortingAngle(ring_plane, reference_vector, HoleExtensions.AngleWith.Toe)
            Dim collar_angle = h.GetSortingAngle(ring_plane, reference_vector, HoleExtensions.AngleWith.Collar)
            sorted_list.Add(Tuple.Create(toe_angle, collar_angle, DirectCast(h, Object)))
        Next

        If slot IsNot Nothing AndAlso slot.Holes IsNot Nothing AndAlso slot.Holes.Count > 0 Then
            ' The slot uses one averaged angle for both keys, measured from the ring_plane origin,
            ' so it sorts among the holes by that angle alone.
            Dim slot_angle = slot.CalculateAverageSlotHoleAngle(ps, reference_vector)
            sorted_list.Add(Tuple.Create(slot_angle, slot_angle, DirectCast(slot, Object)))
        End If

        ' Multiplying by -1 reverses the numeric order. For ascending, collar angles 10, 40, 25
        ' come out as 40, 25, 10.
        Dim direction As Integer = 1
        If sort_order = HoleSortOrderEnum.HoleSortOrderReference.ascending Then
            direction = -1
        End If

        ' NOTE - due to advantage being given to the hole collar angle when both collar and toe angle are the same, it's best to draw from the high collar -> low collar -> high toe -> low toe -> origin of ring_plane.  
        '        This explains the reason for the descending sorting order
        Dim sorted = From p In sorted_list
                     Order By p.Item2 * direction, p.Item1 * direction

        Dim items As New List(Of Hole)
        For Each item In sorted
            Dim hole = TryCast(item.Item3, Hole)
            If hole IsNot Nothing Then
                items.Add(hole)
            End If

            ' The slot is never added to the result. Its position is kept only through Index.
            Dim the_slot = TryCast(item.Item3, Slot)
            If the_slot IsNot Nothing Then
                ' Index is the number of holes placed before the slot. With holes A and B ahead of
                ' it, Index is 2. It is 0 when the slot is first, and equal to the hole count when
                ' last. This writes to the caller's slot object.
                the_slot.Index = items.Count
            End If
        Next

        Return items
    End Function
#End Region

#Region "Get Information About Holes"
    <Extension>
    Public Function GetHoleWithLowestDelay(ByVal holes As IEnumerable(Of Hole)) As Hole
        ' Priming points with a NaN or infinite PrimeTime are left out, so they can never be
        ' chosen as lowest.
        Dim primingPoints As List(Of PrimingPoint) = holes?.GetPrimingPoints.Where(Function(x) Not x.PrimeTime.IsNanOrInfinity).ToList

        If primingPoints Is Nothing OrElse Not primingPoints.Any Then
            Return Nothing
        Else

            ' OrderBy is stable, so when prime times tie, the first priming point in hole and
            ' charge order wins.
            Dim result = primingPoints.OrderBy(Function(x) x.PrimeTime).FirstOrDefault

            ' Returns Nothing if the chosen priming point has no charge, or its charge has no
            ' hole.
            Return result?.Charge?.Hole
        End If
    End Function

    ''' <summary>
    ''' Calculates the total charge length of the collection of holes passed in by the caller.
    ''' </summary>
    ''' <returns></returns>
    <Extension>
    Public Function CalculateTotalChargeLength(ByVal holes As IEnumerable(Of Hole)) As Double
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return 0.0
        End If

        ' Each charge length is counted once, summed across all holes.
        Return holes.SelectMany(Function(h) h.Charges.Select(Function(c) c.length)).Sum
    End Function

    ''' <summary>
    ''' Calculates the total length drilled of the collection of holes passed in by the caller.
    ''' </summary>
    ''' <returns></returns>
    <Extension>
    Public Function CalculateLengthDrilled(ByVal holes As IEnumerable(Of Hole)) As Double
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return 0.0
        End If

        Return holes.Select(Function(h) h.length).Sum
    End Function

    ''' <summary>
    ''' Calculates the total mass of explosives of the collection of holes passed in by the caller.
    ''' </summary>
    ''' <returns></returns>
    <Extension>
    Public Function CalculateMassOfExplosives(ByVal holes As IEnumerable(Of Hole)) As Double
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return 0.0
        End If

        Return holes.Select(Function(h) h.Charges.CalculateMassOfExplosives).Sum
    End Function

    ''' <summary>
    ''' Gets centroid of the collars of one or more holes.  If only one hole is provided then that hole's
    ''' collar will be returned.
    ''' </summary>
    ''' <returns></returns>
    <Extension>
    Public Function CalculateCollarCentroid(ByVal holes As IEnumerable(Of Hole)) As Point3
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return Nothing
        End If

        Dim points As New List(Of Point3)
        For Each h In holes
            points.Add(h.Collar)
        Next

        Return points.Centroid
    End Function

    ''' <summary>
    ''' Calculates the amount of stemming to be placed in all the holes contained
    ''' in the holes passed in (in cubic meters)
    ''' </summary>
    ''' <param name="holes">The holes to be computed</param>
    ''' <returns>New stemming volume for the hole</returns>
    <Extension>
    Public Function CalculateStemmingVolume(ByVal holes As IEnumerable(Of Hole)) As Double
        If holes Is Nothing OrElse holes.Count() = 0 Then
            Return 0.0
        End If

        Dim stemming_total As Double = 0

        For Each h In holes
            Dim charge_sum As Double = 0
            For Each c In h.Charges
                charge_sum += c.length
            Next

            ' Stemming length is the hole length minus its charge lengths. If the charges add up
            ' to more than the hole length, this term is negative and lowers the total.
            Dim stemming_amount = h.length - charge_sum
            ' This is a cylinder volume, pi times r squared times length. For radius 0.05, length
            ' 10 and charges 7, it gives pi * 0.0025 * 3, about 0.0236.
            stemming_total += (System.Math.PI) * ((h.Radius) ^ 2) * (stemming_amount)
        Next

        Return stemming_total
    End Function


    <Extension>
    Public Function GetUniqueDetonatorNames(ByVal holes As IEnumerable(Of Hole)) As HashSet(Of String)
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return New HashSet(Of String)
        End If

        Dim detonator_names As New HashSet(Of String)

        For Each h In holes
            Dim names = h.Charges.GetUniqueDetonatorNames
            ' If any one hole yields Nothing, the whole result is Nothing and names gathered so
            ' far are dropped. Empty input gives an empty set instead.
            If names Is Nothing Then
                Return Nothing
            End If
            detonator_names.UnionWith(names)
        Next

        Return detonator_names
    End Function

    <Extension>
    Public Function GetUniquePrimerNames(ByVal holes As IEnumerable(Of Hole)) As HashSet(Of String)
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return New HashSet(Of String)
        End If

        Dim primer_names As New HashSet(Of String)

        For Each h In holes
            Dim names = h.Charges.GetUniquePrimerNames
            ' As with detonators, a single Nothing from one hole makes the whole result Nothing.
            If names Is Nothing Then
                Return Nothing
            End If

            primer_names.UnionWith(names)
        Next

        Return primer_names
    End Function

    <Extension>
    Public Function GetSurveyedHoleCount(ByVal holes As IEnumerable(Of Hole)) As Integer
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return 0
        End If

        Return holes.Where(Function(h) h.IsSurveyed).Count
    End Function

    <Extension>
    Public Function GetDetonatorCount(ByVal holes As IEnumerable(Of Hole)) As Integer
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return 0
        End If

        Return holes.Select(Function(p) p.Charges.GetDetonatorCount).Sum
    End Function

    <Extension>
    Public Function GetPrimerCount(ByVal holes As IEnumerable(Of Hole)) As Integer
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return 0
        End If

        Return holes.Select(Function(p) p.Charges.GetPrimerCount).Sum
    End Function

    <Extension>
    Public Function GetChargeCount(ByVal holes As IEnumerable(Of Hole)) As Integer
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return 0
        End If

        Return holes.Select(Function(p) p.Charges.Count).Sum
    End Function

    <Extension>
    Public Function GetBreakthroughCount(ByVal holes As IEnumerable(Of Hole)) As Integer
        If holes Is Nothing OrElse holes.Count = 0 Then
            Return 0
        End If

        Return holes.Where(Function(p) p.Breakthrough).Count
    End Function

    <Extension>
    Public Function ContainsPrimingPointsWhoseDelayCanBeChanged(ByVal priming_points As IEnumerable(Of PrimingPoint)) As Boolean
        If priming_points Is Nothing OrElse priming_points.Count = 0 Then
            Return False
        End If

        ' The null-conditional skips null entries. The result is True if at least one priming
        ' point has a charge.
        Return priming_points.Where(Function(pp) pp?.Charge IsNot Nothing).Any
    End Function

    <Extension>
    Public Function ContainsPrimingPointsWhoseDelayCanBeCleared(ByVal priming_points As IEnumerable(Of PrimingPoint)) As Boolean
        If priming_points Is Nothing OrElse priming_points.Count = 0 Then
            Return False
        Else
            ' Only NaN prime times are filtered out here. Infinite prime times still count as
            ' clearable.
            Return priming_points.Where(Function(pp) pp IsNot Nothing AndAlso Not Double.IsNaN(pp.PrimeTime)).ContainsPrimingPointsWhoseDelayCanBeChanged
        End If
    End Function
#End Region

#Region "Get Related Objects"
    <Extension>
    Public Function GetPrimingPoints(holes As IEnumerable(Of Hole)) As List(Of PrimingPoint)
        If holes Is Nothing Then
            Return New List(Of PrimingPoint)
        Else
            Return holes.SelectMany(Function(h) h.Charges.SelectMany(Function(c) c.primingPoints)).ToList
        End If
    End Function


    <Extension>
    Public Function GetHolesThatDontHavePrimingPoints(holes As IEnumerable(Of Hole), priming_points As IEnumerable(Of PrimingPoint)) As List(Of Hole)
        ' If either argument is Nothing, the result is an empty list.
        If holes Is Nothing OrElse priming_points Is Nothing Then
            Return New List(Of Hole)
        Else
            ' This list collects holes for which none of their priming points appear in
            ' priming_points. Holes with no priming points at all are included too.
            Dim holes_with_priming_points As New List(Of Hole)
            For Each h In holes
                Dim hole_priming_points = h.GetPrimingPoints
                Dim found_priming_point = False
                For Each hp In hole_priming_points
                    ' If the primer is not in the list of primers then the hole
                    ' priming point list has a primer that we cannot change
                    If Not priming_points.Contains(hp) Then
                        Continue For
                    Else
                        found_priming_point = True
                    End If
                Next

                If Not found_priming_point Then
                    holes_with_priming_points.Add(h)
                End If
            Next

            Return holes_with_priming_points
        End If
    End Function
#End Region

End Module
End Namespace

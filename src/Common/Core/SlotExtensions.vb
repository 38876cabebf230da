Imports ZaltaLor.Common.Math.Geometry
Namespace Common.Core


    ''' <summary>
    ''' Contains extension methods for slot objects
    ''' </summary>
    ''' <remarks></remarks>
Public Module SlotExtensions

    ''' <summary>
    ''' Calculates the rotation of a holes tangency line about the rings vector, where the vector is the cross product
    ''' between the ring plane's normal vector and the slots normal vector
    ''' </summary>
    ''' <param name="slot"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>  _
Public Function CalculateRingPlaneRotation(slot As Slot) As Double
        If slot Is Nothing OrElse slot.Ring Is Nothing Then Return Double.NaN
        ' The result has the same [0, 2*Pi] range as CalculateRotation.
        Return SlotExtensions.CalculateRotation(slot, slot.Ring.plane)
    End Function

    ''' <summary>
    ''' Calculates the rotation of a holes tangency line about a normal plane
    ''' </summary>
    ''' <param name="slot"></param>
    ''' <param name="plane">The plane to compute the rotation with respect to</param>
    ''' <returns></returns>
    ''' <remarks>Returns a value between 0 and Tau radians</remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function CalculateRotation(ByVal slot As Slot, ByVal plane As Plane3) As Double
        If slot Is Nothing OrElse plane Is Nothing OrElse slot.Coordinates Is Nothing Then Return Double.NaN

        ' define a perpendicular unit vector to the normal
        Dim n_up As Vector3 = Vector3.Up.crossProduct(plane.normal).norm
        ' n_up is horizontal and n_in completes an in-plane basis with it. When the plane normal
        ' is vertical, Up x normal is zero and the basis is degenerate.
        Dim n_in As Vector3 = plane.normal.crossProduct(n_up).norm

        ' project the negated slot normal onto the plane
        Dim normal As Vector3 = plane.project(-1 * slot.Coordinates.normal)

        ' Atan2 gives a value in [-Pi, Pi], so adding Pi keeps the result in [0, 2*Pi]. A
        ' projected normal along n_in gives Atan2(0, -1) + Pi = 2*Pi, along -n_in gives Pi, and
        ' along n_up gives 3*Pi/2.
        Return System.Math.Atan2(normal.dotProduct(n_up), -normal.dotProduct(n_in)) + System.Math.PI
    End Function

    ''' <summary>
    ''' Calculates the average angle that holes in a slot are drilled at, measured from a reference vector
    ''' </summary>
    ''' <param name="slot"></param>
    ''' <param name="reference_point"></param>
    ''' <param name="reference_vector"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function CalculateAverageSlotHoleAngle(ByVal slot As Slot, ByVal reference_point As Point3, ByVal reference_vector As Vector3) As Double
        ' A null slot, ring or hole list throws, while an empty hole list returns NaN below.
        If slot Is Nothing OrElse slot.Ring Is Nothing OrElse slot.Holes Is Nothing Then Throw New Exception("Cannot calculate the average hole angle for a slot when it does not have holes or is does not belong to a ring")

        If slot.Holes.Count = 0 Then Return Double.NaN

        Dim toe As Point3 = SlotExtensions.GetAverageToeCoordinate(slot)
        ' GetAverageToeCoordinate returns Nothing for a slot without holes.
        If toe Is Nothing Then Return Double.NaN
        Dim drill_vector As Vector3 = (toe - reference_point).norm

        Dim plane As New CoordinatePlane3(reference_point, slot.Ring.plane.normal.azimuth - System.Math.PI, 0, 0)

        Dim azimuth As Double = Vector3.SignedAngle(reference_vector, drill_vector, plane.normal)

        ' Angles above Pi are shifted by -2*Pi, so 3*Pi/2 becomes -Pi/2. Drill directions on
        ' either side of reference_vector then differ in sign.
        If azimuth > System.Math.PI Then azimuth -= 2 * System.Math.PI

        Return azimuth
    End Function

    ''' <summary>
    ''' Calculate the slot tilt and rotate the result to reside on Half-Pi,Pi,or 2*Pi (down, toward the back of the slot, up,away from the back of the slot)
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function CalculateSlotTilt(ByVal s As Slot, ByVal plane As Plane3) As Double
        ' s, s.Coordinates and plane must be non-null, since none of them are checked here.
        Dim reference, direction, target As Vector3

        reference = plane.GetFacingVector()
        target = -1 * s.Coordinates.normal

        direction = reference.crossProduct(Vector3.Up).norm
        ' A |cos| above 0.99999 means target lies within about 0.26 degrees of direction. Removing
        ' that component would leave a near-zero vector with no usable tilt.
        If System.Math.Abs(target.norm.dotProduct(direction)) > 0.99999 Then Return Double.NaN

        ' Removing the direction component leaves target in the plane spanned by reference and Up.
        target = (target - (target.dotProduct(direction) * direction))
        target = target.norm
        ' Straight down (-Up) gives Atan2(0, 1) + Pi = Pi, and straight up gives 2*Pi. Along
        ' reference it gives 3*Pi/2, and along -reference it gives Pi/2.
        Return System.Math.Atan2(target.dotProduct(reference), -target.dotProduct(Vector3.Up)) + System.Math.PI
    End Function

    ''' <summary>
    ''' Calculates the total length drilled for a slot
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function CalculateLengthDrilled(ByVal s As Slot) As Double
        Dim err As Boolean = s Is Nothing
        If err Then Return Double.NaN

        Return HoleListExtension.CalculateLengthDrilled(s.Holes)
    End Function

    ''' <summary>
    ''' Calculates the total length drilled and reamed for a slot
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function CalculateLengthDrilledReamed(ByVal s As Slot, ByVal pattern As Core.SlotPattern) As Double
        Dim result As Double
        Dim error_occurred As Boolean = (s Is Nothing OrElse pattern Is Nothing)
        If error_occurred Then Return Double.NaN

        result = 0
        For Each h In s.Holes
            error_occurred = (h Is Nothing)
            ' Null entries in the hole list are skipped and do not count as an error.
            If error_occurred Then Continue For
            Dim patt_hole As SlotPatternHole = s.GetSlotPatternHole(h, pattern)
            error_occurred = (patt_hole Is Nothing)
            ' One hole without a matching pattern hole makes the whole total NaN rather than a
            ' partial sum.
            If error_occurred Then Return Double.NaN

            result += patt_hole.GetDrilledLength(h)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Calculates the mass of explosives for the slot
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function CalculateMassOfExplosives(ByVal s As Slot) As Double
        Dim error_occurred As Boolean = s Is Nothing
        If error_occurred Then
            Return Double.NaN
        End If

        Return HoleListExtension.CalculateMassOfExplosives(s.Holes)
    End Function

    ''' <summary>
    ''' Calculates the minimum toe spacing between two holes. If the hole is not a member of the slot, then NaN is returned
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="hole"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Function CalculateToeSpacing(ByVal s As Slot, ByVal hole As Hole) As Double
        Dim error_occurred As Boolean = (s Is Nothing OrElse hole Is Nothing OrElse Not s.Holes.Contains(hole))
        If error_occurred Then Return Double.NaN

        Dim min_spacing As Double = Double.PositiveInfinity
        ' The loop also visits the given hole itself.
        For Each h In s.Holes
            min_spacing = System.Math.Min(HoleExtensions.CalculateToeSpacing(h, hole), min_spacing)
        Next
        Return min_spacing
    End Function

    ''' <summary>
    ''' Calculates the minimum collar spacing between two holes. If the hole is not a member of the slot, then NaN is returned
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="hole"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function CalculateCollarSpacing(ByVal s As Slot, ByVal hole As Hole) As Double
        Dim error_occurred As Boolean = If(s Is Nothing, True, False)
        If error_occurred Then Return Double.NaN

        error_occurred = If(hole Is Nothing OrElse s.Holes.Contains(hole) = False, True, False)
        If error_occurred Then Return Double.NaN

        Dim min_spacing As Double = Double.PositiveInfinity
        For Each h In s.Holes
            min_spacing = System.Math.Min(HoleExtensions.CalculateCollarSpacing(h, hole), min_spacing)
        Next
        Return min_spacing
    End Function

    ''' <summary>
    ''' Calculates the average toe coordinate for the slot
    ''' </summary>
    ''' <param name="slot"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function GetAverageToeCoordinate(ByVal slot As Slot) As Point3
        Dim toes As List(Of Point3)

        Dim error_occurred As Boolean = (slot Is Nothing)
        If error_occurred Then Throw New Exception("Cannot find the average toe for the slot since it is null")

        ' An empty slot returns Nothing instead of throwing, so callers must check the result.
        error_occurred = (slot.Holes.Count = 0)
        If error_occurred Then Return Nothing

        toes = slot.Holes.Select(Function(h) h.Toe).ToList()

        Return Point3ListExtensions.Centroid(toes)
    End Function

    ''' <summary>
    ''' Calculates the average collar coordinate for a slot
    ''' </summary>
    ''' <param name="slot"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function GetAverageCollarCoordinate(ByVal slot As Slot) As Point3
        Dim collars As List(Of Point3)
        Dim error_occurred As Boolean = (slot Is Nothing)
        If error_occurred Then Throw New Exception("Cannot find the average collar for the slot since it is null")

        error_occurred = (slot.Holes.Count = 0)
        If error_occurred Then Return Nothing

        collars = slot.Holes.Select(Function(h) h.Collar).ToList()

        Return Point3ListExtensions.Centroid(collars)
    End Function

    ''' <summary>
    ''' Returns the minimum slot toe point for a slot. If the slot has no holes, then the slot origin is used instead.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function GetToePosition(ByVal s As Slot) As Point3
        Dim result As Point3
        Dim xz_transform(,) As Double
        Dim min_y As Double = Double.PositiveInfinity
        Dim error_occurred As Boolean = s Is Nothing
        If error_occurred Then Throw New ArgumentException("s cannot be null")
        result = Nothing

        ' The slot's local frame is used throughout. The result is the point on the local y axis
        ' at the lowest local toe y, mapped back to world coordinates, rather than any hole's toe.
        xz_transform = s.Coordinates.getXZTransform
        'Only consider the slot origin as the toe position if the slot does not have holes
        If s.Holes.Count = 0 Then result = s.Coordinates.origin : GoTo ReturnFinal

        For Each hole In s.Holes
            min_y = System.Math.Min(hole.Toe.transform(xz_transform).y, min_y)
        Next

        If Double.IsInfinity(min_y) = False Then result = New Point3(0, min_y, 0).transform(s.Coordinates.getInverseXZTransform())

ReturnFinal:
        Return result
    End Function

    ''' <summary>
    ''' Returns all holes that are in the same plane as the slot, farthest or closest from the slot origin
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.Extension()>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function GetOutterHoles(ByVal s As Slot) As Hole()
        Dim result As Hole()
        Dim float_dist, max_dist, min_dist As Double
        Dim xz_transform(,) As Double
        Dim error_occurred As Boolean = s Is Nothing
        ' A null slot returns Nothing, not an empty array.
        If error_occurred Then GoTo ReturnFinal

        ' Index 0 holds the hole whose collar has the smallest local x, and index 1 the largest. A
        ' single hole fills both entries. With no holes both stay Nothing.
        result = New Hole(1) {}
        min_dist = Double.PositiveInfinity : max_dist = Double.NegativeInfinity
        xz_transform = s.Coordinates.getXZTransform

        'Check all holes and stake the position of the farthest hole from the base
        For Each h In s.Holes
            float_dist = h.Collar.transform(xz_transform).x
            'Assign the closest hole
            If float_dist < min_dist Then
                min_dist = float_dist
                result(0) = h
            End If
            'Assign the farthest hole
            If float_dist > max_dist Then
                max_dist = float_dist
                result(1) = h
            End If
        Next

ReturnFinal:
        Return result
    End Function

    ''' <summary>
    ''' Finds the nearest pivot point that is closest to a given hole that is also a member of the specified slots
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="hole"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function FindPivot(ByVal s As Slot, ByVal hole As Hole) As Point3
        Dim dist As Double
        Dim result As Point3 = Nothing
        Dim min_dist As Double = Double.PositiveInfinity

        Dim error_occurred As Boolean = s Is Nothing
        If error_occurred Then GoTo ReturnFinal
        error_occurred = If(hole Is Nothing OrElse s.Holes.Contains(hole) = False, True, False)
        If error_occurred Then GoTo ReturnFinal

        ' The result is Nothing when the slot has no pivot points. On equal distances the first
        ' pivot is kept.
        For Each pivot In s.PivotPoints
            dist = hole.Polyline.CalculateContinuousDistance(pivot)
            If dist < min_dist Then
                min_dist = dist
                result = pivot
            End If
        Next

ReturnFinal:
        Return result
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function ChargeCount(ByVal s As Slot) As Integer
        Dim error_occurred As Boolean = s Is Nothing
        If error_occurred Then Throw New ArgumentNullException("Cannot find charge count for null slot")

        Return HoleListExtension.GetChargeCount(s.Holes)
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function PrimerCount(ByVal s As Slot) As Integer
        Dim error_occurred As Boolean = s Is Nothing
        If error_occurred Then Throw New ArgumentNullException("Cannot find primer count for a null slot")

        Return HoleListExtension.GetPrimerCount(s.Holes)
    End Function


    ''' <summary>
    ''' Transforms a slot with the specified matrix
    ''' </summary>
    ''' <param name="original_slot"></param>
    ''' <param name="transformation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Public Function CreateTransformedSlot(ByVal original_slot As Slot, ByVal transformation As Matrix4) As Slot
        Dim error_occurred As Boolean
        Dim coordinates As CoordinatePlane3
        Dim new_slot As Slot = Nothing
        Dim charge_index As Integer
        Dim new_hole As Hole

        error_occurred = (original_slot Is Nothing)
        ' A null original slot returns Nothing.
        If error_occurred Then GoTo ReturnFinal


        coordinates = original_slot.Coordinates.Transform(transformation)
        ' The copy keeps the original Id.
        new_slot = New Slot(coordinates, original_slot.Id)
        ' Boundary and Index are assigned as they stand and are not passed through the
        ' transformation.
        new_slot.Boundary = original_slot.Boundary
        new_slot.Index = original_slot.Index

        'Transform the deck boundaries
        For Each deck In original_slot.Decks

            ' Decks are rebuilt in the original order, so a deck's index in the original slot is
            ' also its index in new_slot. The collar and toe parameters are reused as they are.
            Dim new_deck As New SlotDeck(deck.CollarParameter, deck.ToeParameter, new_slot)

            new_slot.Decks.Add(new_deck)
        Next

        'Transform the holes
        For Each hole In original_slot.Holes

            new_hole = HoleExtensions.TransformHole(hole, transformation)
            new_slot.Holes.Add(new_hole)

            'Add the holes charges to the decks that hold the original charges
            For tds = 0 To hole.Charges.Count - 1
                Dim charge As Charge = hole.Charges(tds)
                ' When no deck holds the charge, FirstOrDefault gives Nothing and the index check
                ' below skips the charge. When several decks hold it, the first one wins.
                charge_index = original_slot.Decks.IndexOf(original_slot.Decks.Where(Function(x) x.Charges.Contains(charge)).FirstOrDefault())

                ' This assumes TransformHole keeps the original charge count and order, because
                ' the same index tds is read from new_hole.Charges. It also assumes the new decks
                ' sit at the same indexes as the originals.
                If charge_index > -1 Then new_slot.Decks(charge_index).Charges.Add(new_hole.Charges(tds))
            Next
        Next

ReturnFinal:

        Return new_slot
    End Function
End Module
End Namespace

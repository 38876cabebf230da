' Places explosive charges along the drill holes of a ring, either for one hole (LoadSingle,
' AddCharge) or for a whole list (LoadHoles). Each public call first copies a LoadingParameters
' object into instance fields that every private routine then reads, so two loads running at once
' on one instance would overwrite each other's settings. For a list, holes are queued from a
' central key hole outward, and each hole is bottom-loaded from the depth where it moves
' LoadingDelta away from the holes already loaded. When decking is requested, the charged holes
' are then rebuilt into alternating charge and inert decks. Each deck's deepest length can be
' chosen to line up with the gaps in the previous hole.
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math.NumericalMethods
Imports ZaltaLor.Common.Core

Namespace RingGeneration
    Public Class LoadingModule4

        ''' <summary>
        ''' These are set only by loadParameters and are shared by all loading routines; they keep
        ''' their values between calls, so a load that exits before loadParameters runs sees the
        ''' previous call's settings.
        ''' </summary>
        Private defaultExplosive As Explosive
        Private ChargeRadius As Double
        Private LoadingDelta As Double
        Private MinCollarLength As Double
        Private PlugDistance As Double
        Private MinChargeLength, MinInertDeckLength, MaxChargeLength As Double
        ''' <summary>
        ''' This flag only turns on the trial-and-score search for the deepest deck length in
        ''' loadDeckBoreHoles.
        ''' </summary>
        Private ToStagger As Boolean

        Private Sub loadParameters(ByVal parameters As LoadingParameters)
            defaultExplosive = parameters.Explosive
            ChargeRadius = parameters.ChargeRadius
            LoadingDelta = parameters.LoadingDelta
            MinCollarLength = parameters.MinCollarLength
            PlugDistance = parameters.PlugDistance
            MinChargeLength = parameters.MinChargeLength
            ToStagger = parameters.Staggered
            MinInertDeckLength = parameters.MinimumInertDeckLength
            MaxChargeLength = parameters.MaximumChargeLength
        End Sub

        ''' <summary>
        ''' Scores one loading of drillHole against gaps taken from a neighbouring hole, as pairs of
        ''' projection components on this hole. For every charge and gap, the score grows by the
        ''' part of the gap within reach of the charge.
        ''' </summary>
        Private Function getLengthOfEmptyHole(ByVal overlapBounds As List(Of Tuple(Of Double, Double)), ByVal drillHole As Hole) As Double
            Dim EmptyLengthOne As Double = 0
            For Each holeCharge In drillHole.Charges
                For Each Bound In overlapBounds
                    Dim nBound = Bound.Item1
                    Dim aBound = Bound.Item2
                    ' A bound point counts as reached when it lies within MaxChargeLength of this
                    ' charge's collar; with both reached the whole gap is added, otherwise the
                    ' stretch from the near bound to the collar.
                    If holeCharge.collar.distanceTo(drillHole.getPointInHole(nBound)) < MaxChargeLength And holeCharge.collar.distanceTo(drillHole.getPointInHole(nBound)) < MaxChargeLength Then
                        If holeCharge.collar.distanceTo(drillHole.getPointInHole(aBound)) < MaxChargeLength And holeCharge.collar.distanceTo(drillHole.getPointInHole(aBound)) < MaxChargeLength Then
                            'Case 1
                            'Bound1 & Bound2
                            EmptyLengthOne += Math.Abs(drillHole.getPointInHole(aBound).distanceTo(drillHole.getPointInHole(nBound)))
                        Else
                            'Bound1 to Collar
                            EmptyLengthOne += Math.Abs(drillHole.getPointInHole(nBound).distanceTo(holeCharge.collar))
                        End If
                    Else
                        ' When only the second bound is reached, the stretch from it to the
                        ' charge's toe is added; when neither is reached, the pair adds nothing.
                        If holeCharge.collar.distanceTo(drillHole.getPointInHole(aBound)) < MaxChargeLength And holeCharge.collar.distanceTo(drillHole.getPointInHole(aBound)) < MaxChargeLength Then
                            'Case 2
                            EmptyLengthOne += Math.Abs(drillHole.getPointInHole(aBound).distanceTo(holeCharge.toe))
                        End If
                    End If
                Next
            Next

            Return EmptyLengthOne
        End Function

        ''' <summary>
        ''' Rebuilds the charges of already charged holes into decks, in list order, with each hole
        ''' after the first compared against the hole before it; holes without charges are dropped
        ''' first.
        ''' </summary>
        Private Sub loadDeckBoreHoles(ByVal deckBoreHoles As List(Of Hole))
            Dim DeckBores As New List(Of Hole)
            For Each deckbore In deckBoreHoles
                If deckbore.Charges IsNot Nothing AndAlso deckbore.Charges.Count > 0 Then
                    DeckBores.Add(deckbore)
                End If
            Next
            If DeckBores.Count = 0 Then Return
            ' Example: MinChargeLength 2 and MaxChargeLength 10 give options 4 and 8. With 2 and
            ' 4, the options are 2 and 4, and because 4 is not below the maximum, the second
            ' becomes 3.
            Dim OptimalPoint1 = (MinChargeLength + MaxChargeLength) / 3
            Dim OptimalPoint2 = 2 * OptimalPoint1
            If OptimalPoint2 >= MaxChargeLength Then
                OptimalPoint2 = (MinChargeLength + MaxChargeLength) / 2
            End If
            Dim ToOptimize As Boolean = False
            ' A hole with any charge whose BlastId is not -1 keeps its charges untouched; only
            ' holes where every charge has BlastId -1 are reloaded.
            For Each deckboret In DeckBores(0).Charges
                If deckboret.BlastId <> -1 Then
                    ToOptimize = True
                    Exit For
                End If
            Next
            ' The existing first charge sets the collar standoff, but it is never allowed below
            ' MinCollarLength.
            Dim CollarOffset As Double = DeckBores(0).Collar.distanceTo(DeckBores(0).Charges(0).collar)
            If CollarOffset < MinCollarLength Then
                CollarOffset = MinCollarLength
            End If
            If Not ToOptimize Then
                ' The first hole has no predecessor to stagger against, so its deepest deck always
                ' gets MaxChargeLength.
                loadDrillHole(DeckBores(0), CollarOffset, MaxChargeLength)
            End If
            If DeckBores.Count < 2 Then Return
            For i As Integer = 1 To DeckBores.Count - 1
                ToOptimize = False
                For Each deckboret In DeckBores(i).Charges
                    If deckboret.BlastId <> -1 Then
                        ToOptimize = True
                        Exit For
                    End If
                Next
                If Not ToOptimize Then
                    CollarOffset = DeckBores(i).Collar.distanceTo(DeckBores(i).Charges(0).collar)
                    If CollarOffset < MinCollarLength Then
                        CollarOffset = MinCollarLength
                    End If
                    Dim BestToeOffset As Double = -1
                    If ToStagger Then
                        ' Each gap in the previous hole, from one charge's collar to the next
                        ' charge's toe, is projected onto the line between the two holes. Both
                        ' ends are then re-expressed as projection components on this hole.
                        Dim projectionLine = HoleExtensions.CalculateLineBetweenHole(DeckBores(i - 1), DeckBores(i))
                        Dim projectionBounds As New List(Of Tuple(Of Double, Double))
                        For j As Integer = 0 To DeckBores(i - 1).Charges.Count - 2
                            Dim Bound1 = Line.findProjectionComponentOf(DeckBores(i - 1).Charges(j).collar, projectionLine)
                            Dim Bound2 = Line.findProjectionComponentOf(DeckBores(i - 1).Charges(j + 1).toe, projectionLine)
                            Dim tupleTemp = New Tuple(Of Double, Double)(DeckBores(i).getProjectionComponent(projectionLine.getPointAt(Bound1)), DeckBores(i).getProjectionComponent(projectionLine.getPointAt(Bound2)))
                            projectionBounds.Add(tupleTemp)
                        Next
                        Dim Best As Double = 0
                        ' Each option reloads the hole completely, because loadDrillHole clears it
                        ' first, and is scored by getLengthOfEmptyHole. The highest score wins,
                        ' and because of >= a tie goes to the later option.
                        For Each Option1 As Double In New Double() {OptimalPoint1, OptimalPoint2, MaxChargeLength}
                            Dim EmptyLength As Double = 0
                            loadDrillHole(DeckBores(i), CollarOffset, Option1)
                            EmptyLength += getLengthOfEmptyHole(projectionBounds, DeckBores(i))
                            If EmptyLength >= Best Then
                                Best = EmptyLength
                                BestToeOffset = Option1
                            End If
                        Next
                        ' This guards against no option having been recorded, falling back to the
                        ' unstaggered choice.
                        If BestToeOffset < 0 Then BestToeOffset = MaxChargeLength
                    Else
                        BestToeOffset = MaxChargeLength
                    End If
                    ' This final load replaces whatever the last trial loading left in the hole.
                    loadDrillHole(DeckBores(i), CollarOffset, BestToeOffset)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Clears the hole and lays decks from the deep end upward. The deepest deck spans
        ''' toeOffset and ends EmptyLength short of the full length. Each following deck spans
        ''' MaxChargeLength with MinInertDeckLength of inert gap below it.
        ''' </summary>
        Private Sub loadDrillHole(ByVal drillHole As Hole, ByVal collarOffset As Double, ByVal toeOffset As Double)
            'Load deep to shallow
            Dim From As Double
            Dim [To] As Double
            Dim ToShift As Boolean
            ' This is read before Clear, so the hole must hold at least one charge. The offset of
            ' the old first charge's toe from the hole's toe is carried into the new layout.
            Dim EmptyLength As Double = Math.Abs(drillHole.Toe.distanceTo(drillHole.Charges(0).toe))

            drillHole.Charges.Clear()
            ' Example: length 30, collarOffset 3, toeOffset 10, EmptyLength 1, MaxChargeLength 10
            ' and MinInertDeckLength 2 give ceiling(16 / 12) = 2 decks, from 19 to 29 and from 7
            ' to 17.
            Dim NCharges As Double = CInt(Math.Ceiling((drillHole.length - collarOffset - toeOffset - EmptyLength) / (MaxChargeLength + MinInertDeckLength)))

            From = 0
            [To] = 0
            If NCharges >= 1 Then
                For i As Double = 0 To NCharges - 1
                    If i = 0 Then
                        From = drillHole.length - i * (MaxChargeLength + MinInertDeckLength) - toeOffset - EmptyLength
                        [To] = drillHole.length - i * (MaxChargeLength + MinInertDeckLength) - EmptyLength
                    Else
                        From = drillHole.length - (i - 1) * (MaxChargeLength + MinInertDeckLength) - toeOffset - MaxChargeLength - MinInertDeckLength - EmptyLength
                        [To] = drillHole.length - (i - 1) * (MaxChargeLength + MinInertDeckLength) - toeOffset - MinInertDeckLength - EmptyLength
                    End If
                    Dim Sectioning As Polyline = drillHole.Polyline.CloneSection(From, [To])
                    Dim Charge As New Charge(Sectioning, getExplosive(drillHole), Math.Min(ChargeRadius, drillHole.Radius))
                    drillHole.addCharge(Charge)
                Next
                ' This applies the loop formula for index NCharges to try one more shallow deck.
                ' In the example it gives -5 to 5, clipped to 3 to 5 by collarOffset, and the deck
                ' is added only if 2 exceeds MinChargeLength.
                From = drillHole.length - (NCharges - 1) * (MaxChargeLength + MinInertDeckLength) - toeOffset - MaxChargeLength - MinInertDeckLength - EmptyLength
                [To] = drillHole.length - (NCharges - 1) * (MaxChargeLength + MinInertDeckLength) - toeOffset - MinInertDeckLength - EmptyLength
                If [To] - collarOffset > MinChargeLength Then
                    If From < collarOffset Then
                        Dim Chargez As New Charge(drillHole.Polyline.CloneSection(collarOffset, [To]), getExplosive(drillHole), Math.Min(ChargeRadius, drillHole.Radius))
                        drillHole.addCharge(Chargez)
                    Else
                        Dim Chargew As New Charge(drillHole.Polyline.CloneSection(From, [To]), getExplosive(drillHole), Math.Min(ChargeRadius, drillHole.Radius))
                        drillHole.addCharge(Chargew)
                    End If
                End If
            Else
                ' When no full deck fits, a single charge is placed. It starts MaxChargeLength
                ' above the hole's end, but no shallower than MinCollarLength, and ends
                ' EmptyLength short of the end.
                From = drillHole.length - MaxChargeLength
                ToShift = From < MinCollarLength
                If ToShift Then From = MinCollarLength
                [To] = drillHole.length - EmptyLength
                ' Straight-line distances are compared here. When the charge's end point is nearer
                ' the collar than the charge's own span, the charge starts at collarOffset instead
                ' of From.
                If drillHole.getPointInHole([To]).distanceTo(drillHole.Collar) < drillHole.getPointInHole(From).distanceTo(drillHole.getPointInHole([To])) Then
                    Dim Chargex As New Charge(drillHole.Polyline.CloneSection(collarOffset, [To]), getExplosive(drillHole), Math.Min(ChargeRadius, drillHole.Radius))
                    drillHole.addCharge(Chargex)
                Else
                    Dim Chargey As New Charge(drillHole.Polyline.CloneSection(From, [To]), getExplosive(drillHole), Math.Min(ChargeRadius, drillHole.Radius))
                    drillHole.addCharge(Chargey)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Appends one charge covering the hole's polyline from toeOffset to its full length.
        ''' Callers pass MinCollarLength or the depth found by loadDrillDeck, so toeOffset is really
        ''' the charge's starting distance.
        ''' </summary>
        Private Sub loadBottomHole(ByVal drillHole As Hole, ByVal toeOffset As Double)

            If drillHole Is Nothing Then Return

            For Each holeCharge In drillHole.Charges
                ' A hole holding any charge whose BlastId is not -1 is left as it is.
                If holeCharge.BlastId <> -1 Then Return
            Next

            ' A NaN or negative offset falls back to 0, which gives a charge along the whole
            ' polyline.
            If Double.IsNaN(toeOffset) OrElse toeOffset < 0 Then toeOffset = 0
            ' When the offset reaches the hole's length nothing fits and the existing charges are
            ' removed; loadDrillDeck relies on this when it finds no separation depth.
            If drillHole.length <= toeOffset Then
                drillHole.Charges.Clear()
                Return
            End If
            ' Existing charges are not cleared here; the new charge is added after them.
            If getExplosive(drillHole) Is Nothing Then Return
            drillHole.addCharge(New Charge(drillHole.Polyline.CloneSection(toeOffset, drillHole.length), getExplosive(drillHole), Math.Min(ChargeRadius, drillHole.Radius)))
        End Sub

        ''' <summary>
        ''' If LoadSingle leaves no charges, a single charge from MinCollarLength is tried instead.
        ''' When LoadSingle exits before loadParameters, that value is whatever an earlier call
        ''' left, or 0 on a new instance.
        ''' </summary>
        Public Sub AddCharge(ByVal hole As Hole, parameters As LoadingParameters)
            LoadSingle(hole, parameters)
            If hole.Charges.Count <> 0 Then Return
            loadBottomHole(hole, MinCollarLength)
        End Sub


        ''' <summary>
        ''' The hole is left untouched when its Load flag is off or no explosive is supplied.
        ''' </summary>
        Public Sub LoadSingle(ByVal hole As Hole, parameters As LoadingParameters)
            Dim Ring As List(Of Hole)
            Dim DrillHole As Hole

            If Not hole.Load Then Return
            If parameters.Explosive Is Nothing Then Return
            loadParameters(parameters)
            ' The ring's holes are copied into a new list, so removing the target leaves
            ' hole.Ring.Holes unchanged. Every other ring hole, charged or not, is then treated as
            ' a neighbour.
            Ring = New List(Of Hole)
            Ring.AddRange(hole.Ring.Holes)
            DrillHole = hole

            Ring.Remove(DrillHole)

            loadDrillDeck(DrillHole, Ring)

            ' For a breakthrough hole, the first charge's To is pulled back to PlugDistance short
            ' of the hole's length.
            If hole.Breakthrough AndAlso hole.Charges IsNot Nothing AndAlso hole.Charges.Count > 0 Then hole.Charges(0).To = hole.length - PlugDistance
        End Sub

        ''' <summary>
        ''' The order matters: holes are bottom-loaded first, then breakthrough charges are trimmed,
        ''' and only then, if Decked, are charged holes rebuilt into decks.
        ''' </summary>
        Public Sub LoadHoles(ByVal holes As List(Of Hole), parameters As LoadingParameters)
            loadParameters(parameters)
            loadDeckBoreList(holes)
            For Each hole In holes
                If (hole.Breakthrough AndAlso hole.Charges IsNot Nothing) AndAlso hole.Charges.Count > 0 Then hole.Charges(0).To = hole.length - PlugDistance
            Next
            If parameters.Decked Then loadDeckBoreHoles(holes)
        End Sub

        ''' <summary>
        ''' Sets the loading order: a key hole near the middle, then both ends, then holes at even
        ''' offsets from the key, then odd offsets, and finally any holes left over in list order.
        ''' </summary>
        Private Sub loadDeckBoreList(ByVal [list] As List(Of Hole))
            If [list] Is Nothing OrElse [list].Count = 0 Then Return
            If [list].Count = 1 Then
                loadBottomHole([list].First, MinCollarLength)
            Else
                Dim KeyIndex As Integer = 0
                ' With an even count, the longer of the two middle holes is the key, and on equal
                ' lengths the lower index is kept; for 4 holes the candidates are indices 1 and 2.
                If [list].Count Mod 2 = 0 Then
                    Dim Mid1 As Integer = [list].Count \ 2
                    Dim Mid2 As Integer = Mid1 - 1
                    KeyIndex = Mid2
                    If [list].Item(Mid1).length > [list].Item(Mid2).length Then
                        KeyIndex = Mid1
                    End If
                Else
                    KeyIndex = [list].Count \ 2
                End If
                Dim newList As Queue(Of Hole) = New Queue(Of Hole)
                newList.Enqueue([list].Item(KeyIndex))
                If [list].Count >= 3 Then
                    newList.Enqueue([list].First)
                    newList.Enqueue([list].Item([list].Count - 1))
                End If

                ' Index 0 and the last index are skipped because they are already queued. Offsets
                ' only reach KeyIndex, so holes further right come from the catch-all below.
                ' Example: 5 holes give the order 2, 0, 4, then 1 and 3.
                For i As Integer = 2 To KeyIndex Step 2
                    Dim LeftIndex As Integer = KeyIndex - i
                    Dim RightIndex As Integer = KeyIndex + i
                    If LeftIndex > 0 Then newList.Enqueue([list].Item(LeftIndex))
                    If RightIndex < [list].Count - 1 Then newList.Enqueue([list].Item(RightIndex))
                Next

                For i As Integer = 1 To KeyIndex Step 2
                    Dim LeftIndex As Integer = KeyIndex - i
                    Dim RightIndex As Integer = KeyIndex + i
                    If LeftIndex > 0 Then newList.Enqueue([list].Item(LeftIndex))
                    If RightIndex < [list].Count - 1 Then newList.Enqueue([list].Item(RightIndex))
                Next

                If newList.Count < [list].Count Then
                    For Each i In [list]
                        If Not newList.Contains(i) Then newList.Enqueue(i)
                    Next
                End If

                ' The first hole has no loaded neighbours and is bottom-loaded from
                ' MinCollarLength; each later hole is loaded against every hole dequeued before
                ' it.
                Dim currentHole As Hole = newList.Dequeue()
                loadBottomHole(currentHole, MinCollarLength)
                Dim loadedList As List(Of Hole) = New List(Of Hole)
                loadedList.Add(currentHole)

                While Not newList.Count = 0
                    Dim drillhole As Hole = newList.Dequeue()
                    loadDrillDeck(drillhole, loadedList)
                    loadedList.Add(drillhole)
                End While
            End If
        End Sub

        ''' <summary>
        ''' Moves the charge start down the hole until the hole is LoadingDelta away from each
        ''' loaded neighbour. Only neighbours closer than LoadingDelta at depth MinCollarLength are
        ''' considered. With no neighbours, the charge starts at MinCollarLength.
        ''' </summary>
        Private Sub loadDrillDeck(ByVal drillhole As Hole, ByVal loadedList As List(Of Hole))
            If loadedList Is Nothing OrElse loadedList.Count = 0 Then
                loadBottomHole(drillhole, MinCollarLength)
                Return
            End If

            Dim firstPivot As Polyline = drillhole.Polyline
            Dim loadingFrom = MinCollarLength
            If firstPivot.Length = 0 Then Return

            For Each toPivot In loadedList
                Dim secondPivot As Polyline = toPivot.Polyline

                If secondPivot.Length = 0 Then Continue For
                ' For a close neighbour, bisection over MinCollarLength to the hole's length finds
                ' the depth where the continuous distance to that neighbour equals LoadingDelta.
                If secondPivot.CalculateDistance(firstPivot.GetPointOnPolyline(MinCollarLength)) < LoadingDelta Then
                    If secondPivot.CalculateDistance(firstPivot.GetPointOnPolyline(MinCollarLength)) > LoadingDelta Then Continue For
                    Dim tBase As Double = RootFinder.bisectionMethod(Function(x) secondPivot.CalculateContinuousDistance(firstPivot.GetPointOnPolyline(x)) - LoadingDelta, MinCollarLength, drillhole.length)
                    ' A NaN from the root finder pushes the start to the hole's length, which
                    ' makes loadBottomHole clear the hole instead of charging it.
                    If Double.IsNaN(tBase) Then tBase = drillhole.length
                    ' The deepest requirement over all neighbours decides where the charge starts.
                    loadingFrom = Math.Max(loadingFrom, tBase)
                End If
            Next

            loadBottomHole(drillhole, loadingFrom)
        End Sub

        ''' <summary>
        ''' A hole's own LoadingParameters explosive overrides the default copied by loadParameters;
        ''' it may itself be Nothing, which loadBottomHole checks before adding a charge.
        ''' </summary>
        Private Function getExplosive(ByVal drillHole As Hole) As Explosive
            Dim ifNull As Boolean = drillHole Is Nothing
            If ifNull OrElse drillHole.LoadingParameters Is Nothing Then
                Return defaultExplosive
            Else
                Return drillHole.LoadingParameters.Explosive
            End If
        End Function

    End Class
End Namespace

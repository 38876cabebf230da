' Models one drill hole as a planned line plus an optional surveyed line, and keeps its charges in
' step with whichever line is current. Every geometric property reads from and writes to the
' surveyed line when one exists and the planned line otherwise. The ConvertToSurveyedHole methods
' build a surveyed line from the planned one, copy the charges into a separate backup collection,
' and refit them with one of the SurveyChargeRule strategies. Only then do they store the line and
' raise HoleSurveyed and the change notifications. RemoveSurveyedHole reverses this, and Restore
' reloads the whole state from a HoleBackup.
Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.RingGeneration
Imports ZaltaLor.Rendering

Namespace Common.Core
    Public Class Hole
        Implements INotifyPropertyChanged

#Region "Public delegates"

        ''' <summary>
        ''' Chooses how planned charges are carried onto a surveyed line. ToeAndLength shifts
        ''' charges by the length difference, CollarAndLength keeps their distances from the collar,
        ''' and CollarAndToe keeps the gap between the toe charge and the toe. NoCopy skips copying
        ''' altogether.
        ''' </summary>
        Public Enum SurveyChargeRule
            NoCopy = 0
            ToeAndLength = 1
            CollarAndLength = 2
            CollarAndToe = 3
        End Enum

        Public Delegate Sub HoleSurveyedEventHandler(ByVal sourceHole As Hole)

        Public Delegate Sub SurveyedHoleRemovedEventHandler(ByVal sourceHole As Hole)

#End Region

#Region "Public events"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Public so that callers can raise a notification for any of the PI_ property-name
        ''' constants below.
        ''' </summary>
        Public Sub OnPropertyChanged(ByVal str As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
        End Sub
        Public Event HoleSurveyed As HoleSurveyedEventHandler
        Public Event SurveyedHoleRemoved As SurveyedHoleRemovedEventHandler

#End Region

#Region "Private members"

        ''' <summary>
        ''' Set directly and never checked here, but
        ''' ConvertToSurveyedHoleWithNewCollarLengthAndRotation reads Ring.plane and needs it to be
        ''' set.
        ''' </summary>
        Private _Ring As Ring
        ''' <summary>
        ''' Nothing while the hole is only planned. Its presence is what makes IsSurveyed,
        ''' IsImplicitlyLocked and the backup charge collection take effect.
        ''' </summary>
        Protected _surveyed As HoleLine
        Protected _planned As HoleLine
        Private _DrillingParameters As DrillingParameters
        ''' <summary>
        ''' Property names passed to OnPropertyChanged, public so listeners can compare against
        ''' them.
        ''' </summary>
        Public Const PI_DRILLING_PARAMETERS As String = "DrillingParameters"
        Private _LoadingParameters As LoadingParameters
        Private _PivotPoint As Point3
        Private _Load As Boolean
        Private _isSlotHole As Boolean
        Public Const PI_IS_SLOT_HOLE As String = "IsSlotHole"
        Private _Tag As Object
        Public Const PiLocked As String = "IsLocked"
        Private _manuallyLocked As Boolean
        Public Const PiManuallyLocked As String = "ManuallyLocked"
        Public Const PI_POLYLINE As String = "Polyline"
        Public Const COMMENTS_PROPERTY_IDENTIFIER As String = "Comments"
        Public Const PI_RADIUS As String = "Radius"
        Public Const PI_BREAKTHROUGH As String = "Breakthrough"
        Public Const PI_ID As String = "Id"

        ''' <summary>
        ''' Charges on the planned line. This collection is left untouched when the hole is surveyed
        ''' or unsurveyed, so the planned loading survives a survey round trip.
        ''' </summary>
        Private _charges As ChargeCollection
        ''' <summary>
        ''' Charges fitted to the surveyed line and built by CloneCharges. Charges returns this
        ''' collection whenever the hole is surveyed.
        ''' </summary>
        Private _backupCharges As ChargeCollection

#End Region

#Region "Constructors"

        ''' <summary>
        ''' A hole from its planned line and, when it has been surveyed, its surveyed line.
        ''' </summary>
        Public Sub New(ByVal planned As HoleLine, ByVal surveyed As HoleLine, ByVal manuallyLocked As Boolean)
            _planned = planned
            _surveyed = surveyed
            _manuallyLocked = manuallyLocked
            ' Both collections are created here, so Charges never returns Nothing, even for a hole
            ' built already surveyed, which starts with an empty backup.
            _charges = New ChargeCollection(Me)
            InitBackupCharges()
        End Sub

#End Region
#Region "Public properties"

        Public Property Ring As Ring
            Get
                Return _Ring
            End Get
            Set(ByVal value As Ring)
                _Ring = value
            End Set
        End Property

#Region "Surveyed/Planned"

        Private ReadOnly Property OverallBestHoleLine As HoleLine
            Get
                ' Surveyed line when present, otherwise the planned line. Nearly every property
                ' below goes through this, so edits after a survey change the surveyed line and
                ' leave the planned one alone.
                Return (If(_surveyed Is Nothing, _planned, _surveyed))
            End Get
        End Property

        Public ReadOnly Property Surveyed As HoleLine
            Get
                Return _surveyed
            End Get
        End Property

        Public ReadOnly Property IsSurveyed As Boolean
            Get
                Return _surveyed IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsPlanned As Boolean
            Get
                ' Defined only as the absence of a surveyed line, so it stays true even when
                ' _planned is Nothing.
                Return Not IsSurveyed
            End Get
        End Property

        Public ReadOnly Property Planned As HoleLine
            Get
                Return _planned
            End Get
        End Property

#End Region

#Region "RingProgrammer related properties"

        Public Property DrillingParameters As DrillingParameters
            Get
                Return _DrillingParameters
            End Get
            Set(ByVal value As DrillingParameters)
                ' Object.Equals handles Nothing on either side and only raises the notification on
                ' a real change.
                If Not Object.Equals(_DrillingParameters, value) Then
                    _DrillingParameters = value
                    OnPropertyChanged(PI_DRILLING_PARAMETERS)
                End If
            End Set
        End Property

        Public Property LoadingParameters As LoadingParameters
            Get
                Return _LoadingParameters
            End Get
            Set(ByVal value As LoadingParameters)
                ' Unlike DrillingParameters, a change here raises no notification. The value is
                ' read by AdjustChargesHandleType for its charge length limits.
                If Not Object.Equals(_LoadingParameters, value) Then
                    _LoadingParameters = value
                End If
            End Set
        End Property

        Public Property PivotPoint As Point3
            Get
                Return _PivotPoint
            End Get
            Set(ByVal value As Point3)
                _PivotPoint = value
            End Set
        End Property

        Public Property Load As Boolean
            Get
                Return _Load
            End Get
            Set(ByVal value As Boolean)
                _Load = value
            End Set
        End Property

        Public Property IsSlotHole As Boolean
            Get
                Return _isSlotHole
            End Get
            Set(ByVal value As Boolean)
                If value <> _isSlotHole Then
                    _isSlotHole = value
                    OnPropertyChanged(PI_IS_SLOT_HOLE)
                End If
            End Set
        End Property

        Public Property Tag As Object
            Get
                Return _Tag
            End Get
            Set(ByVal value As Object)
                _Tag = value
            End Set
        End Property

        Public ReadOnly Property IsLocked As Boolean
            Get
                ' A surveyed hole is always locked, whatever ManuallyLocked says. The manual flag
                ' only matters for planned holes.
                Return IsImplicitlyLocked OrElse ManuallyLocked
            End Get
        End Property

        Public ReadOnly Property IsImplicitlyLocked As Boolean
            Get
                Return IsSurveyed
            End Get
        End Property

        Public Sub OnLockedUpdated()
            ' Called by every path that changes either _surveyed or _manuallyLocked, because
            ' IsLocked depends on both.
            OnPropertyChanged(PiLocked)
        End Sub


        Public Property ManuallyLocked As Boolean
            Get
                Return _manuallyLocked
            End Get
            Set(ByVal value As Boolean)
                If value <> _manuallyLocked Then
                    _manuallyLocked = value
                    ' Raises IsLocked before ManuallyLocked, so listeners of either name see the
                    ' new combined state.
                    OnLockedUpdated()
                    OnPropertyChanged(PiManuallyLocked)
                End If
            End Set
        End Property

        Public ReadOnly Property CanBeUnlocked As Boolean
            Get
                ' Depends only on survey state. A manual lock alone never prevents unlocking.
                Return Not Me.IsImplicitlyLocked
            End Get
        End Property

#End Region

#Region "Toe and collar related properties"

        ''' <summary>
        ''' Moves the toe, refits the charges, and then drops charges that fall outside the loading
        ''' limits. The Toe setter below does the same but without the length pruning.
        ''' </summary>
        Public Sub UpdateToeAndAdjustCharges(ByVal value As Point3)
            ' The length must be taken before the toe moves, because AdjustChargesHandles refits
            ' charges against the old length.
            Dim len As Double = length
            OverallBestHoleLine.Toe = value
            AdjustChargesHandles(len)
            AdjustChargesHandleType()
            OnPropertyChanged(PI_POLYLINE)
        End Sub

        Public ReadOnly Property Polyline() As Polyline
            Get
                If Me.OverallBestHoleLine Is Nothing Then
                    ' Thrown only when both the planned and surveyed lines are Nothing. Direction
                    ' and length go through this property and throw in the same case.
                    Throw New ArgumentNullException(PI_POLYLINE)
                End If
                Return Me.OverallBestHoleLine.Polyline
            End Get
        End Property

        Public Property Toe As Point3
            Get
                Return (If(Me.OverallBestHoleLine Is Nothing, Nothing, Me.OverallBestHoleLine.Toe))
            End Get
            Set(ByVal value As Point3)
                ' A Nothing point or a missing line is ignored silently and raises no
                ' notification.
                If Me.OverallBestHoleLine IsNot Nothing AndAlso value IsNot Nothing Then
                    Dim len As Double = length
                    OverallBestHoleLine.Toe = value
                    AdjustChargesHandles(len)
                    OnPropertyChanged(PI_POLYLINE)
                End If
            End Set
        End Property

        Public Property Collar As Point3
            Get
                Return (If(Me.OverallBestHoleLine Is Nothing, Nothing, Me.OverallBestHoleLine.Collar))
            End Get
            Set(ByVal value As Point3)
                If Me.OverallBestHoleLine IsNot Nothing AndAlso value IsNot Nothing Then
                    ' As with Toe, the length is captured before the collar moves so charges are
                    ' refitted from the old geometry.
                    Dim len As Double = length
                    OverallBestHoleLine.Collar = value
                    AdjustChargesHandles(len)
                    OnPropertyChanged(PI_POLYLINE)
                End If
            End Set
        End Property

#End Region

        Public Property Comments As String
            Get
                If OverallBestHoleLine Is Nothing Then
                    Return String.Empty
                Else
                    Return OverallBestHoleLine.Comments
                End If
            End Get
            Set(ByVal value As String)
                ' Writes only on a real change, but the notification below is raised in every
                ' case, including when there is no line.
                If OverallBestHoleLine IsNot Nothing AndAlso Not String.Equals(OverallBestHoleLine.Comments, value) Then
                    OverallBestHoleLine.Comments = value
                End If
                OnPropertyChanged(COMMENTS_PROPERTY_IDENTIFIER)
            End Set
        End Property

        Public Property Radius As Double
            Get
                If Me.OverallBestHoleLine Is Nothing Then
                    ' NaN marks a hole with no line at all. A line whose own radius is NaN reports
                    ' the fixed fallback of 0.05 instead.
                    Return Double.NaN
                Else
                    Dim isNan As Boolean = Double.IsNaN(Me.OverallBestHoleLine.Radius)
                    If isNan Then
                        Return 0.05
                    Else
                        Return Me.OverallBestHoleLine.Radius
                    End If
                End If
            End Get
            Set(ByVal value As Double)
                If Me.OverallBestHoleLine IsNot Nothing Then
                    Me.OverallBestHoleLine.Radius = value
                    OnPropertyChanged(PI_RADIUS)
                End If
            End Set
        End Property

        Public Property Breakthrough As Boolean
            Get
                Return (If(Me.OverallBestHoleLine Is Nothing, False, Me.OverallBestHoleLine.Breakthrough))
            End Get
            Set(ByVal value As Boolean)
                If Me.OverallBestHoleLine IsNot Nothing Then
                    Me.OverallBestHoleLine.Breakthrough = value
                    OnPropertyChanged(PI_BREAKTHROUGH)
                End If
            End Set
        End Property

        Public Property Id As String
            Get
                If Me.OverallBestHoleLine Is Nothing Then
                    Return Nothing
                Else
                    Return Me.OverallBestHoleLine.Id
                End If
            End Get
            Set(ByVal value As String)
                ' Same pattern as Comments: the assignment is conditional but the Id notification
                ' is always raised.
                If Me.OverallBestHoleLine IsNot Nothing AndAlso Not String.Equals(Me.OverallBestHoleLine.Id, value) Then
                    Me.OverallBestHoleLine.Id = value
                End If
                OnPropertyChanged(PI_ID)
            End Set
        End Property

        Public ReadOnly Property Direction() As Vector3
            Get
                Return Polyline.Direction
            End Get
        End Property

        Public ReadOnly Property length As Double
            Get
                Return Polyline.Length
            End Get
        End Property

#End Region

#Region "Charge related functions and properties"

        Public ReadOnly Property Charges() As ChargeCollection
            Get
                ' Selects the planned charges before a survey and the backup charges after it.
                ' addCharge, the adjust routines and Restore all act on whichever collection is
                ' current.
                If IsPlanned Then
                    Return _charges
                End If
                Return _backupCharges
            End Get
        End Property

        Public Sub addCharge(ByVal charge As Charge)
            Charges.Add(charge)
        End Sub

        Private Sub AdjustChargesHandles(ByVal originalLength As Double)
            ' Passes the length from before the geometry change, together with each charge's
            ' current From and To, to Charge.UpdatePolyline.
            For Each ch As Charge In Charges
                ch.UpdatePolyline(originalLength, ch.From, ch.To)
            Next
        End Sub

        Private Sub AdjustChargesHandleType()
            ' Without loading parameters the range is 0.00001 up to infinity, so only charges of
            ' near-zero length are dropped. For example, with MinChargeLength 0.5, a 0.3 charge is
            ' removed.
            Dim minLength As Double = If(LoadingParameters Is Nothing, 0.00001, LoadingParameters.MinChargeLength)
            Dim maxLength As Double = If(LoadingParameters Is Nothing, Double.PositiveInfinity, LoadingParameters.MaximumChargeLength)
            ' ToList takes a snapshot of the offending charges so the collection is not changed
            ' while Where is still enumerating it.
            Dim lengths = Charges.Where(Function(c) c.length < minLength OrElse c.length > maxLength).ToList()

            If lengths.Any() Then
                Charges.RemoveObjects(lengths)
            End If
        End Sub

#End Region

#Region "Surveyed related functions"

        Private Sub InitBackupCharges()
            Me._backupCharges = New ChargeCollection(Me)
        End Sub

        ''' <summary>
        ''' Builds new backup charges by cutting this hole's planned polyline at each source
        ''' charge's From and To. With an empty source it returns early and leaves the existing
        ''' backup collection in place.
        ''' </summary>
        Private Sub CloneCharges(ByVal sourceCharges As ChargeCollection)
            If sourceCharges.Count = 0 Then
                Return
            End If

            _backupCharges = New ChargeCollection(Me)

            For Each ch As Charge In sourceCharges
                Dim pline = _planned.Polyline.CloneSection(ch.From, ch.To)
                Dim backupCharge = New Charge(pline, ch.Explosive, ch.Radius)
                ' A BlastId of -1 or lower is treated as unset, and the new charge keeps its own
                ' default.
                If ch.BlastId > -1 Then
                    backupCharge.BlastId = ch.BlastId
                End If

                For Each primingPnt As PrimingPoint In ch.primingPoints
                    Dim bckCh As Charge = backupCharge
                    ' Each priming point is cloned without an owner and then attached to the new
                    ' charge, so the backup shares no priming point objects with the source.
                    Dim clonePP = primingPnt.Clone(Nothing)
                    clonePP.Charge = bckCh
                    backupCharge.primingPoints.Add(clonePP)
                Next

                ' Sections of 0.001 or shorter are dropped rather than kept as degenerate charges.
                If backupCharge.length > 0.001 Then
                    _backupCharges.Add(backupCharge)
                End If
            Next
        End Sub

        ''' <summary>
        ''' ToeAndLength rule: shifts every charge along the hole by the length difference, so
        ''' charges keep their distance from the toe. Example: planned 20, surveyed 18 gives drift
        ''' -2. A 1–3 charge becomes -1–1, is clamped to 0–1, and is recut. A 0.5–1.5 charge becomes
        ''' -1.5 to -0.5 and is removed.
        ''' </summary>
        Private Sub UpdateChargesHandlesConsiderNewHoleCollarLen(ByVal surveyedLine As HoleLine, ByVal plannedLine As HoleLine)
            ' drift along direction
            Dim drift As Double = surveyedLine.Length - plannedLine.Length
            If drift < 0.0 Then
                ' the hole is planned to be longer and surveyed to be shorter
                Dim chargesToRemove As New List(Of Charge)
                For Each ch As Charge In _backupCharges
                    Dim start As Double = ch.From + drift     ' drift is negative
                    Dim [end] As Double = ch.To + drift ' drift is negative

                    ' Both ends before the collar means the charge lies wholly outside the shorter
                    ' surveyed hole.
                    If start < 0 AndAlso [end] < 0 Then
                        chargesToRemove.Add(ch)
                    Else
                        If start < 0 AndAlso [end] > 0 Then
                            'start at the hole's collar
                            start = 0
                        End If
                        ch.chargePolyline = surveyedLine.Polyline.CloneSection(start, [end])
                    End If
                Next

                ' Removal is deferred to this second loop so the collection is not changed while
                ' the loop above is enumerating it.
                For Each ch As Charge In chargesToRemove
                    _backupCharges.Remove(ch)
                Next
            Else
                For Each ch As Charge In _backupCharges
                    ' For a longer or equal surveyed hole, charges move deeper by the drift. For
                    ' example, with drift +2 a 1–3 charge becomes 3–5.
                    ch.chargePolyline = surveyedLine.Polyline.CloneSection(ch.From + drift, ch.To + drift)
                Next
            End If
        End Sub

        ''' <summary>
        ''' CollarAndLength rule: keeps each charge's From and To measured from the collar and only
        ''' trims at the new toe. Example with surveyed length 18: a 17–19 charge is cut to 17–18,
        ''' and an 18–20 charge is removed.
        ''' </summary>
        Private Sub UpdateChargesHandlesConsiderNewHoleTransform(ByVal surveyedLine As HoleLine, ByVal plannedLine As HoleLine)
            ' drift along direction
            Dim drift As Double = surveyedLine.Length - plannedLine.Length
            If drift < 0 Then
                ' the hole is planned to be longer and surveyed to be shorter
                Dim chargesToRemove As New List(Of Charge)
                For Each ch As Charge In _backupCharges
                    If ch.From >= surveyedLine.Length Then
                        'remove this charge
                        chargesToRemove.Add(ch)
                    ElseIf (ch.From < surveyedLine.Length) AndAlso (ch.To > surveyedLine.Length) Then
                        'update the to handle
                        ch.chargePolyline = surveyedLine.Polyline.CloneSection(ch.From, surveyedLine.Length)
                    Else
                        'just copy the charge
                        ch.chargePolyline = surveyedLine.Polyline.CloneSection(ch.From, ch.To)
                    End If
                Next

                For Each ch As Charge In chargesToRemove
                    _backupCharges.Remove(ch)
                Next
            Else
                For Each ch As Charge In _backupCharges
                    ch.chargePolyline = surveyedLine.Polyline.CloneSection(ch.From, ch.To)
                Next
            End If
        End Sub

        ''' <summary>
        ''' CollarAndToe rule: keeps charges anchored at the collar and preserves the uncharged gap
        ''' between the deepest charge and the toe.
        ''' </summary>
        Private Sub UpdateChargesHandlesConsiderNewHoleCollarToe(ByVal surveyedLine As HoleLine, ByVal plannedLine As HoleLine, _
                                                                 ByVal sourceCharges As ChargeCollection)
            Dim drift As Double = surveyedLine.Length - plannedLine.Length

            ' drift along direction
            If drift < 0 Then
                ' the hole is planned to be longer and surveyed to be shorter
                Dim lengthtoKeep As Double = plannedLine.Length
                Dim copyChargeToeHandles As Boolean = sourceCharges.Count > 0
                If copyChargeToeHandles Then
                    lengthtoKeep -= sourceCharges.GetClosestToeCharge.To
                End If

                ' First trims the backup charges to the shorter hole, collar-anchored, then
                ' reshapes the deepest remaining charge below.
                UpdateChargesHandlesConsiderNewHoleTransform(surveyedLine, plannedLine)

                Dim hasBackupCharges As Boolean = _backupCharges.Count > 0
                If hasBackupCharges Then
                    Dim closeToeCharge As Charge = _backupCharges.GetClosestToeCharge
                    ' If the deepest charge is shorter than the gap, it and its priming points are
                    ' discarded, and the next deepest charge is reshaped instead.
                    If closeToeCharge IsNot Nothing AndAlso closeToeCharge.length < lengthtoKeep Then
                        closeToeCharge.primingPoints.Clear()
                        _backupCharges.Remove(closeToeCharge)
                        closeToeCharge = _backupCharges.GetClosestToeCharge
                    End If
                    If closeToeCharge IsNot Nothing Then
                        Dim projectionComponent As Double = surveyedLine.Polyline.getProjectionComponent(closeToeCharge.chargePolyline.Points.First)
                        ' The charge starts where its first point projects onto the surveyed line
                        ' and now ends at surveyed length minus the gap. For example, surveyed 18
                        ' with a gap of 3 ends at 15.
                        closeToeCharge.chargePolyline = surveyedLine.Polyline.CloneSection(projectionComponent, surveyedLine.Length - lengthtoKeep)
                    End If
                End If
            Else
                ' For a longer or equal surveyed hole, only the deepest charge is extended by the
                ' drift. Every other charge keeps its From and To.
                Dim originalToeCharge As Charge = _backupCharges.GetClosestToeCharge
                For Each ch As Charge In _backupCharges
                    If ch Is originalToeCharge Then
                        ch.chargePolyline = surveyedLine.Polyline.CloneSection(ch.From, ch.To + drift)

                        For Each primingPnt As PrimingPoint In ch.primingPoints

                            Dim chargePrimingPnt = primingPnt
                            ' Priming points of the extended charge are moved by the same drift as
                            ' its To end.
                            chargePrimingPnt.relativePosition = primingPnt.relativePosition + drift

                        Next
                    Else
                        ch.chargePolyline = surveyedLine.Polyline.CloneSection(ch.From, ch.To)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Dispatches to the refit routine for the rule. It does nothing when there are no backup
        ''' charges or the rule is NoCopy. Exit Select and Return behave the same here, since
        ''' nothing follows the Select.
        ''' </summary>
        Private Sub UpdateChargesHandlesConsiderNewHoleCollarAndToe(ByVal surveyedLine As HoleLine, ByVal plannedLine As HoleLine, ByVal sourceCharges As ChargeCollection, _
                                                           ByVal chargeRule As SurveyChargeRule)
            If _backupCharges Is Nothing OrElse _backupCharges.Count = 0 Then
                Return
            End If

            Select Case chargeRule
                Case SurveyChargeRule.ToeAndLength
                    Me.UpdateChargesHandlesConsiderNewHoleCollarLen(surveyedLine, plannedLine)
                    Exit Select
                Case SurveyChargeRule.CollarAndLength
                    Me.UpdateChargesHandlesConsiderNewHoleTransform(surveyedLine, plannedLine)
                    Return
                Case SurveyChargeRule.CollarAndToe
                    UpdateChargesHandlesConsiderNewHoleCollarToe(surveyedLine, plannedLine, sourceCharges)
                    Exit Select
                Case Else
                    Return
            End Select
        End Sub

        ''' <summary>
        ''' Raised both when a survey is added and when it is removed, because either change swaps
        ''' the line that Polyline, Radius and Breakthrough read from.
        ''' </summary>
        Private Sub OnSurveyedHoleRemoved()
            OnPropertyChanged(PI_POLYLINE)
            OnPropertyChanged(PI_RADIUS)
            OnPropertyChanged(PI_BREAKTHROUGH)
        End Sub

        ''' <summary>
        ''' Takes a ready surveyed line and copies charges from another hole's current charges,
        ''' always with the CollarAndToe rule. The charges are cut from this hole's own planned
        ''' line.
        ''' </summary>
        Public Sub ConvertToSurveyedHole(ByVal surveyed As HoleLine, ByVal planned As Hole, ByVal needCopyCharge As Boolean)
            If Me.IsSurveyed Then
                Return
            End If

            ' Rejects lines without points or with a non-positive radius, and does nothing in that
            ' case.
            If surveyed Is Nothing OrElse surveyed.Polyline Is Nothing OrElse surveyed.Polyline.Points Is Nothing OrElse _
                surveyed.Radius <= 0 Then

                Return
            End If

            If needCopyCharge AndAlso (planned IsNot Nothing) AndAlso (planned.Charges.Count > 0) Then

                ' Charges are cloned and refitted before _surveyed is set, so event handlers never
                ' see a surveyed hole without its backup charges.
                Me.CloneCharges(planned.Charges)
                UpdateChargesHandlesConsiderNewHoleCollarAndToe(surveyed, Me._planned, planned.Charges, SurveyChargeRule.CollarAndToe)
            End If
            _surveyed = surveyed
            ' HoleSurveyed is raised before the locking notification here, while the other
            ' conversion methods raise locking first.
            RaiseEvent HoleSurveyed(Me)
            OnSurveyedHoleRemoved()
            OnLockedUpdated()

        End Sub

        Public Sub ConvertToSurveyedHoleWithNewCollar(ByVal collar As Point3, ByVal chargeRule As SurveyChargeRule, Optional ByVal comments As String = "")
            If collar IsNot Nothing AndAlso _surveyed Is Nothing AndAlso Not Me.IsSurveyed Then
                ' Me.Collar is still the planned collar, because the hole is not surveyed yet.
                ' Every planned point is translated by the same vector, so the length is unchanged
                ' and every rule sees a drift of 0. For example, collar (0,0,0) to (1,0,0) moves
                ' toe (0,0,-20) to (1,0,-20).
                Dim moveVector = collar - Me.Collar
                Dim points = _planned.Polyline.Points.ToList()
                For i As Integer = 0 To points.Count - 1
                    points(i) = points(i) + moveVector
                Next

                Dim hole1 = New HoleLine(Me._planned.Id, points, _planned.Radius, _planned.Breakthrough, comments)
                If chargeRule <> SurveyChargeRule.NoCopy Then
                    ' Uses this hole's own planned charges. CloneCharges returns early when there
                    ' are none, and the refit then skips the empty backup.
                    Me.CloneCharges(Me._charges)
                    UpdateChargesHandlesConsiderNewHoleCollarAndToe(hole1, Me._planned, Me._charges, chargeRule)
                End If

                _surveyed = hole1
                OnLockedUpdated()
                RaiseEvent HoleSurveyed(Me)
                OnSurveyedHoleRemoved()
            End If
        End Sub

        Public Sub ConvertToSurveyedHoleWithNewCollar(ByVal collar As Point3, ByVal length As Double, ByVal chargeRule As SurveyChargeRule, Optional ByVal comments As String = "")
            If collar IsNot Nothing AndAlso _surveyed Is Nothing AndAlso Not Me.IsSurveyed Then
                Dim moveVector = collar - Me.Collar
                Dim points = _planned.Polyline.Points.ToList()
                For i As Integer = 0 To points.Count - 1
                    points(i) = points(i) + moveVector
                Next

                Dim movedPolyline = New Polyline(points)
                ' Finds the point at the requested distance along the moved line and uses it as
                ' the second point of the new line.
                Dim newEndPoint = movedPolyline.getProjectionPoint(length)
                points(1) = newEndPoint

                Dim hole1 = New HoleLine(Me._planned.Id, points, _planned.Radius, _planned.Breakthrough, comments)
                If chargeRule <> SurveyChargeRule.NoCopy Then
                    Me.CloneCharges(Me._charges)
                    UpdateChargesHandlesConsiderNewHoleCollarAndToe(hole1, Me._planned, Me._charges, chargeRule)
                End If

                _surveyed = hole1
                OnLockedUpdated()
                RaiseEvent HoleSurveyed(Me)
                OnSurveyedHoleRemoved()
            End If
        End Sub

        Public Sub ConvertToSurveyedHoleWithNewToe(ByVal toe As Point3, ByVal chargeRule As SurveyChargeRule, Optional ByVal comments As String = "")
            If toe IsNot Nothing AndAlso _surveyed Is Nothing AndAlso Not Me.IsSurveyed Then

                Dim hole1 = New HoleLine(Me._planned.Id, Me._planned.Polyline.Points.ToList(),
                                         Me._planned.Radius, Me._planned.Breakthrough, comments)
                ' Only the toe changes. The collar and any other planned points are kept.
                hole1.Toe = toe

                If chargeRule <> SurveyChargeRule.NoCopy Then
                    Me.CloneCharges(Me._charges)
                    UpdateChargesHandlesConsiderNewHoleCollarAndToe(hole1, Me._planned, Me._charges, chargeRule)
                End If

                _surveyed = hole1
                OnLockedUpdated()
                RaiseEvent HoleSurveyed(Me)
                OnSurveyedHoleRemoved()
            End If
        End Sub

        Public Sub ConvertToSurveyedHoleWithNewLength(ByVal lengthFromCollar As Double, ByVal chargeRule As SurveyChargeRule, Optional ByVal comments As String = "")
            If Me._surveyed IsNot Nothing OrElse Me.IsSurveyed Then
                Return
            End If

            Dim surveyedLine As HoleLine = New HoleLine(_planned.Id, _planned.Polyline.Points.ToList(), _planned.Radius, _planned.Breakthrough, comments)

            ' The new toe is the point at lengthFromCollar along the planned line's own path.
            surveyedLine.Toe = surveyedLine.Polyline.getProjectionPoint(lengthFromCollar)

            If chargeRule <> SurveyChargeRule.NoCopy AndAlso _charges.Count > 0 Then
                CloneCharges(_charges)
                UpdateChargesHandlesConsiderNewHoleCollarAndToe(surveyedLine, _planned, _charges, chargeRule)
            End If

            _surveyed = surveyedLine
            OnLockedUpdated()
            RaiseEvent HoleSurveyed(Me)
            OnSurveyedHoleRemoved()
        End Sub

        Public Sub ConvertToSurveyedHoleWithNewCollarAndToe(ByVal collar As Point3, ByVal toe As Point3, ByVal chargeRule As SurveyChargeRule, Optional ByVal comments As String = "")
            Dim surveyedLine As HoleLine = Nothing
            If _surveyed IsNot Nothing OrElse IsSurveyed Then
                Return
            End If
            ' Builds a straight two-point line, whatever shape the planned line had.
            surveyedLine = New HoleLine(_planned.Id, New List(Of Point3)(New Point3() {collar, toe}), _planned.Radius, _planned.Breakthrough, comments)
            Dim copycharges As Boolean = (chargeRule <> SurveyChargeRule.NoCopy) AndAlso _charges.Count > 0
            If copycharges Then
                CloneCharges(_charges)
                UpdateChargesHandlesConsiderNewHoleCollarAndToe(surveyedLine, _planned, _charges, chargeRule)
            End If
            _surveyed = surveyedLine
            OnLockedUpdated()
            RaiseEvent HoleSurveyed(Me)
            OnSurveyedHoleRemoved()
        End Sub

        Public Sub ConvertToSurveyedHoleWithNewCollarLengthAndRotation(ByVal collar As Point3, ByVal length As Double, ByVal rotation As Double, ByVal chargeRule As SurveyChargeRule, Optional ByVal comments As String = "")
            Dim surveyedLine As HoleLine = Nothing
            Dim dir As Vector3
            Dim newToe As Point3

            If _surveyed IsNot Nothing OrElse Me.IsSurveyed Then
                Return
            End If

            ' Depends on Ring being set, because the direction is built in the ring plane's own
            ' coordinates.
            Dim planecsp As CoordinatePlane3 = New CoordinatePlane3(Me.Ring.plane)
            ' Normalises the angle to [0, 360). For example, -90 Mod 360 is -90, which becomes
            ' 270.
            rotation = (rotation Mod 360)
            If (rotation < 0) Then
                rotation = (360 + rotation)
            End If
            Dim rad As Double = AngleConvention.Convert(rotation, AngleConvention.Unit.Degree, AngleConvention.Unit.Radian)
            Dim y As Double = System.Math.Sin(rad)
            Dim x As Double = System.Math.Cos(rad)
            ' Unit direction in the plane's 2D coordinates. For example, 0° gives (1, 0) and 90°
            ' gives (0, 1), stored in single precision for VectorF.
            Dim vf As VectorF = New VectorF(CSng(x), CSng(y))
            ' The plane direction is mapped into world space and normalised, so the toe lies
            ' exactly the given length from the collar.
            Dim norm As Vector3 = ViewportCoordinates.To_World(planecsp, vf).norm
            dir = length * norm
            newToe = (collar + dir)

            surveyedLine = New HoleLine(Me._planned.Id, New List(Of Point3)(New Point3() {collar, newToe}), Me._planned.Radius, Me._planned.Breakthrough, comments)
            If chargeRule <> SurveyChargeRule.NoCopy AndAlso Me._charges.Count > 0 Then
                Me.CloneCharges(Me._charges)
                UpdateChargesHandlesConsiderNewHoleCollarAndToe(surveyedLine, Me._planned, Me._charges, chargeRule)
            End If

            Me._surveyed = surveyedLine
            Me.OnLockedUpdated()
            RaiseEvent HoleSurveyed(Me)
            Me.OnSurveyedHoleRemoved()
        End Sub

        ''' <summary>
        ''' Only acts on a hole that has both lines. It discards the backup charges, and Charges
        ''' then returns the untouched planned charges again.
        ''' </summary>
        Public Sub RemoveSurveyedHole()
            If Me._planned Is Nothing OrElse _surveyed Is Nothing Then
                Return
            End If
            InitBackupCharges()
            _surveyed = Nothing
            OnLockedUpdated()

            RaiseEvent SurveyedHoleRemoved(Me)
            OnSurveyedHoleRemoved()
        End Sub

#End Region

#Region "Common functions and properties"

        Public Overrides Function ToString() As String
            Return Id
        End Function

        Public Function Clone() As Hole
            ' Cloning is delegated entirely to HoleFactory.BinaryStreamClone.
            Return HoleFactory.BinaryStreamClone(Me)
        End Function

        ''' <summary>
        ''' Copies every field from the backup's deep copy. Properties with setters are assigned
        ''' through them, so they raise their usual change notifications.
        ''' </summary>
        Public Sub Restore(ByVal backup As HoleBackup)
            If backup Is Nothing Then
                Throw New Exception("00b967b6-731a-40e7-b7b0-5728bb1afe4f")
            End If

            Me.Ring = backup.DeepCopy.Ring
            Me.Id = backup.DeepCopy.Id
            Me.Breakthrough = backup.DeepCopy.Breakthrough

            ' _surveyed is assigned before the charge comparison below, so Charges already refers
            ' to the collection matching the restored survey state.
            _planned = backup.DeepCopy.Planned
            _surveyed = backup.DeepCopy.Surveyed
            Me.DrillingParameters = backup.DeepCopy.DrillingParameters
            Me.LoadingParameters = backup.DeepCopy.LoadingParameters
            Me.ManuallyLocked = backup.DeepCopy.ManuallyLocked

            Me.PivotPoint = backup.DeepCopy.PivotPoint
            Me.IsSlotHole = backup.DeepCopy.IsSlotHole
            Me.Load = backup.DeepCopy.Load
            ' Each charge restores its own state first. The list itself is replaced only when its
            ' membership or order differs.
            backup.ChargesBackup.ForEach(Sub(c) c.Restore())

            Dim needRestoreChargeList As Boolean = True
            If backup.ChargesBackup.Count = Charges.Count _
               Then
                needRestoreChargeList = False

                For i As Integer = 0 To backup.ChargesBackup.Count - 1
                    ' The comparison is by reference and position. A single mismatch forces a full
                    ' rebuild of the list.
                    needRestoreChargeList = Not (backup.ChargesBackup(i).Charge Is Charges(i))

                    If needRestoreChargeList Then
                        Exit For
                    End If
                Next
            End If

            If needRestoreChargeList Then
                Me.Charges.Clear()
                Me.Charges.AddRange((From chargeBackup In backup.ChargesBackup Select chargeBackup.Charge).ToList())
            End If
        End Sub

#End Region

    End Class
End Namespace

' Keeps a four-level selection (scenario, drift, drift round, hole) in step, so that the selected
' items always form one chain of parent and child. Selecting a child pulls its parents into the
' selection through the parent setters, and changing a parent clears any child that does not
' belong to it; that clearing cascades down through the lower setters. Each setter stores its
' field before cascading, so the nested setters read the new value. For example, selecting hole H
' of round R, drift D and scenario S from an empty selection sets R, then D, then S. Their change
' notifications then fire innermost first: scenario, drift, round, hole. The selected objects' own
' PropertyChanged events are re-raised through the Active…PropertyChanged events, and the three
' collection properties are announced whenever their owner changes.
Imports System.ComponentModel

Namespace Drifting

	Public Class DriftInteractionObject
		Implements INotifyPropertyChanged

		#Region "Events"

		Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
		''' <summary>
		''' The setters call this with the PI_ constants; the string becomes PropertyName unchanged.
		''' </summary>
		Public Sub OnPropertyChanged(ByVal str As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
		End Sub

		''' <summary>
		''' Each of these is raised with Nothing as its arguments, once at the end of a setter that
		''' actually changed its value.
		''' </summary>
		Public Event ActiveScenarioChanged(sender As Object, e As EventArgs)
		Public Event ActiveDriftRoundChanged(sender As Object, e As EventArgs)
		Public Event ActiveDriftChanged(sender As Object, e As EventArgs)
		Public Event ActiveHoleChanged(sender As Object, e As EventArgs)

		''' <summary>
		''' These re-raise PropertyChanged from the currently selected object of each level, passing
		''' that object as sender rather than this one.
		''' </summary>
		Public Event ActiveScenarioPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		Public Event ActiveDriftRoundPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		Public Event ActiveDriftPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		Public Event ActiveHolePropertyChanged(sender As Object, e As PropertyChangedEventArgs)

		#End Region

		#Region "Properties"

		Private _ActiveDriftScenario As DriftScenario
		Public Const PI_ACTIVE_DRIFT_SCENARIO As String = "ActiveDriftScenario"
		Public Property ActiveDriftScenario As DriftScenario
			Get
				Return _ActiveDriftScenario
			End Get
			Set(ByVal Value As DriftScenario)
				' Reference equality returns early, which ends the cascade when a nested setter is
				' handed the value it already holds.
				If Value Is _ActiveDriftScenario Then Return
				Dim HadOldValue As Boolean = Not _ActiveDriftScenario Is Nothing

				If HadOldValue Then
					' The old scenario is unhooked before it is replaced, so it can no longer
					' raise events into this object.
					RemoveHandler _ActiveDriftScenario.PropertyChanged, AddressOf _scenario_PropertyChanged
				End If

				If Not _ActiveDriftScenario Is Nothing Then
					RemoveHandler _ActiveDriftScenario.Drifts.CollectionChanged, AddressOf _Drifts_CollectionChanged
				End If

				_ActiveDriftScenario = Value

				If Not _ActiveDriftScenario Is Nothing Then
					AddHandler _ActiveDriftScenario.PropertyChanged, AddressOf _scenario_PropertyChanged
				End If

				If Not _ActiveDriftScenario Is Nothing Then
					AddHandler _ActiveDriftScenario.Drifts.CollectionChanged, AddressOf _Drifts_CollectionChanged
				End If

				' The drift is cleared when it belongs to another scenario or when no scenario is
				' selected; clearing it also clears the round and the hole.
				If ((Not _ActiveDriftScenario Is Nothing) AndAlso _
				(Not Me.ActiveDrift Is Nothing) AndAlso _
				(Not Me.ActiveDrift.Scenario Is _ActiveDriftScenario)) OrElse _
				(_ActiveDriftScenario Is Nothing) Then
					Me.ActiveDrift = Nothing
				End If

				OnPropertyChanged(PI_ACTIVE_DRIFT_SCENARIO)
				' DriftCollection is read from the scenario, so it is announced as changed too.
				OnPropertyChanged(PI_DRIFT_COLLECTION)

				RaiseEvent ActiveScenarioChanged(Me, Nothing)
			End Set
		End Property
		Public Const PI_ACTIVE_DRIFT As String = "ActiveDrift"
		Private _ActiveDrift As Drift
		Public Property ActiveDrift As Drift
			Get
				Return _ActiveDrift
			End Get
			Set(ByVal Value As Drift)
				If Value Is _ActiveDrift Then Return
				Dim HadOldValue As Boolean = Not _ActiveDrift Is Nothing

				If HadOldValue Then
					RemoveHandler _ActiveDrift.PropertyChanged, AddressOf _ActiveDrift_Changed
				End If

				_ActiveDrift = Value

				If Not _ActiveDrift Is Nothing Then
					AddHandler _ActiveDrift.PropertyChanged, AddressOf _ActiveDrift_Changed
				End If

				If Not _ActiveDrift Is Nothing Then
					' Selecting a drift also selects its scenario; the scenario setter then keeps
					' this drift because its Scenario matches.
					If _ActiveDrift.Scenario IsNot ActiveDriftScenario Then
						ActiveDriftScenario = _ActiveDrift.Scenario
					End If
				End If

				' This is the same rule one level down: a round from another drift, or any round
				' once the drift is cleared, is dropped.
				If (Not _ActiveDrift Is Nothing AndAlso Not Me.ActiveDriftRound Is Nothing AndAlso _
				Not Me.ActiveDriftRound.Drift Is _ActiveDrift) OrElse _
				_ActiveDrift Is Nothing Then
					Me.ActiveDriftRound = Nothing
				End If

				OnPropertyChanged(PI_ACTIVE_DRIFT)
				OnPropertyChanged(PI_DRIFT_ROUND_COLLECTION)

				RaiseEvent ActiveDriftChanged(Me, Nothing)
			End Set
		End Property
		Public Const PI_ACTIVE_DRIFT_ROUND As String = "ActiveDriftRound"
		Private _ActiveDriftRound As DriftRound
		Public Property ActiveDriftRound As DriftRound
			Get
				Return _ActiveDriftRound
			End Get
			Set(ByVal value As DriftRound)
				If _ActiveDriftRound Is value Then Return

				If Not _ActiveDriftRound Is Nothing Then
					RemoveHandler _ActiveDriftRound.PropertyChanged, AddressOf _ActiveDriftRound_Changed
				End If

				_ActiveDriftRound = value

				If Not _ActiveDriftRound Is Nothing Then
					AddHandler _ActiveDriftRound.PropertyChanged, AddressOf _ActiveDriftRound_Changed
				End If

				' Clearing the round keeps the drift; a drift just chosen may be what cleared it.
				Dim DriftRound As Drift = If(Me.ActiveDriftRound Is Nothing, Nothing, Me.ActiveDriftRound.Drift)
				If DriftRound IsNot Nothing Then Me.ActiveDrift = DriftRound

				If Not Me.ActiveDriftRound Is Nothing AndAlso _
				Not Me.ActiveDrift Is Me.ActiveDriftRound.Drift Then
					Me.ActiveDrift = Me.ActiveDriftRound.Drift
				End If

				' A hole is kept only if its DriftRound is the newly selected round.
				If (Not _ActiveDriftRound Is Nothing AndAlso Not Me.ActiveHole Is Nothing AndAlso _
				Not Me.ActiveHole.DriftRound Is _ActiveDriftRound) OrElse _
				_ActiveDriftRound Is Nothing Then
					Me.ActiveHole = Nothing
				End If

				OnPropertyChanged(PI_ACTIVE_DRIFT_ROUND)
				OnPropertyChanged(PI_HOLE_COLLECTION)

				RaiseEvent ActiveDriftRoundChanged(Me, Nothing)
			End Set
		End Property
		Public Const PI_ACTIVE_HOLE As String = "ActiveHole"
		Private _ActiveHole As DriftHole
		Public Property ActiveHole As DriftHole
			Get
				Return _ActiveHole
			End Get
			Set(ByVal Value As DriftHole)
				If Value Is _ActiveHole Then Return

				If Not _ActiveHole Is Nothing Then
					RemoveHandler _ActiveHole.PropertyChanged, AddressOf _ActiveHole_Changed
				End If

				_ActiveHole = Value

				If Not _ActiveHole Is Nothing Then
					AddHandler _ActiveHole.PropertyChanged, AddressOf _ActiveHole_Changed
				End If

				' Clearing the hole keeps the round and drift; a round just chosen may be what cleared it.
				If _ActiveHole IsNot Nothing Then Me.ActiveDriftRound = _ActiveHole.DriftRound

				' After the line above, this holds only if the round setter did not keep the
				' hole's round.
				If Not _ActiveHole Is Nothing AndAlso Not Me.ActiveDriftRound Is _ActiveHole.DriftRound Then
					Me.ActiveDriftRound = _ActiveHole.DriftRound
				End If

				OnPropertyChanged(PI_ACTIVE_HOLE)

				RaiseEvent ActiveHoleChanged(Me, Nothing)
			End Set
		End Property

		#End Region

		#Region "Methods"

		''' <summary>
		''' This is hooked only while a scenario is selected. When the active drift is no longer in
		''' the drifts, the selection below the scenario is cleared. A selected drift of Nothing
		''' returns from the setter at once.
		''' </summary>
		Private Sub _Drifts_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
			If Not Me.ActiveDriftScenario.Drifts.Contains(Me.ActiveDrift) Then
				Me.ActiveDrift = Nothing
			End If
		End Sub

		Private Sub _scenario_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
			RaiseEvent ActiveScenarioPropertyChanged(sender, e)

			' Every scenario change is forwarded, but only a change named by PI_DRIFTS
			' re-announces DriftCollection.
			If e.PropertyName <> ActiveDriftScenario.PI_DRIFTS Then Return
			OnPropertyChanged(PI_DRIFT_COLLECTION)
		End Sub

		Private Sub _ActiveDrift_Changed(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
			RaiseEvent ActiveDriftPropertyChanged(sender, e)

			' Only a change to the drift's rounds list re-announces DriftRoundCollection.
			If e.PropertyName <> Drift.PI_DRIFT_ROUNDS Then Return

			OnPropertyChanged(PI_DRIFT_ROUND_COLLECTION)
		End Sub

		Private Sub _ActiveDriftRound_Changed(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
			RaiseEvent ActiveDriftRoundPropertyChanged(sender, e)

			' Only a change named by DriftRound.PI_NAME re-announces HoleCollection.
			If e.PropertyName <> DriftRound.PI_NAME Then Return

			OnPropertyChanged(PI_HOLE_COLLECTION)
		End Sub

		Private Sub _ActiveHole_Changed(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
			RaiseEvent ActiveHolePropertyChanged(sender, e)
		End Sub

		#End Region

		Public Const PI_DRIFT_COLLECTION As String = "DriftCollection"
		Public Const PI_DRIFT_ROUND_COLLECTION As String = "DriftRoundCollection"
		Public Const PI_HOLE_COLLECTION As String = "HoleCollection"

		''' <summary>
		''' Each collection comes from the selected item one level up and is Nothing while that
		''' level is empty, so bindings see no list rather than an empty one.
		''' </summary>
		Public ReadOnly Property DriftCollection As DriftCollection
			Get
				Return If(Me.ActiveDriftScenario Is Nothing, Nothing, Me.ActiveDriftScenario.Drifts)
			End Get
		End Property

		Public ReadOnly Property DriftRoundCollection As DriftRoundCollection
			Get
				Return If(Me.ActiveDrift Is Nothing, Nothing, Me.ActiveDrift.DriftRounds)
			End Get
		End Property

		Public ReadOnly Property HoleCollection As DriftHoleCollection
			Get
				Return If(Me.ActiveDriftRound Is Nothing, Nothing, Me.ActiveDriftRound.Holes)
			End Get
		End Property
	End Class

End Namespace

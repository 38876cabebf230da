Imports System.ComponentModel
Imports ZaltaLor.Common.DataStructures

Namespace Drifting

  ''' <summary>
  ''' The observable lists of the drift model. Each belongs to the object that creates it, and every
  ''' item added is handed that owner (a drift its scenario, a round its drift, and so on).
  ''' </summary>
  Public Class DriftOwnedCollection(Of T As INotifyPropertyChanged)
    Inherits ObservableCollectionWithElementPropertyChanged(Of T)

    Private ReadOnly _setOwner As Action(Of T)

    Public Sub New(setOwner As Action(Of T))
      _setOwner = setOwner
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As T)
      _setOwner(item)
      MyBase.InsertItem(index, item)
    End Sub
  End Class

  Public Class DriftCollection
    Inherits DriftOwnedCollection(Of Drift)
    Public Sub New(scenario As DriftScenario)
      MyBase.New(Sub(d) d.Scenario = scenario)
    End Sub
  End Class

  Public Class DriftRoundCollection
    Inherits DriftOwnedCollection(Of DriftRound)
    Public Sub New(drift As Drift)
      MyBase.New(Sub(r) r.Drift = drift)
    End Sub
  End Class

  Public Class DriftHoleCollection
    Inherits DriftOwnedCollection(Of DriftHole)
    Public Sub New(round As DriftRound)
      MyBase.New(Sub(h) h.DriftRound = round)
    End Sub
  End Class

  Public Class DriftChargeCollection
    Inherits DriftOwnedCollection(Of DriftCharge)
    Public Sub New(hole As DriftHole)
      MyBase.New(Sub(c) c.Hole = hole)
    End Sub
  End Class

End Namespace

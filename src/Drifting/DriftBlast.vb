' Models a drift as a named list of rounds with optional metadata, and a drift charge that records
' the blast, hole, explosive and dimensions of one charge. Drift raises PropertyChanged for its
' name, and reports any change to the round collection or to a round inside it under the single
' name DriftRounds. Read and Write share one field order: version, name, round count, each round,
' a details flag, then the details. Clone writes to memory and reads back, so a copy carries only
' what Write persists. DriftCharge raises an event on each real change and compares its doubles
' within a tolerance of 0.0001.
Imports System.ComponentModel


Namespace Drifting


''' <summary>
''' For a sequence of drift procedure is required to analyze only one blast. How the blast is relevant changes in blast configurations are taken into account.
''' </summary>
Public Class Drift
    Implements INotifyPropertyChanged, Common.Core.Interfaces.IStreamable, ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Setters pass their PI_ constants here, so listeners can match the event's property name
    ''' against those constants.
    ''' </summary>
    Public Sub OnPropertyChanged(propertry_string As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertry_string))
    End Sub


    Private _scenario As DriftScenario

    Public Property Scenario As DriftScenario
        Get
            Return _scenario
        End Get
        Set(ByVal value As DriftScenario)
            ' Compares by reference, so assigning the same instance again does nothing.
            If _scenario Is value Then Exit Property
            _scenario = value


        End Set
    End Property

    Private _name As String

    ''' <summary>
    ''' identification of a drift.
    ''' </summary>
    Public Const PI_NAME As String = "Name"
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' Reassigning an equal name changes nothing and raises no event.
            If _name = value Then Exit Property
            _name = value
            OnPropertyChanged(PI_NAME)
        End Set
    End Property


    Private _driftRounds As DriftRoundCollection
    Public Const PI_DRIFT_ROUNDS As String = "DriftRounds"
    
    Public ReadOnly Property DriftRounds As DriftRoundCollection
        Get
            ' Created on first access, and the two handlers are attached only then, so they are
            ' attached once; Read also adds rounds through this getter, so rounds loaded from a
            ' stream get the same relays.
            If _driftRounds Is Nothing Then
                _driftRounds = New DriftRoundCollection(Me)
                AddHandler _driftRounds.PropertyChanged, AddressOf OnScenarioPropertyChanged
                AddHandler _driftRounds.ElementPropertyChanged, AddressOf OnScenarioElementPropertyChanged
            End If
            Return _driftRounds
        End Get
    End Property

    ''' <summary>
    ''' Changes to the collection itself are reported as a DriftRounds change.
    ''' </summary>
    Private Sub OnScenarioPropertyChanged(ByVal sender As Object, ByVal e As ComponentModel.PropertyChangedEventArgs)
        OnPropertyChanged(PI_DRIFT_ROUNDS)
    End Sub

    ''' <summary>
    ''' A property change inside any round is reported under the same name, so listeners watch one
    ''' property for both kinds of change.
    ''' </summary>
    Private Sub OnScenarioElementPropertyChanged(sender As Object, e As Common.DataStructures.ObservableCollectionWithElementPropertyChanged(Of DriftRound).ElementPropertyChangedEventArgs)
        OnPropertyChanged(PI_DRIFT_ROUNDS)
    End Sub


    Private _details As Common.Core.MetaData
    Public Const PI_DETAILS As String = "Details"
    <Browsable(False)>
    Public ReadOnly Property Details As Common.Core.MetaData
        Get
            ' Created on first access. Write checks the field rather than this property, so
            ' details that were never touched are not written.
            If _details Is Nothing Then
                _details = New Common.Core.MetaData()
            End If
            Return _details
        End Get
    End Property


    ''' <summary>
    ''' Written first by Write; Read passes it, with the version found in the stream, to
    ''' CheckVersion before parsing anything else.
    ''' </summary>
    Private Const VERSION As Integer = 2
    Public Sub Read(inputStream As IO.Stream) Implements Common.Core.Interfaces.IStreamable.Read
        Dim reader = New Common.Serialization.ExtendedBinaryReader(inputStream)
        Dim fileVersion = reader.ReadInt32()

        Common.Serialization.ExtendedBinaryReader.CheckVersion(VERSION, fileVersion, Me.GetType().Name)
        With reader
            ' A stream version below 1 reads nothing past the version number.
            If fileVersion >= 1 Then
                _name = .ReadString()
                ' Version 1 wrote the count but no rounds, so only version 2 rebuilds them.
                Dim clen = .ReadInt32()
                For i As Integer = 0 To clen - 1
                    ' Rounds are appended to the existing collection, so calling Read on a drift
                    ' that already has rounds adds to them. Each DriftRound reads its own bytes
                    ' from the shared stream in order.
                    If fileVersion >= 2 Then DriftRounds.Add(New DriftRound(inputStream))
                Next


                ' This flag matches the one Write puts down and tells whether a MetaData block
                ' follows.
                If .ReadBoolean() Then
                    _details = New Common.Core.MetaData(inputStream)
                End If
            End If
        End With

    End Sub


    Public Sub Write(outputStream As IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements Common.Core.Interfaces.IStreamable.Write
        Dim writer = New Common.Serialization.ExtendedBinaryWriter(outputStream)
        writer.Write(VERSION)

        With writer
            .Write(If(String.IsNullOrEmpty(Name), "<none>", Name))

            ' The count comes before the rounds so that Read knows how many times to loop.
            .Write(DriftRounds.Count)

            For Each round As DriftRound In DriftRounds
                ' Each round writes straight to the stream after the writer's earlier fields,
                ' which keeps the order Read expects.
                round.Write(outputStream, saveAsReleaseVersion)
            Next

            .Write(_details IsNot Nothing)
            If _details IsNot Nothing Then
                _details.Write(outputStream, saveAsReleaseVersion)
            End If
        End With
    End Sub

    Public Function Clone() As Drift
        ' Only written fields survive the copy; Scenario and any event subscribers are not carried
        ' over.
        Dim stream = New IO.MemoryStream()
        Write(stream, iRing.Aegis.Base.Version.Current)
        ' Write leaves the position at the end, so without rewinding, Read would start at the end
        ' of the stream.
        stream.Seek(0, IO.SeekOrigin.Begin)
        Return New Drift(stream)
    End Function

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function


    Public Sub New()
    End Sub

    Public Sub New(inputStream As IO.Stream)
        Read(inputStream)
    End Sub

End Class


Public Class DriftCharge
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub OnPropertyChanged(ByVal property_string As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(property_string))
    End Sub

    Private _blast As Common.Core.Blast
    Public Const PI_BLAST As String = "Blast"
    Public Property Blast As Common.Core.Blast
        Get
            Return _blast
        End Get
        Set(ByVal value As Common.Core.Blast)
            If _blast Is value Then Exit Property
            _blast = value
            OnPropertyChanged(PI_BLAST)
        End Set
    End Property


    Private _drift_hole As DriftHole
    Public Const PI_HOLE As String = "Hole"
    Public Property Hole As DriftHole
        Get
            Return _drift_hole
        End Get
        Set(ByVal value As DriftHole)
            If _drift_hole Is value Then Exit Property
            _drift_hole = value
            OnPropertyChanged(PI_HOLE)
        End Set
    End Property

    Private _radius As Double
    Public Const PI_RADIUS As String = "Radius"
    Public Property Radius As Double
        Get
            Return _radius
        End Get
        Set(ByVal value As Double)
            ' Changes within 0.0001 are ignored; for example, going from 2.0 to 2.00005 keeps 2.0
            ' and raises no event.
            If Common.Math.DoubleHelper.DoubleEquals(_radius, value, 0.0001) Then Exit Property
            _radius = value
            OnPropertyChanged(PI_RADIUS)
        End Set
    End Property


    Private _explosive As Common.Core.Explosive
    Public Const PI_EXPLOSIVE As String = "Explosive"
    Public Property Explosive As Common.Core.Explosive
        Get
            Return _explosive
        End Get
        Set(ByVal value As Common.Core.Explosive)
            If _explosive Is value Then Exit Property
            _explosive = value
            OnPropertyChanged(PI_EXPLOSIVE)
        End Set
    End Property

    Private _collar As Double
    Public Const PI_CHARGE_COLLAR As String = "Collar"
    Public Property Collar As Double
        Get
            Return _collar
        End Get
        Set(ByVal value As Double)
            If Common.Math.DoubleHelper.DoubleEquals(_collar, value, 0.0001) Then Exit Property
            ' Hole must be assigned before Collar, because its length is read here. A collar that
            ' is not below the hole length becomes 0: with a hole length of 3.0, a value of 1.2 is
            ' kept and 3.5 is stored as 0.
            _collar = If(value < Hole.Length, value, 0)
            OnPropertyChanged(PI_CHARGE_COLLAR)
        End Set
    End Property

    Private _length As Double
    Public Const PI_LENGTH As String = "Length"
    Public Property Length As Double
        Get
            Return _length
        End Get
        Set(ByVal value As Double)
            If Common.Math.DoubleHelper.DoubleEquals(_length, value, 0.0001) Then Exit Property
            _length = value
            OnPropertyChanged(PI_LENGTH)
        End Set
    End Property


End Class


End Namespace

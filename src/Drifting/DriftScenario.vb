' Holds a scenario's identifier, project link, optional metadata and a lazily created drift
' collection, and raises PropertyChanged whenever any of these changes. Changes to the drift
' collection, or to any drift inside it, are forwarded as a single "Drifts" notification. Write
' stores a version number, the ID, the drift count followed by each drift, and then a flag
' followed by the metadata when present. Read consumes that same layout in the same order. Clone
' round-trips through an in-memory stream, so a clone carries only what Write stores and its
' Project is left unset.
Imports System.ComponentModel
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.DataStructures
Imports System.IO

Namespace Drifting

  ''' <summary>
  ''' Model for the scenario, the object that holds the drifts.
  ''' </summary>
  <LicenseProvider(GetType(LicenceProvider))>
  Public Class DriftScenario
    Inherits Object
    Implements INotifyPropertyChanged
    Implements ICoreEntity
    Implements IStreamable
    Implements ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(str As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
    End Sub

    ''' <summary>
    ''' Reference to the project to which the scenario belongs.
    ''' </summary>
    Public Const PI_PROJECT_REFERENCE As String = "Project"
    Protected _project As Object
    Public Property Project As Object
      Get
        Return _project
      End Get
      Set(value As Object)
        ' Changes is True when the value is the same reference, so assigning the current object
        ' returns without raising an event.
        Dim Changes As Boolean = (_project Is value)
        If Changes Then Return
        _project = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Project"))
      End Set
    End Property


    ''' <summary>
    ''' Identifier for the scenario
    ''' </summary>
    Public Const PI_ID As String = "Id"
    Protected _id As String
    Public Property ID As String Implements ICoreEntity.ID
      Get
        Return _id
      End Get
      Set(value As String)
        ' String.Equals treats two Nothing values as equal but Nothing and "" as different, so
        ' switching between them still notifies.
        Dim Changes As Boolean = Not String.Equals(_id, value)
        If Not Changes Then Return
        _id = value
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Id"))
      End Set
    End Property

    ''' <summary>
    ''' Additional information about the scenario
    ''' </summary>
    Public Const PI_DETAILS As String = "Details"
    Private _details As Common.Core.MetaData
    <Browsable(False)>
    Public ReadOnly Property Details As Common.Core.MetaData
      Get
        ' Merely reading Details creates an empty MetaData, which Write will then serialize
        ' because it tests _details for Nothing.
        If _details Is Nothing Then _details = New Common.Core.MetaData
        Return _details
      End Get
    End Property


    ''' <summary>
    ''' Holding the drifts for the scenario
    ''' </summary>
    Public Const PI_DRIFTS As String = "Drifts"
    Private _drifts As DriftCollection
    Public ReadOnly Property Drifts As DriftCollection
      Get
        If _drifts Is Nothing Then
          _drifts = New DriftCollection(Me)
          ' Handlers are attached only once, when the collection is first created.
          AddHandler _drifts.PropertyChanged, AddressOf ElementPropertyChanged
          AddHandler _drifts.ElementPropertyChanged, AddressOf ElementPropertyChanged
        End If
        Return _drifts
      End Get
    End Property
    ''' <summary>
    ''' Both overloads map to the same "Drifts" notification; AddressOf picks whichever matches each
    ''' event's delegate signature.
    ''' </summary>
    Private Sub ElementPropertyChanged(sender As Object, e As ObservableCollectionWithElementPropertyChanged(Of Drift).ElementPropertyChangedEventArgs)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Drifts"))
    End Sub

    Private Sub ElementPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Drifts"))
    End Sub

    Private Const Version As Integer = 1

    'Read and write
    Sub Read(inputStream As Stream) Implements IStreamable.Read
      Dim Reader As New Common.Serialization.ExtendedBinaryReader(inputStream)
      Dim ThisVersion As Integer = Reader.ReadInt32
      Common.Serialization.ExtendedBinaryReader.CheckVersion(Version, ThisVersion, Me.GetType.Name)

      ' Every field is read only for stored version 1 or later.
      If ThisVersion >= 1 Then
        ID = Reader.ReadString
        ' read in the drifts
        Dim numberOfDrifts = Reader.ReadInt32
        ' A count of zero or less reads no drifts. Add appends to any drifts already present,
        ' because Read does not clear the collection.
        For currDrift = 0 To numberOfDrifts - 1
          ' Each Drift reads its own bytes from the stream, so this order must match Write.
          Drifts.Add(New Drift(inputStream))
        Next
        ' Read in the metadata
        If Reader.ReadBoolean = True Then _details = New Common.Core.MetaData(inputStream)
      End If
    End Sub

    Sub Write(outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
      Dim Writer As New Common.Serialization.ExtendedBinaryWriter(outputStream)
      Writer.Write(Version)

      ' An ID of Nothing is stored as "", so it comes back as "" after a round trip.
      Writer.Write(If(String.IsNullOrEmpty(ID), "", ID))

      Writer.Write(Drifts.Count)
      For Each currentDrift In Drifts
        currentDrift.Write(outputStream, saveAsReleaseVersion)
      Next
      ' This flag tells Read whether a MetaData block follows.
      Writer.Write(Not _details Is Nothing)
      If Not _details Is Nothing Then Details.Write(outputStream, saveAsReleaseVersion)
    End Sub

    Function Clone() As DriftScenario
      Dim Dst As New IO.MemoryStream
      Write(Dst, iRing.Aegis.Base.Version.Current)
      ' The stream is rewound so that the constructor reads from the version number onward.
      Dst.Seek(0, IO.SeekOrigin.Begin)
      Return New DriftScenario(Dst)
    End Function

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
      Return Clone()
    End Function

    Shared Sub New()
      ' The shared constructor validates the licence once, before the type is first used.
      LicenseManager.Validate(GetType(DriftScenario))
    End Sub

    Sub New()

    End Sub

    Sub New(Input As Stream)
      Read(Input)
    End Sub

  End Class

End Namespace

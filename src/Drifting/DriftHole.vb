' Models one drill hole in a drift round as a 3D polyline running from collar (first point) to toe
' (last point), with a name, a diameter, charges and details. The Name, Polyline, Diameter, Collar
' and Toe setters raise PropertyChanged with the matching PI_ constant. Changes in the lazily
' created charge collection, and in its elements, are forwarded as a Charges change. The polyline
' is kept in local coordinates, and its world form needs DriftRound to be set. Read and Write
' stream a versioned binary record in a fixed field order that leaves out the charges and the
' round link.
Imports System.ComponentModel
Imports ZaltaLor.Rendering
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Core

Namespace Drifting

  <LicenseProvider(GetType(j.gg))>
  Public Class DriftHole

    Implements INotifyPropertyChanged
    Implements Common.Core.Interfaces.IStreamable

    ''' <summary>
    ''' Runs once before the type is first used. If LicenseManager.Validate finds no valid license
    ''' it throws, and any later use of DriftHole then fails.
    ''' </summary>
    Shared Sub New()
      LicenseManager.Validate(GetType(DriftHole))
    End Sub

#Region "Properties"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub OnPropertyChanged(property_string As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(property_string))
    End Sub

    Private m_round As DriftRound
    Property DriftRound() As DriftRound
      Get
        Return m_round
      End Get
      Set(value As DriftRound)
        ' The round is compared by reference, so assigning the same round again does nothing.
        ' Unlike the other setters, this one raises no PropertyChanged.
        Dim Equals As Boolean = (m_round Is value)
        If Equals Then Exit Property
        m_round = value
      End Set
    End Property


    Public Const PI_POLYLINE As String = "Polyline"
    Private m_polyline As Polyline
    Property Polyline() As Polyline
      Get
        Return m_polyline
      End Get
      Set(ByVal value As Polyline)
        If Polyline.Equals(value, m_polyline) Then Exit Property
        m_polyline = value
        OnPropertyChanged(PI_POLYLINE)
      End Set
    End Property

    ReadOnly Property Polyline_WorldCoordinates() As Polyline
      Get
        ' Without a round there is no coordinate system to convert with, so callers get Nothing
        ' rather than the local polyline.
        If Me.DriftRound Is Nothing Then Return Nothing
        Return LocalCoordinates.To_World(DriftRound.CoordinateSystem, Polyline)
      End Get
    End Property


    Public Const PI_NAME As String = "Name"
    Private m_name As String
    Property Name() As String
      Get
        Return m_name
      End Get
      Set(ByVal value As String)
        Dim Equals As Boolean = String.Equals(m_name, value)
        If Equals Then Exit Property
        m_name = value
        OnPropertyChanged(PI_NAME)
      End Set
    End Property


    Public Const PI_COLLAR As String = "Collar"
    Property Collar() As Point3
      Get
        ' Collar and Toe work on the polyline's points in place, so Polyline must be set and hold
        ' at least one point. With a single point, collar and toe are the same point.
        Return Polyline.Points.First
      End Get
      Set(ByVal value As Point3)
        ' The existing polyline object is edited, so only Collar is raised, not Polyline.
        Polyline.SetPointAtIndex(0, value)
        OnPropertyChanged(PI_COLLAR)
      End Set
    End Property

    Public Const PI_TOE As String = "Toe"
    Property Toe() As Point3
      Get
        Return Polyline.Points.Last
      End Get
      Set(ByVal value As Point3)
        ' The last index is Count - 1, so for a three-point polyline this writes index 2.
        Polyline.SetPointAtIndex(Polyline.Points.Count - 1, value)
        OnPropertyChanged(PI_TOE)
      End Set
    End Property

    ReadOnly Property Length() As Single
      Get
        Return Polyline.Length
      End Get
    End Property


    Public Const PI_DIAMETER As String = "Diameter"
    Private m_diameter As Single
    Property Diameter() As Single
      Get
        Return m_diameter
      End Get
      Set(ByVal value As Single)
        ' Values within 0.0001 count as equal and are not stored. For example, setting 0.10005
        ' when 0.1 is held keeps 0.1 and raises nothing.
        Dim Equals As Boolean = (Math.Abs(m_diameter - value) < 0.0001)
        If Equals Then Exit Property
        m_diameter = value
        OnPropertyChanged(PI_DIAMETER)
      End Set
    End Property


    ReadOnly Property Direction() As Vector3
      Get
        Return Polyline.Direction
      End Get
    End Property

    Sub SetHoleLength(new_hole_length As Single)
      ' The toe moves to the point getProjectionPoint gives for the new length. The collar stays
      ' put, and the Toe setter raises the notification.
      Toe = Polyline.getProjectionPoint(new_hole_length)
    End Sub

    Public Const PI_CHARGES As String = "Charges"
    Private m_charges As DriftChargeCollection
    ReadOnly Property Charges() As DriftChargeCollection
      Get
        ' The collection is built on first access, so both handlers are attached once.
        If m_charges Is Nothing Then
          m_charges = New DriftChargeCollection(Me)
          AddHandler m_charges.PropertyChanged, AddressOf OnChargePropertyChanged
          AddHandler m_charges.ElementPropertyChanged, AddressOf OnElementPropertyChanged
        End If
        Return m_charges
      End Get
    End Property

    Private Sub OnElementPropertyChanged(sender As Object, e As EventArgs)
      OnPropertyChanged(PI_CHARGES)
    End Sub

    Private Sub OnChargePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
      OnPropertyChanged(PI_CHARGES)
    End Sub

    Private m_details As Details
    Public ReadOnly Property Details As Details
      Get
        ' Details is created on first access, and Write streams it only if this getter has run.
        If m_details Is Nothing Then
          m_details = New Details
        End If
        Return m_details
      End Get
    End Property

#End Region

    Private Const VERSION As Integer = 1
    Public Sub Read(inputStream As IO.Stream) Implements Common.Core.Interfaces.IStreamable.Read
      Dim reader As New Common.Serialization.ExtendedBinaryReader(inputStream)
      Dim fileVersion As Integer = reader.ReadInt32()
      Common.Serialization.ExtendedBinaryReader.CheckVersion(VERSION, fileVersion, Me.GetType().Name)
      ' Fields are set directly, so reading raises no PropertyChanged. The order must match Write.
      m_name = reader.ReadString()
      m_diameter = reader.ReadSingle()
      ' A false flag leaves the current polyline in place rather than clearing it.
      If reader.ReadBoolean() Then m_polyline = PolylineBinarySerialization.Read(inputStream)
      ' Reading goes through the property, so Details is created if it does not exist yet.
      If reader.ReadBoolean() Then Details.Read(inputStream)
    End Sub

    ''' <summary>
    ''' saveAsReleaseVersion only reaches the polyline and details writers. The hole's own VERSION
    ''' is written unchanged.
    ''' </summary>
    Public Sub Write(outputStream As IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements Common.Core.Interfaces.IStreamable.Write
      Dim writer As New Common.Serialization.ExtendedBinaryWriter(outputStream)
      writer.Write(VERSION)
      ' Charges refer to blasts and explosives held elsewhere, so they are not written.
      writer.Write(If(m_name Is Nothing, String.Empty, m_name))
      writer.Write(m_diameter)
      ' Each optional part is preceded by a presence flag, which Read checks with ReadBoolean in
      ' the same order.
      writer.Write(m_polyline IsNot Nothing)
      If m_polyline IsNot Nothing Then PolylineBinarySerialization.Write(m_polyline, outputStream, saveAsReleaseVersion)
      writer.Write(m_details IsNot Nothing)
      If m_details IsNot Nothing Then m_details.Write(outputStream, saveAsReleaseVersion)
    End Sub

  End Class

End Namespace

' Holds one hole-diameter record for a drill rig: an integer ID, a hole diameter and a drilling
' time per length, each raising PropertyChanged only when its value actually changes. Persistence
' uses a versioned binary layout: Write emits the record, and Read or the stream constructor
' restores it. Clone round-trips through a MemoryStream using that same pair. Dirty tracking
' relies on the clone: Reset snapshots the current values, IsDirty compares the record with that
' snapshot through the value-based Equals, and Revert copies the snapshot's properties back.
Option Explicit On
Option Strict On

Imports iRing.Utilities.Serialization.Binary
Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.Core.Interfaces
Imports iRing.Aegis.Base

Namespace Common.Core
<LicenseProvider(GetType(ComponentLicenseProvider))> _
Partial Public Class DrillRigHoleDiameter
    Implements INotifyPropertyChanged
    Implements IDirty
    Implements IEquatable(Of DrillRigHoleDiameter)
    Implements IStreamable
    Implements ICloneable
    Implements IUnique
    Implements IModifyUnique

#Region "Unique ID"
    ''' <summary>
    ''' The parameterless constructor sets this to a new Guid string, and reading a version 2 stream
    ''' replaces it with the stored value; Equals and GetHashCode ignore it.
    ''' </summary>
    Private _GUID As String
#End Region

#Region "Properties"
    Private _DrillRigHoleDiameterID As Integer
    Public Const PI_DRILLRIGHOLEDIAMETERID As String = "DrillRigHoleDiameterID"
    ''' <summary>
    ''' ID of DrillRigHoleDiameter 
    ''' </summary>
    Public Property DrillRigHoleDiameterID As Integer
        Get
            Return _DrillRigHoleDiameterID
        End Get
        Set(ByVal value As Integer)
            ' Returning early on an equal value keeps PropertyChanged from firing for assignments
            ' that change nothing.
            If _DrillRigHoleDiameterID = value Then
                Exit Property
            End If
            _DrillRigHoleDiameterID = value
            OnPropertyChanged(PI_DRILLRIGHOLEDIAMETERID)
        End Set
    End Property

    Private _HoleDiameter As Double
    Public Const PI_HOLEDIAMETER As String = "HoleDiameter"
    ''' <summary>
    ''' Diameter of hole drilled in reference head 
    ''' </summary>
    Public Property HoleDiameter As Double
        Get
            Return _HoleDiameter
        End Get
        Set(ByVal value As Double)
            If _HoleDiameter = value Then
                Exit Property
            End If
            _HoleDiameter = value
            OnPropertyChanged(PI_HOLEDIAMETER)
        End Set
    End Property

    Private _TimePerLength As Double
    Public Const PI_TIMEPERLENGTH As String = "TimePerLength"
    ''' <summary>
    ''' Time to drill one inch of hole 
    ''' </summary>
    Public Property TimePerLength As Double
        Get
            Return _TimePerLength
        End Get
        Set(ByVal value As Double)
            If _TimePerLength = value Then
                Exit Property
            End If
            _TimePerLength = value
            OnPropertyChanged(PI_TIMEPERLENGTH)
        End Set
    End Property
#End Region

#Region "Events"

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#End Region

#Region "IModifyUnique"
    ReadOnly Property UniqueID As Integer Implements IUnique.UniqueID
        Get
            Return DrillRigHoleDiameterID
        End Get
    End Property

    Sub SetUniqueID(ByVal value As Integer) Implements IModifyUnique.SetUniqueID
        DrillRigHoleDiameterID = value
    End Sub
#End Region

#Region "IUnique"
    ReadOnly Property GUID As String Implements IUnique.GUID
        Get
            Return _GUID
        End Get
    End Property
#End Region

#Region "IDirty"
    ''' <summary>
    ''' Snapshot taken by Reset. Until Reset runs it is Nothing, so the typed Equals returns False
    ''' and IsDirty reports True.
    ''' </summary>
    Dim _Original As DrillRigHoleDiameter

    Function IsDirty() As Boolean Implements IDirty.IsDirty
        Return Not Equals(_Original)
    End Function

    Sub Reset() Implements IDirty.Reset
        _Original = Me.Clone
    End Sub

    Sub Revert() Implements IDirty.Revert
        Reflection.CopyProperties(_Original, Me)
    End Sub
#End Region

#Region "ICloneable"
    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Function Clone() As DrillRigHoleDiameter
        ' Cloning is a write-then-read round trip, so a field that Write does not emit is lost in
        ' the copy. The GUID is written, so the clone ends up with the source's GUID rather than
        ' the fresh one its constructor first generates.
        Dim __Stream As New System.IO.MemoryStream
        Write(__Stream, CType(1000, iRing.Aegis.Base.Version))
        ' Rewinding is required because Write leaves the position at the end of the data, and
        ' reading from there would hit the end of the stream.
        __Stream.Seek(0, IO.SeekOrigin.Begin)
        Dim __New As New DrillRigHoleDiameter(__Stream, True)
        Return __New
    End Function
#End Region

#Region "IEquatable(Of DrillRigHoleDiameter)"
    ''' <summary>
    ''' Model implementation of Equals for Drill Rig Hole Diameter
    ''' </summary>
    Public Overloads Function Equals(ByVal other As DrillRigHoleDiameter) As Boolean Implements IEquatable(Of DrillRigHoleDiameter).Equals
        ' Nothing converts to False here, so comparing with a null record yields False.
        If other Is Nothing Then Return Nothing
        If Me Is other Then Return True
        ' Equality covers the three data fields only, so two records with different GUIDs but the
        ' same ID, diameter and time compare equal.
        Return DrillRigHoleDiameterID = other.DrillRigHoleDiameterID AndAlso _
       HoleDiameter = other.HoleDiameter AndAlso _
       TimePerLength = other.TimePerLength
    End Function
#End Region

#Region "IEquality"
    ''' <exclude />
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return Nothing
        ' An object of any other type also compares as False.
        If (Not (TypeOf (obj) Is DrillRigHoleDiameter)) Then Return Nothing
        Return Equals(CType(obj, DrillRigHoleDiameter))
    End Function

    ''' <exclude />
    Public Overrides Function GetHashCode() As Integer
        Dim __Hash As Integer
        ' The hash is the Xor of the same three fields that Equals compares, so equal records hash
        ' alike; because the fields are mutable, a record's hash changes when they are edited.
        __Hash = DrillRigHoleDiameterID.GetHashCode Xor _
             HoleDiameter.GetHashCode Xor _
             TimePerLength.GetHashCode
        Return __Hash
    End Function
#End Region

#Region "IStreamable"
    ''' <summary>
    ''' This is the layout version that Write emits and that Read passes to the version check.
    ''' </summary>
    Private Const _Version As Integer = 2

    Public Sub New()
        ' Every new instance gets a fresh GUID; an instance built from a stream keeps it only when
        ' the stream predates version 2.
        _GUID = System.Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Reads the DrillRigHoleDiameter from the stream as Read does. isClone is True for the copy made by Clone.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
        Me.New()
        ' Me.New() runs first so that a GUID exists even for version 1 streams, which carry none.
        Read(inputStream)
    End Sub

    Public Sub Read(ByVal inputStream As System.IO.Stream) Implements IStreamable.Read
        Dim r As New System.IO.BinaryReader(inputStream)
        ' The layout is an Int32 version, an Int32 ID, a Double diameter, an unused Double slot
        ' and a Double time per length, followed from version 2 on by the length-prefixed GUID
        ' string.
        Dim __CurrentVersion = r.ReadInt32
        VersionHelpers.CheckVersion(_Version, __CurrentVersion, Me.GetType().Name)
        With r
            If __CurrentVersion >= 1 Then
                _DrillRigHoleDiameterID = .ReadInt32
                _HoleDiameter = .ReadDouble
                ' This Double is read only to move past its slot, and its value is discarded;
                ' Write fills the slot with 0.
                Dim PI_BOUNDARYSHAPEID = .ReadDouble
                _TimePerLength = .ReadDouble
            End If
            If __CurrentVersion >= 2 Then
                _GUID = .ReadString
            End If
        End With
    End Sub

    Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        Dim w As New System.IO.BinaryWriter(outputStream)
        ' The version written is always the current _Version, so every stream written here
        ' includes the GUID.
        w.Write(_Version)
        With w
            .Write(_DrillRigHoleDiameterID)
            .Write(_HoleDiameter)
            .Write(CDbl(0))
            .Write(_TimePerLength)
            .Write(_GUID)
        End With
    End Sub
#End Region

    Shared Sub New()
        ' This runs once, before the type is first used. LicenseManager.Validate throws a
        ' LicenseException when no valid license is granted, which leaves the type unusable.
        LicenseManager.Validate(GetType(DrillRigHoleDiameter))
    End Sub

End Class
End Namespace

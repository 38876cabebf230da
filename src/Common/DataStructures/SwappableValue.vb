' Holds one double in two slots, a default and an alternate, plus a flag that picks which slot
' Value reads and writes. Setters raise PropertyChanged only on a real change: beyond a tiny
' deadband for the doubles, or a flip of the flag. A binary Write/Read round trip underlies Clone,
' Revert and the stream constructor. Dirty tracking compares the current fields with a snapshot
' taken at construction or on Reset.
Imports System.ComponentModel
Imports System.IO
Imports iRing.Utilities
Imports ZaltaLor.Common.Core.Interfaces
Imports iRing.Utilities.Serialization.Binary

Namespace Common.DataStructures
    Public Class SwappableValue
        Implements IEquatable(Of SwappableValue), IStreamable, IDirty
        Implements INotifyPropertyChanged, ICloneable

        ''' <summary>
        ''' Setters treat a difference of at most this size as no change, so setting 2.000000000005
        ''' over a stored 2.0 keeps 2.0 and raises no event.
        ''' </summary>
        Private Const deadband As Double = 0.00000000001

        Private _defaultValue As Double
        Public Property DefaultValue As Double
            Get
                Return _defaultValue
            End Get
            Set(value As Double)
                Dim unchanged As Boolean = System.Math.Abs(value - _defaultValue) <= deadband
                If unchanged Then Exit Property
                _defaultValue = value
                OnPropertyChanged(NameOf(DefaultValue))
            End Set
        End Property

        Private _alternateValue As Double
        Public Property AlternateValue As Double
            Get
                Return _alternateValue
            End Get
            Set(value As Double)
                Dim unchanged As Boolean = System.Math.Abs(value - _alternateValue) <= deadband
                If unchanged Then Exit Property
                _alternateValue = value
                OnPropertyChanged(NameOf(AlternateValue))
            End Set
        End Property

        Private _useAlternateValue As Boolean
        Public Property UseAlternateValue As Boolean
            Get
                Return _useAlternateValue
            End Get
            Set(value As Boolean)
                Dim changed As Boolean = _useAlternateValue <> value
                If changed = False Then Exit Property
                _useAlternateValue = value
                OnPropertyChanged(NameOf(UseAlternateValue))
            End Set
        End Property

        ''' <summary>
        ''' Setting Value while the flag is False writes only DefaultValue and leaves AlternateValue
        ''' as it was, while flipping the flag later changes what Value returns without writing
        ''' either slot.
        ''' </summary>
        Public Property Value As Double
            Get
                Dim alternateSelected As Boolean = UseAlternateValue
                Return If(alternateSelected, AlternateValue, DefaultValue)
            End Get
            Set(val As Double)
                If UseAlternateValue Then
                    AlternateValue = val
                Else
                    DefaultValue = val
                End If
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub OnPropertyChanged(property_str As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(property_str))
        End Sub

        ''' <summary>
        ''' Uses exact equality rather than the setters' deadband, so values 1e-12 apart count as
        ''' different even though a setter would not have stored the change.
        ''' </summary>
        Public Overloads Function Equals(other As SwappableValue) As Boolean Implements IEquatable(Of SwappableValue).Equals
            If other Is Nothing Then Return False
            If Me Is other Then Return True
            Dim equal As Boolean = (_defaultValue = other.DefaultValue AndAlso _alternateValue = other.AlternateValue AndAlso _useAlternateValue = other.UseAlternateValue)
            Return equal
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Me Is obj Then Return True
            ' Requires the exact same runtime type, so an instance of a derived class never equals
            ' a base instance.
            If obj Is Nothing OrElse Not obj.GetType.Equals(Me.GetType()) Then Return False
            Return Equals(CType(obj, SwappableValue))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCodes.CreateHashCode()
        End Function

        ''' <summary>
        ''' Fields are assigned directly rather than through the setters, so reading, and therefore
        ''' Revert, raises no PropertyChanged.
        ''' </summary>
        Public Sub Read(ByVal inputStream As IO.Stream) Implements IStreamable.Read
            Dim converter As IO.BinaryReader
            Dim streamVersion As Integer
            converter = New System.IO.BinaryReader(inputStream)
            streamVersion = converter.ReadInt32()
            VersionHelpers.CheckVersion(CurrentStreamVersion, streamVersion, Me.GetType().Name)
            With converter
                If streamVersion >= 1 Then
                    _defaultValue = .ReadDouble()
                    _alternateValue = .ReadDouble()
                    _useAlternateValue = .ReadBoolean()
                End If
            End With
        End Sub

        ''' <summary>
        ''' The version number and the field order must match what Read expects.
        ''' </summary>
        Public Sub Write(ByVal outputStream As IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
            Dim converter As New System.IO.BinaryWriter(outputStream)
            converter.Write(1)
            With converter
                .Write(_defaultValue)
                .Write(_alternateValue)
                .Write(_useAlternateValue)
            End With
        End Sub

        ''' <summary>
        ''' Snapshot compared by IsDirty, replaced by Reset and restored by Revert.
        ''' </summary>
        Private _lastSaved As SwappableValue

        Public Function IsDirty() As Boolean Implements IDirty.IsDirty
            Return (Not Me.Equals(_lastSaved))
        End Function

        Public Sub Reset() Implements IDirty.Reset
            _lastSaved = Me.Clone
        End Sub

        ''' <summary>
        ''' The snapshot is serialized and read back into this instance, and the seek is needed so
        ''' Read starts at the version integer instead of the end of the stream.
        ''' </summary>
        Public Sub Revert() Implements IDirty.Revert
            Dim mem As New MemoryStream
            _lastSaved.Write(mem, iRing.Aegis.Base.Version.Unknown)
            mem.Seek(0, SeekOrigin.Begin)
            Me.Read(mem)
        End Sub

        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' Without rewinding the stream, the new instance's Read would start at the end of the
        ''' stream instead of at the version integer.
        ''' </summary>
        Public Function Clone() As SwappableValue
            Dim stream As New MemoryStream
            Write(stream, iRing.Aegis.Base.Version.Unknown)
            stream.Seek(0, SeekOrigin.Begin)
            Return New SwappableValue(stream)
        End Function

        ''' <summary>
        ''' The snapshot is taken after all fields are set, so a new instance starts out not dirty.
        ''' </summary>
        Public Sub New(ByVal defaultValue As Double)
            Me.DefaultValue = defaultValue
            Me.AlternateValue = defaultValue
            Me.UseAlternateValue = False
            _lastSaved = Clone()
        End Sub

        Public Sub New(ByVal defaultValue As Double, ByVal alternateValue As Double)
            Me.DefaultValue = defaultValue
            Me.AlternateValue = alternateValue
            Me.UseAlternateValue = False
            _lastSaved = Clone()
        End Sub

        ''' <summary>
        ''' MemberwiseClone is used instead of Clone because Clone itself calls this constructor, so
        ''' calling Clone here would recurse without end.
        ''' </summary>
        Public Sub New(ByVal inputStream As IO.Stream)
            Read(inputStream)
            _lastSaved = CType(MemberwiseClone(), SwappableValue)
        End Sub

        Public Const PI_DEFAULTVALUE As String = "DefaultValue"
        Public Const PI_ALTERNATEVALUE As String = "AlternateValue"
        Public Const PI_USEALTERNATEVALUE As String = "UseAlternateValue"

        ''' <summary>
        ''' Must stay equal to the literal version that Write emits.
        ''' </summary>
        Private Const CurrentStreamVersion As Integer = 1
    End Class
End Namespace

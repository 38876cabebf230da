' Holds display settings for a block model (a selected field index, line and fill opacity, an
' inset with an absolute flag, and a show-values switch) and raises PropertyChanged with a
' per-property name constant whenever a setter changes a value. An instance is serialized as a
' version integer followed by the fields in a fixed order, and Clone makes its copy by
' round-tripping through that format. Value descriptions are held outside the stream so that the
' index converter on BlockModelField can show and parse names.
Option Strict On
Imports System.IO
Imports iRing.Aegis.Base
Imports System.ComponentModel
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.TypeConversion

Namespace Common.Core
<TypeConverter(GetType(GenericTypeConverter(Of BlockModelDisplayParameters)))>
Partial Public Class BlockModelDisplayParameters

    Implements iStreamable
    Implements ICloneable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Names for the possible BlockModelField indexes, read by
    ''' BlockModelDisplayValueIndexTypeConverter; Write does not store them, so a deserialized or
    ''' cloned instance starts without them.
    ''' </summary>
    Private _valueDescriptions As String()
    Public Const BLOCK_MODEL_FIELD_PROPERTY_IDENTIFIER As String = "BlockModelField"
    ''' <summary>
    ''' Lets a property grid show and accept description text in place of the raw index; the
    ''' converter finds the descriptions through this instance as its context.
    ''' </summary>
    <TypeConverter(GetType(BlockModelDisplayValueIndexTypeConverter))>
    Public Property BlockModelField() As Integer
        Get
            Return _blockModelField
        End Get
        Set
            ' Returning early on an equal value means subscribers are notified only when the value
            ' actually changes.
            If _blockModelField = value Then Return
            _blockModelField = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(BLOCK_MODEL_FIELD_PROPERTY_IDENTIFIER))
        End Set
    End Property
    Private _blockModelField As Integer

    ''' <summary>
    ''' Stores the given array reference as is; passing Nothing makes the converter return its
    ''' placeholders or defer to its base behaviour.
    ''' </summary>
    Public Sub setValueDescriptions(ByVal valueDescriptions As String())
        _valueDescriptions = valueDescriptions
    End Sub

    Public Function getValueDescriptions() As String()
        Return _valueDescriptions
    End Function

    Public Const LINE_OPACITY_PROPERTY_IDENTIFIER As String = "LineOpacity"
    Public Property LineOpacity As Double
        Get
            Return _lineOpacity
        End Get
        Set(ByVal value As Double)
            If _lineOpacity = value Then Return
            ' Clamps to the range 0 to 1, e.g. 1.5 is stored as 1 and -0.2 as 0.
            _lineOpacity = System.Math.Max(0, System.Math.Min(1, value))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(LINE_OPACITY_PROPERTY_IDENTIFIER))
        End Set
    End Property
    Private _lineOpacity As Double


    Public Const FILL_OPACITY_PROPERTY_IDENTIFIER As String = "FillOpacity"
    Public Property FillOpacity As Double
        Get
            Return _fillOpacity
        End Get
        Set(ByVal value As Double)
            If _fillOpacity = value Then Return
            _fillOpacity = System.Math.Max(0, System.Math.Min(1, value))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(FILL_OPACITY_PROPERTY_IDENTIFIER))
        End Set
    End Property
    Private _fillOpacity As Double

    Public Const INSET_PROPERTY_IDENTIFIER As String = "Inset"
    Public Property Inset As Double
        Get
            Return _inset
        End Get
        Set(ByVal value As Double)
            If _inset = value Then Return
            ' Unlike the opacities, the inset is stored without clamping, so any value, negatives
            ' included, is kept.
            _inset = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(INSET_PROPERTY_IDENTIFIER))
        End Set
    End Property
    Private _inset As Double

    Public Const INSET_IS_ABSOLUTE_PROPERTY_IDENTIFIER As String = "InsetIsAbsolute"
    Public Property InsetIsAbsolute As Boolean
        Get
            Return _insetIsAbsolute
        End Get
        Set(ByVal value As Boolean)
            If _insetIsAbsolute = value Then Return
            _insetIsAbsolute = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(INSET_IS_ABSOLUTE_PROPERTY_IDENTIFIER))
        End Set
    End Property
    Private _insetIsAbsolute As Boolean

    Public Const SHOW_VALUES_PROPERTY_IDENTIFIER As String = "ShowValues"
    Public Property ShowValues As Boolean
        Get
            Return _showValues
        End Get
        Set(ByVal value As Boolean)
            If _showValues = value Then Return
            _showValues = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(SHOW_VALUES_PROPERTY_IDENTIFIER))
        End Set
    End Property
    Private _showValues As Boolean

    ''' <summary>
    ''' Version number written at the head of every stream and checked against the stored one on
    ''' Read.
    ''' </summary>
    Private Const CURRENT_VERSION As Integer = 1
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the BlockModelDisplayParameters from the stream as Read does.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream)
        Me.New()
        Read(inputStream)
    End Sub

    Public Sub Read(ByVal inputStream As Stream) Implements iStreamable.Read
        Dim reader As New BinaryReader(inputStream)
        Dim fileVersion As Integer = reader.ReadInt32()
        VersionHelpers.CheckVersion(CURRENT_VERSION, fileVersion, Me.GetType().Name)
        ' Fields are assigned directly, so loading bypasses the setters: no PropertyChanged events
        ' fire and opacities are not re-clamped. The order must match Write exactly.
        _blockModelField = reader.ReadInt32()
        _lineOpacity = reader.ReadDouble()
        _fillOpacity = reader.ReadDouble()
        _inset = reader.ReadDouble()
        _insetIsAbsolute = reader.ReadBoolean()
        _showValues = reader.ReadBoolean()
    End Sub
    ''' <summary>
    ''' Writes the version, then the six fields in the order Read expects (an Int32, three Doubles,
    ''' two Booleans); the saveAsReleaseVersion argument does not change this layout.
    ''' </summary>
    Public Sub Write(outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements iStreamable.Write
        Dim writer As New BinaryWriter(outputStream)
        writer.Write(CURRENT_VERSION)
        writer.Write(_blockModelField)
        writer.Write(_lineOpacity)
        writer.Write(_fillOpacity)
        writer.Write(_inset)
        writer.Write(_insetIsAbsolute)
        writer.Write(_showValues)
    End Sub

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Copies by writing to a memory stream and reading back, so the copy has the same serialized
    ''' fields but no value descriptions and no event subscribers.
    ''' </summary>
    Public Function Clone() As BlockModelDisplayParameters
        Dim mem As New MemoryStream
        Write(mem, iRing.Aegis.Base.Version.iRing_2_5_22)
        ' Rewinds so the constructor starts reading at the version header written above.
        mem.Seek(0, SeekOrigin.Begin)
        Return New BlockModelDisplayParameters(mem)
    End Function
End Class
End Namespace

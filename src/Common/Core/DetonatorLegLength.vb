' Holds one leg-length entry: a length, a comment and a color. It raises PropertyChanged when a
' value changes, and supports binary streaming, value equality and dirty tracking. Clone writes
' the object to a memory stream and reads it back through the stream constructor. Reset keeps such
' a clone as a baseline, IsDirty compares against it with Equals, and Revert copies its properties
' back. DataSaveClass is a plain property carrier that converts to and from the live object. Both
' classes validate their license in a shared constructor before first use.
Imports System.ComponentModel
Imports System.IO
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary

Namespace Common.Core
<LicenseProvider(GetType(SimpleLicenseProvider))>
Partial Public Class DetonatorLegLength
    Implements INotifyPropertyChanged
    Implements Interfaces.IDirty
    Implements ICloneable
    Implements IEquatable(Of DetonatorLegLength)
    Implements Interfaces.IStreamable

#Region "Properties"
    ''' <summary>
    ''' Write puts this number first. Read uses the stream's number to choose fields: version 1
    ''' carries the length, a placeholder double and the comment, and version 2 adds the color.
    ''' </summary>
    Private Const CLASS_VERSION = 2
    Private _legLength As Double

    Public Property LegLength As Double
        Get
            Return _legLength
        End Get
        Set(value As Double)
            ' Uses exact Double comparison, so setting the same value raises no event.
            If _legLength = value Then Exit Property
            _legLength = value
            Me.OnPropertyChanged(NameOf(LegLength))
        End Set
    End Property

    Public Const PI_LEGLENGTH As String = "LegLength"

    Private _comment As String
    Public Property Comment As String
        Get
            Return _comment
        End Get
        Set(value As String)
            ' String.Compare counts Nothing as equal to Nothing but less than "". So changing
            ' Nothing to "" still raises the event.
            If String.Compare(_comment, value) = 0 Then Exit Property
            _comment = value
            Me.OnPropertyChanged(NameOf(Comment))
        End Set
    End Property
    Public Const PI_COMMENT As String = "Comment"

    Private _color As Color
    Public Property Color As Color
        Get
            Return _color
        End Get
        Set(value As Color)
            _color = value
            Me.OnPropertyChanged(NameOf(Color))
        End Set
    End Property
    Public Const PI_COLOR As String = "Color"

#End Region

#Region "Constructor"
    Shared Sub New()
        ' Runs once, before the type is first used. If validation fails it throws here, so no
        ' instance can be created.
        LicenseManager.Validate(GetType(DetonatorLegLength))
    End Sub
#End Region

#Region "Methods"

#Region "ICloneable Members"

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Me.Clone
    End Function

    ''' <summary>
    ''' Because the copy goes through Write and Read, it holds exactly the streamed fields, and a
    ''' Nothing comment comes back as "".
    ''' </summary>
    Public Shadows Function Clone() As DetonatorLegLength
        Dim ms As MemoryStream

        Const CLONE_CLASS_VERSION = 1000
        ms = New MemoryStream
        Me.Write(ms, CType(CLONE_CLASS_VERSION, iRing.Aegis.Base.Version))
        ms.Seek(0, SeekOrigin.Begin)
        Clone = New DetonatorLegLength(ms)
    End Function

#End Region

#Region "IDirty Members"

    ''' <summary>
    ''' Baseline set by Reset. Until Reset runs it is Nothing, Equals(Nothing) is False, and so
    ''' IsDirty reports True.
    ''' </summary>
    Private _clone As DetonatorLegLength

    Public Function IsDirty() As Boolean Implements Interfaces.IDirty.IsDirty
        Return Not Me.Equals(_clone)
    End Function

    Public Sub Reset() Implements Interfaces.IDirty.Reset
        _clone = Me.Clone
    End Sub

    Public Sub Revert() Implements Interfaces.IDirty.Revert
        Reflection.CopyProperties(_clone, _
                                  Me)
    End Sub

#End Region

#Region "INotifyPropertyChanged implementation"

    Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        Dim handler As PropertyChangedEventHandler

        ' Copying the delegate to a local means a handler removed after the Nothing check cannot
        ' make Invoke fail.
        handler = Me.PropertyChangedEvent
        If handler Is Nothing Then Exit Sub
        handler.Invoke(Me, _
                         New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region "IEquatable(Of DetonatorLegLength)"

    Public Overloads Function Equals(ByVal other As DetonatorLegLength) As Boolean _
    Implements IEquatable(Of DetonatorLegLength).Equals

        Dim result As Boolean

        If other Is Nothing Then Return False
        If Object.ReferenceEquals(Me, _
                                  other) Then Return True

        ' Fields are compared in order, returning at the first mismatch; the length uses exact
        ' Double equality.
        result = LegLength = other.LegLength
        If Not (result) Then Return False

        result = (String.Compare(Me.Comment, _
                                 other.Comment) = 0)
        If Not (result) Then Return False

        ' Colors are compared only by their ARGB value, so two colors with the same channels match
        ' however they were created.
        result = Me.Color.ToArgb = other.Color.ToArgb
        If Not (result) Then Return False

        Return True
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim result As Boolean
        If obj Is Nothing Then Return False
        If Not TypeOf obj Is DetonatorLegLength Then Return False
        result = Equals(DirectCast(obj, _
                            DetonatorLegLength))
        Return result
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim result As Integer
        Dim length As Double

        length = Me.LegLength
        ' XORs hashes of the same three values Equals compares. A Nothing comment hashes like "",
        ' which keeps the hash consistent for equal objects.
        result = length.GetHashCode Xor _
                    StringComparer.CurrentCulture.GetHashCode(If(Me.Comment, String.Empty)) Xor _
                    Me.Color.ToArgb.GetHashCode
        Return result
    End Function

#End Region

#Region "Basic streaming"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Reads the DetonatorLegLength from the stream as Read does.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream)
        Me.New()
        Read(inputStream)
    End Sub

    Public Sub Read(ByVal inputStream As Stream) _
    Implements Interfaces.IStreamable.Read

        Dim reader As BinaryReader
        Dim streamVersion As Integer

        reader = New BinaryReader(inputStream)
        streamVersion = reader.ReadInt32
        ' Checks the stream's version against CLASS_VERSION before any field is read.
        VersionHelpers.CheckVersion(CLASS_VERSION, streamVersion, Me.GetType.Name)
        With reader
            If streamVersion >= 1 Then
                Me._legLength = .ReadDouble
                ' Reads and discards the placeholder double that Write puts after the length.
                .ReadDouble()
                Me._comment = .ReadString()
            End If
            ' A version-1 stream has no color, so _color keeps its default.
            If streamVersion >= 2 Then Me._color = .ReadColor
        End With
    End Sub

    Public Sub Write(ByVal outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) _
    Implements Interfaces.IStreamable.Write
        Dim writer As BinaryWriter

        writer = New BinaryWriter(outputStream)
        ' The header is always CLASS_VERSION, and all fields follow in the version-2 layout that
        ' Read expects.
        writer.Write(CLASS_VERSION)

        With writer
            .Write(Me._legLength)
            ' Keeps the stream layout that Read skips with its discarded ReadDouble.
            .Write(0.0#) 'Dummy
            ' A Nothing comment is written as an empty one, so it reads back as "".
            .Write(If(Me._comment, String.Empty))
            .Write(Me._color)
        End With
    End Sub

#End Region

#Region "DataStoreClass"
    Public Shared Function LoadfromSaveObject(data As DataSaveClass) As DetonatorLegLength
        Return DataSaveClass.LoadToDetonatorLegLengthObject(data)
    End Function

    Public Function GetDataSaveObject() As DataSaveClass
        Return New DataSaveClass(Me)
    End Function

    <LicenseProvider(GetType(SimpleLicenseProvider))>
    Public Class DataSaveClass

        Shared Sub New()
            LicenseManager.Validate(GetType(DataSaveClass))
        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Copies the three values through the public properties; no events are involved on this
        ''' side.
        ''' </summary>
        Public Sub New(legLength As DetonatorLegLength)
            Me.LegLength = legLength.LegLength
            Comment = legLength.Comment
            Color = legLength.Color
        End Sub

        Public Shared Function LoadToDetonatorLegLengthObject(data As DataSaveClass) As DetonatorLegLength
            Dim result As DetonatorLegLength
            ' Values are set through the property setters of a new object, so a Nothing comment
            ' stays Nothing, unlike a streamed clone.
            result = New DetonatorLegLength
            result.LegLength = data.LegLength
            result.Comment = data.Comment
            result.Color = data.Color
            Return result
        End Function

        Public Property LegLength As Double
        Public Property Comment As String
        Public Property Color As Color

    End Class

#End Region

#End Region

End Class
End Namespace

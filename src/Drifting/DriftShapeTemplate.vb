' Holds a named and described drift shape and reports each change through two events raised
' together: PropertyChanged and Changed. Setting the name, description or shape raises them, and
' so does any property change inside the current shape. Write stores the template as a version
' number, name, description, a shape-present flag, then the shape's own data, and Read consumes
' that same order. Clone writes the template to a memory stream and rebuilds it through the stream
' constructor, so a copy holds only what serialization carries.
Imports System.ComponentModel
Imports System.IO
Imports ZaltaLor.Common
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.Serialization

Namespace Drifting
Partial Public Class DriftShapeTemplate : Implements ICloneable, INotifyPropertyChanged, IStreamable

    Private _description As String
    Private _name As String
    Private _shape As DriftShape

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event Changed(sender As Object, e As PropertyChangedEventArgs)

    Public Const PI_NAME As String = "Name"
    Public Const PI_DESCRIPTION As String = "Description"
    Public Const ID_SHAPE As String = "Shape"

    ''' <summary>
    ''' Written first by Write and passed to the version check in Read.
    ''' </summary>
    Private CLASS_VERSION As Integer = 1

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' Assigning an equal string is ignored, so listeners only hear real changes.
            Dim isEqual As Boolean = String.Equals(value, _name)
            If isEqual Then
                Return
            End If
            _name = value
            OnPropertyChanged(Me, New PropertyChangedEventArgs(PI_NAME))
        End Set
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            Dim isEqual As Boolean = String.Equals(_description, value)
            If isEqual Then
                Return
            End If
            _description = value
            OnPropertyChanged(Me, New PropertyChangedEventArgs(PI_DESCRIPTION))
        End Set
    End Property

    Public Property Shape As DriftShape
        Get
            Return _shape
        End Get
        Set(ByVal value As DriftShape)
            ' The shared two-argument Equals treats two Nothing values as equal and otherwise
            ' defers to DriftShape's own Equals.
            Dim isEqual As Boolean = Equals(_shape, value)
            If isEqual Then
                Return
            End If
            ' The handler is detached from the outgoing shape so that its later changes no longer
            ' reach this template's listeners.
            If Not _shape Is Nothing Then
                RemoveHandler _shape.PropertyChanged, AddressOf OnGeometryPropertyChanged
            End If
            _shape = value
            If Not _shape Is Nothing Then
                AddHandler _shape.PropertyChanged, AddressOf OnGeometryPropertyChanged
            End If
            OnPropertyChanged(Me, New PropertyChangedEventArgs(ID_SHAPE))
        End Set
    End Property

    ''' <summary>
    ''' Returns the same instance as Shape, without a setter.
    ''' </summary>
    Public ReadOnly Property Geometry As DriftShape
        Get
            Return _shape
        End Get

    End Property

    ''' <summary>
    ''' Both events always fire as a pair, with the same sender and arguments.
    ''' </summary>
    Private Sub OnPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(sender, e)
        RaiseEvent Changed(sender, e)
    End Sub

    ''' <summary>
    ''' Any change inside the shape is reported as a change of Shape, with this template as sender.
    ''' </summary>
    Private Sub OnGeometryPropertyChanged(sender As Object, e As EventArgs)
        OnPropertyChanged(Me, New PropertyChangedEventArgs(ID_SHAPE))
    End Sub
#Region "NETMF Serialization"

    ''' <summary>
    ''' The fields are assigned directly rather than through the setters, so reading raises no
    ''' change events.
    ''' </summary>
    Public Sub Read(inputStream As Stream) Implements IStreamable.Read
        Dim r As ExtendedBinaryReader = New ExtendedBinaryReader(inputStream)
        Dim ver = r.ReadInt32()
        ExtendedBinaryReader.CheckVersion(CLASS_VERSION, ver, Me.GetType.Name)
        ' For a version below 1, nothing past the version number is read and the fields keep their
        ' values.
        If ver < 1 Then
            Return
        End If

        _name = r.ReadString()
        _description = r.ReadString()
        Dim hasShape = r.ReadBoolean()
        If hasShape Then
            ' DriftShape reads its own data from the same stream, starting right after the flag.
            _shape = New DriftShape(inputStream)
        End If

    End Sub

    ''' <summary>
    ''' The field order here must match Read exactly, and saveAsReleaseVersion is only handed on to
    ''' the shape.
    ''' </summary>
    Public Sub Write(outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
        Dim r As ExtendedBinaryWriter = Nothing
        Dim hasShape As Boolean

        r = New ExtendedBinaryWriter(outputStream)
        r.Write(CLASS_VERSION)
        r.Write(_name)
        r.Write(_description)
        ' This flag tells Read whether shape data follows.
        r.Write(Not _shape Is Nothing)
        hasShape = Not _shape Is Nothing
        If hasShape Then
            _shape.Write(outputStream, saveAsReleaseVersion)
        End If
        r.Flush()

    End Sub

#End Region

#Region "DebugView"

#End Region

#Region "Equals And GetHashCode Implementation"

    ''' <summary>
    ''' The loop runs at most once and serves as a block that stops at the first differing field.
    ''' The exact type must match, so an instance of a derived type never equals a base instance.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim ret As Boolean
        If Object.ReferenceEquals(Me, obj) Then
            ret = True
        ElseIf obj Is Nothing OrElse obj.GetType() IsNot Me.GetType() Then
            ret = False
        Else
            Dim other As DriftShapeTemplate = DirectCast(obj, DriftShapeTemplate)
            ret = False
            Do While True
                If Not String.Equals(other._description, _description) Then
                    ret = False
                    Exit Do
                End If
                If Not String.Equals(other._name, _name) Then
                    ret = False
                    Exit Do
                End If
                If Not Equals(other._shape, _shape) Then
                    ret = False
                    Exit Do
                End If

                ret = True
                Exit Do
            Loop
        End If
        Return ret
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' CreateHashCode receives no field values, so the hash does not vary with name,
        ' description or shape.
        Return HashCodeHelper.CreateHashCode()
    End Function

#End Region

#Region "Copy Implementation"
    Public Function Clone() As DriftShapeTemplate
        Dim result As DriftShapeTemplate
        Dim stream As MemoryStream = New MemoryStream()
        Write(stream, iRing.Aegis.Base.Version.Current)
        ' Rewinding is required so that the constructor reads from the version number onward.
        stream.Seek(0, SeekOrigin.Begin)
        result = New DriftShapeTemplate(stream)
        Return result
    End Function

    Public Function CloneImplementation() As Object
        Return Clone()
    End Function

    ''' <summary>
    ''' ICloneable.Clone goes through CloneImplementation to Clone.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return CloneImplementation()
    End Function
#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds the template from serialized data that was laid out by Write.
    ''' </summary>
    Public Sub New(inputStream As IO.Stream)
        Read(inputStream)
    End Sub

End Class
End Namespace

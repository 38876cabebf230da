' Holds a diameter and velocity-of-detonation pair with a comment, and raises PropertyChanged only
' when a property value actually changes. Write and Read share one binary layout: an Int32 version
' marker, then the diameter, the velocity and the comment. Clone writes into a memory stream,
' rewinds it and passes it to the stream constructor. Equality and hashing both treat a missing
' comment the same as an empty one.
Namespace Common.Core
<ComponentModel.LicenseProvider(GetType(CustomLicenseContext2))>
Public Class VODDataPoint_DEPRECATED
    Implements ComponentModel.INotifyPropertyChanged
    Implements IEquatable(Of VODDataPoint_DEPRECATED)
    Implements Interfaces.IStreamable
    Implements ICloneable

    Private _Diameter As Double
    Public Const PI_DIAMETER As String = "Diameter"
    Private _VelocityOfDetonation As Double
    Public Const PI_VOD As String = "VelocityOfDetonation"
    Private _Comment As String
    Public Const PI_COMMENT As String = "Comment"

    Public Property Diameter As Double
        Get
            Return _Diameter
        End Get
        Set(value As Double)
            ' Equal values return early, so assigning the current value raises no PropertyChanged
            ' event.
            If _Diameter = value Then
                Exit Property
            End If

            _Diameter = value
            OnPropertyChanged(PI_DIAMETER)
        End Set
    End Property

    Public Property VelocityOfDetonation As Double
        Get
            Return _VelocityOfDetonation
        End Get
        Set(value As Double)
            If _VelocityOfDetonation = value Then
                Exit Property
            End If

            _VelocityOfDetonation = value
            OnPropertyChanged(PI_VOD)
        End Set
    End Property

    Public Property Comment As String
        Get
            Return _Comment
        End Get
        Set(value As String)
            ' String.Compare ranks Nothing below any string, so changing Nothing to an empty
            ' string still counts as a change and raises the event.
            If String.Compare(_Comment, value) = 0 Then
                Exit Property
            End If

            _Comment = value
            OnPropertyChanged(PI_COMMENT)
        End Set
    End Property

    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Const VERSION As Integer = 1

#Region "Constructors"

    Shared Sub New()
        ' Runs once before the type is first used; LicenseManager.Validate throws if the provider
        ' named on the class grants no license.
        ComponentModel.LicenseManager.Validate(GetType(VODDataPoint_DEPRECATED))
    End Sub

    Public Sub New()
        MyBase.New

    End Sub

    Public Sub New(ByVal inputstream As IO.Stream)
        Me.New()

    End Sub
#End Region


#Region "IStreamable"
    ''' <summary>
    ''' Writes to the stream
    ''' </summary>
    ''' <param name="outputstream"></param>
    ''' <remarks></remarks>
    Public Sub Write(ByVal outputStream As IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements Interfaces.IStreamable.Write
        Dim binaryWriter As IO.BinaryWriter = Nothing

        ' The writer is not disposed, because disposing a BinaryWriter closes its stream, and
        ' Clone still rewinds that stream afterwards.
        binaryWriter = New IO.BinaryWriter(outputStream)
        ' The literal 1 is an Integer, so four bytes are written, matching the ReadInt32 that Read
        ' checks.
        binaryWriter.Write(1)
        With binaryWriter
            .Write(_Diameter)
            '----------------------------------------------
            '---------------------- 1
            .Write(_VelocityOfDetonation)
            ' Strings are written with a length prefix, and Nothing is stored as an empty string,
            ' so a null comment comes back as an empty one.
            .Write(If(_Comment, String.Empty))
        End With
    End Sub

    ''' <summary>
    ''' Reads from the stream
    ''' </summary>
    ''' <param name="inputStream"></param>
    ''' <remarks></remarks>
    Public Sub Read(ByVal inputStream As IO.Stream) Implements Interfaces.IStreamable.Read
        Dim binaryReader As IO.BinaryReader = Nothing
        Dim versionRead As Integer
        Const CURRENT_VERSION As Integer = 1

        binaryReader = New IO.BinaryReader(inputStream)
        versionRead = binaryReader.ReadInt32()
        ' A marker above 1 throws before any field is assigned.
        If versionRead > CURRENT_VERSION Then
            Throw New Exception("")
        End If

        With binaryReader
            ' Fields are set directly, bypassing the properties, so reading raises no
            ' PropertyChanged events; a marker of zero or less reads nothing further.
            If versionRead >= 1 Then
                _Diameter = .ReadDouble()
                '----------------------------------------------
                '---------------------- 1
                _VelocityOfDetonation = .ReadDouble()
                _Comment = .ReadString()
            End If
        End With
    End Sub
#End Region

#Region "INotifyPropertyChanged"
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#Region "IEquatable"

    ''' <summary>
    ''' Comparing the data points
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal other As VODDataPoint_DEPRECATED) As Boolean Implements IEquatable(Of VODDataPoint_DEPRECATED).Equals
        If other Is Nothing Then
            Return False
        End If

        ' VB's string <> treats Nothing and an empty string as equal, which matches GetHashCode
        ' mapping a null comment to String.Empty.
        If Me.Comment <> other.Comment OrElse Me.Diameter <> other.Diameter OrElse
            Me.VelocityOfDetonation <> other.VelocityOfDetonation Then
            Return False
        End If

        Return True
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If

        If TypeOf (obj) IsNot VODDataPoint_DEPRECATED Then
            Return False
        End If

        Return Me.Equals(DirectCast(obj, VODDataPoint_DEPRECATED))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash comes from mutable values, so an instance stored as a dictionary or set key
        ' must not have its properties changed while it is stored.
        Return If(Me.Comment, String.Empty).GetHashCode() Xor Me.Diameter.GetHashCode() Xor Me.VelocityOfDetonation.GetHashCode()
    End Function

#End Region

#Region "ICloneable"
    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Clone()
    End Function

    Public Function Clone() As VODDataPoint_DEPRECATED
        Dim member As VODDataPoint_DEPRECATED

        Dim stream As New IO.MemoryStream
        Write(stream, iRing.Aegis.Base.Version.Latest)
        ' Rewinds to the Int32 marker so that reading starts at the beginning of the written data
        ' rather than at its end.
        stream.Seek(0, IO.SeekOrigin.Begin)

        member = New VODDataPoint_DEPRECATED(stream)

        Return member
    End Function
#End Region

End Class
End Namespace

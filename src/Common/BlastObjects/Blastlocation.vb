' Describes where a blast takes place using five text properties that start empty and raise
' PropertyChanged when a setter stores a different string. They share a versioned binary layout.
' writeToStream emits the version followed by each string with a length prefix, and readFromStream
' consumes the same sequence in the same order. A shared constructor checks the license once
' before the type is used.
Imports System.ComponentModel
Imports System.IO
Imports ZaltaLor.Common.BlastObjects
Imports ZaltaLor.Common.Serialization

Namespace Common.BlastObjects
<LicenseProvider(GetType(NetSuiteLicenseProvider))>
Public Class Blastlocation
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' This is written at the head of each stream; a stored version below 1 makes readFromStream
    ''' keep the empty defaults.
    ''' </summary>
    Private Const CurrentVersion As Integer = 1
    Private version As Integer = CurrentVersion

    ''' <summary>
    ''' Starting from an empty string rather than Nothing lets a fresh object be written without
    ''' error.
    ''' </summary>
    Private _level As String = ""
    Public Const PI_LEVEL As String = "Level"
    Public Property Level() As String
        Get
            Return _level
        End Get
        Set(value As String)
            ' Equals is ordinal and case-sensitive, so changing "A" to "a" still raises the event.
            ' When the field is Nothing the guard is skipped, and every assignment raises it.
            If _level IsNot Nothing AndAlso _level.Equals(value) Then Return
            ' Nothing is stored as given, but writeToStream would then throw, because BinaryWriter
            ' cannot write a null string.
            _level = value
            OnPropertyChanged(PI_LEVEL)
        End Set
    End Property

    Private _stope As String = ""
    Public Const PI_STOPE As String = "Stope"
    Public Property Stope() As String
        Get
            Return _stope
        End Get
        Set(value As String)
            If _stope IsNot Nothing AndAlso _stope.Equals(value) Then Return
            _stope = value
            OnPropertyChanged(PI_STOPE)
        End Set
    End Property

    Private _workplace As String = ""
    Public Const PI_WORKPLACE As String = "Workplace"
    Public Property Workplace() As String
        Get
            Return _workplace
        End Get
        Set(value As String)
            If _workplace IsNot Nothing AndAlso _workplace.Equals(value) Then Return
            _workplace = value
            OnPropertyChanged(PI_WORKPLACE)
        End Set
    End Property

    Private _orebody As String = ""
    Public Const PI_OREBODY As String = "Orebody"
    Public Property Orebody() As String
        Get
            Return _orebody
        End Get
        Set(value As String)
            If _orebody IsNot Nothing AndAlso _orebody.Equals(value) Then Return
            _orebody = value
            OnPropertyChanged(PI_OREBODY)
        End Set
    End Property

    Private _division As String = ""
    Public Const PI_DIVISION As String = "Division"
    Public Property Division() As String
        Get
            Return _division
        End Get
        Set(value As String)
            If _division IsNot Nothing AndAlso _division.Equals(value) Then Return
            _division = value
            OnPropertyChanged(PI_DIVISION)
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Reads the fields in the exact order writeToStream wrote them. Each ReadString consumes a
    ''' length prefix and then that many bytes of text.
    ''' </summary>
    Private Sub readFromStream(inputStream As Stream)
        Dim reader As New BinaryReader(inputStream)
        Dim readerVersion As Int32 = reader.ReadInt32
        ExtendedBinaryReader.CheckVersion(version, readerVersion, Me.GetType.Name)
        If readerVersion < 1 Then
            Return
        End If


        _level = reader.ReadString
        _stope = reader.ReadString
        _workplace = reader.ReadString

        _orebody = reader.ReadString
        _division = reader.ReadString

    End Sub

    ''' <summary>
    ''' Writes the version and then five length-prefixed strings. The writer is left undisposed, so
    ''' the caller's stream stays open.
    ''' </summary>
    Public Sub writeToStream(outputStream As Stream)
        Dim writer As New BinaryWriter(outputStream)
        writer.Write(version)
        writer.Write(_level)
        writer.Write(_stope)
        writer.Write(_workplace)

        writer.Write(_orebody)
        writer.Write(_division)


    End Sub

    ''' <summary>
    ''' Runs once before the type is first used; a failed license check leaves the type unusable.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(Blastlocation))
    End Sub

End Class
End Namespace

' Holds a blast's planned design-completion date, planned blasting date and ring count, and raises
' PropertyChanged whenever a setter stores a different value. The same three values travel through
' a versioned binary layout. writeToStream emits the version and then each field, and the stream
' constructor reads them back in that exact order. Clone round-trips the object through a memory
' stream using this layout, so a copy holds only what the layout stores.
Imports System.ComponentModel
Imports System.IO
Imports ZaltaLor.Common.BlastObjects
Imports ZaltaLor.Common.Serialization

Namespace Common.BlastObjects

<LicenseProvider(GetType(NetSuiteLicenseProvider))>
Partial Public Class BlastSchedule
    Implements INotifyPropertyChanged
    Implements ICloneable


    Private Const CurrentVersion As Integer = 1
    ''' <summary>
    ''' This is written first in every stream; readFromStream skips all fields when the stored
    ''' version is below 1.
    ''' </summary>
    Private version As Integer = CurrentVersion

    Private _estimatedDesignCompletionDate As DateTime
    Public Const PI_ESTIMATEDDESIGNCOMPLETIONDATE As String = "EstimatedDesignCompletionDate"
    Public Property EstimatedDesignCompletionDate As DateTime
        Get
            Return _estimatedDesignCompletionDate
        End Get
        Set(value As DateTime)
            ' DateTime.Equals compares ticks only, so assigning the same instant again raises no
            ' event.
            If _estimatedDesignCompletionDate.Equals(value) Then Return
            _estimatedDesignCompletionDate = value
            OnPropertyChanged(PI_ESTIMATEDDESIGNCOMPLETIONDATE)
        End Set
    End Property


    Private _estimatedBlastingDate As DateTime
    Public Const PI_ESTIMATEDBLASTINGDATE As String = "EstimatedBlastingDate"
    Public Property EstimatedBlastingDate As DateTime
        Get
            Return _estimatedBlastingDate
        End Get
        Set(value As DateTime)
            If _estimatedBlastingDate.Equals(value) Then Return
            _estimatedBlastingDate = value
            OnPropertyChanged(PI_ESTIMATEDBLASTINGDATE)
        End Set
    End Property
    Private _numberOfPlannedRings As Int32
    Public Const PI_NUMBEROFPLANNEDRINGS As String = "NumberOfPlannedRings"
    Public Property NumberOfPlannedRings As Int32
        Get
            Return _numberOfPlannedRings
        End Get
        Set(value As Int32)
            If _numberOfPlannedRings = value Then Return
            _numberOfPlannedRings = value
            OnPropertyChanged(PI_NUMBEROFPLANNEDRINGS)
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


    ''' <summary>
    ''' Serialises into a memory stream and rebuilds a new object from it, so the copy shares no
    ''' fields with Me. Dates come back at minute precision, for example 14:37:52 becomes 14:37.
    ''' </summary>
    Public Function Clone() As BlastSchedule
        Dim memStream As New MemoryStream
        Me.writeToStream(memStream)
        ' Rewinds so the constructor reads from the first written byte instead of the end of the
        ' stream.
        memStream.Seek(0, SeekOrigin.Begin)
        Return New BlastSchedule(memStream)
    End Function

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Me.Clone
    End Function
    Public Sub New()
    End Sub

    Public Sub New(inputStream As Stream)
        readFromStream(inputStream)
    End Sub
    Private Sub readFromStream(inputStream As Stream)
        Dim reader As New BinaryReader(inputStream)
        Dim readerVersion As Int32 = reader.ReadInt32
        ExtendedBinaryReader.CheckVersion(version, readerVersion, Me.GetType.Name)
        ' When the stored version is older, every field keeps its default value.
        If readerVersion < 1 Then Return
        Dim dtString As String = reader.ReadString
        Try
            ' The stored text is UTC with no kind set. ToLocalTime treats an unspecified kind as
            ' UTC, so a stored 12:37 read in a UTC+2 zone becomes 14:37 local.
            Dim dt = DateTime.ParseExact(dtString, "yyyy-MM-ddTHH:mm", System.Globalization.CultureInfo.InvariantCulture)
            _estimatedDesignCompletionDate = dt.ToLocalTime
        Catch ex As FormatException
            ' Unparseable text falls back to the current time instead of failing the read; any
            ' other exception propagates unchanged.
            _estimatedDesignCompletionDate = DateTime.Now
        Catch ex As Exception
            Throw
        End Try
        dtString = reader.ReadString
        Try
            Dim dt = DateTime.ParseExact(dtString, "yyyy-MM-ddTHH:mm", System.Globalization.CultureInfo.InvariantCulture)
            _estimatedBlastingDate = dt.ToLocalTime
        Catch ex As FormatException
            _estimatedBlastingDate = DateTime.Now
        Catch ex As Exception
            Throw
        End Try

        ' This is read last to match the write order; changing either sequence breaks streams
        ' already written.
        _numberOfPlannedRings = reader.ReadInt32
    End Sub

    Public Sub writeToStream(outputStream As Stream)
        ' The writer is never disposed, so the caller's stream stays open after writing.
        Dim writer As New BinaryWriter(outputStream)
        writer.Write(version)
        ' Converted to UTC and cut to minutes, so seconds and fractions of a second are dropped.
        writer.Write(_estimatedDesignCompletionDate.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm", System.Globalization.CultureInfo.InvariantCulture))
        writer.Write(_estimatedBlastingDate.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm", System.Globalization.CultureInfo.InvariantCulture))
        writer.Write(_numberOfPlannedRings)

    End Sub

    ''' <summary>
    ''' Runs once before the type is first used; if the license check throws, the type cannot be
    ''' used at all.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(BlastSchedule))
    End Sub

End Class


End Namespace

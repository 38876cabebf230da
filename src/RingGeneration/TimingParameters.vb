' Holds a set of timing values (five Double delays and four Boolean flags) for ring generation,
' raising PropertyChanged only when a setter actually changes a value. Instances are saved to and
' loaded from a versioned binary record. Each record is an Int32 format version followed by the
' fields in a fixed order, and `writeToStream` and `initializeFromStream` must keep that order
' identical. Cloning reuses the same path: the object is written to a memory stream and read back
' into a new instance.
Imports System.IO
Imports System.ComponentModel

Namespace RingGeneration
    Partial Public Class TimingParameters
        Implements INotifyPropertyChanged
        Implements ICloneable

#Region "Properties"
        ''' <summary>
        ''' Each identifier constant is passed as the property name in the change event. The setters
        ''' below all follow one pattern: compare with exact equality, store, then notify. Assigning
        ''' the current value therefore raises nothing, except for a Double holding NaN, where `Not
        ''' NaN = NaN` is True and the event fires again.
        ''' </summary>
        Public Const INTERHOLE_DELAY_PROPERTY_IDENTIFIER = "InterholeDelay"
        Private _interholeDelay As Double
        Public Property InterholeDelay() As Double
            Get
                Return Me._interholeDelay
            End Get
            Set(ByVal value As Double)
                Dim changed As Boolean
                changed = Not Me._interholeDelay = value
                If changed Then
                    Me._interholeDelay = value
                    ' The backing field is updated before the event is raised, so handlers that
                    ' read the property see the new value.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(INTERHOLE_DELAY_PROPERTY_IDENTIFIER))
                End If
            End Set
        End Property

        Public Const INTERROW_DELAY_PROPERTY_IDENTIFIER = "InterrowDelay"
        Private _interrowDelay As Double
        Public Property InterrowDelay() As Double
            Get
                Return Me._interrowDelay
            End Get
            Set(ByVal value As Double)
                Dim changed As Boolean
                changed = Not Me._interrowDelay = value
                If changed Then
                    Me._interrowDelay = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(INTERROW_DELAY_PROPERTY_IDENTIFIER))
                End If
            End Set
        End Property

        Public Const START_DELAY_PROPERTY_IDENTIFIER = "StartDelay"
        Private _startDelay As Double
        Public Property StartDelay() As Double
            Get
                Return Me._startDelay
            End Get
            Set(ByVal value As Double)
                Dim changed As Boolean
                changed = Not Me._startDelay = value
                If changed Then
                    Me._startDelay = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(START_DELAY_PROPERTY_IDENTIFIER))
                End If
            End Set
        End Property

        Public Const INTERDECK_DELAY_PROPERTY_IDENTIFIER = "InterdeckDelay"
        Private _interdeckDelay As Double
        Public Property InterdeckDelay() As Double
            Get
                Return Me._interdeckDelay
            End Get
            Set(ByVal value As Double)
                Dim changed As Boolean
                changed = Not Me._interdeckDelay = value
                If changed Then
                    Me._interdeckDelay = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(INTERDECK_DELAY_PROPERTY_IDENTIFIER))
                End If
            End Set
        End Property

        Public Const INSURANCE_DELAY_TIME_PROPERTY_IDENTIFIER = "InsuranceDelayTime"
        Private _insuranceDelayTime As Double
        Public Property InsuranceDelayTime() As Double
            Get
                Return Me._insuranceDelayTime
            End Get
            Set(ByVal value As Double)
                Dim changed As Boolean
                changed = Not Me._insuranceDelayTime = value
                If changed Then
                    Me._insuranceDelayTime = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(INSURANCE_DELAY_TIME_PROPERTY_IDENTIFIER))
                End If
            End Set
        End Property

        ''' <summary>
        ''' The three calculate flags use the same change-only notification as the Double delays.
        ''' </summary>
        Public Const CALCULATE_PRIMER_DELAY_PROPERTY_IDENTIFIER = "CalculatePrimerDelay"
        Private _calculatePrimerDelay As Boolean
        Public Property CalculatePrimerDelay() As Boolean
            Get
                Return Me._calculatePrimerDelay
            End Get
            Set(ByVal value As Boolean)
                Dim changed As Boolean
                changed = Not Me._calculatePrimerDelay = value
                If changed Then
                    Me._calculatePrimerDelay = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(CALCULATE_PRIMER_DELAY_PROPERTY_IDENTIFIER))
                End If
            End Set
        End Property

        Public Const CALCULATE_HOLE_DELAY_PROPERTY_IDENTIFIER = "CalculateHoleDelay"
        Private _calculateHoleDelay As Boolean
        Public Property CalculateHoleDelay() As Boolean
            Get
                Return Me._calculateHoleDelay
            End Get
            Set(ByVal value As Boolean)
                Dim changed As Boolean
                changed = Not Me._calculateHoleDelay = value
                If changed Then
                    Me._calculateHoleDelay = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(CALCULATE_HOLE_DELAY_PROPERTY_IDENTIFIER))
                End If
            End Set
        End Property

        Public Const CALCULATE_CHARGE_DELAY_PROPERTY_IDENTIFIER = "CalculateChargeDelay"
        Private _calculateChargeDelay As Boolean
        Public Property CalculateChargeDelay() As Boolean
            Get
                Return Me._calculateChargeDelay
            End Get
            Set(ByVal value As Boolean)
                Dim changed As Boolean
                changed = Not Me._calculateChargeDelay = value
                If changed Then
                    Me._calculateChargeDelay = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(CALCULATE_CHARGE_DELAY_PROPERTY_IDENTIFIER))
                End If
            End Set
        End Property

        ''' <summary>
        ''' This flag exists only in stream format 3 and later; older records leave it False.
        ''' </summary>
        Public Const TIME_AT_BEGINNING_OF_PREVIOUS_RING_PROPERTY_IDENTIFIER = "TimeAtBeginningOfPreviousRing"
        Private _timeAtBeginningOfPreviousRing As Boolean
        Public Property TimeAtBeginningOfPreviousRing() As Boolean
            Get
                Return Me._timeAtBeginningOfPreviousRing
            End Get
            Set(ByVal value As Boolean)
                Dim changed As Boolean
                changed = Not Me._timeAtBeginningOfPreviousRing = value
                If changed Then
                    Me._timeAtBeginningOfPreviousRing = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(TIME_AT_BEGINNING_OF_PREVIOUS_RING_PROPERTY_IDENTIFIER))
                End If
            End Set
        End Property
#End Region

#Region "Variables"
        ''' <summary>
        ''' The format version this instance writes for newer targets, and the version each incoming
        ''' stream is checked against.
        ''' </summary>
        Private version As Integer

#End Region

        Public Sub New()
            ' 4 is the highest format `initializeFromStream` understands, the one that adds the
            ' start delay.
            Me.version = 4
        End Sub

        ''' <summary>
        ''' Reads from the stream's current position. Fields absent from an older format keep their
        ''' defaults (0 or False).
        ''' </summary>
        Public Sub New(ByVal inputStream As IO.Stream)
            Me.New()
            Me.initializeFromStream(inputStream)
        End Sub

#Region "Events"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Serialization"
        ''' <summary>
        ''' Values go straight into the backing fields, so loading raises no PropertyChanged events.
        ''' The reader is never disposed, which leaves the caller's stream open.
        ''' </summary>
        Private Sub initializeFromStream(ByVal inputStream As IO.Stream)
            Dim binaryReader As IO.BinaryReader
            Dim versionOfStream As Integer
            binaryReader = New IO.BinaryReader(inputStream)
            versionOfStream = binaryReader.ReadInt32
            ' Runs before any field is read, passing this instance's version, the stream's version
            ' and the type name.
            iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(Me.version, versionOfStream, Me.GetType.Name)
            'ring file version 2
            If versionOfStream >= 2 Then
                ' Reads in the same order `writeToStream` writes: insurance, interrow, interhole,
                ' then interdeck.
                Me._insuranceDelayTime = binaryReader.ReadDouble
                Me._interrowDelay = binaryReader.ReadDouble
                Me._interholeDelay = binaryReader.ReadDouble
            Else
                ' For formats below 2, one Double is consumed and discarded, advancing the stream
                ' by 8 bytes. Every field stays at its default.
                binaryReader.ReadDouble()
                Return
            End If
            Me._interdeckDelay = binaryReader.ReadDouble

            ' The flag order is primer, charge, hole, which differs from the order the properties
            ' are declared in; reads and writes must keep it.
            Me._calculatePrimerDelay = binaryReader.ReadBoolean

            Me._calculateChargeDelay = binaryReader.ReadBoolean
            Me._calculateHoleDelay = binaryReader.ReadBoolean

            ' Example: a format 3 record holds an Int32, four Doubles and four Booleans. The start
            ' delay is not read and stays 0.
            If versionOfStream >= 3 Then
                Me._timeAtBeginningOfPreviousRing = binaryReader.ReadBoolean
            End If

            If versionOfStream >= 4 Then
                Me._startDelay = binaryReader.ReadDouble
            End If
        End Sub

        ''' <summary>
        ''' The header value depends on the target release. AtiSiriusExtend gets 3, and targets at
        ''' or above AtiSiriusProgressData get `Me.version`. Any other target throws before a single
        ''' byte is written.
        ''' </summary>
        Public Sub writeToStream(ByVal outputStream As IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Dim binaryWriter As IO.BinaryWriter
            binaryWriter = New IO.BinaryWriter(outputStream)
            If saveAsReleaseVersion = iRing.Aegis.Base.Version.AtiSiriusExtend Then
                ' The literal 3 tells a reader to stop after the previous-ring flag, so the start
                ' delay must not be expected after it.
                binaryWriter.Write(3)
            ElseIf saveAsReleaseVersion >= iRing.Aegis.Base.Version.AtiSiriusProgressData Then
                binaryWriter.Write(Me.version)
            Else
                Throw New iRing.Utilities.Serialization.Binary.VersionToWriteNotSupportedException(Me)
            End If
            ' The first Double always follows the header, because `initializeFromStream` returns
            ' early only for formats below 2.
            binaryWriter.Write(Me._insuranceDelayTime)
            binaryWriter.Write(Me._interrowDelay)
            binaryWriter.Write(Me._interholeDelay)
            binaryWriter.Write(Me._interdeckDelay)

            binaryWriter.Write(Me._calculatePrimerDelay)
            binaryWriter.Write(Me._calculateChargeDelay)
            binaryWriter.Write(Me._calculateHoleDelay)

            ' This flag is written for every accepted target, since both header values are 3 or
            ' higher.
            binaryWriter.Write(Me._timeAtBeginningOfPreviousRing)

            ' This is the same test that selects `Me.version` as the header, so the start delay is
            ' appended exactly when the header announces format 4.
            If saveAsReleaseVersion >= iRing.Aegis.Base.Version.AtiSiriusProgressData Then
                binaryWriter.Write(Me._startDelay)
            End If
        End Sub
#End Region

#Region "Clone - interfaces ICloneable"
        ''' <summary>
        ''' Produces an independent copy by serializing at VERSION_MAX and deserializing into a new
        ''' object. PropertyChanged subscribers are not carried over, because the copy is a freshly
        ''' constructed instance.
        ''' </summary>
        Public Function Clone() As TimingParameters
            Dim stream As IO.MemoryStream
            stream = New IO.MemoryStream
            writeToStream(stream, iRing.Aegis.Base.Version.VERSION_MAX)
            ' The rewind is required because writing leaves the position at the end, and reading
            ' from there would hit end of stream at once.
            stream.Seek(0, SeekOrigin.Begin)
            Dim rv As TimingParameters
            rv = New TimingParameters(stream)
            Return rv
        End Function

        ''' <summary>
        ''' The explicit ICloneable member delegates to the typed Clone, returning the same kind of
        ''' copy as Object.
        ''' </summary>
        Public Function CloneImplementation() As Object Implements System.ICloneable.Clone
            Return Me.Clone
        End Function
#End Region
    End Class
End Namespace

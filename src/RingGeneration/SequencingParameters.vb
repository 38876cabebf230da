' Holds the settings used to sequence a ring: deck order, first hole, ring order, holes per step,
' maximum weight per delay, a preselected-ring flag and a count of user-defined charges. Each
' setter raises PropertyChanged only when the value actually changes, so bound views stay in step.
' The settings are stored in a versioned binary layout. writeToStream emits the current version
' followed by the fields, and the stream constructor reads them back in the same order. Clone
' reuses that round trip to produce an independent copy.
Imports ZaltaLor.Common.Core
Imports iRing.Aegis.Base.Serialization
Imports iRing.Utilities.Serialization.Binary
Imports System.IO
Imports System.ComponentModel
Namespace RingGeneration
Partial Public Class SequencingParameters
    Implements ICloneable
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' These identifiers match the property names and are passed in PropertyChangedEventArgs, so
    ''' listeners can tell which setting changed.
    ''' </summary>
    Public Const RING_ORDER_PROPERTY_IDENTIFIER As String = "RingOrder"

    Private m_ringOrder As Integer
    Public Const FIRST_HOLE_PROPERTY_IDENTIFIER As String = "FirstHole"
    Private m_firstHole As Integer
    Public Const DECK_ORDER_PROPERTY_IDENTIFIER As String = "DeckOrder"
    Private m_deckOrder As Integer

    Public Const USE_PRESELECTED_RING_PROPERTY_IDENTIFIER As String = "UsePreselectedRing"
    Private m_usePreselectedRing As Boolean
    Public Const NUMBER_OF_USER_DEFINED_CHARGES_PROPERTY_IDENTIFIER As String = "NumberOfUserDefinedCharges"

    Private m_numberOfUserDefinedCharges As Integer
    Public Const NUMBER_OF_HOLES_AT_ONCE_PROPERTY_IDENTIFIER As String = "NumberOfHolesAtOnce"
    Private m_numberOfHolesAtOnce As Integer
    Public Const MAXIMUM_WEIGHT_PER_DELAY_PROPERTY_IDENTIFIER As String = "MaximumWeightPerDelay"
    Private m_maximumWeightPerDelay As Double
    ''' <summary>
    ''' Format version written as the first Int32 of the stream and compared against the stored
    ''' value on read; version 2 adds the preselected-ring flag and the user-defined charge count.
    ''' </summary>
    Private m_version As Integer

    Public Sub New()
        m_version = 2
    End Sub

    ''' <summary>
    ''' Chaining to New() sets m_version before readFromStream compares it with the stored version.
    ''' </summary>
    Public Sub New(ByVal inputStream As Stream)
        Me.New()
        readFromStream(inputStream)
    End Sub

    Public Property DeckOrder() As Integer
        Get
            Return m_deckOrder
        End Get
        Set(ByVal value As Integer)

            ' Skipping equal assignments prevents redundant notifications; setting DeckOrder to 3
            ' when it is already 3 raises nothing.
            If m_deckOrder <> value Then

                m_deckOrder = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(DECK_ORDER_PROPERTY_IDENTIFIER))
            End If


        End Set
    End Property
    Public Property FirstHole() As Integer
        Get
            Return m_firstHole
        End Get
        Set(ByVal value As Integer)

            If m_firstHole <> value Then
                m_firstHole = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(FIRST_HOLE_PROPERTY_IDENTIFIER))
            End If


        End Set
    End Property

    Public Property RingOrder() As Integer
        Get
            Return m_ringOrder
        End Get
        Set(ByVal value As Integer)

            If m_ringOrder <> value Then
                m_ringOrder = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(RING_ORDER_PROPERTY_IDENTIFIER))
            End If


        End Set
    End Property

    Public Property UsePreselectedRing() As Boolean
        Get
            Return m_usePreselectedRing
        End Get
        Set(ByVal value As Boolean)


            If m_usePreselectedRing <> value Then
                m_usePreselectedRing = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(USE_PRESELECTED_RING_PROPERTY_IDENTIFIER))


            End If

        End Set
    End Property

    Public Property NumberOfUserDefinedCharges() As Integer
        Get
            Return m_numberOfUserDefinedCharges
        End Get
        Set(ByVal value As Integer)

            If m_numberOfUserDefinedCharges <> value Then
                m_numberOfUserDefinedCharges = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NUMBER_OF_USER_DEFINED_CHARGES_PROPERTY_IDENTIFIER))


            End If

        End Set
    End Property

    Public Property NumberOfHolesAtOnce() As Integer
        Get
            Return m_numberOfHolesAtOnce
        End Get
        Set(ByVal value As Integer)

            If m_numberOfHolesAtOnce <> value Then
                m_numberOfHolesAtOnce = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NUMBER_OF_HOLES_AT_ONCE_PROPERTY_IDENTIFIER))


            End If

        End Set
    End Property

    Public Property MaximumWeightPerDelay() As Double
        Get
            Return m_maximumWeightPerDelay
        End Get
        Set(ByVal value As Double)

            ' Doubles are compared exactly, so any change, however small, raises the event.
            If m_maximumWeightPerDelay <> value Then
                m_maximumWeightPerDelay = value

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(MAXIMUM_WEIGHT_PER_DELAY_PROPERTY_IDENTIFIER))

            End If

        End Set
    End Property




    ''' <summary>
    ''' The ICloneable entry point delegates to the typed Clone, so both return the same kind of
    ''' copy.
    ''' </summary>
    Public Function CloneImplementation() As Object Implements System.ICloneable.Clone

        Return Clone()

    End Function

    ''' <summary>
    ''' Copies by serializing into memory and deserializing, so a field is cloned only if
    ''' writeToStream and readFromStream both handle it.
    ''' </summary>
    Public Function Clone() As SequencingParameters

        Dim ms As System.IO.MemoryStream

        ms = New System.IO.MemoryStream()

        writeToStream(ms, CType(1000, iRing.Aegis.Base.Version))

        ' Rewinding is required because writing leaves the position at the end, and the reader
        ' must start at the version header.
        ms.Seek(0, SeekOrigin.Begin)

        Clone = New SequencingParameters(ms)

    End Function


    ''' <summary>
    ''' Reads must follow exactly the order and types used by writeToStream, or every later field is
    ''' misread.
    ''' </summary>
    Private Sub readFromStream(ByVal inputStream As Stream)

        Dim reader As BinaryReader
        Dim storedVersion As Integer

        Dim hasExtendedData As Boolean

        reader = New System.IO.BinaryReader(inputStream)

        storedVersion = reader.ReadInt32()

        VersionHelpers.CheckVersion(m_version, storedVersion, Me.GetType().Name)

        m_deckOrder = reader.ReadInt32()
        m_firstHole = reader.ReadInt32()

        m_ringOrder = reader.ReadInt32()

        m_numberOfHolesAtOnce = reader.ReadInt32()
        m_maximumWeightPerDelay = reader.ReadDouble()

        ' A stream stored as version 1 holds only the first five values; when read through the
        ' stream constructor, the version 2 fields keep their defaults of False and 0.
        hasExtendedData = storedVersion >= 2

        If hasExtendedData Then

            m_usePreselectedRing = reader.ReadBoolean()
            m_numberOfUserDefinedCharges = reader.ReadInt32()

        End If

    End Sub


    ''' <summary>
    ''' Always writes the version 2 layout: five Int32 values, one Double, one Boolean and one
    ''' Int32, which is 33 bytes in total.
    ''' </summary>
    Public Sub writeToStream(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version)


        Dim writer As BinaryWriter

        writer = New System.IO.BinaryWriter(outputStream)
        writer.Write(m_version)

        writer.Write(m_deckOrder)
        writer.Write((m_firstHole))

        writer.Write(m_ringOrder)

        writer.Write(m_numberOfHolesAtOnce)
        writer.Write(m_maximumWeightPerDelay)

        ' Version 2 fields come last, so the version 1 layout remains a prefix that the reader can
        ' stop after.
        writer.Write(m_usePreselectedRing)
        writer.Write(m_numberOfUserDefinedCharges)

    End Sub


End Class
End Namespace

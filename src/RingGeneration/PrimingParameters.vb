' Holds the settings for placing primers and detonators: spacing limits, counts, a start rule, the
' chosen primer and detonator, and an optional sorted list of fractional spacings. Each setter
' stores a value only when it differs from the current one, then raises PropertyChanged with the
' matching public identifier constant, so listeners hear only about real changes. Cloning goes
' through the binary writer and stream constructor in the companion IO part, so a copy holds
' exactly what survives a save and load.
Imports System.ComponentModel
Imports System.IO
Imports iRing.Utilities.Serialization.Binary
Imports iRing.Aegis.Base
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Serialization

Namespace RingGeneration
Partial Public Class PrimingParameters
    Implements INotifyPropertyChanged, ICloneable

    ''' <summary>
    ''' Only the setters raise this. Loading from a stream writes the backing fields directly, so no
    ''' events fire while reading.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Constants"
    ''' <summary>
    ''' Used by the stream reader in place of a stored NaN for MinimumDistanceToVoid, so such a
    ''' value loads as 2.0.
    ''' </summary>
    Private Const DEFAULT_END_OF_CHARGE_SPACING As Double = 2.0R
#End Region

#Region "Nested Types"
    ''' <summary> Collection of primer placement starting criteria. </summary>
    Public Enum PrimerPlacementStart As Integer
        Collar
        Toe
        Center
        Even
        FractionalDistance
        ''' <summary>
        ''' Saved as its Int32 value: Collar through FractionalDistance are 0 to 4 and this member
        ''' is Integer.MaxValue. Reordering or inserting members would change what existing streams
        ''' load as.
        ''' </summary>
        Indeterminate = Integer.MaxValue
    End Enum
#End Region

#Region "Properties"
    Public Const MAX_PRIMER_SPACING_PROPERTY_IDENTIFIER As String = "MaxPrimerSpacing"
    Private _maxPrimerSpacing As Double
    ''' <summary>Maximum spacing between primers. In Arbitrary Units.</summary>
    Public Property MaxPrimerSpacing() As Double
        Get
            Return _maxPrimerSpacing
        End Get
        Set(value As Double)
            ' Plain Double equality. Because NaN never equals itself, assigning NaN over NaN
            ' counts as a change and the event fires every time.
            Dim setvalue = Not (_maxPrimerSpacing = value)
            If setvalue Then
                _maxPrimerSpacing = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(MAX_PRIMER_SPACING_PROPERTY_IDENTIFIER))
            End If
        End Set
    End Property

    Public Const NUMBER_OF_PRIMERS_PROPERTY_IDENTIFIER As String = "NumberOfPrimers"
    Private _numberOfPrimers As Integer
    Public Property NumberOfPrimers() As Integer
        Get
            Return _numberOfPrimers
        End Get
        Set(value As Integer)
            Dim setvalue = Not (_numberOfPrimers = value)
            If setvalue Then
                _numberOfPrimers = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NUMBER_OF_PRIMERS_PROPERTY_IDENTIFIER))
            End If
        End Set
    End Property

    Public Const NUMBER_OF_DETONATORS_PROPERTY_IDENTIFIER As String = "NumberOfDetonators"
    Private _numberOfDetonators As Integer
    Public Property NumberOfDetonators() As Integer
        Get
            Return _numberOfDetonators
        End Get
        Set(value As Integer)
            Dim setvalue = Not (_numberOfDetonators = value)
            If setvalue Then
                _numberOfDetonators = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NUMBER_OF_DETONATORS_PROPERTY_IDENTIFIER))
            End If
        End Set
    End Property

    Public Const DISTANCE_TO_END_OF_CHARGE_PROPERTY_IDENTIFIER As String = "DistanceToEndOfCharge"
    Private _distanceToEndOfCharge As Double
    ''' <summary>Fractional distance between primer spacing and the end of the charge as a percentage of the primer diameter.</summary>
    Public Property DistanceToEndOfCharge() As Double
        Get
            Return _distanceToEndOfCharge
        End Get
        Set(value As Double)
            Dim setvalue = Not (_distanceToEndOfCharge = value)

            If setvalue Then
                _distanceToEndOfCharge = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(DISTANCE_TO_END_OF_CHARGE_PROPERTY_IDENTIFIER))
            End If
        End Set
    End Property

    Public Const MINIMUM_DISTANCE_TO_VOID_PROPERTY_IDENTIFIER As String = "MinimumDistanceToVoid"
    Private _minimumDistanceToVoid As Double
    ''' <summary>Minimum distance of the inner surface of a void to the nearest primer. In Arbitrary Units</summary>
    Public Property MinimumDistanceToVoid() As Double
        Get
            Return _minimumDistanceToVoid
        End Get
        Set(value As Double)
            Dim setvalue = Not (_minimumDistanceToVoid = value)
            If setvalue Then
                ' Unlike the other numeric setters, NaN is dropped silently: the field keeps its
                ' old value and no event fires.
                Dim valueIsNaN As Boolean = Double.IsNaN(value)
                If Not valueIsNaN Then
                    _minimumDistanceToVoid = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(MINIMUM_DISTANCE_TO_VOID_PROPERTY_IDENTIFIER))
                End If
            End If
        End Set
    End Property

    Public Const START_POSITION_PROPERTY_IDENTIFIER As String = "StartPosition"
    Private _startPosition As PrimerPlacementStart
    Public Property StartPosition() As PrimerPlacementStart
        Get
            Return _startPosition
        End Get
        Set(value As PrimerPlacementStart)
            Dim setvalue = Not (_startPosition = value)
            If setvalue Then
                _startPosition = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(START_POSITION_PROPERTY_IDENTIFIER))
            End If
        End Set
    End Property

    Public Const PRIMER_PROPERTY_IDENTIFIER As String = "Primer"
    Private _primer As Primer
    ''' <summary>Primer to be used.</summary>
    Public Property Primer() As Primer
        Get
            Return _primer
        End Get
        Set(value As Primer)
            ' While no primer is set, any assignment counts as a change, so assigning Nothing over
            ' Nothing still raises the event. Otherwise Primer.Equals decides.
            Dim setValue = If(_primer IsNot Nothing, Not (_primer.Equals(value)), True)

            If setValue Then
                _primer = value 'The choosen primer for this task
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PRIMER_PROPERTY_IDENTIFIER))
            End If
        End Set
    End Property

    Public Const DETONATOR_PROPERTY_IDENTIFIER As String = "Detonator"
    Private _detonator As Detonator
    ''' <summary>detonator to be used.</summary>
    Public Property Detonator() As Detonator
        Get
            Return _detonator
        End Get
        Set(value As Detonator)
            ' Same rule as Primer with the test written the other way round: a Nothing current
            ' value always counts as a change.
            Dim setvalue = If(_detonator Is Nothing, True, Not (_detonator.Equals(value)))

            If setvalue Then
                _detonator = value 'The chosen detonator for this task
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(DETONATOR_PROPERTY_IDENTIFIER))
            End If
        End Set
    End Property

    Public Const FRACTIONALDISTANCES_PROPERTY_IDENTIFIER As String = "FractionalDistances"
    Private _fractionalDistances As List(Of PrimerFractionalSpacing)
    ''' <summary>If a value is specified in the list, this is used instead of the standard minimum spacing between primers </summary>
    Public Property FractionalDistances() As List(Of PrimerFractionalSpacing)
        Get
            ' Returns the live list. Items added through it bypass the setter, so they are neither
            ' sorted nor announced.
            Return _fractionalDistances
        End Get
        Set(value As List(Of PrimerFractionalSpacing))
            ' Compares references only. Reassigning the same list object is ignored even if its
            ' contents were edited, while a different list with equal items still raises the
            ' event.
            If (_fractionalDistances Is value) = False Then
                _fractionalDistances = value
                ' Sorts the caller's list in place by PrimerFractionalSpacing's default
                ' comparison. The same object stays shared with this instance, so the caller sees
                ' the new order.
                _fractionalDistances.Sort()
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(FRACTIONALDISTANCES_PROPERTY_IDENTIFIER))
            End If
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Makes a deep copy by writing to a memory stream and reading it back through the stream
    ''' constructor. Only data the binary format carries reaches the copy, and event subscribers are
    ''' not carried over.
    ''' </summary>
    Public Function Clone() As PrimingParameters
        Dim copy As PrimingParameters = Nothing
        Dim m As New MemoryStream
        ' The writer always emits the current layout. ReleaseNumber3 only reaches the nested
        ' primer, detonator and spacing writes.
        Me.writeToStream(m, iRing.Aegis.Base.Version.ReleaseNumber3)
        ' Rewinding is required because writing leaves the position at the end, where the
        ' constructor would find no data.
        m.Seek(0, SeekOrigin.Begin)
        copy = New PrimingParameters(m)
        Return copy
    End Function

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function


End Class
End Namespace

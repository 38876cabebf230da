' Models one priming point on a charge: its position along the charge, its primer and detonator
' with their counts, and a prime time, raising PropertyChanged when a settable value really
' changes. Setters skip both assignment and notification when the new value is the same reference
' or lies within a small tolerance of the old one. Hole and charge distances and the world
' position are computed on every read rather than stored. Restore pushes backed-up values through
' the setters so listeners hear about each one that differs.
Imports System.ComponentModel
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Extensions

Namespace Common.Core
Public Class PrimingPoint
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' A priming point at relativePosition along the charge, with no prime time yet (NaN).
    ''' </summary>
    Public Sub New(relativePosition As Double, charge As Charge, primer As Primer, detonator As Detonator,
                   numberOfPrimers As Integer, numberOfDetonators As Integer)
        _relativePosition = relativePosition
        _charge = charge
        _primer = primer
        _detonator = detonator
        _numberOfPrimers = numberOfPrimers
        _numberOfDetonators = numberOfDetonators
        ' NaN marks that no prime time has been assigned yet.
        _primeTime = Double.NaN
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Public, so outside code can also raise a notification for this point.
    ''' </summary>
    Public Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _charge As Charge
    ''' <summary>
    ''' These constants hold the same names the setters pass to OnPropertyChanged, so listeners can
    ''' compare PropertyName against them.
    ''' </summary>
    Public Const PI_CHARGE_PARENT As String = "Charge"
    Public Property Charge As Charge
        Get
            Return _charge
        End Get
        Set
            ' Reference comparison: assigning the same Charge instance raises no event.
            If _charge Is Value Then Return

            _charge = Value
            OnPropertyChanged("Charge")
        End Set
    End Property

    Private _relativePosition As Double
    Public Const PI_RELATIVE_POSITION As String = "relativePosition"
    Public Property relativePosition As Double
        Get
            Return _relativePosition
        End Get
        Set
            ' Compared with a tolerance of 0.00001, so a tiny change may leave the old position in
            ' place and raise no event.
            If DoubleHelper.DoubleEquals(_relativePosition, [Value], 0.00001) Then Return
            _relativePosition = [Value]
            OnPropertyChanged("relativePosition")
        End Set
    End Property

    Private _primeTime As Double
    Public Const PI_TIME As String = "PrimeTime"
    Public Property PrimeTime As Double
        Get
            Return _primeTime
        End Get
        Set
            If _primeTime.EffectivelyEquals([Value], 0.00001) Then Return
            ' The stored value is rounded to three decimals, e.g. 12.34567 becomes 12.346, and
            ' later tolerance checks compare against that rounded value.
            _primeTime = System.Math.Round([Value], 3)
            OnPropertyChanged("PrimeTime")
        End Set
    End Property

    Private _primer As Primer
    Public Const PI_PRIMER As String = "Primer"
    Public Property Primer As Primer
        Get
            Return _primer
        End Get
        Set
            If value Is _primer Then Return
            _primer = value
            OnPropertyChanged("Primer")
        End Set
    End Property


    Private _detonator As Detonator
    Public Const PI_DETONATOR As String = "Detonator"
    Public Property Detonator As Detonator
        Get
            Return _detonator
        End Get
        Set
            If value Is _detonator Then Return
            _detonator = value
            OnPropertyChanged("Detonator")
        End Set
    End Property

    Private _numberOfPrimers As Integer
    ''' <summary>
    ''' Set only by the constructor; there is no setter, and Restore leaves both counts untouched.
    ''' </summary>
    Public ReadOnly Property NumberOfPrimers As Integer
        Get
            Return _numberOfPrimers
        End Get
    End Property

    Private _numberOfDetonators As Integer
    Public ReadOnly Property NumberOfDetonators As Integer
        Get
            Return _numberOfDetonators
        End Get
    End Property


    ''' <summary>
    ''' Recomputed on each read, so it never holds a stale cached value.
    ''' </summary>
    Public ReadOnly Property distanceToCollar As Double
        Get
            Return Me.CalculateComponentRelativeToHoleCollar()
        End Get
    End Property


    Public ReadOnly Property DistanceToToe As Double
        Get
            Return Me.CalculationComponentRelativeToHoleToe()
        End Get
    End Property

    Public ReadOnly Property distanceToChargeCollar As Double
        Get
            Return Me.CalculateComponentRelativeToChargeCollar()
        End Get
    End Property


    ''' <summary>
    ''' A new calculation runs on every access, so callers reading it often may want to keep the
    ''' result.
    ''' </summary>
    Public ReadOnly Property Position As Point3
        Get
            Return Me.CalculateWorldPosition()
        End Get
    End Property

    ''' <summary>
    ''' Each value goes through its setter, so one event fires per value that differs, in this
    ''' order, and a backup whose PrimingPointCopy is Nothing fails on the first access.
    ''' </summary>
    Public Sub Restore(backup As PrimingPointBackup)
        If backup Is Nothing Then Throw New Exception("Attempt to restore from a null backup")

        Charge = backup.PrimingPointCopy.Charge
        Detonator = backup.PrimingPointCopy.Detonator
        Primer = backup.PrimingPointCopy.Primer
        relativePosition = backup.PrimingPointCopy.relativePosition
        PrimeTime = backup.PrimingPointCopy.PrimeTime
    End Sub
End Class
End Namespace

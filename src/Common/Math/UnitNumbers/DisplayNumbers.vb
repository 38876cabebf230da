' Keeps a base Number and its metric and imperial display values in step. Each setter stores a new
' value and raises PropertyChanged, and the class handles its own event to spread the change. A
' new base number is converted into each display unit. A new display number or unit rebuilds the
' base from that display value, then refreshes the other display. Setters given an equal value
' return without raising the event, and this is what lets the chain of updates end.
Imports System.ComponentModel

Namespace Common.Math.UnitNumbers

Public Class DisplayNumbers
    Implements INotifyPropertyChanged

    Public Enum ConstructorSettor
        BaseValue
        MetricValue
        ImperialValue
    End Enum

    Private _BaseNumber As Number
    ''' <summary>
    ''' The handler's Select Case matches these constants. The setters pass literal strings, which
    ''' must keep the same text, or the handler will not react to them.
    ''' </summary>
    Public Const PI_BASE_NUMBER As String = "BaseNumber"
    Public Property BaseNumber As Number
        Get
            Return Me._BaseNumber
        End Get
        Set(value As Number)
            ' The comparison uses Number's own = operator.
            If value = Me._BaseNumber Then Return
            Me._BaseNumber = value
            OnPropertyChanged("BaseNumber")
        End Set
    End Property

    Private _MetricDisplayNumber As Double
    Public Const PI_METRIC_DISPLAY_NUMBER As String = "MetricDisplayNumber"
    Public Property MetricDisplayNumber As Double
        Get
            Return Me._MetricDisplayNumber
        End Get
        Set(value As Double)
            ' The comparison is an exact Double test, so a recomputed value that differs only by
            ' rounding still raises the event and rebuilds the base from this side.
            If value = Me._MetricDisplayNumber Then Return
            Me._MetricDisplayNumber = value

            OnPropertyChanged("MetricDisplayNumber")
        End Set
    End Property

    Private _ImperialDisplayNumber As Double
    Public Const PI_IMPERIAL_DISPLAY_NUMBER As String = "ImperialDisplayNumber"
    Public Property ImperialDisplayNumber As Double
        Get
            Return Me._ImperialDisplayNumber
        End Get
        Set(value As Double)
            If value = Me._ImperialDisplayNumber Then Return
            Me._ImperialDisplayNumber = value
            OnPropertyChanged("ImperialDisplayNumber")
        End Set
    End Property

    Private _MetricDisplayUnit As Unit
    Public Const PI_METRIC_DISPLAY_UNIT As String = "MetricDisplayUnit"
    Public Property MetricDisplayUnit As Unit
        Get
            Return Me._MetricDisplayUnit
        End Get
        Set(value As Unit)
            ' Object.Equals also treats Nothing on both sides as equal, so setting Nothing twice
            ' raises nothing.
            If Object.Equals(value, Me._MetricDisplayUnit) Then Return
            Me._MetricDisplayUnit = value

            OnPropertyChanged("MetricDisplayUnit")
        End Set
    End Property

    Private _ImperialDisplayUnit As Unit
    Public Const PI_IMPERIAL_DISPLAY_UNIT As String = "ImperialDisplayUnit"
    Public Property ImperialDisplayUnit As Unit
        Get
            Return Me._ImperialDisplayUnit
        End Get
        Set(value As Unit)
            If Object.Equals(value, Me._ImperialDisplayUnit) Then Return
            Me._ImperialDisplayUnit = value

            OnPropertyChanged("ImperialDisplayUnit")
        End Set
    End Property

    Private Sub DisplayNumbers_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles Me.PropertyChanged
        Select Case e.PropertyName

        Case DisplayNumbers.PI_BASE_NUMBER
            ' A display unit whose Units list is empty is skipped, so conversion runs only into a
            ' unit that has components.
            If Me.MetricDisplayUnit IsNot Nothing AndAlso Me.MetricDisplayUnit.Units.Count > 0 Then
                toDisplayMetric()
            End If
            If Me.ImperialDisplayUnit IsNot Nothing AndAlso Me.ImperialDisplayUnit.Units.Count > 0 Then
                convertToImperial()
            End If

        Case DisplayNumbers.PI_IMPERIAL_DISPLAY_UNIT
            If Me.ImperialDisplayUnit Is Nothing Then Exit Select
            ' An existing base with units and a nonzero value takes priority and is converted into
            ' the new unit. Otherwise a nonzero display number seeds the base. For example, with
            ' base value 0 and ImperialDisplayNumber 12, the base becomes Number(12, imperial
            ' unit) converted to base.
            If Me.BaseNumber IsNot Nothing AndAlso Me.BaseNumber.Units.Units.Count > 0 AndAlso Me.BaseNumber.Value <> 0 Then
                convertToImperial()
            ElseIf Me.ImperialDisplayNumber <> 0 Then
                ' When the setter sees a different Number, assigning BaseNumber runs the
                ' base-number case before ConvertToBase is called on the new instance.
                Me.BaseNumber = New Number(Me.ImperialDisplayNumber, Me.ImperialDisplayUnit)
                Me.BaseNumber.ConvertToBase()
            End If

        Case DisplayNumbers.PI_METRIC_DISPLAY_UNIT
            If Me.MetricDisplayUnit Is Nothing Then Exit Select
            If Me.BaseNumber IsNot Nothing AndAlso Me.BaseNumber.Units.Units.Count > 0 AndAlso Me.BaseNumber.Value <> 0 Then
                toDisplayMetric()
            ElseIf Me.MetricDisplayNumber <> 0.0 Then
                Me.BaseNumber = New Number(Me.MetricDisplayNumber, Me.MetricDisplayUnit)
                Me.BaseNumber.ConvertToBase()
            End If

        Case DisplayNumbers.PI_IMPERIAL_DISPLAY_NUMBER
            If Me.ImperialDisplayUnit IsNot Nothing Then
                ' Unlike the other branches, this one does not check whether the unit's Units list
                ' is empty before building the base.
                Me.BaseNumber = New Number(Me.ImperialDisplayNumber, Me.ImperialDisplayUnit)
                Me.BaseNumber.ConvertToBase()
                ' Setting MetricDisplayNumber here raises its own case, which rebuilds the base
                ' again from the metric value.
                If Me.MetricDisplayUnit IsNot Nothing AndAlso Me.MetricDisplayUnit.Units.Count > 0 Then
                    toDisplayMetric()
                End If
            End If

        Case DisplayNumbers.PI_METRIC_DISPLAY_NUMBER
            If Me.MetricDisplayUnit IsNot Nothing Then
                Me.BaseNumber = New Number(Me.MetricDisplayNumber, Me.MetricDisplayUnit)
                Me.BaseNumber.ConvertToBase()
                If Me.ImperialDisplayUnit IsNot Nothing AndAlso Me.ImperialDisplayUnit.Units.Count > 0 Then
                    convertToImperial()
                End If
            End If

        Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Converts a new Number built from BaseNumber rather than BaseNumber itself. It needs both
    ''' BaseNumber and MetricDisplayUnit to be set.
    ''' </summary>
    Private Sub toDisplayMetric()
        Dim m As Number = Nothing
        m = New Number(Me.BaseNumber)
        m.ConvertTo(Me.MetricDisplayUnit)
        Me.MetricDisplayNumber = m.Value
    End Sub

    Private Sub convertToImperial()

        ' This works like toDisplayMetric but uses the imperial unit. It also converts a Number
        ' built from BaseNumber.
        Dim n As New Number(Me.BaseNumber)

        n.ConvertTo(Me.ImperialDisplayUnit)

        Me.ImperialDisplayNumber = n.Value

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Notifies outside listeners and also this class's own handler.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class

End Namespace

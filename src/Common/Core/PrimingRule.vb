Imports System.ComponentModel
Imports ZaltaLor.Common.CommonLibrary.Services.Modules.PrideRo
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Extensions

Namespace Common.Core
    ''' <summary>
    ''' Represents the a priming rule. Priming rules are the rules
    ''' used to place a primer and detonator in a charge.
    ''' </summary>
    <LicenseProvider(GetType(ULicenseProvider))>
    Public Class PrimingRule
        Implements INotifyPropertyChanged


#Region "Enumerations"

        ''' <summary>
        ''' Represents the ways in which the position of a detonator in a charge can be measured.
        ''' </summary>
        Public Enum MeasurementTypes
            <LocalizableDescription("str_Fractional")>
            Fractional
            <LocalizableDescription("str_Absolute")>
            Absolute
        End Enum

        ''' <summary>
        ''' The various position options from which the distance from toe or collar can be measured.
        ''' </summary>
        Public Enum ReferencePoints
            <LocalizableDescription("str_Charge_Toe")>
            ChargeToe
            <LocalizableDescription("str_Charge_Collar")>
            ChargeCollar
            <LocalizableDescription("str_Hole_Toe")>
            HoleToe
            <LocalizableDescription("str_Hole_Collar")>
            HoleCollar
        End Enum

#End Region


        ' Base A16

#Region "Property names"

        ''' <summary>
        ''' These names are passed to PropertyChanged and must match the property names for bindings
        ''' to refresh.
        ''' </summary>
        Public Const PI_ENABLED = "Enabled"
        Public Const PI_MEASUREMENT_TYPE = "MeasurementType"
        Public Const PI_REFERENCE_POINT = "ReferencePoint"
        Public Const PI_DISTANCE = "Distance"
        Public Const PI_UNIT = "Unit"
        Public Const PI_MIN_CHARGE_LENGTH = "MinChargeLength"
        Public Const PI_MAX_CHARGE_LENGTH = "MaxChargeLength"
        Public Const PI_PRIMER = "Primer"
        Public Const PI_DETONATOR = "Detonator"

#End Region

#Region "Member variables"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _enabled As Boolean
        Private _measurementType As MeasurementTypes
        Private _referencePoint As ReferencePoints
        Private _distance As Double
        Private _unit As [Enum]
        Private _minChargeLength As Double
        Private _maxChargeLength As Double

        Private _primer As Primer
        Private _detonator As Detonator

#End Region


        ''' <summary>
        ''' Gets or sets the value indicating whether this priming rule is enabled or not.
        ''' </summary>
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                If value = _enabled Then Exit Property

                _enabled = value

                OnPropertyChanged(PI_ENABLED)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the measurement type. The measurement can be defined fractionally or in absolute terms.
        ''' </summary>
        Public Property MeasurementType As MeasurementTypes
            Get
                Return _measurementType
            End Get
            Set(value As MeasurementTypes)
                If _measurementType = value Then Exit Property

                ' A fractional distance means nothing as an absolute one and vice versa, so the
                ' old value is discarded as NaN rather than carried over.
                _distance = Double.NaN
                _measurementType = value
                OnPropertyChanged(PI_MEASUREMENT_TYPE)

                ' Distance is raised as well because its value changed even though its setter was
                ' not used.
                OnPropertyChanged(PI_DISTANCE)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the reference point from which a measurement is made.
        ''' The measurement can be from collar, toe, or for hole.
        ''' </summary>
        Public Property ReferencePoint As ReferencePoints
            Get
                Return _referencePoint
            End Get
            Set(value As ReferencePoints)
                If _referencePoint = value Then Exit Property

                _referencePoint = value

                OnPropertyChanged(PI_REFERENCE_POINT)
            End Set
        End Property

        ''' <summary>
        ''' Gets the distance used for placing charges in absolute or fractional terms.
        ''' </summary>
        Public Property Distance As Double ' Base A16
            Get
                Return _distance
            End Get
            Set(value As Double)

                If _distance.EffectivelyEquals(value) Then Exit Property

                ' Negative distances are ignored and leave the previous value in place.
                If value < 0 Then Exit Property

                ' Fractional values are capped at the whole charge. A Ratio of 1.4 is stored as 1,
                ' and a Percent of 150 is stored as 100.
                If TypeOf Me.Unit Is Percent.Unit AndAlso DirectCast(Me.Unit, Percent.Unit) = Percent.Unit.Ratio AndAlso value > 1 Then
                    value = 1
                End If

                If TypeOf Me.Unit Is Percent.Unit AndAlso DirectCast(Me.Unit, Percent.Unit) = Percent.Unit.Percent AndAlso value > 100 Then
                    value = 100
                End If

                _distance = value

                OnPropertyChanged(PI_DISTANCE)

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the unit in which this priming rule is defined.
        ''' </summary>
        Public Property Unit As [Enum] ' Base A16
            Get
                Return _unit
            End Get
            Set(value As [Enum])

                If _unit Is value Then Exit Property

                ' The stored distance is rescaled while _unit still holds the old unit, which is
                ' why _unit is assigned only afterwards.
                If value.GetType() Is GetType(Percent.Unit) Then  ' if this is a percentage unit

                    Dim oldUnit = CType(_unit, Percent.Unit)
                    Dim newUnit = CType(value, Percent.Unit)

                    ' Percent to Ratio divides by 100, so 50 becomes 0.5. Ratio to Percent
                    ' multiplies by 100.
                    If (oldUnit = Percent.Unit.Percent) AndAlso newUnit = Percent.Unit.Ratio Then
                        _distance = Distance / 100
                    ElseIf oldUnit = Percent.Unit.Ratio AndAlso newUnit = Percent.Unit.Percent Then
                        _distance = Distance * 100
                    End If

                Else ' assume this in meters and feet

                    Dim oldUnit = CType(_unit, Length.Unit)
                    Dim newUnit = CType(value, Length.Unit)

                    ' Only a meters and feet pair is converted. Any other pair keeps the number
                    ' unchanged under the new unit.
                    If oldUnit = Length.Unit.Meters AndAlso newUnit = Length.Unit.Feet Then
                        _distance = Length.Convert(_distance, Length.Unit.Meters, Length.Unit.Feet)
                    ElseIf oldUnit = Length.Unit.Feet AndAlso newUnit = Length.Unit.Meters Then
                        _distance = Length.Convert(_distance, Length.Unit.Feet, Length.Unit.Meters)
                    End If
                End If

                _unit = value
                ' Distance is raised because the conversion above may have changed its value
                ' without going through its setter.
                OnPropertyChanged(PI_DISTANCE)
                OnPropertyChanged(PI_UNIT)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the minimum charge length that this rule is applied to.
        ''' </summary>
        Public Property MinChargeLength As Double ' Base A16
            Get
                Return _minChargeLength
            End Get
            Set(value As Double)

                If Not _minChargeLength.EffectivelyEquals(value) Then

                    ' Negative lengths are ignored and leave the previous minimum in place.
                    If (value < 0) Then Exit Property

                    ' The minimum may not exceed the maximum. With Max at 10, setting 12 stores
                    ' 10.
                    If (value > _maxChargeLength) Then
                        _minChargeLength = _maxChargeLength
                    Else
                        _minChargeLength = value
                    End If

                    OnPropertyChanged(PI_MIN_CHARGE_LENGTH)
                End If

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the maximum charge length that this rule is applied to.
        ''' </summary>
        Public Property MaxChargeLength As Double ' Base A16
            Get
                Return _maxChargeLength
            End Get
            Set(value As Double)

                If Not _maxChargeLength.EffectivelyEquals(value) Then

                    ' The maximum may not drop below the minimum. With Min at 5, setting 3 stores
                    ' 5. Min is never negative, so this also keeps Max from going below zero.
                    If value < _minChargeLength Then
                        _maxChargeLength = _minChargeLength
                    Else
                        _maxChargeLength = value
                    End If

                    OnPropertyChanged(PI_MAX_CHARGE_LENGTH)
                End If

            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the primer configuration within this priming rule.
        ''' </summary>
        Public Property Primer As Primer ' Base 630
            Get
                Return _primer
            End Get
            Set(value As Primer)
                If _primer Is value Then Exit Property

                _primer = value
                OnPropertyChanged(PI_PRIMER)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the detonator configuration within this priming rule.
        ''' </summary>
        Public Property Detonator As Detonator ' Base 630
            Get
                Return _detonator
            End Get
            Set(value As Detonator)
                If _detonator Is value Then Exit Property

                _detonator = value
                OnPropertyChanged(PI_DETONATOR)
            End Set
        End Property

        ''' <summary>
        ''' Creates a copy of this object.
        ''' </summary>
        Public Function Clone() As PrimingRule
            ' Unit is assigned before Distance so the copied value is clamped against the copied
            ' unit and is not rescaled by the Unit setter afterwards.
            Dim pr = New PrimingRule() With {
                .Enabled = Me.Enabled,
                .Primer = If(Me.Primer Is Nothing, Nothing, CType(Me.Primer.Clone, Primer)),
                .Detonator = If(Me.Detonator Is Nothing, Nothing, CType(Me.Detonator.Clone, Detonator)),
                .MeasurementType = Me.MeasurementType,
                .ReferencePoint = Me.ReferencePoint,
                .Unit = Me.Unit,
                .Distance = Me.Distance}

            ' Max is set before Min because Min is clamped to Max and a new rule starts with Max
            ' at 0. In the other order any positive minimum would become 0.
            pr.MaxChargeLength = Me.MaxChargeLength
            pr.MinChargeLength = Me.MinChargeLength

            Return pr
        End Function

        ''' <summary>
        ''' Returns a value indicating if this rule is equal to the given object.
        ''' </summary>
        ''' <param name="obj">The object to compare with.</param>
        ''' <returns>True if they are equal, false otherwise.</returns>
        Public Overrides Function Equals(obj As Object) As Boolean
            ' Only an exact PrimingRule matches. A derived type is never equal.
            If obj Is Nothing OrElse obj.GetType IsNot GetType(PrimingRule) Then Return False

            Dim pr = DirectCast(obj, PrimingRule)

            If pr Is Nothing Then Return False

            If (Me.Detonator Is Nothing) <> (pr.Detonator Is Nothing) Then Return False

            If (Me.Primer Is Nothing) <> (pr.Primer Is Nothing) Then Return False

            ' The checks above ensure both sides are null or both are set, so Equals is only
            ' reached with a non-null Detonator.
            If (Me.Detonator IsNot Nothing OrElse pr.Detonator IsNot Nothing) AndAlso
                                                            Not Me.Detonator.Equals(pr.Detonator) Then Return False

            ' Doubles are compared with a tolerance rather than exactly.
            If ((Me.Primer IsNot Nothing OrElse pr.Primer IsNot Nothing) AndAlso
                                                            Not Me.Primer.Equals(pr.Primer)) OrElse
               Not Distance.EffectivelyEquals(pr.Distance) OrElse
               Not MinChargeLength.EffectivelyEquals(pr.MinChargeLength) OrElse
               Not MaxChargeLength.EffectivelyEquals(pr.MaxChargeLength) Then Return False

            If Me.MeasurementType <> pr.MeasurementType Then Return False

            ' Units are compared by enum type and then by numeric value. A Percent.Unit and a
            ' Length.Unit that share a number are still different.
            If (Unit Is Nothing) <> (pr.Unit Is Nothing) Then Return False
            If Unit IsNot Nothing AndAlso (Unit.GetType IsNot pr.Unit.GetType OrElse Convert.ToInt32(Unit) <> Convert.ToInt32(pr.Unit)) Then Return False

            If Me.Enabled <> pr.Enabled OrElse
               Me.ReferencePoint <> pr.ReferencePoint Then Return False


            Return True
        End Function

#Region "Overrides"

#End Region

        ' Base 660
#Region "License provider"

        ''' <summary>
        ''' The license check runs once, when the type is first used. An invalid license makes every
        ''' use of PrimingRule fail.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(PrimingRule))
        End Sub

#End Region


    End Class

End Namespace

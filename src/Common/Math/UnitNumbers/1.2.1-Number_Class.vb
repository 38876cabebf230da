Imports System.ComponentModel
Imports ZaltaLor.Common.Math.UnitNumbers.UnitNumberConstants

Namespace Common.Math.UnitNumbers

    <System.ComponentModel.LicenseProvider(GetType(j.gg))>
    Partial Public Class Number
        Implements INotifyPropertyChanged
        Implements IEquatable(Of Number)
        Implements ICloneable


        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' These strings match the names that the Units and Value setters raise in PropertyChanged.
        ''' </summary>
        Public Const PI_UNITS As String = "Units"
        Public Const PI_VALUE As String = "Value"

        ''' <summary>
        ''' Runs once per AppDomain before the type is first used; a failed license check surfaces
        ''' as a TypeInitializationException, and Number is then unusable.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(Number))
        End Sub

        Public Sub New(ByVal value As Double, ByVal units As Unit)
            _Value = value
            _Units = New Unit(units)
        End Sub

        Public Sub New(ByVal other As Number)
            Me.New(other.Value, other.Units)
        End Sub

#Region "Variables"

#Region "Properties"
        Private _Units As Unit

        Public Property Units As Unit
            Get
                Return _Units
            End Get
            Set(value As Unit)
                ' The Nothing check comes first so the first assignment always stores and
                ' notifies. The field then holds a new Unit built from value, not the instance
                ' passed in.
                If _Units Is Nothing OrElse Not value.Equals(_Units) Then
                    _Units = New Unit(value)
                    OnPropertyChanged(NameOf(Units))
                End If
            End Set
        End Property

        Private _Value As Double

        Public Property Value As Double
            Get
                Return _Value
            End Get
            Set(value As Double)
                ' Double.Equals treats NaN as equal to NaN, so assigning NaN over NaN raises no
                ' event.
                If Not value.Equals(_Value) Then
                    _Value = value
                    OnPropertyChanged(NameOf(Value))
                End If
            End Set
        End Property

#End Region

#End Region

#Region "Property Manipulations"

        '''<summary>
        ''' Takes the current unit and converts the current value to the value in units of the current
        ''' unit's base unit.  This is to be used to normalize all number comparisons to a common base
        ''' unit.  If this is not done, it is possible for 10ft to be greater than 5m.
        '''</summary>
        Public Sub ConvertToBase()
            ' Only Value is scaled here. For example, a factor of 1000 turns 2.5 into 2500. When
            ' IsBase is already true, nothing changes and no event fires.
            If Not IsBase() Then Value *= Units.ConvertToBase()
        End Sub

        '''<summary>
        ''' Determines if the value is in base units
        '''</summary>
        '''<returns>A bool representing if the value is in terms of base units</returns>
        Public Function IsBase() As Boolean
            Return Units.IsBaseUnit()
        End Function

        '''<summary>
        ''' Takes the current unit Value, and converts it to Value given in newUnit.
        '''</summary>
        '''<param name="newUnit">The new unit that the value needs to be converted to</param>
        Public Sub ConvertTo(ByVal newUnit As Unit)
            Value *= Units.ConvertTo(newUnit)
        End Sub

        ''' <summary>
        ''' Takes the Value and Units and produces a single readable string.
        ''' </summary>
        ''' <returns>A string representing the Value and the Units</returns>
        Public Overrides Function ToString() As String
            ' Value.ToString() formats with the current culture, so the decimal separator varies
            ' by machine.
            Return String.Format("{0} {1}", Value.ToString(), Units.GetUnitString())
        End Function
#End Region

#Region "Operator Overloads"
        '''<summary>
        ''' Checks for the equality of the passed in number
        ''' <param name="other">The unit being compared</param>
        ''' <returns>A boolean representing the equality of the given unit</returns>
        ''' </summary>
        Public Overloads Function Equals(other As Number) As Boolean Implements IEquatable(Of Number).Equals
            ' A reference match returns before other.Units is read.
            If other Is Me Then Return True
            If other Is Nothing Then Return False

            ' Values are compared as stored, without converting either operand to base units.
            Return If(Units.isEquivalentUnit(other.Units), (Not (Value <> other.Value)), False)
        End Function

        ''' <summary>
        ''' Overrides the system object equals method.  Performs the same as the normal Equals function.
        ''' </summary>
        ''' <param name="obj">The object being compared</param>
        ''' <returns>A boolean that is true if the objects are equal, false if otherwise</returns>
        Public Overrides Function Equals(obj As Object) As Boolean

            If obj Is Nothing Then Return False
            ' Any object that is not a Number, including a Double holding the same value, is never
            ' equal.
            If Not TypeOf (obj) Is Number Then Return False
            Return Equals(DirectCast(obj, Number))
        End Function

#Region "ICloneable Implementation"
        Public Function CloneObj() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        Public Shadows Function Clone() As Number
            ' The result is a separate Number from the copy constructor, so the clone's setters
            ' raise events only to its own subscribers.
            Return New Number(Me)
        End Function
#End Region

        ''' <summary>
        ''' Defines the addition operation for the normal "+" operator.  Performs the conversion
        ''' to base units to maintain unit integrity before performing the addition.  The returned
        ''' type will be defined as the value passed in.
        '''</summary>
        ''' <param name="h1">Passed in number to add</param>
        ''' <param name="h2">Passed in number to add and return in units that are added to</param>
        ''' <returns>A Number in terms of units passed in with h1 and h2's base unit added</returns>
        Public Shared Operator +(ByVal h1 As Number, ByVal h2 As Number) As Number
            ' Both operands are converted in place and raise PropertyChanged when their Value
            ' changes. After a + b, callers hold a and b in base units.
            If Not (h1.IsBase AndAlso h2.IsBase) Then
                h1.ConvertToBase()
                h2.ConvertToBase()
            End If

            Dim newUnit As Unit = h1.Units + h2.Units
            Dim newValue As Double = h1.Value + h2.Value

            Return New Number(newValue, newUnit)
        End Operator

        ''' <summary>
        ''' Defines the subtraction operation for the normal "-" operator.  Performs the conversion
        ''' to base units to maintain unit integrity before performing the subtraction.  The returned
        ''' type will be defined as the value passed in.
        '''</summary>
        ''' <param name="h1">Passed in number to subtract</param>
        ''' <param name="h2">Passed in number to subtract and return in units that are subtracted from</param>
        ''' <returns>A Number in terms of units passed in with h1 and h2's base unit subtracted</returns>
        Public Shared Operator -(ByVal h1 As Number, ByVal h2 As Number) As Number
            ' Both operands are converted in place, as in the addition operator.
            If Not (h1.IsBase AndAlso h2.IsBase) Then
                h1.ConvertToBase()
                h2.ConvertToBase()
            End If

            Dim newUnit As Unit = h1.Units - h2.Units
            Dim newValue As Double = h1.Value - h2.Value

            Return New Number(newValue, newUnit)
        End Operator

        ''' <summary>
        ''' Defines the multiplication operation for the normal "*" operator.  Performs the conversion
        ''' to base units to maintain unit integrity before performing the multiplication between
        ''' each number's value and unit.  The returned type will have a test by adding the units.
        '''</summary>
        Public Shared Operator *(h1 As Number, h2 As Number) As Number
            ' Both operands are converted in place before the units and values are combined.
            If Not (h1.IsBase AndAlso h2.IsBase) Then
                h1.ConvertToBase()
                h2.ConvertToBase()
            End If

            Dim newUnit As Unit = h1.Units * h2.Units
            Dim newValue As Double = h1.Value * h2.Value

            Return New Number(newValue, newUnit)
        End Operator

        ''' <summary>
        ''' Defines the multiplication operation for the normal "*" operator.  This deals with the
        ''' case when the number is multiplied by a scalar double.  The scalar double will simply
        ''' multiply the value of the number and the units will not be changed.
        '''</summary>
        Public Shared Operator *(h1 As Number, h2 As Double) As Number
            ' The Number operand is converted in place. The scalar only scales Value and never
            ' touches the units.
            If Not h1.IsBase Then h1.ConvertToBase()

            Dim units As Unit = New Unit(h1.Units)
            Dim value As Double = h1.Value * h2

            Return New Number(value, units)
        End Operator

        Public Shared Operator ^(ByVal h1 As Number, ByVal h2 As Double) As Number
            ' The base branch works on a new Unit built from h1.Units, so h1's own units are not
            ' raised to the power.
            If h1.IsBase Then
                Dim u As Unit = New Unit(h1.Units) ^ h2
                Dim v As Double = h1.Value ^ h2
                Return New Number(v, u)
            Else
                ' The recursion ends only once IsBase reports true after the conversion.
                h1.ConvertToBase()
                Return h1 ^ h2
            End If
        End Operator

        ''' <summary>
        ''' Defines the division operation for the normal "/" operator.  Performs the conversion
        ''' to base units to maintain unit integrity before performing the division between
        ''' each number's value and unit.  The returned type will have a test by subtracting the units.
        '''</summary>
        Public Shared Operator /(h1 As Number, h2 As Number) As Number
            If Not (h1.IsBase AndAlso h2.IsBase) Then
                h1.ConvertToBase()
                h2.ConvertToBase()
            End If

            Dim newUnit As Unit = h1.Units / h2.Units
            ' Double division does not throw. A zero h2.Value gives Infinity, or NaN when both
            ' values are zero.
            Dim newValue As Double = h1.Value / h2.Value

            Return New Number(newValue, newUnit)
        End Operator

        ''' <summary>
        ''' Defines the division operation for the normal "/" operator.  This deals with the
        ''' case when the number is divided by a scalar double.  The scalar double will simply
        ''' divide the value of the number and the units will not be changed.
        '''</summary>
        Public Shared Operator /(h1 As Number, h2 As Double) As Number
            ' The operand is converted in place before dividing.
            If Not h1.IsBase Then h1.ConvertToBase()

            Dim units As Unit = New Unit(h1.Units)
            ' Dividing by a zero scalar gives Infinity or NaN rather than an exception.
            Dim value As Double = h1.Value / h2

            Return New Number(value, units)
        End Operator

        ''' <summary>
        ''' Defines the equality operation for the normal "==" operator.  Performs
        ''' the actual implelementation within the other numbers equals operator
        '''</summary>
        Public Shared Operator =(h1 As Number, h2 As Number) As Boolean
            ' Both Nothing counts as equal, so a Nothing Number can be compared without a
            ' NullReferenceException.
            If h1 Is Nothing AndAlso h2 Is Nothing Then Return True
            If h1 Is Nothing OrElse h2 Is Nothing Then Return False
            Return h1.Equals(h2)
        End Operator

        ''' <summary>
        ''' Defines the inequality operation for the normal "!=" operator.  Performs
        ''' the opposite of the equality operator
        ''' </summary>
        Public Shared Operator <>(h1 As Number, h2 As Number) As Boolean
            ' This goes through the = operator so the same Nothing rules apply.
            Return Not (h1 = h2)
        End Operator

        '''<summary>
        ''' Defines the greater than operator.  Simply uses value comparison operators.  Converts to
        ''' base units to check for unit equality before performing the comparison.
        '''</summary>
        Public Shared Operator >(ByVal h1 As Number, ByVal h2 As Number) As Boolean
            ' Comparison converts both operands in place, even when the units already match.
            h1.ConvertToBase()
            h2.ConvertToBase()
            ' Units that still differ after conversion to base cannot be compared by value.
            If Not h1.Units.Equals(h2.Units) Then GetCastorConversionException(h1, h2, NameOf(IsGreaterThanUnit))

            Return h1.Value > h2.Value
        End Operator

        '''<summary>
        ''' Defines the less than operator.  Simply uses value comparison operators.  Converts to
        ''' base units to check for unit equality before performing the comparison.
        '''</summary>
        Public Shared Operator <(ByVal h1 As Number, ByVal h2 As Number) As Boolean
            ' As in the > operator, both operands are converted in place before the unit check.
            h1.ConvertToBase()
            h2.ConvertToBase()
            If Not h1.Units.Equals(h2.Units) Then GetCastorConversionException(h1, h2, NameOf(IsGreaterThanUnit))

            Return h1.Value < h2.Value
        End Operator
#End Region

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

    End Class

End Namespace

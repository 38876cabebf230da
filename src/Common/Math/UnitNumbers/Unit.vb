Imports System.ComponentModel

Namespace Common.Math.UnitNumbers
''' <summary>
''' Contains an entity unit like m or N/mm^2
''' </summary>
<LicenseProvider(GetType(ZaltaLorLicenseProvider))>
Partial Public Class Unit
    Implements INotifyPropertyChanged, IEquatable(Of Unit)

    Private _baseUnits As Dictionary(Of UnitNumberConstants.UnitType, AbstractBaseUnit)
    Private _standaloneUnit As String
    ''' <summary>
    ''' These constants hold the same names that the setters pass to OnPropertyChanged.
    ''' </summary>
    Public Const PI_COMPOUND_UNIT_STRING = "CompoundUnitString"
    Private _compoundUnitExponent As Double
    Public Const PI_COMPOUND_UNIT_EXPONENT = "CompoundUnitExponent"
    Private _compoundUnit As Dictionary(Of UnitNumberConstants.UnitType, AbstractBaseUnit)
    Public Const PI_COMPOUND_UNIT = "CompoundUnit"

    Public Sub New()
        _baseUnits = New Dictionary(Of UnitNumberConstants.UnitType, AbstractBaseUnit)
    End Sub

    ''' <summary>
    ''' A copy with its own base units; the compound unit table is shared.
    ''' </summary>
    Public Sub New(ByVal other As Unit)
        Me.New()
        For Each kvp As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In other.Units
            _baseUnits.Add(kvp.Key, kvp.Value.Clone())
        Next
        _standaloneUnit = other.CompoundUnitString
        _compoundUnitExponent = other.CompoundUnitExponent
        _compoundUnit = other.CompoundUnit
    End Sub

    ''' <summary>
    ''' List of all units contained, ordered by their type.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Units As Dictionary(Of UnitNumberConstants.UnitType, AbstractBaseUnit)
        Get
            Return _baseUnits
        End Get
    End Property
    Public Property CompoundUnitString As String
        Get
            Return _standaloneUnit
        End Get
        Set(ByVal Value As String)
            If _standaloneUnit = Value Then
                Exit Property
            End If
            _standaloneUnit = Value
            OnPropertyChanged("CompoundUnitString")
        End Set
    End Property

    Public Property CompoundUnitExponent As Double
        Get
            Return _compoundUnitExponent
        End Get
        Set(ByVal Value As Double)
            ' NaN never equals itself, so assigning NaN always raises PropertyChanged.
            If _compoundUnitExponent = Value Then
                Exit Property
            End If
            _compoundUnitExponent = Value
            OnPropertyChanged("CompoundUnitExponent")
        End Set
    End Property

    Public Property CompoundUnit As Dictionary(Of UnitNumberConstants.UnitType, AbstractBaseUnit)
        Get
            Return _compoundUnit
        End Get
        Set(ByVal Value As Dictionary(Of UnitNumberConstants.UnitType, AbstractBaseUnit))
            ' Dictionary.Equals compares references, so only assigning the same instance is
            ' skipped. Assigning Nothing always raises PropertyChanged.
            If Value IsNot Nothing AndAlso Value.Equals(_compoundUnit) Then
                Exit Property
            End If
            _compoundUnit = Value
            OnPropertyChanged("CompoundUnit")
        End Set
    End Property

    ''' <summary>
    ''' Checks if the <see cref="AbstractBaseUnit"/>s contained by the units are equal.
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal other As Unit) As Boolean Implements IEquatable(Of Unit).Equals
        If other Is Nothing Then
            Return False
        End If

        If Me Is other Then
            Return True
        End If
        Return isEquivalentUnit(other)
    End Function
    ''' <summary>
    ''' Compares the unit's components. Honors <see cref="AbstractBaseUnit"/>'s prefixes. So a mm != m
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        ' TypeOf also accepts types derived from Unit.
        If Not TypeOf obj Is Unit Then
            Return False
        End If
        Return Equals(CType(obj, Unit))
    End Function
    Public Function isEquivalentUnit(ByVal other As Unit) As Boolean
        If other Is Nothing Then Return False
        ' same unit
        If Units.Count <> other.Units.Count Then
            Return False
        End If

        For Each KVP In Units
            If Not other.Units.ContainsKey(KVP.Key) OrElse _
                Not other.Units(KVP.Key).Equals(KVP.Value) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Check if the other unit can be converted to another
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CanBeConvertedTo(ByVal other As Unit) As Boolean
        ' The equal count plus the ContainsKey check below means both units must have exactly the
        ' same set of types.
        If Not Units.Count = other.Units.Count Then
            Return False
        End If
        For Each KVP As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In other.Units
            If Not Units.ContainsKey(KVP.Key) Then
                Return False
            End If
            If Not Me.Units(KVP.Key).CanBeConvertedTo(KVP.Value) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Is true when all units are of base type
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsBaseUnit() As Boolean
        For Each KVP As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In Units
            If Not KVP.Value.IsBaseUnit() Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Converts the unit to another one.
    ''' </summary>
    ''' <param name="targetUnit"></param>
    ''' <returns>conversion factor from this unit to the given one</returns>
    ''' <remarks></remarks>
    Public Function ConvertTo(ByVal targetUnit As Unit) As Double
        If Not CanBeConvertedTo(targetUnit) Then
            Throw UnitNumberConstants.GetCastorConversionException(Me, targetUnit, "PCastorConv")
        End If

        Dim conversionFactor As Double = GetUnitConversionFactorTo(targetUnit)

        ' The factor has to be computed before Clear, because GetUnitConversionFactorTo reads this
        ' unit's current entries.
        Units.Clear()
        For Each KVP As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In targetUnit.Units
            Units.Add(KVP.Key, KVP.Value.Clone)
        Next
        Return conversionFactor
    End Function
    ''' <summary>
    ''' Converts the unit to its base type.
    ''' </summary>
    ''' <returns>conversion factor from this unit to the given one</returns>
    ''' <remarks></remarks>
    Public Function ConvertToBase() As Double
        Dim targetConversionFactor As Double
        ' A unit with no entries counts as base and yields 1.
        If IsBaseUnit() Then
            targetConversionFactor = 1
        Else
            targetConversionFactor = 1
            For Each kvp As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In Units
                ' The overall factor is the product of each entry's factor to its base.
                targetConversionFactor *= kvp.Value.ConvertToBase
            Next
        End If
        Return targetConversionFactor
    End Function
    ''' <summary>
    ''' Computes the conversion factor for the given unit
    ''' </summary>
    ''' <param name="targetUnit">The target unit</param>
    Public Function GetUnitConversionFactorTo(targetUnit As Unit) As Double
        If Not CanBeConvertedTo(targetUnit) Then
            Throw UnitNumberConstants.GetCastorConversionException(Me, targetUnit, "PCastorConv")
        End If

        ' The factor is the product over all dimensions. For example, a length factor of 0.001 and
        ' a time factor of 60 give 0.06.
        Dim anUnitConversionFactor As Double = 1
        For Each kvp As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In Units
            If kvp.Key = UnitNumberConstants.UnitType.Length Then
                ' The key exists because CanBeConvertedTo has just matched both key sets. The
                ' implicit cast throws InvalidCastException if the entry is not a LengthUnit.
                Dim targetLengthUnit As LengthUnit = targetUnit.Units(kvp.Key)
                anUnitConversionFactor *= kvp.Value.GetUnitConversionFactorTo(targetLengthUnit.Unit, targetLengthUnit.Prefix)
            ElseIf kvp.Key = UnitNumberConstants.UnitType.Mass Then
                Dim targetMassUnit As MassUnit = targetUnit.Units(kvp.Key)
                anUnitConversionFactor *= kvp.Value.GetUnitConversionFactorTo(targetMassUnit.Unit, targetMassUnit.Prefix)
            ElseIf kvp.Key = UnitNumberConstants.UnitType.Time Then
                Dim targetTimeUnit As TimeUnit = targetUnit.Units(kvp.Key)
                anUnitConversionFactor *= kvp.Value.GetUnitConversionFactorTo(targetTimeUnit.Unit, targetTimeUnit.Prefix)
            Else
                ' Any other UnitType makes the whole result NaN, and later multiplications keep it
                ' NaN.
                anUnitConversionFactor = Double.NaN
            End If
        Next

        Return anUnitConversionFactor
    End Function
    ''' <summary>
    ''' Returns the literal string representation of the unit.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUnitString() As String
        Dim result As String
        ' VB string equality treats Nothing as equal to String.Empty, so an unset
        ' CompoundUnitString also takes the plain path.
        Select Case CompoundUnitString = String.Empty
            Case True
                result = GetUnitStringFromLiterals(Units)
            Case Else
                result = GetUnitStringFromLiterals()
        End Select
        Return result
    End Function
    Private Function GetUnitStringFromLiterals() As String
        ' make new units and cut down corresponding units from remainder
        Dim NumUnits As New List(Of AbstractBaseUnit)
        Dim DivUnits As New List(Of AbstractBaseUnit)
        For Each KVP As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In Units
            Dim remainder As AbstractBaseUnit = KVP.Value.Clone
            ' CompoundUnit must be set whenever CompoundUnitString is non-empty, otherwise
            ' ContainsKey fails on Nothing.
            If CompoundUnit.ContainsKey(KVP.Key) Then
                ' The named compound absorbs part of each exponent. For example, Length^3 with a
                ' compound Length^2 leaves Length^1 in the numerator, and a remainder of 0 is not
                ' printed.
                remainder.Exponent -= CompoundUnit(KVP.Key).Exponent
            End If
            If remainder.Exponent > 0 Then ' these add to numerator
                NumUnits.Add(remainder)
            ElseIf remainder.Exponent < 0 Then ' these add to denominator
                DivUnits.Add(remainder)
            End If
        Next

        Dim b1 As New Text.StringBuilder
        ' An exponent of 0 prints no compound at all. Other exponents go through String.Format
        ' with the current culture, so 0.5 may appear as 0,5.
        If CompoundUnitExponent = 1 Then
            b1.Append(CompoundUnitString)
        ElseIf CompoundUnitExponent > 0 Then
            b1.Append(String.Format("{0}^{1}", CompoundUnitString, CompoundUnitExponent))
        End If
        ' The separator is only written when a compound part and at least one numerator unit are
        ' both printed.
        If CompoundUnitExponent > 0 AndAlso NumUnits.Count > 0 Then
            b1.Append(SEPARATOR)
        End If
        Dim i As Integer = 0
        For Each au As AbstractBaseUnit In NumUnits
            b1.Append(au.GetAbsUnitString)
            Dim addSeparator As Boolean = i < NumUnits.Count - 1
            If addSeparator Then b1.Append(SEPARATOR)
            i = i + 1
        Next
        i = 0
        If DivUnits.Count > 0 OrElse CompoundUnitExponent < 0 Then
            b1.Append("/")
            If CompoundUnitExponent < 0 Then
                ' output the compound before the others
                b1.Append(String.Format("{0}^{1}{2}", CompoundUnitString, System.Math.Abs(CompoundUnitExponent), If(DivUnits.Count > 0, SEPARATOR, "")))
            End If
            For Each au As AbstractBaseUnit In DivUnits
                b1.Append(au.GetAbsUnitString)
                If i < DivUnits.Count - 1 Then b1.Append(SEPARATOR)
                i = i + 1
            Next
        End If
        Return b1.ToString
    End Function



    ''' <summary>
    ''' Gets the unit string from the literals
    ''' </summary>
    ''' <param name="baseUnits"></param>
    ''' <returns>String containing the unit</returns>
    ''' <remarks></remarks>
    Private Function GetUnitStringFromLiterals(baseUnits As Dictionary(Of UnitNumberConstants.UnitType, AbstractBaseUnit)) As String
        Dim StringAtNum As New List(Of AbstractBaseUnit)
        Dim StringAtDiv As New List(Of AbstractBaseUnit)
        For Each KVP As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In baseUnits
            ' Entries with exponent 0 are skipped. Sign is shown by placement, numerator or after
            ' the single "/", and an empty dictionary yields an empty string.
            If KVP.Value.Exponent > 0 Then
                StringAtNum.Add(KVP.Value)
            ElseIf KVP.Value.Exponent < 0 Then
                StringAtDiv.Add(KVP.Value)
            End If
        Next
        Dim b1 As New Text.StringBuilder
        Dim i As Integer = 0
        For Each au As AbstractBaseUnit In StringAtNum
            b1.Append(au.GetAbsUnitString)
            Dim addSeparator As Boolean = i < StringAtNum.Count - 1
            If addSeparator Then
                b1.Append(SEPARATOR) ' add abstractbaseuint multiplication sign
            End If
            i = i + 1
        Next
        i = 0
        If StringAtDiv.Count > 0 Then
            b1.Append("/")
        End If
        For Each au As AbstractBaseUnit In StringAtDiv
            b1.Append(au.GetAbsUnitString)
            Dim addSeparator As Boolean = i < StringAtDiv.Count - 1
            If addSeparator Then
                b1.Append(SEPARATOR)
            End If
            i = i + 1
        Next
        Return b1.ToString
    End Function

    ''' <summary>
    ''' Add operator
    ''' </summary>
    ''' <param name="h1">The first term</param>
    ''' <param name="h2">The second term</param>
    ''' <returns>resulting unit</returns>
    ''' <remarks></remarks>
    Public Shared Operator +(ByVal h1 As Unit, ByVal h2 As Unit) As Unit
        If Not h1.CanBeConvertedTo(h2) Then
            Throw UnitNumberConstants.GetCastorConversionException(h1, h2, "PCastorConv")
        End If

        ' The result keeps h1's units. h2 is only checked for compatibility, so adding m and mm
        ' yields h1's unit, then reduced to base.
        Dim resultUnit As New Unit(h1)
        resultUnit.ConvertToBase()
        CleanUnits(resultUnit)
        Return resultUnit
    End Operator
    ''' <summary>
    ''' Minus operator
    ''' </summary>
    ''' <param name="h1">The minuend</param>
    ''' <param name="h2">The subtrahend</param>
    ''' <returns>result unit</returns>
    ''' <remarks></remarks>
    Public Shared Operator -(ByVal h1 As Unit, ByVal h2 As Unit) As Unit
        If Not h1.CanBeConvertedTo(h2) Then
            Throw UnitNumberConstants.GetCastorConversionException(h1, h2, "PCastorConv")
        End If
        Dim resultUnit As New Unit(h1)
        resultUnit.ConvertToBase()
        CleanUnits(resultUnit)
        Return resultUnit
    End Operator

    ''' <summary>
    ''' Multiplication operator
    ''' </summary>
    ''' <param name="h1">The first factor</param>
    ''' <param name="h2">The second factor</param>
    ''' <returns>result unit</returns>
    ''' <remarks></remarks>
    Public Shared Operator *(ByVal h1 As Unit, ByVal h2 As Unit) As Unit
        Dim resultUnit As Unit
        h1.ConvertToBase()
        ' This is important: if h1 = h2, it is important that h1's base units are replaced by h2's!
        ' if not, we wont have a mm² conversion, only a mm*mm² conversion and this wont be base-convertible
        h2.ConvertToBase()

        resultUnit = New Unit(h1)
        ' Shared types add exponents and new types are inserted. For example, Length^1 * Length^2
        ' gives Length^3.
        For Each KVP As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In h2.Units
            If Not resultUnit.Units.ContainsKey(KVP.Key) Then
                resultUnit.Units(KVP.Key) = KVP.Value.Clone
            Else
                resultUnit.Units(KVP.Key).Exponent += KVP.Value.Exponent
            End If
        Next
        CleanUnits(resultUnit)

        Return resultUnit
    End Operator

    ''' <summary>
    ''' Division operator
    ''' </summary>
    ''' <param name="h1">The dividend</param>
    ''' <param name="h2">The divisor</param>
    ''' <returns>Result Unit</returns>
    ''' <remarks></remarks>
    Public Shared Operator /(ByVal h1 As Unit, ByVal h2 As Unit) As Unit
        h1.ConvertToBase()
        h2.ConvertToBase()

        Dim resultUnit As New Unit(h1)
        ' A type found only in h2 enters with a negated exponent. For example, Length^1 / Time^1
        ' gives Time^-1, and Length^1 / Length^1 gives 0, which CleanUnits removes.
        For Each KVP As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In h2.Units
            If Not resultUnit.Units.ContainsKey(KVP.Key) Then
                resultUnit.Units(KVP.Key) = KVP.Value.Clone
                resultUnit.Units(KVP.Key).Exponent = resultUnit.Units(KVP.Key).Exponent * -1
            Else
                resultUnit.Units(KVP.Key).Exponent -= KVP.Value.Exponent
            End If
        Next

        CleanUnits(resultUnit)
        Return resultUnit
    End Operator

    ''' <summary>
    ''' Power operator
    ''' </summary>
    ''' <param name="h1">The base</param>
    ''' <param name="h2">The exponent</param>
    ''' <returns>result unit</returns>
    ''' <remarks></remarks>
    Public Shared Operator ^(ByVal h1 As Unit, ByVal h2 As Double) As Unit
        Dim resultUnit As Unit
        h1.ConvertToBase()
        resultUnit = New Unit(h1)

        For Each KVP As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In resultUnit.Units
            ' Every exponent is scaled. For example, Length^2 ^ 0.5 gives Length^1, and an
            ' exponent of 0 zeroes all entries, so CleanUnits leaves no units.
            KVP.Value.Exponent = KVP.Value.Exponent * h2
        Next

        CleanUnits(resultUnit)
        Return resultUnit
    End Operator

    Private Sub TokenMessageEvent(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Reduces the units of a pageitem
    ''' deletes units that have exponent 0
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub CleanUnits(ByRef units As Unit)
        Dim newBaseUnits As Dictionary(Of UnitNumberConstants.UnitType, AbstractBaseUnit)
        ' The copy is filtered instead of Units itself, because removing entries from a Dictionary
        ' while For Each walks it throws InvalidOperationException.
        newBaseUnits = New Dictionary(Of UnitNumberConstants.UnitType, AbstractBaseUnit)(units.Units)
        For Each abu As KeyValuePair(Of UnitNumberConstants.UnitType, AbstractBaseUnit) In units.Units
            If abu.Value.Exponent = 0 Then
                newBaseUnits.Remove(abu.Key)
            End If
        Next
        ' This swaps in a new dictionary, so a reference taken earlier from Units still sees the
        ' old one, zero-exponent entries included.
        units._baseUnits = newBaseUnits
    End Sub

    Shared Sub New()
        ' This runs once before the type's first use. LicenseManager.Validate throws
        ' LicenseException when no valid license is granted, so no Unit can be used then.
        LicenseManager.Validate(GetType(Unit))
    End Sub

#Region "Events"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region 'Events


End Class
End Namespace

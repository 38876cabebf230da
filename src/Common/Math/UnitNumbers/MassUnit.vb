' Represents a mass unit (gram, pound, ounce, stone, tonne, ton, slug) with a metric prefix and an
' exponent, and computes the multiplier that carries a value from one such unit to another. A
' conversion table, filled by SetupConversionTable, maps each non-gram unit to its mass in grams.
' GetUnitConversionFactorTo multiplies three parts: a power of ten from the two prefixes, the
' current unit's factor into grams, and the target unit's factor out of grams. Each part is raised
' to the exponent. ConvertTo gets that factor and then switches this instance to the new unit and
' prefix.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace Common.Math.UnitNumbers

    ''' <summary>
    ''' Mass unit
    ''' </summary>
    <LicenseProvider(GetType(UULicenseProvider))>
    Partial Public Class MassUnit
        Inherits AbstractBaseUnit
        Implements IEquatable(Of MassUnit)

        Shared Sub New()
            ' Runs once, before the type is first used; LicenseManager.Validate throws a
            ' LicenseException if the provider grants no valid license.
            LicenseManager.Validate(GetType(MassUnit))
        End Sub

        ''' <summary>
        ''' Keys are (unit index, 0) and values are grams per one unit. Gram has index 0 and no
        ''' entry, so the conversion code skips the lookup whenever a unit is Gram.
        ''' </summary>
        Protected Overrides Sub SetupConversionTable()
            'Conversion to gram as base unit
            ConversionTable(New Tuple(Of Integer, Integer)(CInt(MassUnits.Pound), 0)) = 453.59237
            ConversionTable(New Tuple(Of Integer, Integer)(CInt(MassUnits.Stone), 0)) = 6350.29316
            ConversionTable(New Tuple(Of Integer, Integer)(CInt(MassUnits.ounce), 0)) = 28.34952
            ConversionTable(New Tuple(Of Integer, Integer)(CInt(MassUnits.tonne), 0)) = 1000000
            ConversionTable(New Tuple(Of Integer, Integer)(CInt(MassUnits.ton), 0)) = 1016046.9088
            ConversionTable(New Tuple(Of Integer, Integer)(CInt(MassUnits.slug), 0)) = 14593.9
        End Sub
#Region "Details"
        ''' <summary>
        ''' Defaults to Gram, because Gram is the enum's zero value.
        ''' </summary>
        Private mUnit As MassUnits

        Public Sub New()
            MyBase.New(UnitNumberConstants.UnitType.Mass)
        End Sub

        Public Sub New(ByVal other As MassUnit)
            MyBase.New(other)
            ' Assigns the field directly, so the Unit setter, and its BaseUnitIndex update, does
            ' not run here.
            mUnit = other.Unit
        End Sub
        Public Property Unit As MassUnits
            Get
                Return mUnit
            End Get
            Set(value As MassUnits)
                If Me.mUnit <> value Then
                    Me.mUnit = value
                    ' Keeps BaseUnitIndex equal to the unit's integer value; it changes only when
                    ' the unit actually changes.
                    BaseUnitIndex = CInt(value)
                End If
            End Set
        End Property
#End Region
        ''' <summary>
        ''' Return the conversion factor for a multiplication between a unit and this unit.
        ''' The prefix is the prefix of this unit, that is being multiplied.
        ''' </summary>
        ''' <param name="unitOfMass"></param>
        ''' <returns></returns>
        Public Overrides Function GetUnitConversionFactorTo(unitOfMass As Integer, newPrefix As UnitNumberConstants.UnitPrefix) As Double
            ' Any integer outside the MassUnits values (0 to 6) is rejected before the cast.
            If Not [Enum].IsDefined(GetType(MassUnits), unitOfMass) Then
                Throw New Exception("Wrong enum type passed to MassUnit. Expected an enum that decribes mass units")
            Else
                Return GetUnitConversionFactorTo(CType(unitOfMass, MassUnits), newPrefix)
            End If
        End Function


        ''' <summary>
        ''' Return the conversion factor for a multiplication between a unit and this unit.
        ''' The prefix is the prefix of this unit, that is being multiplied.
        ''' </summary>
        ''' <param name="unitOfMass"></param>
        ''' <param name="newPrefix"></param>
        ''' <returns></returns>
        Public Overloads Function GetUnitConversionFactorTo(unitOfMass As MassUnits, newPrefix As UnitNumberConstants.UnitPrefix) As Double
            Dim ret As Double
            If Me.Unit = unitOfMass AndAlso Me.Prefix = newPrefix Then
                Return 1
            End If
            ' The difference of the prefixes' integer values is used as a power of ten, and the
            ' result is raised to the exponent because a squared unit needs the prefix factor
            ' squared.
            ret = System.Math.Pow(10, CInt(Me.Prefix) - CInt(newPrefix)) ^ Me.Exponent
            If (CInt(Me.Unit) <> 0) Then
                ' Goes from the current unit to grams. Example: pound to gram with equal prefixes
                ' and exponent 1 gives 10^0 × 453.59237 = 453.59237.
                ret *= System.Math.Pow(Me.ConversionTable(New Tuple(Of Integer, Integer)(Me.Unit, 0)), Me.Exponent)
            End If
            If (CInt(unitOfMass) <> 0) Then
                ' Goes from grams to the target unit, using the reciprocal of that unit's gram
                ' factor.
                ret *= System.Math.Pow((1 / Me.ConversionTable(New Tuple(Of Integer, Integer)(unitOfMass, 0))), Me.Exponent)
            End If
            Return ret
        End Function

        Public Overrides Function ConvertTo(newUnit As Integer, newPrefix As UnitNumberConstants.UnitPrefix) As Double
            If Not [Enum].IsDefined(GetType(MassUnits), newUnit) Then
                Throw New Exception("Wrong enum type passed to MassUnit. Expected an enum that decribes mass units")
            Else
                Return ConvertTo(CType(newUnit, MassUnits), newPrefix)
            End If
        End Function

        Public Overloads Function ConvertTo(newUnit As MassUnits, newPrefix As UnitNumberConstants.UnitPrefix) As Double
            Dim newFactor As Double
            If Me.Unit = newUnit AndAlso Me.Prefix = newPrefix Then
                Return 1
            End If
            ' The factor must be computed before Unit and Prefix change, since it reads the
            ' current values; if they were set first, the result would be 1.
            newFactor = GetUnitConversionFactorTo(newUnit, newPrefix)
            'We have the new factor, so set the unit
            Me.Unit = newUnit
            Me.Prefix = newPrefix
            'And return the factor 
            Return newFactor
        End Function

        Public Overrides Function ConvertToBase() As Double
            ' The base unit is the kilogram, which matches the test in IsBaseUnit.
            Return ConvertTo(MassUnits.Gram, UnitNumberConstants.UnitPrefix.kilo)
        End Function

        Public Overloads Function Equals(other As MassUnit) As Boolean Implements IEquatable(Of MassUnit).Equals
            ' Two units are equal when the base state matches and the mass unit matches.
            If MyBase.Equals(other) AndAlso Me.Unit = other.Unit Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function Clone() As AbstractBaseUnit
            Dim copy = New MassUnit(Me)
            Return copy
        End Function

        Public Overrides Function CanBeConvertedTo(other As AbstractBaseUnit) As Boolean
            ' Conversion is possible only between mass units whose exponents are the same; for
            ' example, kg² cannot become g.
            If other.UnitsType <> UnitNumberConstants.UnitType.Mass Then
                Return False
            End If
            If Me.Exponent = other.Exponent Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function IsBaseUnit() As Boolean
            ' Only Gram (index 0) with the kilo prefix counts as the base unit.
            If Me.Unit <> 0 OrElse Me.Prefix <> UnitNumberConstants.UnitPrefix.kilo Then
                Return False
            End If
            Return True
        End Function

        Public Overrides Function GetUnitString() As String
            Dim Sb As StringBuilder

            Sb = New StringBuilder
            ' Writes the prefix as the first letter of its enum name; for example, kilo becomes
            ' "k".
            If Me.Prefix <> UnitNumberConstants.UnitPrefix.None Then Sb.Append([Enum].GetName(GetType(UnitNumberConstants.UnitPrefix), Me.Prefix).First)
            Select Case Me.Unit
                Case MassUnits.Stone
                    Sb.Append("stone")
                Case MassUnits.ton
                    Sb.Append("ton")
                Case MassUnits.tonne
                    Sb.Append("tonne")
                Case MassUnits.slug
                    Sb.Append("slug")
                Case MassUnits.Gram
                    Sb.Append("g")
                Case MassUnits.ounce
                    Sb.Append("oz")
                Case MassUnits.Pound
                    Sb.Append("lbs")
            End Select

            ' For exponent 1 the plain text is returned, so kilo gram gives "kg". Any other
            ' exponent is added after a bar and the whole text is wrapped in brackets, so kilo
            ' gram squared gives "[kg|2]".
            If Me.Exponent <> 1 Then
                Sb.Append(String.Format("|{0}", Exponent))
            Else
                Return Sb.ToString
            End If


            Return String.Format("[{0}]", Sb.ToString)
        End Function

        Public Overrides Function GetAbsUnitString() As String
            Dim Sb As StringBuilder
            Sb = New StringBuilder
            If Me.Prefix <> UnitNumberConstants.UnitPrefix.None Then Sb.Append([Enum].GetName(GetType(UnitNumberConstants.UnitPrefix), Me.Prefix).First)
            Select Case Me.Unit
                Case MassUnits.Gram
                    Sb.Append("g")
                Case MassUnits.ounce
                    Sb.Append("oz")
                Case MassUnits.Pound
                    Sb.Append("lbs")
                Case MassUnits.Stone
                    Sb.Append("stone")
                Case MassUnits.ton
                    Sb.Append("ton")
                Case MassUnits.tonne
                    Sb.Append("tonne")
                Case MassUnits.slug
                    Sb.Append("slug")
                ' An unknown unit adds nothing, which leaves only the prefix letter.
                Case Else

            End Select
            ' Uses the absolute exponent, so exponent -1 gives "kg" and -2 gives "[kg|2]"; the
            ' sign is left to the caller.
            If System.Math.Abs(Me.Exponent) <> 1 Then
                Sb.Append(String.Format("|{0}", System.Math.Abs(Me.Exponent)))
            Else
                Return Sb.ToString
            End If

            Return String.Format("[{0}]", Sb.ToString)
        End Function

        ''' <summary>
        ''' Each value's integer is used as the conversion table key and as BaseUnitIndex, so
        ''' reordering these values would break the lookups; Gram must stay 0.
        ''' </summary>
        Public Enum MassUnits
            Gram
            Pound
            ounce
            Stone
            tonne
            ton
            slug
        End Enum

    End Class
End Namespace

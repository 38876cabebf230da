Imports System.Text
Imports iRing.Utilities

Namespace Common.Math.UnitNumbers

''' <summary>
''' Represents the length unit m,in,ft,..
''' </summary>
<System.ComponentModel.LicenseProviderAttribute(GetType(UULicenseProvider))> _
Partial Public Class LengthUnit
    Inherits AbstractBaseUnit
    Implements IEquatable(Of LengthUnit)

    ''' <summary>
    ''' the units
    ''' </summary>
    Public Enum LengthUnits
        meter
        inch
        foot
        mile
        yard
        inv_in
    End Enum

    Dim _lengthUnit As LengthUnits

    Public Sub New()
        MyBase.New(UnitNumberConstants.UnitType.Length)
    End Sub

    Public Sub New(ByVal other As LengthUnit)
        MyBase.New(other)
        _lengthUnit = other.Unit
    End Sub

    ''' <summary>
    ''' validate the license
    ''' </summary>
    Shared Sub New()
        ' This runs once, before the type is first used. If validation throws here, the type
        ' cannot be used at all.
        System.ComponentModel.LicenseManager.Validate(GetType(LengthUnit))
    End Sub

    ''' <summary>
    ''' Setup the conversion table to SI-Units
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub SetupConversionTable()
        ' Each value is metres per unit and is keyed by (unit index, 0). Metre is left out because
        ' its factor is 1.
        ConversionTable(New Tuple(Of Integer, Integer)(LengthUnits.foot, 0)) = 0.3048
        ConversionTable(New Tuple(Of Integer, Integer)(LengthUnits.inch, 0)) = 0.0254
        ConversionTable(New Tuple(Of Integer, Integer)(LengthUnits.mile, 0)) = 1609.344
        ConversionTable(New Tuple(Of Integer, Integer)(LengthUnits.yard, 0)) = 0.9144
        ConversionTable(New Tuple(Of Integer, Integer)(LengthUnits.inv_in, 0)) = 0.0021166666666666664
    End Sub

    ''' <summary>
    ''' Get/Set the current length unit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Unit() As LengthUnits

        Get
            Return _lengthUnit
        End Get

        Set(value As LengthUnits)
            ' An unchanged value returns early, so BaseUnitIndex is not rewritten.
            If value = _lengthUnit Then Exit Property
            _lengthUnit = value
            ' BaseUnitIndex mirrors the enum value and must stay in step with _lengthUnit.
            BaseUnitIndex = value
        End Set

    End Property

    ''' <summary>
    ''' Equal
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal other As LengthUnit) As Boolean Implements IEquatable(Of LengthUnit).Equals
        ' Two instances are equal only if the base state matches and both have the same length
        ' unit.
        Return MyBase.Equals(other) AndAlso Unit = other.Unit
    End Function

    ''' <summary>
    ''' get the conversion factor for a unit
    ''' </summary>
    ''' <param name="unitOfLegnth"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetUnitConversionFactorTo(ByVal unitOfLegnth As Integer, ByVal newPrefix As UnitNumberConstants.UnitPrefix) As Double

        'check if unit is defined
        If Not [Enum].IsDefined(GetType(LengthUnits), unitOfLegnth) Then
            Throw New Exception(UUBResources.Key_UndefinedUnit)
        End If

        Return GetUnitConversionFactorTo(CType(unitOfLegnth, LengthUnits), newPrefix)

    End Function

    ''' <summary>
    ''' get the conversion factor for a unit
    ''' </summary>
    ''' <param name="unitOfLegnth"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function GetUnitConversionFactorTo(ByVal unitOfLegnth As LengthUnits, ByVal newPrefix As UnitNumberConstants.UnitPrefix) As Double
        Dim result As Double = Nothing

        ' The prefix part of the factor is 10^(Prefix - newPrefix), raised to Exponent. For
        ' example, a prefix difference of 3 with Exponent 2 gives 10^6.
        Dim factor As Double = System.Math.Pow(System.Math.Pow(10.0, CType(Prefix, Integer) - CType(newPrefix, Integer)), Exponent)

        ' When unit and prefix both match, the result is exactly 1 and the computed prefix factor
        ' is discarded.
        If Unit <> unitOfLegnth OrElse Prefix <> newPrefix Then

            ' Metre is the SI reference and has no table entry, so it is skipped in both lookups.
            If Unit <> LengthUnits.meter Then
                ' This converts the current unit to metres, raised to the same power. For example,
                ' foot with Exponent 2 gives 0.3048^2 = 0.09290304.
                factor *= System.Math.Pow(ConversionTable(New Tuple(Of Integer, Integer)(CType(Unit, Integer), 0)), Exponent) 'convert to SI units
            End If

            If unitOfLegnth <> LengthUnits.meter Then
                ' This divides by the target unit's metre factor, so the result is target units
                ' per current unit.
                factor = factor * System.Math.Pow(
                1 / ConversionTable(New Tuple(Of Integer, Integer)(CType(unitOfLegnth, Integer), 0)), Exponent) 'convert to unitOfLegnth
            End If
            result = factor
        Else
            result = 1
        End If

        Return result
    End Function


    ''' <summary>
    ''' Convert a number from a specified unit to the actual
    ''' </summary>
    ''' <param name="newUnit"></param>
    ''' <returns>a new value</returns>
    ''' <remarks></remarks>
    Public Overrides Function ConvertTo(ByVal newUnit As Integer, ByVal newPrefix As UnitNumberConstants.UnitPrefix) As Double
        Dim notDefinedUnit As Boolean = Not [Enum].IsDefined(GetType(LengthUnits), newUnit)
        If notDefinedUnit Then
            Throw New Exception(UUBResources.Key_UndefinedUnit)
        Else
            Return ConvertTo(CType(newUnit, LengthUnits), newPrefix)
        End If
    End Function

    ''' <summary>
    ''' Convert a number between local units
    ''' </summary>
    ''' <param name="newUnit"></param>
    ''' <returns>a new value</returns>
    ''' <remarks></remarks>
    Public Overloads Function ConvertTo(ByVal newUnit As LengthUnits, ByVal newPrefix As UnitNumberConstants.UnitPrefix) As Double

        Dim newValue As Double = Nothing

        ' This returns a conversion factor, not a converted value. It also changes this instance
        ' to the new unit and prefix.
        If Unit = newUnit AndAlso Prefix = newPrefix Then
            Return 1
        End If

        ' The factor must be taken while Unit and Prefix still hold the old values, because the
        ' next lines overwrite them.
        newValue = GetUnitConversionFactorTo(newUnit, newPrefix)


        Unit = newUnit
        Prefix = newPrefix
        Return newValue

    End Function

    ''' <summary>
    ''' convert the local value to the base units
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ConvertToBase() As Double
        ' This also switches this instance to plain metres.
        Return ConvertTo(LengthUnits.meter, UnitNumberConstants.UnitPrefix.None)
    End Function

    ''' <summary>
    ''' check if both units can be converted
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns>true if both can be converted otherwise false</returns>
    ''' <remarks></remarks>
    Public Overrides Function CanBeConvertedTo(ByVal other As AbstractBaseUnit) As Boolean

        If other.UnitsType <> UnitNumberConstants.UnitType.Length Then
            Return False
        End If

        ' Any two length units with the same exponent are convertible, whatever their unit or
        ' prefix.
        If Exponent = other.Exponent Then
            Return True
        End If


        Return False

    End Function

    ''' <summary>
    ''' test if this units is the base of a similar units
    ''' </summary>
    ''' <returns>true if the units is a baseunits (m) , mm are not</returns>
    ''' <remarks></remarks>
    Public Overrides Function IsBaseUnit() As Boolean
        ' Only an unprefixed metre counts as the base unit, so mm and ft do not.
        If Prefix = UnitNumberConstants.UnitPrefix.None Then
            If Unit = LengthUnits.meter Then
                Return True
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' return the current unit strings
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetUnitString() As String
        Dim builder As New StringBuilder()
        ' The prefix symbol is the first letter of the prefix enum name. Prefix 0 prints nothing.
        If CInt(Prefix) <> 0 Then builder.Append([Enum].GetName(GetType(UnitNumberConstants.UnitPrefix), Prefix).First())
        Select Case Unit
            Case LengthUnits.meter
                builder.Append(UUBResources.Key_MeterUnit)
                Exit Select
            Case LengthUnits.inch
                builder.Append(UUBResources.Key_InchUnit)
                Exit Select
            Case LengthUnits.foot
                builder.Append(UUBResources.Key_FootUnit)
                Exit Select
            Case LengthUnits.mile
                builder.Append(UUBResources.Key_MileUnit)
                Exit Select
            Case LengthUnits.yard
                builder.Append(UUBResources.Key_YardUnit)
                Exit Select
            Case LengthUnits.inv_in
                ' inv_in is displayed with the same symbol as inch.
                builder.Append(UUBResources.Key_InchUnit)
        End Select

        ' Exponent 1 is shown plain. Any other exponent is appended and the whole string is
        ' wrapped.
        If Exponent <> 1 Then
            builder.Append(String.Format(UUBResources.Key_Exponentx, Exponent))
            Return String.Format(UUBResources.Key_Gross, builder.ToString())
        End If
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' return the current unit strings with the absolute exponent
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetAbsUnitString() As String
        Dim builder As New StringBuilder()
        If CInt(Prefix) <> 0 Then builder.Append([Enum].GetName(GetType(UnitNumberConstants.UnitPrefix), Prefix).First())
        Select Case Unit
            Case LengthUnits.meter
                builder.Append(UUBResources.Key_MeterUnit)
                Exit Select
            Case LengthUnits.inch
                builder.Append(UUBResources.Key_InchUnit)
                Exit Select
            Case LengthUnits.foot
                builder.Append(UUBResources.Key_FootUnit)
                Exit Select
            Case LengthUnits.mile
                builder.Append(UUBResources.Key_MileUnit)
                Exit Select
            Case LengthUnits.yard
                builder.Append(UUBResources.Key_YardUnit)
                Exit Select
            Case LengthUnits.inv_in
                builder.Append(UUBResources.Key_InchUnit)
        End Select
        ' A negative exponent is shown by its size, so -2 is shown as 2.
        If System.Math.Abs(Exponent) <> 1 Then
            builder.Append(String.Format(UUBResources.Key_Exponentx, System.Math.Abs(Exponent)))
            Return String.Format(UUBResources.Key_Gross, builder.ToString())
        End If
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' make a clone with the same values
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Clone() As AbstractBaseUnit
        Return CloneLength()
    End Function

    ''' <summary>
    ''' concrete implementation to be used when cloning
    ''' </summary>
    ''' <returns>a copy</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function CloneLength() As LengthUnit
        Dim lengthUnit As New LengthUnit(Me)
        Return lengthUnit
    End Function
End Class
End Namespace

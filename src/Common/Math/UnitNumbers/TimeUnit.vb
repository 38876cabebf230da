' Represents a time quantity's unit (second, minute, hour or day) together with a decimal prefix
' and an exponent, and converts it to other time units. Every conversion goes through seconds. It
' uses a table of seconds-per-unit, keyed by (unit, 0) pairs. The prefix difference and the unit
' factors are each raised to the exponent. ConvertTo first computes the factor from the current
' unit and prefix, and only then switches the instance to the target. The Unit setter keeps
' BaseUnitIndex equal to the enum's integer value. A license check runs once for the type before
' it is first used.
Imports System.ComponentModel
Imports iRing.Aegis.Base

Namespace Common.Math.UnitNumbers
    <LicenseProvider(GetType(OemLicenseProvider))>
    Partial Public Class TimeUnit
        Inherits AbstractBaseUnit

#Region "Properties"
        ''' <summary>
        ''' The integer values double as conversion-table keys and as BaseUnitIndex; second must
        ''' stay 0 because the conversion code treats unit 0 as seconds and skips its lookup.
        ''' </summary>
        Public Enum TimeUnits
            second = 0
            minute = 1
            hour = 2
            day = 3
        End Enum

        Private _unit As TimeUnits

        Public Sub New()
            MyBase.New(UnitNumberConstants.UnitType.Time)
        End Sub

        Public Sub New(ByVal other As TimeUnit)
            MyBase.New(other)
            ' Assigns the field directly rather than the property, so BaseUnitIndex comes from the
            ' base-class copy instead of the setter.
            _unit = other.Unit
        End Sub

#End Region

        ''' <summary>
        ''' If validation throws here, the type fails to initialize and no TimeUnit can be created.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(TimeUnit))
        End Sub

#Region "Functions"

        ''' <summary>
        ''' Setup the time unit conversion table
        ''' </summary>
        Protected Overrides Sub SetupConversionTable()
            ' Conversion to seconds
            ConversionTable(New Tuple(Of Integer, Integer)(1, 0)) = 60.0
            ' Each value is the number of seconds in one unit; seconds themselves have no entry,
            ' which is why the lookups are guarded by a non-zero check.
            ConversionTable(New Tuple(Of Integer, Integer)(2, 0)) = 3600.0
            ConversionTable(New Tuple(Of Integer, Integer)(3, 0)) = 86400.0
        End Sub

        Public Property Unit As TimeUnits
            Get
                Return _unit
            End Get
            Set(value As TimeUnits)
                ' Returning early on an unchanged value leaves BaseUnitIndex untouched.
                If value = _unit Then Return
                _unit = value
                BaseUnitIndex = CInt(value)
            End Set
        End Property

        Public Overrides Function GetUnitConversionFactorTo(unitOfTime As Integer, newPrefix As UnitNumberConstants.UnitPrefix) As Double
            ' The cast below accepts any integer, so an undefined value is rejected here first.
            Dim OutOfRange As Boolean = Not [Enum].IsDefined(GetType(TimeUnits), unitOfTime)

            If OutOfRange Then
                Throw New Exception("Referenced enumeration value is not of enumeration type")
            End If

            Return GetUnitConversionFactorTo(CType(unitOfTime, TimeUnits), newPrefix)
        End Function

        Public Overloads Function GetUnitConversionFactorTo(unitOfTime As TimeUnits, newPrefix As UnitNumberConstants.UnitPrefix) As Double
            If Me.Unit = unitOfTime AndAlso Me.Prefix = newPrefix Then
                Return 1
            End If

            ' The difference between the two prefix values is used as a power of ten, raised to
            ' the exponent. Example: hour^2 to minute^2 with no prefixes gives 1 × 3600² × (1/60)²
            ' = 3600.
            Dim newValue = System.Math.Pow(System.Math.Pow(10, CInt(Me.Prefix) - CInt(newPrefix)), Me.Exponent)

            'factor to s
            If Me.Unit <> 0 Then newValue *= System.Math.Pow(ConversionTable(New Tuple(Of Integer, Integer)(CInt(Me.Unit), 0)), Me.Exponent)

            'factor to newunit
            If unitOfTime <> 0 Then newValue *= System.Math.Pow(1 / ConversionTable(New Tuple(Of Integer, Integer)(CInt(unitOfTime), 0)), Me.Exponent)

            Return newValue
        End Function

        Public Overrides Function ConvertTo(newUnit As Integer, newPrefix As UnitNumberConstants.UnitPrefix) As Double
            Dim OutOfRange As Boolean = Not [Enum].IsDefined(GetType(TimeUnits), newUnit)

            If OutOfRange Then
                Throw New Exception("Referenced enumeration value is not of enumeration type")
            End If

            Return ConvertTo(CType(newUnit, TimeUnits), newPrefix)
        End Function

        Public Overloads Function ConvertTo(newUnit As TimeUnits, newPrefix As UnitNumberConstants.UnitPrefix) As Double
            ' Nothing changes on the instance when the unit and prefix already match.
            If Me.Unit = newUnit AndAlso Me.Prefix = newPrefix Then
                Return 1
            End If

            ' This call must come before the two assignments, because it reads the current Unit
            ' and Prefix.
            Dim newValue = GetUnitConversionFactorTo(newUnit, newPrefix)
            Me.Unit = newUnit
            Prefix = newPrefix

            Return newValue
        End Function

        Public Overrides Function ConvertToBase() As Double
            ' Changes this instance to unprefixed seconds and returns the factor that the old
            ' value must be multiplied by.
            Return ConvertTo(TimeUnits.second, UnitNumberConstants.UnitPrefix.None)
        End Function

        Public Overloads Function Equals(other As TimeUnit) As Boolean
            Dim baseEquals = MyBase.Equals(other) _
                AndAlso Me.Unit = other.Unit
            Return baseEquals
        End Function

        Public Overrides Function Clone() As AbstractBaseUnit
            Return CloneImp()
        End Function

        Private Function CloneImp() As TimeUnit
            ' Uses the copy constructor, so the clone carries the base state plus the unit.
            Return New TimeUnit(Me)
        End Function

        Public Overrides Function CanBeConvertedTo(other As AbstractBaseUnit) As Boolean
            Dim unitOfMeasure = other.UnitsType <> UnitNumberConstants.UnitType.Time
            If unitOfMeasure Then
                Return False
            End If

            ' Only the exponent must match; units and prefixes are ignored because the factor
            ' methods bridge them. For example, min^2 to h^2 is allowed, but s to s^2 is not.
            If Me.Exponent = other.Exponent Then
                Return True
            End If

            Return False
        End Function

        Public Overrides Function IsBaseUnit() As Boolean
            ' The exponent is not checked, so s^2 without a prefix also counts as a base unit.
            Dim preCheck = Me.Unit = 0 AndAlso Prefix = UnitNumberConstants.UnitPrefix.None

            If preCheck Then
                Return True
            End If

            Return False
        End Function

        Public Overrides Function GetUnitString() As String
            Dim temp = New Text.StringBuilder()

            ' The prefix symbol is the first character of the prefix's enum name.
            If Me.Prefix <> 0 Then temp.Append([Enum].GetName(GetType(UnitNumberConstants.UnitPrefix), Me.Prefix).First())

            Select Case Me.Unit
                Case TimeUnits.second
                    temp.Append("s")
                Case TimeUnits.minute
                    temp.Append("min")
                Case TimeUnits.hour
                    temp.Append("h")
                Case TimeUnits.day
                    temp.Append("d")
            End Select

            ' The exponent is shown with its sign, so minute with exponent -1 renders as "min^-1",
            ' and an exponent of 1 is omitted.
            If Me.Exponent <> 1 Then
                temp.Append(String.Format("^{0}", Me.Exponent))

                Return String.Format("{0}", temp.ToString())
            End If

            Return temp.ToString()
        End Function

        ''' <summary>
        ''' Builds the string of the unit (e.g. "ns" for nanoseconds) in abs values (no negative exponents)
        ''' </summary>
        Public Overrides Function GetAbsUnitString() As String
            Dim temp = New Text.StringBuilder()

            Dim includePrefix = Me.Prefix <> 0

            If includePrefix Then temp.Append([Enum].GetName(GetType(UnitNumberConstants.UnitPrefix), Me.Prefix).First())

            Select Case Me.Unit
                Case TimeUnits.second
                    temp.Append("s")
                Case TimeUnits.minute
                    temp.Append("min")
                Case TimeUnits.hour
                    temp.Append("h")
                Case TimeUnits.day
                    temp.Append("d")
            End Select

            ' The absolute value is used, so s^-2 renders as "s^2" and s^-1 renders as "s".
            If System.Math.Abs(Me.Exponent) <> 1 Then
                temp.Append(String.Format("^{0}", System.Math.Abs(Me.Exponent)))

                Return String.Format("{0}", temp.ToString())
            End If

            Return temp.ToString()
        End Function

#End Region

    End Class
End Namespace

' Converts numeric values between pairs of units for area, energy, bulk energy, powder factor and
' scaled distances, and supplies a display name for each unit. The NotInheritable classes hold the
' factors and name lookups, each pairing a shared Convert that maps a value from one enum unit to
' another with a getName that reads a dictionary built on first call. The converter classes
' derived from UnitConverter keep a base unit and a target unit, and pass them to the matching
' static Convert in opposite order for the two directions. Every class checks its license in a
' shared constructor, so the first use of a class raises an exception if LicenseManager rejects
' it.
Option Explicit On

Imports iRing.Utilities
Imports aa.Strings
Imports System.ComponentModel

Namespace Common.Math.Units
    '*****************************************************************************************************

    <LicenseProvider(GetType(iRLicenseProvider))>
    Public Class SphericalScaledDistanceConverter
        Inherits UnitConverter

        ''' <summary>
        ''' Base unit is fixed here and has no setter, so BaseIndex always reports mPerCbrtkg for
        ''' this converter.
        ''' </summary>
        Private _baseUnit As SphericalScaledDistance.unit = SphericalScaledDistance.unit.mPerCbrtkg
        Public Overrides Property TargetIndex() As Integer
            Get
                Return _TargetUnit
            End Get

            Set(value As Integer)
                ' An undefined index is silently ignored and the previous target is kept, so
                ' callers get no error for a bad value.
                If [Enum].IsDefined(GetType(SphericalScaledDistance.unit), value) Then Me._TargetUnit = value
            End Set
        End Property
        Private _TargetUnit As SphericalScaledDistance.unit = SphericalScaledDistance.unit.ftPerCbrtlb

        ''' <summary>
        ''' Gives String.Empty for an index outside the enum before the lookup, so callers never
        ''' reach the static getName with an unknown unit.
        ''' </summary>
        Public Overrides Function getName(unitIndex As Integer) As String
            getName = vbNullString
            If Not [Enum].IsDefined(GetType(SphericalScaledDistance.unit), unitIndex) Then
                getName = String.Empty
                Exit Function
            End If
            getName = SphericalScaledDistance.getName(unitIndex)
        End Function

        ''' <summary>
        ''' Base goes first and target second. ConvertToBase passes them in the other order, which
        ''' makes the two methods inverses of each other.
        ''' </summary>
        Public Overrides Function ConvertFromBase(value As Double) As Double
            ConvertFromBase = SphericalScaledDistance.Convert(value, _baseUnit, _TargetUnit)
        End Function

        Public Overrides Function ConvertToBase(value As Double) As Double
            ConvertToBase = SphericalScaledDistance.Convert(value, _TargetUnit, _baseUnit)
        End Function
        Public Overrides ReadOnly Property BaseIndex() As Integer
            Get
                Return _baseUnit
            End Get
        End Property

        ''' <summary>
        ''' Runs once, before the type is first used. A failed license check leaves the type
        ''' unusable for the rest of the process.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(SphericalScaledDistanceConverter))
        End Sub

    End Class

    <LicenseProvider(GetType(iRLicenseProvider))>
    Public NotInheritable Class SphericalScaledDistanceByEnergy

        Private Sub New()
        End Sub

        Public Enum unit
            mPerCbrtMJ
            ftPerCbrtkcal
        End Enum

        ''' <summary>
        ''' Rows of the table are the source unit and columns are the target unit, both indexed by
        ''' the enum value, so the enum must stay at exactly these two members in this order.
        ''' </summary>
        Public Shared Function Convert(value As Double, from_unit As unit, to_unit As unit) As Double
            Dim conversion_table(1, 1) As Double  ' factor to convert from base unit (MJ) to specified unit table

            conversion_table(unit.mPerCbrtMJ, unit.mPerCbrtMJ) = 1.0
            conversion_table(unit.mPerCbrtMJ, unit.ftPerCbrtkcal) = 0.516994
            conversion_table(unit.ftPerCbrtkcal, unit.mPerCbrtMJ) = 1.93426
            conversion_table(unit.ftPerCbrtkcal, unit.ftPerCbrtkcal) = 1.0
            ' The table holds the factor directly, so no same-unit shortcut is needed: the
            ' diagonal entries are 1.0. Example: 2 in mPerCbrtMJ to ftPerCbrtkcal gives 2 *
            ' 0.516994 = 1.033988.
            Convert = value * conversion_table(from_unit, to_unit)

        End Function

        Public Shared Function getName(type As unit) As String
            getName = vbNullString
            ' The Static dictionary survives between calls and is filled only on the first call.
            ' An enum value with no entry makes the indexer below throw KeyNotFoundException.
            Static name_table As Dictionary(Of unit, String)
            If name_table Is Nothing Then
                name_table = New Dictionary(Of unit, String)
                name_table.Add(unit.mPerCbrtMJ, str_MJ3)
                name_table.Add(unit.ftPerCbrtkcal, str_ft_kcal1)
            End If
            getName = name_table(type)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(SphericalScaledDistanceByEnergy))
        End Sub

        '*****************************************************************************************************
    End Class


    '*****************************************************************************************************

    <LicenseProvider(GetType(iRLicenseProvider))>
    Public NotInheritable Class Area

        Private Sub New()
        End Sub
        Public Enum Unit
            SquareMeters = 0
            SquareFeet = 1
        End Enum

        ''' <summary>
        ''' Returns the input unchanged when both units match, which skips the table and any
        ''' rounding it would bring.
        ''' </summary>
        Public Shared Function Convert(value As Double, from_unit As Unit, to_unit As Unit) As Double
            If (from_unit = to_unit) Then
                Return value
            End If

            Dim conversion_table() As Double = {1.0, _
            0.09290304}
            ' Each entry is the size of one unit expressed in SquareMeters, indexed by the enum
            ' value. Multiplying by the source entry gives square meters, and dividing by the
            ' target entry turns that into the target unit. Example: 10 SquareFeet to SquareMeters
            ' is 10 * 0.09290304 / 1.0 = 0.9290304.
            Convert = value * conversion_table(from_unit) / conversion_table(to_unit)
        End Function

        ''' <summary>
        ''' Uses the same lazy Static lookup as the other getName functions. The string constants
        ''' come from the imported modules.
        ''' </summary>
        Public Shared Function getName(type As Unit) As String
            getName = vbNullString
            Static name_table As Dictionary(Of Unit, String)
            If name_table Is Nothing Then
                name_table = New Dictionary(Of Unit, String)
                name_table.Add(Unit.SquareMeters, String33)
                name_table.Add(Unit.SquareFeet, str_ft)
            End If
            getName = name_table(type)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(Area))
        End Sub

        '*****************************************************************************************************
    End Class

    '*****************************************************************************************************


    <LicenseProvider(GetType(iRLicenseProvider))>
    Public NotInheritable Class BulkEnergy

        Private Sub New()
        End Sub

        Public Enum unit
            mJPerM3
            kcalPerFt3
        End Enum

        Public Shared Function Convert(value As Double, from_unit As unit, to_unit As unit) As Double
            If (from_unit = to_unit) Then
                Return value
            End If

            'Global conversion factors. Multiply input - by, divide output - by
            Dim conversion_table() As Double = {1.0, _
            0.147756548}

            ' Follows the same pattern as Area.Convert. Example: 3 kcalPerFt3 to mJPerM3 is 3 *
            ' 0.147756548 / 1.0 = 0.443269644.
            Convert = value * conversion_table(from_unit) / conversion_table(to_unit)
        End Function

        Public Shared Function getName(type As unit) As String
            getName = vbNullString
            Static name_table As Dictionary(Of unit, String)
            If name_table Is Nothing Then
                name_table = New Dictionary(Of unit, String)
                name_table.Add(unit.mJPerM3, str_MJ)
                name_table.Add(unit.kcalPerFt3, str_kcal_ft)
            End If
            getName = name_table(type)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(BulkEnergy))
        End Sub

    End Class

    '*****************************************************************************************************

    <LicenseProvider(GetType(iRLicenseProvider))>
    Public NotInheritable Class PowderFactor

        Private Sub New()
        End Sub

        Public Enum Unit
            KgPerTonne = 0
            LbsPerTon = 1
        End Enum

        ''' <summary>
        ''' The ratio is built at call time from Weight.Convert, so a change in Weight's factors
        ''' changes the result here too.
        ''' </summary>
        Public Shared Function Convert(value As Double, from_unit As Unit, to_unit As Unit) As Double

            'conversion factor to convert from kg/tonne to lb/ton
            If (from_unit = to_unit) Then
                Return value
            End If

            Dim factor As Double = 0.0
            ' Only two units exist, so a mismatch means the other unit is the target. The factor
            ' divides the mass ratio by the ratio between the two tonne units. With p pounds per
            ' kilogram and t tons per tonne from Weight, 5 KgPerTonne becomes 5 * p / t.
            If from_unit = Unit.KgPerTonne Then
                factor = Weight.Convert(1, Weight.unit.kilogram, Weight.unit.pound) _
                             / Weight.Convert(1, Weight.unit.tonne, Weight.unit.ton)
            Else
                ' This is the reverse ratio, built from the inverse Weight conversions instead of
                ' taking 1 / factor.
                factor = Weight.Convert(1, Weight.unit.pound, Weight.unit.kilogram) _
                             / Weight.Convert(1, Weight.unit.ton, Weight.unit.tonne)
            End If
            Return value * factor
        End Function

        Public Shared Function getName(type As Unit) As String
            getName = vbNullString
            Static name_table As Dictionary(Of Unit, String)
            If name_table Is Nothing Then
                name_table = New Dictionary(Of Unit, String)
                name_table.Add(Unit.KgPerTonne, str_Kg_tonne)
                name_table.Add(Unit.LbsPerTon, str_lbs_ton)
            End If
            getName = name_table(type)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(PowderFactor))
        End Sub

        '*****************************************************************************************************
    End Class


    '*****************************************************************************************************
    <LicenseProvider(GetType(iRLicenseProvider))>
    Public NotInheritable Class Energy

        Private Sub New()
        End Sub

        Public Enum unit
            MJ = 0
            kcal = 1
        End Enum

        Public Shared Function Convert(value As Double, from_unit As unit, to_unit As unit) As Double
            If (from_unit = to_unit) Then
                Return value
            End If

            Dim conversion_table() As Double = {1.0, _
            0.0041840}

            ' Example: 1000 kcal to MJ is 1000 * 0.004184 / 1.0 = 4.184. Going from MJ to kcal
            ' divides by the same entry.
            Convert = value * conversion_table(from_unit) / conversion_table(to_unit)
        End Function

        Public Shared Function getName(type As unit) As String
            ' Unlike the other getName functions, there is no vbNullString preset. An unknown key
            ' still throws at the indexer.
            Static name_table As Dictionary(Of unit, String)
            If name_table Is Nothing Then
                name_table = New Dictionary(Of unit, String)
                name_table.Add(unit.MJ, str_MJ1)
                name_table.Add(unit.kcal, str_kcal)
            End If
            getName = name_table(type)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(Energy))
        End Sub

    End Class

    '*****************************************************************************************************

    <LicenseProvider(GetType(iRLicenseProvider))>
    Public Class AreaConverter
        Inherits UnitConverter

        Private _baseUnit As Area.Unit = Area.Unit.SquareMeters

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The casts do not validate, so an undefined index is stored as is and only fails later,
        ''' when Convert indexes the table. The TargetIndex setter, by contrast, rejects such
        ''' values.
        ''' </summary>
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            _baseUnit = CType(baseUnitIndex, Area.Unit)
            _TargetUnit = CType(targetUnitIndex, Area.Unit)
        End Sub
        Public Overrides Property TargetIndex() As Integer
            Get
                Return _TargetUnit
            End Get

            Set(value As Integer)
                If [Enum].IsDefined(GetType(Area.Unit), value) Then Me._TargetUnit = value
            End Set
        End Property
        Private _TargetUnit As Area.Unit = Area.Unit.SquareFeet

        ''' <summary>
        ''' vbNullString is overwritten on every path, so the result is either String.Empty or the
        ''' name from Area.getName.
        ''' </summary>
        Public Overrides Function getName(unitIndex As Integer) As String
            getName = vbNullString
            If Not [Enum].IsDefined(GetType(Area.Unit), unitIndex) Then
                getName = String.Empty
                Exit Function
            End If
            getName = Area.getName(unitIndex)
        End Function

        Public Overrides Function ConvertFromBase(value As Double) As Double
            ConvertFromBase = Area.Convert(value, _baseUnit, _TargetUnit)
        End Function

        ''' <summary>
        ''' Area.Convert returns the value unchanged when base and target are equal, so a converter
        ''' built with the same index twice acts as an identity.
        ''' </summary>
        Public Overrides Function ConvertToBase(value As Double) As Double
            ConvertToBase = Area.Convert(value, _TargetUnit, _baseUnit)
        End Function
        Public Overrides ReadOnly Property BaseIndex() As Integer
            Get
                Return _baseUnit
            End Get
        End Property

        Shared Sub New()
            LicenseManager.Validate(GetType(AreaConverter))
        End Sub
    End Class

    <LicenseProvider(GetType(iRLicenseProvider))>
    Partial Public Class BulkEnergyConverter
        Inherits UnitConverter

        ''' <summary>
        ''' Uses the same unit as base and target, so ConvertFromBase and ConvertToBase return their
        ''' input unchanged until TargetIndex is set.
        ''' </summary>
        Public Sub New(baseUnitIndex As Integer)
            Me.New(baseUnitIndex, baseUnitIndex)
        End Sub


        Public Overrides ReadOnly Property BaseIndex() As Integer
            Get
                Return _baseUnit
            End Get
        End Property

        Public Overrides Property TargetIndex As Integer
            Get
                Return _TargetUnit
            End Get

            Set(value As Integer)
                If [Enum].IsDefined(GetType(BulkEnergy.unit), value) Then Me._TargetUnit = value
            End Set
        End Property



        ''' <summary>
        ''' These defaults apply only when no constructor assigns them. Both shown constructors
        ''' overwrite them.
        ''' </summary>
        Private _baseUnit As BulkEnergy.unit = BulkEnergy.unit.mJPerM3
        Private _TargetUnit As BulkEnergy.unit = BulkEnergy.unit.kcalPerFt3

        ''' <summary>
        ''' Like AreaConverter, this constructor casts without checking that the indices are defined
        ''' in BulkEnergy.unit.
        ''' </summary>
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            _baseUnit = CType(baseUnitIndex, BulkEnergy.unit)
            _TargetUnit = CType(targetUnitIndex, BulkEnergy.unit)
        End Sub


        Public Overrides Function ConvertFromBase(value As Double) As Double
            ConvertFromBase = BulkEnergy.Convert(value, _baseUnit, _TargetUnit)
        End Function

        Public Overrides Function ConvertToBase(value As Double) As Double
            ConvertToBase = BulkEnergy.Convert(value, _TargetUnit, _baseUnit)
        End Function
        ''' <summary>
        ''' The enum check keeps undefined indices away from BulkEnergy.getName, whose dictionary
        ''' lookup would throw for them.
        ''' </summary>
        Public Overrides Function getName(unitIndex As Integer) As String
            getName = String.Empty
            If Not [Enum].IsDefined(GetType(BulkEnergy.unit), unitIndex) Then
                getName = String.Empty
                Exit Function
            End If
            getName = BulkEnergy.getName(unitIndex)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(BulkEnergyConverter))
        End Sub

    End Class

    '*****************************************************************************************************


End Namespace

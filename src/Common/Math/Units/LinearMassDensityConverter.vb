' Exposes LinearMassDensity conversions through UnitConverter, fixing the base unit at
' construction and letting the target unit change through TargetIndex. ConvertFromBase and
' ConvertToBase share LinearMassDensity.Convert with the unit arguments swapped. The shared
' constructor checks the license before the first instance is created.
Imports System.ComponentModel

Namespace Common.Math.Units
    <LicenseProvider(GetType(SimpleLicenseProvider))>
    Partial Public Class LinearMassDensityConverter
        Inherits UnitConverter

        Private baseUnit As LinearMassDensity.unit
        Private targetUnit As LinearMassDensity.unit

        ''' <summary>
        ''' Both indices are cast as given; only the TargetIndex setter filters out values the enum
        ''' does not define.
        ''' </summary>
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            baseUnit = CType(baseUnitIndex, LinearMassDensity.unit)
            targetUnit = CType(targetUnitIndex, LinearMassDensity.unit)
        End Sub

        Public Sub New(ByVal baseUnitIndex As Integer)
            ' Base and target start equal, so the converter relates a unit to itself until
            ' TargetIndex is changed.
            Me.New(baseUnitIndex, baseUnitIndex)
        End Sub

        Public Overrides ReadOnly Property BaseIndex() As Integer
            Get
                Return CInt(baseUnit)
            End Get
        End Property

        Public Overrides Property TargetIndex() As Integer
            Get
                Return CInt(targetUnit)
            End Get
            Set(ByVal value As Integer)
                ' An undefined value is ignored and the current target is kept.
                If [Enum].IsDefined(GetType(LinearMassDensity.unit), value) Then
                    targetUnit = CType(value, LinearMassDensity.unit)
                End If
            End Set
        End Property

        Public Overrides Function getName(ByVal unitIndex As Integer) As String
            ' Empty string for undefined indices, so callers can probe a range of integers without
            ' an exception.
            If Not [Enum].IsDefined(GetType(LinearMassDensity.unit), unitIndex) Then
                Return String.Empty
            End If
            Return LinearMassDensity.getName(CType(unitIndex, LinearMassDensity.unit))
        End Function

        Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
            Return LinearMassDensity.Convert(value, baseUnit, targetUnit)
        End Function

        Public Overrides Function ConvertToBase(ByVal value As Double) As Double
            ' Reverses ConvertFromBase by passing targetUnit as the source and baseUnit as the
            ' destination.
            Return LinearMassDensity.Convert(value, targetUnit, baseUnit)
        End Function

        Shared Sub New()
            ' A failed check throws LicenseException, which callers see as a
            ' TypeInitializationException on first use of the type.
            LicenseManager.Validate(GetType(LinearMassDensityConverter))
        End Sub

    End Class
End Namespace

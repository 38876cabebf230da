' Adapts the shared CylindricalScaledDistanceByEnergy conversions to the UnitConverter contract,
' holding a base unit and a settable target unit as enum fields. ConvertFromBase and ConvertToBase
' pass those two fields to the same Convert call in opposite order, and getName checks an integer
' index before delegating.
Imports System.ComponentModel

Namespace Common.Math.Units
    <LicenseProvider(GetType(SimpleLicenseProvider))>
    Public Class CylindricalScaledDistanceByEnergyConverter
        Inherits UnitConverter

        ''' <summary>
        ''' No constructor is declared, so both fields start at the enum's zero value; BaseIndex has
        ''' no setter, so the base unit stays there.
        ''' </summary>
        Private baseUnit As CylindricalScaledDistanceByEnergy.unit
        Private targetUnit As CylindricalScaledDistanceByEnergy.unit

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
                ' An undefined integer is dropped without error and the previous target is kept.
                If [Enum].IsDefined(GetType(CylindricalScaledDistanceByEnergy.unit), value) Then
                    targetUnit = CType(value, CylindricalScaledDistanceByEnergy.unit)
                End If
            End Set
        End Property

        Public Overrides Function getName(ByVal unitIndex As Integer) As String
            ' Returns an empty string instead of casting an index the enum does not define.
            If Not [Enum].IsDefined(GetType(CylindricalScaledDistanceByEnergy.unit), unitIndex) Then
                Return String.Empty
            End If
            Return CylindricalScaledDistanceByEnergy.getName(CType(unitIndex, CylindricalScaledDistanceByEnergy.unit))
        End Function

        Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
            Return CylindricalScaledDistanceByEnergy.Convert(value, baseUnit, targetUnit)
        End Function

        Public Overrides Function ConvertToBase(ByVal value As Double) As Double
            ' Swapping the arguments runs the conversion backwards, from the target unit to the
            ' base unit.
            Return CylindricalScaledDistanceByEnergy.Convert(value, targetUnit, baseUnit)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(CylindricalScaledDistanceByEnergyConverter))
        End Sub

    End Class
End Namespace

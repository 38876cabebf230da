' Wraps the shared CylindricalScaledDistance conversions as a UnitConverter with a base unit and a
' target unit. Both directions call the same Convert with the two fields swapped, and integer
' indices from callers are checked against the enum before any cast.
Imports System.ComponentModel

Namespace Common.Math.Units
    <LicenseProvider(GetType(SimpleLicenseProvider))>
    Public Class CylindricalScaledDistanceConverter
        Inherits UnitConverter

        ''' <summary>
        ''' With no constructor declared, base and target both begin at the enum's zero value, and
        ''' only the target can be changed later.
        ''' </summary>
        Private baseUnit As CylindricalScaledDistance.unit
        Private targetUnit As CylindricalScaledDistance.unit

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
                ' Integers outside the enum leave targetUnit as it was.
                If [Enum].IsDefined(GetType(CylindricalScaledDistance.unit), value) Then
                    targetUnit = CType(value, CylindricalScaledDistance.unit)
                End If
            End Set
        End Property

        Public Overrides Function getName(ByVal unitIndex As Integer) As String
            ' An undefined index yields an empty string rather than a lookup on an invalid unit.
            If Not [Enum].IsDefined(GetType(CylindricalScaledDistance.unit), unitIndex) Then
                Return String.Empty
            End If
            Return CylindricalScaledDistance.getName(CType(unitIndex, CylindricalScaledDistance.unit))
        End Function

        Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
            Return CylindricalScaledDistance.Convert(value, baseUnit, targetUnit)
        End Function

        Public Overrides Function ConvertToBase(ByVal value As Double) As Double
            ' Argument order is the reverse of ConvertFromBase, so a target-unit value goes back
            ' to the base unit.
            Return CylindricalScaledDistance.Convert(value, targetUnit, baseUnit)
        End Function

        Shared Sub New()
            LicenseManager.Validate(GetType(CylindricalScaledDistanceConverter))
        End Sub

    End Class
End Namespace

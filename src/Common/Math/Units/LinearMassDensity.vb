' Converts linear mass density by scaling through kilograms per meter, and wraps
' SphericalScaledDistanceByEnergy as a UnitConverter holding a base and a target unit. Labels come
' from a dictionary built on the first getName call, and both classes validate their license in a
' shared constructor before first use.
Imports aa.Strings
Imports System.ComponentModel

Namespace Common.Math.Units

  <LicenseProvider(GetType(GlobResLicenser))>    Public NotInheritable Class LinearMassDensity

    Private Sub New()
    End Sub

    Public Enum unit
      kilogramsPerMeter
      gramsPerMeter
      grainsPerFoot
    End Enum

    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
      ' Skips the arithmetic, so equal units return the value exactly as given.
      If from_unit = to_unit Then Return value

      ' Each factor is how many kg/m one unit of that kind equals, indexed by enum value. E.g. 10
      ' gramsPerMeter becomes 10 × 0.001 = 0.01 kg/m, then 0.01 ÷ 0.000212594849 ≈ 47.04
      ' grainsPerFoot.
      Dim unit_values() As Double = {1, 0.001, 0.000212594849}

      ' Convert to kilograms per meter.
      Dim result As Double = value * unit_values(from_unit)

      ' Convert to the target units.
      Return result / unit_values(to_unit)
    End Function

    Private Shared nameList As Dictionary(Of unit, String)

    Public Shared Function getName(ByVal type As unit) As String
      If nameList Is Nothing Then
        nameList = New Dictionary(Of unit, String)
        With nameList
          .Add(unit.kilogramsPerMeter, str_kg3)
          .Add(unit.gramsPerMeter, String47)
          .Add(unit.grainsPerFoot, str_gr_ft)
        End With
      End If
      ' An undefined enum value throws KeyNotFoundException.
      Return nameList(type)
    End Function

    Shared Sub New()
      LicenseManager.Validate(GetType(LinearMassDensity))
    End Sub

  End Class

  <LicenseProvider(GetType(GlobResLicenser))>
  Public Class SphericalScaledDistanceByEnergyConverter
    Inherits UnitConverter

    Dim m_baseUnit As SphericalScaledDistanceByEnergy.unit
    Dim m_targetUnit As SphericalScaledDistanceByEnergy.unit

    Public Overrides ReadOnly Property BaseIndex() As Integer
      Get
        Return m_baseUnit
      End Get
    End Property

    Public Overrides Property TargetIndex() As Integer
      Get
        Return m_targetUnit
      End Get
      Set(ByVal value As Integer)
        ' An index outside the enum is ignored and the current target stays.
        If [Enum].IsDefined(GetType(SphericalScaledDistanceByEnergy.unit), value) Then
          m_targetUnit = value
        Else
          Return
        End If
      End Set
    End Property

    Public Overrides Function getName(ByVal unitIndex As Integer) As String
      Dim result As String = ""
      ' Undefined indexes yield String.Empty instead of throwing.
      If [Enum].IsDefined(GetType(SphericalScaledDistanceByEnergy.unit), unitIndex) Then
        result = SphericalScaledDistanceByEnergy.getName(CType(unitIndex, SphericalScaledDistanceByEnergy.unit))
      Else
        result = String.Empty
      End If
      Return result
    End Function

    ''' <summary>
    ''' Converts base to target, and ConvertToBase swaps the pair to go back.
    ''' </summary>
    Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
      Return SphericalScaledDistanceByEnergy.Convert(value, m_baseUnit, m_targetUnit)
    End Function

    Public Overrides Function ConvertToBase(ByVal value As Double) As Double
      Return SphericalScaledDistanceByEnergy.Convert(value, m_targetUnit, m_baseUnit)
    End Function

    Shared Sub New()
      LicenseManager.Validate(GetType(SphericalScaledDistanceByEnergyConverter))
    End Sub

    Public Sub New(ByVal sourceUnitIndex As Integer, ByVal targetUnitIndex As Integer)
      ' Unlike TargetIndex, this does no IsDefined check, and this class has no one-argument
      ' constructor, so callers supply both units.
      m_baseUnit = CType(sourceUnitIndex, SphericalScaledDistanceByEnergy.unit)
      m_targetUnit = CType(targetUnitIndex, SphericalScaledDistanceByEnergy.unit)
    End Sub

  End Class

End Namespace

' Converts specific volume between six units by multiplying into a common unit and dividing out,
' with labels from a dictionary built on the first getName call.
Imports aa.Strings
Imports System.ComponentModel

Namespace Common.Math.Units

  <LicenseProvider(GetType(GlobResLicenser))>    Public NotInheritable Class SpecificVolume

    Private Sub New()
    End Sub

    Public Enum unit
      SV
      CubicCentimetersPerGram
      CubicMetersPerKilogram
      CubicFeetPerPound
      CubicMetersPerTonne
      CubicFeetPerTon
    End Enum

    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
      ' Same-unit calls skip the table entirely.
      If from_unit = to_unit Then Return value
      ' SV, CubicCentimetersPerGram and CubicMetersPerTonne share factor 1, so converting among
      ' them leaves the value unchanged. E.g. 2 CubicMetersPerKilogram becomes 2 × 1000 ÷ 1 = 2000
      ' CubicCentimetersPerGram.
      Dim unit_values() As Double = {1, 1, 1000, 62.42797373, 1, 0.031213984}

      Dim result As Double = value * unit_values(from_unit)

      Return result / unit_values(to_unit)
    End Function

#Region "Naming"

    Private Shared nameList As Dictionary(Of unit, String)

    Public Shared Function getName(ByVal type As unit) As String
      If nameList Is Nothing Then
        nameList = New Dictionary(Of unit, String)
        With nameList
          .Add(unit.SV, str_SV)
          .Add(unit.CubicCentimetersPerGram, str_cc1)
          .Add(unit.CubicMetersPerKilogram, str_kg4)
          .Add(unit.CubicFeetPerPound, str_ft_lb)
          .Add(unit.CubicMetersPerTonne, String66)
          .Add(unit.CubicFeetPerTon, str_ft_ton)
        End With
      End If
      ' An undefined enum value throws KeyNotFoundException.
      Return nameList(type)
    End Function
#End Region

    Shared Sub New()
      LicenseManager.Validate(GetType(SpecificVolume))
    End Sub

  End Class

End Namespace

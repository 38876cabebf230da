' Converts square-root weights among six units by multiplying into Sqrt_kilogram and dividing into
' the target, and names each unit from a dictionary built on the first getName call.
Imports aa.Strings
Imports System.ComponentModel

Namespace Common.Math.Units

  <LicenseProvider(GetType(GlobResLicenser))>    Public NotInheritable Class SqrtWeight

    Private Sub New()
    End Sub

    Public Enum unit
      Sqrt_kilogram
      Sqrt_pound
      Sqrt_grams
      Sqrt_grains
      Sqrt_ton
      Sqrt_tonne
    End Enum

    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
      If from_unit = to_unit Then Return value

      ' Each factor gives one unit in Sqrt_kilogram. E.g. 1 Sqrt_pound becomes 1 × 0.6734926 ÷
      ' 0.0316228 ≈ 21.30 Sqrt_grams.
      Dim unit_values() As Double = {1, 0.6734926, 0.0316228, 0.0080498, 30.119508, 31.622777}
      Dim result As Double = value * unit_values(from_unit)

      ' Convert to the target units.
      Return result / unit_values(to_unit)
    End Function

#Region "Naming"

    Private Shared nameList As Dictionary(Of unit, String)

    Public Shared Function getName(ByVal type As unit) As String
      If nameList Is Nothing Then
        nameList = New Dictionary(Of unit, String)
        With nameList
          .Add(unit.Sqrt_kilogram, str_kg7)
          .Add(unit.Sqrt_pound, str_lb)
          .Add(unit.Sqrt_grams, String105)
          .Add(unit.Sqrt_grains, str_gr1)
          .Add(unit.Sqrt_ton, str_ton1)
          .Add(unit.Sqrt_tonne, String108)
        End With
      End If
      ' An undefined enum value throws KeyNotFoundException, which is why
      ' SqrtWeightConverter.getName checks IsDefined first.
      Return nameList(type)
    End Function

#End Region

    Shared Sub New()
      LicenseManager.Validate(GetType(SqrtWeight))
    End Sub

  End Class

End Namespace

' Converts spherical scaled distances between two units using a table of pairwise factors, and
' names each unit from a lazily built dictionary.
Imports aa.Strings
Imports System.ComponentModel

Namespace Common.Math.Units

  <LicenseProvider(GetType(GlobResLicenser))>    Public NotInheritable Class SphericalScaledDistance

    Private Sub New()
    End Sub

#Region "Conversion"


    Public Enum unit
      mPerCbrtkg
      ftPerCbrtlb
    End Enum

    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As unit, ByVal to_unit As unit) As Double
      ' Indexed [from, to] with 1 on the diagonal. E.g. 1 ftPerCbrtlb to mPerCbrtkg is 1 ×
      ' 0.396522, and since 2.52193 × 0.396522 ≈ 1, a round trip nearly restores the input.
      Dim unit_values(,) As Double = {
          {1, 2.52193},
          {0.396522, 1}
      }

      Return value * unit_values(from_unit, to_unit)
    End Function

    Private Shared nameList As Dictionary(Of unit, String)

    Public Shared Function getName(ByVal type As unit) As String
      If nameList Is Nothing Then
        nameList = New Dictionary(Of unit, String)
        With nameList
          .Add(unit.mPerCbrtkg, str_kg6)
          .Add(unit.ftPerCbrtlb, str_ft_lb2)
        End With
      End If
      Return nameList(type)
    End Function

#End Region

    Shared Sub New()
      LicenseManager.Validate(GetType(SphericalScaledDistance))
    End Sub

  End Class

End Namespace

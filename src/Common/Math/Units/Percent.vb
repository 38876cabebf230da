' Converts between a percentage and a plain ratio by scaling through percent, and supplies a short
' label for each.
Imports System.ComponentModel

Namespace Common.Math.Units

  <LicenseProvider(GetType(GlobResLicenser))>    Public NotInheritable Class Percent

    Private Sub New()
    End Sub

    Public Enum Unit
      Percent
      Ratio
    End Enum

#Region "Conversion"
    Public Shared Function Convert(ByVal value As Double, ByVal from_unit As Unit, ByVal to_unit As Unit) As Double
      Dim unit_values() As Double
      If from_unit = to_unit Then Return value

      ' Factors are in percent per unit. E.g. 0.25 Ratio becomes 0.25 × 100 ÷ 1 = 25 Percent, and
      ' 25 Percent becomes 25 × 1 ÷ 100 = 0.25 Ratio.
      unit_values = {1, 100}

      Dim result As Double = value * unit_values(from_unit)
      Return result / unit_values(to_unit)
    End Function

#End Region

#Region "Naming"

    Private Shared nameList As Dictionary(Of Unit, String)

    Public Shared Function getName(ByVal type As Unit) As String
      If nameList Is Nothing Then
        nameList = New Dictionary(Of Unit, String)
        With nameList
          .Add(Unit.Percent, ChrW(&HFF05))
          ' Ratio has no label, so callers get an empty string rather than a missing key.
          .Add(Unit.Ratio, String.Empty)
        End With
      End If
      Return nameList(type)
    End Function

#End Region

    Shared Sub New()
      LicenseManager.Validate(GetType(Percent))
    End Sub

  End Class

End Namespace

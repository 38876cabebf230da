Imports System
Imports System.ComponentModel
Imports ZaltaLor.Common.Math.Units

Module Program
  Sub Main()
    ' Convert an explosive's energy from MJ/kg to kcal/lb and name the unit (the unit classes are licensed).
    Try
      Dim energy = WeightEnergy.Convert(4.0, WeightEnergy.unit.mJPerKg, WeightEnergy.unit.kcalPerPound)
      Console.WriteLine("4 MJ/kg = " & energy.ToString("0.00") & " " & WeightEnergy.getName(WeightEnergy.unit.kcalPerPound))
    Catch ex As TypeInitializationException When TypeOf ex.InnerException Is LicenseException
      Console.WriteLine("licence refused: " & ex.InnerException.Message)
    End Try
  End Sub
End Module

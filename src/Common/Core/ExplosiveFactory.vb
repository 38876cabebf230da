' Rebuilds an Explosive from its transfer package. Fields are copied into the constructor, the VOD
' parameters are loaded from their own transfer object, and saved charge diameters are restored.
' Derived values are then recomputed and the VOD parameters made valid before the object is
' returned.
Option Explicit On
Option Infer Off

Imports ZaltaLor.Serialization

Namespace Common.Core
Public Class ExplosiveFactory

   Public Shared Function FromDataPackage(explosive_dp As ExplosiveDP) As Explosive
      ' A missing package yields Nothing rather than an exception, so callers must handle a null
      ' result.
      Dim flag As Boolean = explosive_dp Is Nothing
      If flag Then
         Return Nothing
      End If

      Dim valid As VODParameters = VODParametersDP.LoadFromDataPackage(explosive_dp.VODParametersTransfer)
      Dim newExplosive As Explosive = New Explosive(explosive_dp.ManufacturerName, explosive_dp.ExplosiveID, explosive_dp.Name, explosive_dp.MiningMethod, explosive_dp.DataSource, explosive_dp.Comments, explosive_dp.FumeClass, explosive_dp.IsWaterResistant, explosive_dp.UseableLowTemperature, explosive_dp.UseableHighTemperature, Double.NaN, explosive_dp.LoadedDensity, explosive_dp.WeightStrength, explosive_dp.BulkStrength, explosive_dp.ThermoChemicalEnergy, explosive_dp.IsPrimerRequired, explosive_dp.RequiredPrimerWeight, explosive_dp.DetonatorSensitivity, explosive_dp.CordSensitivity, explosive_dp.IsBulkProduct, explosive_dp.PrimerNotes, explosive_dp.Color, valid)
      If explosive_dp.ChargeDiameterTransfers IsNot Nothing Then
         For Each current As ExplosiveChargeDiameter.DataSaveClass In explosive_dp.ChargeDiameterTransfers
            newExplosive.ChargeDiameters.Add(ExplosiveChargeDiameter.LoadFromSaveObject(current))
         Next
      End If

      ' Runs only after every saved charge diameter has been added, so the update works on the
      ' complete object.
      Explosive.UpdateCalculations(newExplosive)
      newExplosive.MakeVODParametersValid()
      Return newExplosive
   End Function
End Class
End Namespace

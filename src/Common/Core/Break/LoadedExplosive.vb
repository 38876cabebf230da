' Records an explosive's properties at one charge diameter. The velocity of detonation for that
' diameter drives the bulk internal energy and the detonation pressure, and the detonation
' pressure in turn drives the thermochemical pressure, so the constructor must run these steps in
' that order. Every property stays writable, which lets the factory overwrite the mid-range energy
' and the pressures afterwards. Equality rests only on the source explosive and the loaded
' diameter.
Imports ZaltaLor.Common.Math

Namespace Common.Core.Break
Public Class LoadedExplosive

    Public Property LoadedDiameter As Double
    Public Property DetonationVelocity As Double

    Public Property InternalEnergy As Double

    Public Property BulkInternalEnergyMidRange As Double
    Public Property DetonationPressure As Double

    Public Property ThermoChemicalPressure As Double

    Public Property ImpedenceMismatch As Double

    Public Property SourceExplosive As Explosive

    ''' <summary>
    ''' Leaves every property at its default value, zero or Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The explosive as loaded at the given charge diameter (mm): VOD, energies and pressures at that diameter.
    ''' </summary>
    Public Sub New(explosive As Explosive, charge_diameter As Double)
        SourceExplosive = explosive
        LoadedDiameter = charge_diameter
        DetonationVelocity = explosive.GetVOD(charge_diameter)
        InternalEnergy = explosive.CalculateBulkInternalEnergy(DetonationVelocity)
        ' Until a caller overrides it, the mid-range energy equals the energy at the charge
        ' diameter.
        BulkInternalEnergyMidRange = InternalEnergy
        DetonationPressure = Calculations.BoreHoleCalculations.IntrinsicDetonationPressureCalculation(explosive.LoadedDensity, DetonationVelocity)
        ThermoChemicalPressure = Calculations.AttenuationCalculations.CalculateThermochemicalPressure(DetonationPressure, charge_diameter, charge_diameter, 1, 1)
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean

        Dim isSame As Boolean = Me Is obj
        If isSame Then

            Return True
        End If

        If obj Is Nothing OrElse Not obj.GetType() Is Me.GetType Then
            Return False
        End If

        Dim r = DirectCast(obj, LoadedExplosive)

        ' Object.Equals treats two Nothing sources as equal and otherwise defers to the
        ' explosive's own Equals.
        If Not Object.Equals(SourceExplosive, r.SourceExplosive) Then
            Return False
        End If

        Return DoubleHelper.DoubleEquals(LoadedDiameter, r.LoadedDiameter, 0.00001)

    End Function

    Public Overrides Function GetHashCode() As Integer

        Return iRing.Utilities.HashCodes.CreateHashCode()

    End Function

End Class


End Namespace

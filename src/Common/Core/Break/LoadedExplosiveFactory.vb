' Builds LoadedExplosive instances from an explosive and a charge diameter. Each overload returns
' Nothing for a Nothing explosive; otherwise it passes the result of JSONClone, not the caller's
' instance, to the LoadedExplosive constructor. The longer overloads then overwrite fields the
' constructor already set: the mid-range bulk energy and, optionally, the detonation and
' thermochemical pressures. Velocity and internal energy stay at the charge diameter.
Imports ZaltaLor.Common.Core.Calculations

Namespace Common.Core.Break
Public Class LoadedExplosiveFactory

#Region "Constructors"

    Public Shared Function ConstructLoadedExplosive(explosive As Explosive,
                                                    charge_diameter As Double) As LoadedExplosive

        If explosive Is Nothing Then
            Return Nothing
        End If

        Dim builder As Explosive = explosive.JSONClone()
        Return New LoadedExplosive(builder, charge_diameter)

    End Function

    Public Shared Function ConstructLoadedExplosive(explosive As Explosive,
                                                               charge_diameter As Double,
                                                               customMidrangeDiameter As Double,
                                                               useCustomMidRangeDiameter As Boolean) As LoadedExplosive

        If explosive Is Nothing Then
            Return Nothing
        End If

        Dim builder As Explosive = explosive.JSONClone()
        ' With the flag off, the recomputation below gives the same value the constructor already
        ' stored, since both use the VOD at the charge diameter.
        Dim e As New LoadedExplosive(builder, charge_diameter)
        ' Mid-range bulk energy is taken at the VOD for the custom mid-range diameter when the
        ' flag is set, otherwise at the VOD for the charge diameter.
        e.BulkInternalEnergyMidRange = builder.CalculateBulkInternalEnergy(builder.GetVOD(If(useCustomMidRangeDiameter, customMidrangeDiameter, charge_diameter)))
        Return e

    End Function

    Public Shared Function ConstructLoadedExplosive(explosive As Explosive,
                                                    charge_diameter As Double,
                                                    customMidrangeDiameter As Double,
                                                    useCustomMidRangeDiameter As Boolean,
                                                    customDetonationPressure As Double,
                                                    useCustomDetonationPressure As Boolean) As LoadedExplosive

        If explosive Is Nothing Then
            Return Nothing
        End If

        Dim builder As Explosive = explosive.JSONClone
        Dim e As New LoadedExplosive(builder, charge_diameter)
        e.BulkInternalEnergyMidRange = builder.CalculateBulkInternalEnergy(builder.GetVOD(If(useCustomMidRangeDiameter, customMidrangeDiameter, charge_diameter)))

        If useCustomDetonationPressure Then

            ' The custom pressure replaces the one derived from loaded density and VOD. The
            ' thermochemical pressure is then recomputed from it with the same arguments the
            ' constructor uses, so the two stay consistent. With the flag off, both constructor
            ' values are kept.
            e.DetonationPressure = customDetonationPressure
            e.ThermoChemicalPressure = AttenuationCalculations.CalculateThermochemicalPressure(customDetonationPressure, charge_diameter, charge_diameter, 1, 1)

        End If

        Return e


    End Function


#End Region

End Class
End Namespace

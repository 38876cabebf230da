' Static formulas for blast attenuation and charge sizing, plus one helper that formats a labelled
' value with its unit. A power law ties stress to scaled distance: getK fits its constant from one
' measured point, and getStressAt, getPaStressAt and getSDAt evaluate the law in either direction.
' Most methods return NaN for out-of-range inputs. DistanceAlongBoreholeCalculation instead
' returns 0, so a NaN from TimeToFreeFaceCalculation does not carry through that pair.
Option Explicit On
Option Strict On
Imports ZaltaLor.Common.Math.NumericalMethods.FittableFunctions
Imports ZaltaLor.Common.Math.NumericalMethods
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Common.Math

Namespace Common.Core.Calculations
Public NotInheritable Class AttenuationCalculations
    ''' <summary>
    ''' The value and the unit name follow the same useDisplayValue flag, so the number and the
    ''' label always refer to the same unit. The resource string receives Separator twice, once
    ''' between name and value and once between value and unit.
    ''' </summary>
    Public Shared Function BuildOutputLine(name As String, Separator As String, value As Double, converter As UnitConverter, useDisplayValue As Boolean) As String
        Dim temp = getCorrectValue(value, converter, useDisplayValue)
        Dim tempunit = getCorrectName(converter, useDisplayValue)
        Return String.Format(My.Resources.Common_Core_Calculations_AttenuationCalculations_BuildOutputLine_1, name, Separator, temp, Separator, tempunit)
    End Function

    Private Shared Function getCorrectValue(value As Double, converter As UnitConverter, useDisplayValue As Boolean) As Double
        Dim result As Double
        If useDisplayValue Then
            result = converter.ConvertFromBase(value)
        Else
            result = value
        End If

        Return result
    End Function

    Private Shared Function getCorrectName(converter As UnitConverter, useDisplayValue As Boolean) As String
        Dim result As String
        If useDisplayValue Then
            result = converter.getName(converter.TargetIndex)
        Else
            result = converter.getName(converter.BaseIndex)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Fits stress = k * sd^-b through one point by dividing the stress by sd^-b. Example: stress
    ''' 10, sd 4, b 1.5 gives 4^-1.5 = 0.125, so k = 80. A zero b or a non-positive point gives NaN.
    ''' </summary>
    Public Shared Function getK(bvalue As Double, pointStress As Double, pointSD As Double) As Double
        If bvalue = 0 OrElse pointStress <= 0 OrElse pointSD <= 0 Then
            Return Double.NaN
        End If

        Return pointStress / System.Math.Pow(pointSD, -bvalue)
    End Function

    ''' <summary>
    ''' Same law as getPaStressAt, but the product is passed through Pressure.Convert from Pascal to
    ''' megaPascal.
    ''' </summary>
    Public Shared Function getStressAt(sd As Double, k As Double, b As Double) As Double
        If sd <= 0 OrElse k <= 0 OrElse b = 0 Then
            Return Double.NaN
        End If

        Return Pressure.Convert(k * System.Math.Pow(sd, -b), Pressure.unit.Pascal, Pressure.unit.megaPascal)
    End Function

    Public Shared Function getPaStressAt(sd As Double, k As Double, b As Double) As Double
        If sd <= 0 OrElse k <= 0 OrElse b = 0 Then
            Return Double.NaN
        End If

        Return k * System.Math.Pow(sd, -b)
    End Function

    ''' <summary>
    ''' Inverts the law as (k / stress)^(1/b). Example: k 80, stress 10, b 1.5 gives 8^(2/3) = 4,
    ''' which recovers the sd used in the getK example.
    ''' </summary>
    Public Shared Function getSDAt(stress As Double, k As Double, b As Double) As Double
        If stress <= 0 OrElse k <= 0 OrElse b = 0 Then
            Return Double.NaN
        End If

        Return System.Math.Pow(k / stress, 1 / b)
    End Function

    Public Shared Function CalculateThermochemicalPressure(dp As Double, explosiveDiameter As Double, holeDiameter As Double, holeLength As Double, chargeLength As Double) As Double
        Return dp / 2 * System.Math.Pow(explosiveDiameter / holeDiameter, 2.4) * System.Math.Sqrt(chargeLength / holeLength)
    End Function

    ''' <summary>
    ''' VB's / is floating division, so 1 / 2 and 1 / 3 are 0.5 and 0.333… rather than zero.
    ''' Example: distance 100 with amplitude 64 gives 100 / 4 = 25, or 100 / 8 = 12.5 for a point
    ''' blast.
    ''' </summary>
    Public Shared Function GetScaledDist(distance As Double, is_point_blast As Boolean, scaling_amplitude As Double) As Double
        If scaling_amplitude <= 0 OrElse distance < 0 Then
            Return Double.NaN
        End If
        If is_point_blast Then
            Return distance / System.Math.Pow(scaling_amplitude, 1 / 2)
        End If

        Return distance / System.Math.Pow(scaling_amplitude, 1 / 3)
    End Function

    ''' <summary>
    ''' Cylinder volume over the hole length minus the collar. Example: diameter 0.1, length 10,
    ''' collar 2 gives pi * 0.0025 * 8 ≈ 0.0628.
    ''' </summary>
    Public Shared Function ChargeVolumeCalculation(hole_diamater As Double, hole_length As Double, collar_length As Double) As Double
        If hole_length < 0 OrElse collar_length < 0 OrElse hole_diamater < 0 Then
            Return Double.NaN
        End If

        Return System.Math.PI * System.Math.Pow(hole_diamater / 2, 2) * (hole_length - collar_length)
    End Function

    Public Shared Function ChargeVolumeCalculation1(hole_diamater As Double, hole_length As Double) As Double
        If hole_length < 0 OrElse hole_diamater < 0 Then
            Return Double.NaN
        End If

        Return System.Math.PI * System.Math.Pow(hole_diamater / 2, 2) * hole_length
    End Function

    Public Shared Function ChargeWeightCalculation(explosive_density As Double, charge_volume As Double) As Double
        If explosive_density >= 0 AndAlso charge_volume >= 0 Then
            Return explosive_density * charge_volume
        End If

        Return Double.NaN
    End Function

    Public Shared Function CalcTotalEnergy(explosiveEnergy As Double, chargeWeight As Double) As Double
        If explosiveEnergy < 0 OrElse chargeWeight < 0 Then
            Return Double.NaN
        End If

        Return explosiveEnergy * chargeWeight
    End Function

    ''' <summary>
    ''' Scales density times energy by the squared velocity ratio. A detonation velocity of 4000
    ''' against an ideal of 5000 keeps 0.64 of the product.
    ''' </summary>
    Public Shared Function InternalEnergyCalculation(explosiveEnergy As Double, ExplosiveDensity As Double, detonationVelocity As Double, idealDetonationVelocity As Double) As Double
        If explosiveEnergy < 0 OrElse ExplosiveDensity < 0 OrElse detonationVelocity < 0 OrElse idealDetonationVelocity <= 0 Then
            Return Double.NaN
        End If

        Return ExplosiveDensity * explosiveEnergy * System.Math.Pow(detonationVelocity / idealDetonationVelocity, 2)
    End Function

    ''' <summary>
    ''' Example: burden 3 over velocity 4000 gives 0.00075.
    ''' </summary>
    Public Shared Function TimeToFreeFaceCalculation(pwave_velocity As Double, pattern_burden As Double) As Double
        If pwave_velocity > 0 AndAlso pattern_burden > 0 Then
            Return pattern_burden / pwave_velocity
        End If

        Return Double.NaN
    End Function

    ''' <summary>
    ''' Continuing that example, 0.00075 * 5000 gives 3.75.
    ''' </summary>
    Public Shared Function DistanceAlongBoreholeCalculation(time_to_freeface As Double, detonation_velocity As Double) As Double
        If Double.IsNaN(time_to_freeface) OrElse time_to_freeface <= 0 OrElse detonation_velocity <= 0 Then
            Return 0
        End If

        Return time_to_freeface * detonation_velocity
    End Function
End Class
End Namespace

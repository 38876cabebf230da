' Extension functions on Rock check seven properties in three layers: RMR, RQD, JRC, density,
' P-wave velocity, S-wave velocity and static tensile strength. Validity checks return Boolean
' range results, emptiness checks report whether a value is set, and message builders turn those
' results into bilingual strings that are empty when nothing is wrong. The density, wave and
' tensile message builders call their validity checks, while the RMR, RQD and JRC builders repeat
' their bounds inline, so a bound change must be made in both places. Two calculations run
' Rock.UpdateCalculations before reading the rock's values.
Imports System.Runtime.CompilerServices
Imports ZaltaLor.Extensions

Namespace Common.Core

Public Module RockExtensions

#Region "RMR"
    <Extension>
    Public Function isRMRValid(rock As Rock) As Boolean
        ' A missing rock counts as valid here, as it does in the other validity checks in this
        ' module.
        If rock Is Nothing Then
            Return True
        End If

        ' The lower bound is exclusive at 0.001, so an RMR of 0.001 fails and 0.0011 passes. The
        ' upper bound of 100 is inclusive, so 100 passes and 100.5 fails. A NaN RMR makes both
        ' comparisons False and lands on Return True, so unset values are left to isRMREmpty.
        If rock.RMR <= 1 / 1000 Then
            Return False
        Else
            If rock.RMR > 100 Then
                Return False
            End If

            Return True
        End If
    End Function

#End Region

#Region "RQD"
    <Extension>
    Public Function isRQDValid(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        ' RQD uses the same window as RMR, from above 0.001 up to 100 inclusive, and a NaN RQD
        ' also reports valid.
        If rock.RQD <= 1 / 1000 Then
            Return False
        Else
            If rock.RQD > 100 Then
                Return False
            End If

            Return True
        End If
    End Function
#End Region

#Region "JRC"
    <Extension>
    Public Function isJRCValid(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        ' JRC has a narrower upper bound of 20 inclusive, so 20 passes and 20.1 fails. The lower
        ' bound and the NaN behaviour match RMR.
        If rock.JRC <= 1 / 1000 Then
            Return False
        Else
            If rock.JRC > 20 Then
                Return False
            End If

            Return True
        End If
    End Function
#End Region

#Region "Density"
    <Extension>
    Public Function isDensityValid(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        ' Only a lower bound applies here, so any large density passes. Unlike RMR, RQD and JRC, a
        ' NaN density fails because the comparison is False.
        Return rock.Density > 1 / 1000
    End Function

#End Region

#Region "PWave"
    <Extension>
    Public Function isPWaveValid(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        ' P-wave velocity follows the same single lower bound as density, and NaN reports invalid.
        Return rock.PWaveVelocity > 1 / 1000
    End Function
#End Region

#Region "SWave"
    <Extension>
    Public Function isSWaveValid(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        ' S-wave velocity is checked on its own, with no comparison against the P-wave velocity.
        Return rock.SWaveVelocity > 1 / 1000
    End Function
#End Region

#Region "STS"
    <Extension>
    Public Function isSTSValid(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        ' Only the static tensile strength is bounded here; the dynamic strength used by
        ' CalculateStrengthRatio has no check in this module.
        Return rock.StaticTensileStrength > 1 / 1000
    End Function
#End Region

#Region "RMR"
    <Extension>
    Public Function isRMREmpty(rock As Rock) As Boolean
        ' A Nothing rock reports empty, the opposite of the validity checks, where Nothing passes.
        If rock Is Nothing Then
            Return True
        End If

        ' Whether a value counts as unset is decided by isNanOrZero from ZaltaLor.Extensions, not
        ' by the 0.001 threshold of the validity checks.
        Return rock.RMR.isNanOrZero()
    End Function
#End Region

#Region "RQD"
    <Extension>
    Public Function isRQDEmpty(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        Return rock.RQD.isNanOrZero()
    End Function
#End Region

#Region "JRC"
    <Extension>
    Public Function isJRCEmpty(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        Return rock.JRC.isNanOrZero()
    End Function

#End Region

#Region "Density"
    <Extension>
    Public Function isDensityEmpty(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        Return rock.Density.isNanOrZero()
    End Function

#End Region

#Region "PWave"
    <Extension>
    Public Function isPWaveEmpty(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        Return rock.PWaveVelocity.isNanOrZero()
    End Function
#End Region

#Region "SWave"
    <Extension>
    Public Function isSWaveEmpty(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        Return rock.SWaveVelocity.isNanOrZero()
    End Function

#End Region

#Region "STS"
    <Extension>
    Public Function isSTSEmpty(rock As Rock) As Boolean
        If rock Is Nothing Then
            Return True
        End If

        Return rock.StaticTensileStrength.isNanOrZero()
    End Function
#End Region

#Region "RMR"
    <Extension>
    Public Function getRMRInvalidString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' This repeats the bounds of isRMRValid instead of calling it. A value of 0 returns the
        ' lower-bound message, 150 returns the upper-bound message, and 50 returns an empty
        ' string. A NaN value falls through to an empty string, matching isRMRValid.
        If rock.RMR <= 1 / 1000 Then
            Return "值必须大于0(Value must > 0)"
        Else
            If rock.RMR > 100 Then
                Return "值必须小于等于(Value must <= 100)"
            End If

            Return String.Empty
        End If
    End Function
#End Region

#Region "RQD"
    <Extension>
    Public Function getRQDInvalidString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' RQD messages use the same bounds and branch order as RMR.
        If rock.RQD <= 1 / 1000 Then
            Return "值必须大于0(Value must > 0)"
        Else
            If rock.RQD > 100 Then
                Return "值必须小于等于(Value must <= 100)"
            End If

            Return String.Empty
        End If
    End Function
#End Region

#Region "JRC"
    <Extension>
    Public Function getJRCInvalidString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The JRC upper-bound message is chosen when the value is above 20, the same bound as
        ' isJRCValid.
        If rock.JRC <= 1 / 1000 Then
            Return "值必须大于0(Value must > 0)"
        Else
            If rock.JRC > 20 Then
                Return "值必须小于等于(Value must <= 20)"
            End If

            Return String.Empty
        End If
    End Function
#End Region


#Region "Density"
    <Extension>
    Public Function getDensityInvalidString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The check goes through isDensityValid, so its 0.001 threshold and its rejection of NaN
        ' carry into the message. A density of 0.0005 therefore gets the lower-bound message.
        If Not rock.isDensityValid() Then
            Return "值必须大于0(Value must > 0)"
        Else
            Return String.Empty
        End If
    End Function

#End Region

#Region "PWave"
    <Extension>
    Public Function getPWaveInvalidString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The result follows isPWaveValid exactly, including a NaN velocity producing the message.
        If Not rock.isPWaveValid() Then
            Return "值必须大于0(Value must > 0)"
        Else
            Return String.Empty
        End If
    End Function
#End Region

#Region "SWave"
    <Extension>
    Public Function getSWaveInvalidString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The result follows isSWaveValid, so its threshold applies unchanged.
        If Not rock.isSWaveValid() Then
            Return "值必须大于0(Value must > 0)"
        Else
            Return String.Empty
        End If
    End Function
#End Region

#Region "STS"
    <Extension>
    Public Function getSTSInvalidString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The result follows isSTSValid, so this message covers only the static strength.
        If Not rock.isSTSValid() Then
            Return "值必须大于0(Value must > 0)"
        Else
            Return String.Empty
        End If
    End Function
#End Region

#Region "RMR"
    <Extension>
    Public Function getRMRWarningString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The warning depends only on emptiness and is independent of getRMRInvalidString. A
        ' caller wanting both messages must call both functions.
        If rock.isRMREmpty() Then
            Return "值未设置(Value not set)"
        End If

        Return String.Empty
    End Function
#End Region

#Region "RQD"
    <Extension>
    Public Function getRQDWarningString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The warning and the empty result come straight from isRQDEmpty, with Nothing handled
        ' above.
        If rock.isRQDEmpty() Then
            Return "值未设置(Value not set)"
        Else
            Return String.Empty
        End If
    End Function
#End Region

#Region "JRC"
    <Extension>
    Public Function getJRCWarningString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The warning and the empty result come straight from isJRCEmpty.
        If rock.isJRCEmpty() Then
            Return "值未设置(Value not set)"
        Else
            Return String.Empty
        End If
    End Function
#End Region

#Region "Density"
    <Extension>
    Public Function getDensityWarningString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The warning and the empty result come straight from isDensityEmpty.
        If rock.isDensityEmpty() Then
            Return "值未设置(Value not set)"
        Else
            Return String.Empty
        End If
    End Function

#End Region

#Region "PWave"
    <Extension>
    Public Function getPWaveWarningString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The warning and the empty result come straight from isPWaveEmpty.
        If rock.isPWaveEmpty() Then
            Return "值未设置(Value not set)"
        Else
            Return String.Empty
        End If
    End Function
#End Region

#Region "SWave"
    <Extension>
    Public Function getSWaveWarningString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The warning and the empty result come straight from isSWaveEmpty.
        If rock.isSWaveEmpty() Then
            Return "值未设置(Value not set)"
        Else
            Return String.Empty
        End If
    End Function
#End Region


#Region "STS"
    <Extension>
    Public Function getSTSWarningString(rock As Rock) As String
        If rock Is Nothing Then
            Return String.Empty
        End If

        ' The warning and the empty result come straight from isSTSEmpty.
        If rock.isSTSEmpty() Then
            Return "值未设置(Value not set)"
        Else
            Return String.Empty
        End If
    End Function
#End Region

#Region "Others"
    ''' <summary>
    ''' The impedance is P-wave velocity times density, after density is converted from grams per
    ''' cubic centimetre to kilograms per cubic metre. For example, 2.7 g/cc becomes 2700 kg/m³, and
    ''' with a velocity of 5000 the result is 13,500,000. A Nothing rock yields NaN rather than an
    ''' exception.
    ''' </summary>
    <Extension>
    Public Function CalculateRockImpedance(r As Rock) As Double
        If r Is Nothing Then
            Return Double.NaN
        End If
        ' The shared Rock.UpdateCalculations is run on r before its fields are read, the same
        ' order CalculateStrengthRatio uses.
        Rock.UpdateCalculations(r)
        Return r.PWaveVelocity * ZaltaLor.Common.Math.Units.Density.Convert(r.Density, ZaltaLor.Common.Math.Units.Density.unit.GramsPerCC, ZaltaLor.Common.Math.Units.Density.unit.KgPerCubicMeter)
    End Function

    <Extension>
    Public Function CalculateStrengthRatio(r As Rock) As Double
        If r Is Nothing Then
            Return Double.NaN
        End If
        Rock.UpdateCalculations(r)
        ' The ratio is plain Double division. A dynamic strength of 12 over a static strength of 6
        ' gives 2, a zero static strength gives an infinity, and 0/0 gives NaN, with no exception
        ' in any case.
        Return r.DynamicTensileStrength / r.StaticTensileStrength
    End Function
#End Region
End Module
End Namespace

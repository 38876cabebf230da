Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.Windows.Forms
Imports iRing.Aegis.Base
Imports ZaltaLor.Common.Serialization

Namespace Common.Core

    ''' <summary>
    ''' Holds the explosive extensions
    ''' </summary>
    Public Module ExplosiveExtensions

        ''' <summary>
        ''' Check if thermo chemical energy is set and greater than 0.001
        ''' </summary>
        ''' <param name="explosive"></param>
        <Extension()>
        Public Function isThermoChemicalEnergyValid(explosive As Explosive) As Boolean

            If explosive Is Nothing Then Return False

            ' A NaN value fails this comparison, so NaN counts as invalid, as do zero, negative
            ' values and anything up to 0.001. The other Valid checks follow the same rule.
            Return explosive.ThermoChemicalEnergy > 0.001

        End Function

        ''' <summary>
        ''' Check if bulk strength is set and greater than 0.001
        ''' </summary>
        ''' <param name="explosive"></param>
        <Extension()>
        Public Function isBulkStrengthValid(explosive As Explosive) As Boolean

            If explosive Is Nothing Then Return False

            Return explosive.BulkStrength > 0.001

        End Function

        ''' <summary>
        ''' Check if weight strength is set and greater than 0.001
        ''' </summary>
        ''' <param name="explosive"></param>
        <Extension()>
        Public Function isWeightStrengthValid(explosive As Explosive) As Boolean

            If explosive Is Nothing Then Return False

            Return explosive.WeightStrength > 0.001

        End Function

        ''' <summary>
        ''' Check if loaded density is set and greater than 0.001
        ''' </summary>
        ''' <param name="explosive"></param>
        <Extension()>
        Public Function isLoadedDensityValid(explosive As Explosive) As Boolean

            If explosive Is Nothing Then Return False

            Return explosive.LoadedDensity > 0.001

        End Function

        ''' <summary>
        ''' Fixes all VOD obstancles if needed. Does nothing if everything in order
        ''' </summary>
        ''' <param name="Explosive"></param>
        <Extension()>
        Public Sub MakeVODParametersValid(Explosive As Explosive)

            ' OrElse short-circuits, so IsMissingValues is only read once both the explosive and
            ' its VOD parameters exist. Nothing is changed unless values are actually missing.
            If Explosive Is Nothing OrElse Explosive.VODParameters Is Nothing OrElse Not Explosive.VODParameters.IsMissingValues Then Exit Sub

            'Determine autocalc
            If (Explosive.VODParameters.DensityDefined) Then
                ' With a defined density, the missing velocities are recalculated from the VOD
                ' parameters themselves.
                Explosive.VODParameters.AutoCalculateVelocities()
            Else
                ' Without a density, the curve is completed from the critical and ideal diameters,
                ' which are derived from the charge diameter list.
                Explosive.SetCriticalAndIdealDiameterFromChargeDiameters()
            End If

        End Sub

        ''' <summary>
        ''' The Empty checks use isNanOrZero rather than the 0.001 threshold of the Valid checks.
        ''' The "missing" and "missing or not valid" texts can therefore disagree for the same
        ''' value. A missing explosive counts as empty.
        ''' </summary>
        <Extension>
        Public Function isThermoChemicalEnergyEmpty(explosive As Explosive) As Boolean
            If explosive Is Nothing Then Return True
            Return Extensions.DoubleExtensions.isNanOrZero(explosive.ThermoChemicalEnergy)
        End Function

        <Extension>
        Public Function isBulkStrengthEmpty(explosive As Explosive) As Boolean
            If explosive Is Nothing Then Return True
            Return Extensions.DoubleExtensions.isNanOrZero(explosive.BulkStrength)
        End Function

        <Extension>
        Public Function isWeightStrengthEmpty(explosive As Explosive) As Boolean
            If explosive Is Nothing Then Return True
            Return Extensions.DoubleExtensions.isNanOrZero(explosive.WeightStrength)
        End Function

        <Extension>
        Public Function isLoadedDensityEmpty(explosive As Explosive) As Boolean
            If explosive Is Nothing Then Return True
            Return Extensions.DoubleExtensions.isNanOrZero(explosive.LoadedDensity)
        End Function

        <Extension>
        Public Function isVODCurveEmpty(explosive As Explosive) As Boolean
            If explosive Is Nothing Then Return True
            Return explosive.VODParameters Is Nothing
        End Function

        <Extension>
        Public Function isVODCurveInvalid(explosive As Explosive) As Boolean
            ' A missing VOD parameter object counts as invalid as well as empty. An explosive
            ' without a curve therefore gets both the "missing" and the "estimated values"
            ' warnings.
            If explosive Is Nothing OrElse explosive.VODParameters Is Nothing Then Return True
            Return explosive.VODParameters.IsMissingValues
        End Function

        <Extension>
        Public Function isChargeDiametersEmpty(explosive As Explosive) As Boolean
            ' A Nothing list is treated the same as an empty list.
            If explosive Is Nothing OrElse explosive.ChargeDiameters Is Nothing Then Return True
            Return explosive.ChargeDiameters.Count = 0
        End Function

        ''' <summary>
        ''' Returns a warning string about the thermo chemical energy status. Empty string if there is no warning
        ''' </summary>
        ''' <param name="explosive">The explosive to check</param>
        <Extension>
        Public Function getThermoChemicalEnergyInvalidString(explosive As Explosive) As String

            ' A missing explosive gives no warning text, even though the Valid checks return False
            ' for it. Every warning-string function here does the same, so callers must check for
            ' Nothing themselves.
            If explosive Is Nothing Then Return String.Empty

            If explosive.isThermoChemicalEnergyValid Then Return String.Empty

            Return "Thermo chemical energy is missing or not valid."

        End Function

        ''' <summary>
        ''' Returns a warning string about the bulk strength status. Empty string if there is no warning.
        ''' </summary>
        ''' <param name="explosive">The explosive to check.</param>
        <Extension>
        Public Function getBulkStrengthInvalidString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            ' Negates the Valid check, so the message appears for NaN, zero, negative or tiny
            ' values as well as unset ones.
            Dim bulk = Not explosive.isBulkStrengthValid

            If bulk Then

                Return "Bulk strength is missing or not valid."

            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' Returns a warning string about the weight strength status. Empty string if there is no warning
        ''' </summary>
        ''' <param name="explosive">The explosive to check</param>
        <Extension>
        Public Function getWeightStrengthInvalidString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            Dim weight = Not explosive.isWeightStrengthValid

            If weight Then

                Return "Weight strength is missing or not valid."

            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' Returns a warning string about the loaded density status. Empty string if there is no warning
        ''' </summary>
        ''' <param name="explosive">The explosive to check</param>
        <Extension>
        Public Function getLoadedDensityInvalidString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            If explosive.isLoadedDensityValid Then Return String.Empty

            Return "Loaded density is missing or not valid."

        End Function

        ''' <summary>
        ''' Returns a warning string about the thermo chemical energy status. Empty string if there is no warning
        ''' </summary>
        ''' <param name="explosive">The explosive to check</param>
        <Extension>
        Public Function getThermoChemicalEnergyWarningString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            If Not explosive.isThermoChemicalEnergyEmpty Then Return String.Empty

            Return "Thermo chemical energy is missing."

        End Function

        ''' <summary>
        ''' Returns a warning string about the bulk strength status. Empty string if there is no warning.
        ''' </summary>
        ''' <param name="explosive">The explosive to check.</param>
        <Extension>
        Public Function getBulkStrengthWarningString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            ' Only isBulkStrengthEmpty decides here. A negative bulk strength can produce no
            ' "missing" warning while still failing the Valid check.
            Dim bulk = explosive.isBulkStrengthEmpty

            If bulk Then

                Return "Bulk strength is missing."

            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' Returns a warning string about the weight strength status. Empty string if there is no warning
        ''' </summary>
        ''' <param name="explosive">The explosive to check</param>
        <Extension>
        Public Function getWeightStrengthWarningString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            Dim weight = explosive.isWeightStrengthEmpty

            If weight Then

                Return "Weight strength is missing."

            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' Returns a warning string about the loaded density status. Empty string if there is no warning
        ''' </summary>
        ''' <param name="explosive">The explosive to check</param>
        <Extension>
        Public Function getLoadedDensityWarningString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            If Not explosive.isLoadedDensityEmpty Then Return String.Empty

            Return "Loaded Density is missing."

        End Function

        ''' <summary>
        ''' Returns a warning string about the VOD data state. Empty string if there is no warning
        ''' </summary>
        ''' <param name="explosive">The explosive to check</param>
        <Extension>
        Public Function getVODCurveWarningString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            Dim vod = explosive.isVODCurveEmpty

            If vod Then

                Return "VOD Curve is missing."

            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' Returns a warning string about the VOD data state. Empty string if there is no warning
        ''' </summary>
        ''' <param name="explosive">The explosive to check</param>
        <Extension>
        Public Function getVODCurveMissingValueWarningString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            ' This returns the estimated-values text whenever the curve has missing values or no
            ' parameters at all. It does not check whether MakeVODParametersValid has run.
            If explosive.isVODCurveInvalid Then

                Return "VOD Curve is using estimated values."

            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' Returns a warning string about the charge diameters state. Empty string if there is no warning
        ''' </summary>
        ''' <param name="explosive">The explosive to check</param>
        <Extension>
        Public Function getChargeDiametersWarningString(explosive As Explosive) As String

            If explosive Is Nothing Then Return String.Empty

            If Not explosive.isChargeDiametersEmpty Then Return String.Empty

            Return "Charge Diameters are missing."

        End Function

        <Extension()>
        Public Function JSONClone(e As Explosive) As Explosive

            ' Nothing in gives Nothing out, so callers need no separate null check before cloning.
            If e Is Nothing Then Return Nothing

            ' To JSON then back (We want default and Null Values in the JSON output)
            Dim settings = JSONHelper.DefaultJSONSerializationSettingsDefaultAndNullValues()

            'Serialize
            Dim output As String = JSONHelper.Serialize(Of Explosive)(e, settings)

            ' The copy is built from the JSON text only. Anything the serializer does not write is
            ' not carried into the clone.
            Return JSONHelper.Deserialize(Of Explosive)(output)

        End Function


        <Extension()>
        Public Sub Revert(ByVal current As Explosive, ByVal old As Explosive)

            ' Without an earlier copy there is nothing to restore, and current is left unchanged.
            If old Is Nothing Then
                Return
            End If
            Dim memoryStream = New System.IO.MemoryStream()
            ' The earlier record is written into memory and then read back into current. Current
            ' is filled in place rather than replaced, so references to it stay valid.
            old.Write(memoryStream, 1000)
            ' Write leaves the position at the end of the stream. It must be rewound to the start,
            ' or Read would begin past the data.
            memoryStream.Seek(0, System.IO.SeekOrigin.Begin)
            current.Read(memoryStream)

        End Sub

    End Module

End Namespace

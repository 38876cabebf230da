' Checks an explosive's properties at two levels: errors for values that are present but invalid,
' and warnings for values that are empty. Each property check is switched on or off by its own
' private _Validation_Active flag. ContainsInvalidValues and ContainsEmptyValues give yes/no
' answers, while the one-argument getErrorMessage and getEmptyValuesMessage return the text. The
' two-argument getErrorMessage and isValid combine them so that invalid values are handled before
' empty ones. The Shared functions check one raw number per property and wrap the result in a
' Message of type Err or None.
Imports iRing.GlobalResources
Imports ZaltaLor.Extensions

Namespace Common.Core
Public Class ExplosiveValidationObject


  ''' <summary>
  ''' Each flag gates one property check in every instance method; while a flag is False, that
  ''' property produces neither an error nor a warning.
  ''' </summary>
  Private thermoChemicalEnergy_Validation_Active As Boolean
  Private bulkStrength_Validation_Active As Boolean
  Private loadedDensity_Validation_Active As Boolean
  Private weightStrength_Validation_Active As Boolean
  Private vODCurveMissingValue_Validation_Active As Boolean
  Private vODCurveEmpty_Validation_Active As Boolean
  Private chargeDiameters_Validation_Active As Boolean
  Private vODCurve_Validation_Active As Boolean


#Region "GETS ERROR MESSAGE"
  ''' <summary>
  ''' Invalid values outrank empty ones: a present but invalid property returns its error text even
  ''' when showWarnings is True and other properties are empty. Empty-value warnings are only looked
  ''' at when showWarnings is True, and a null explosive gives an empty string.
  ''' </summary>
  Public Function getErrorMessage(explosive As ZaltaLor.Common.Core.Explosive, showWarnings As Boolean) As String

    Dim explosiveIsNothing As Boolean
    Dim containsInvalidFields As Boolean

    'Explosive null
    explosiveIsNothing = (explosive Is Nothing)

    If explosiveIsNothing Then Return String.Empty

    'Invalid fields
    containsInvalidFields = ContainsInvalidValues(explosive)

    If containsInvalidFields Then Return getErrorMessage(explosive)

    'Empty fields
    If showWarnings AndAlso ContainsEmptyValues(explosive) Then Return getEmptyValuesMessage(explosive)

    Return String.Empty

  End Function


  ''' <summary>
  ''' Each check overwrites msg, so only the last failing property is reported, in the order
  ''' thermochemical energy, bulk strength, weight strength, loaded density. For example, with bulk
  ''' strength and loaded density both invalid, the loaded density text is returned. Empty
  ''' properties are skipped here and left to getEmptyValuesMessage.
  ''' </summary>
  Public Function getErrorMessage(explosive As ZaltaLor.Common.Core.Explosive) As String

    Dim msg As String
    Dim explosiveInvalid As Boolean

    If explosive Is Nothing Then Return String.Empty

    msg = String.Empty

    If thermoChemicalEnergy_Validation_Active AndAlso Not explosive.isThermoChemicalEnergyEmpty AndAlso Not explosive.isThermoChemicalEnergyValid Then
      msg = explosive.getThermoChemicalEnergyInvalidString()
    End If

    If bulkStrength_Validation_Active AndAlso Not explosive.isBulkStrengthEmpty AndAlso Not explosive.isBulkStrengthValid Then
      msg = explosive.getBulkStrengthInvalidString()
    End If

    explosiveInvalid = weightStrength_Validation_Active AndAlso Not explosive.isWeightStrengthEmpty AndAlso Not explosive.isWeightStrengthValid()

    If explosiveInvalid Then
      msg = explosive.getWeightStrengthInvalidString()
    End If

    If loadedDensity_Validation_Active AndAlso Not explosive.isLoadedDensityEmpty AndAlso Not explosive.isLoadedDensityValid Then
      msg = explosive.getLoadedDensityInvalidString()
    End If

    Return msg

  End Function

  ''' <summary>
  ''' Follows the same last-one-wins rule as getErrorMessage over seven checks, so the charge
  ''' diameters warning outranks all others. The VOD curve missing-value warning is chosen by
  ''' isVODCurveInvalid rather than by an empty test. The conditions match ContainsEmptyValues one
  ''' for one, so when that returns True at least one branch here assigns msg.
  ''' </summary>
  Public Function getEmptyValuesMessage(explosive As ZaltaLor.Common.Core.Explosive) As String

    Dim msg As String

    If explosive Is Nothing Then Return String.Empty

    msg = String.Empty

    If thermoChemicalEnergy_Validation_Active AndAlso explosive.isThermoChemicalEnergyEmpty Then
      msg = explosive.getThermoChemicalEnergyWarningString()
    End If

    If bulkStrength_Validation_Active AndAlso explosive.isBulkStrengthEmpty Then
      msg = explosive.getBulkStrengthWarningString()
    End If

    If weightStrength_Validation_Active AndAlso explosive.isWeightStrengthEmpty Then
      msg = explosive.getWeightStrengthWarningString
    End If

    If loadedDensity_Validation_Active AndAlso explosive.isLoadedDensityEmpty Then
      msg = explosive.getLoadedDensityWarningString
    End If

    If vODCurveMissingValue_Validation_Active AndAlso explosive.isVODCurveInvalid() Then
      msg = explosive.getVODCurveMissingValueWarningString()
    End If

    If vODCurveEmpty_Validation_Active AndAlso explosive.isVODCurveEmpty Then
      msg = explosive.getVODCurveWarningString()
    End If

    If chargeDiameters_Validation_Active AndAlso explosive.isChargeDiametersEmpty Then
      msg = explosive.getChargeDiametersWarningString()
    End If

    Return msg

  End Function

#End Region


#Region "Check errors"

  ''' <summary>
  ''' Uses the same four conditions as getErrorMessage but returns on the first hit, so it is True
  ''' exactly when that method assigns msg at least once. Empty values never count as invalid here.
  ''' </summary>
  Public Function ContainsInvalidValues(explosive As ZaltaLor.Common.Core.Explosive) As Boolean

    Dim ContainsInvalidProperty As Boolean

    If explosive Is Nothing Then Return False

    ContainsInvalidProperty = thermoChemicalEnergy_Validation_Active AndAlso Not explosive.isThermoChemicalEnergyEmpty AndAlso Not explosive.isThermoChemicalEnergyValid

    If ContainsInvalidProperty Then Return True

    ContainsInvalidProperty = bulkStrength_Validation_Active AndAlso Not explosive.isBulkStrengthEmpty AndAlso Not explosive.isBulkStrengthValid

    If ContainsInvalidProperty Then Return True

    If weightStrength_Validation_Active AndAlso Not explosive.isWeightStrengthEmpty AndAlso Not explosive.isWeightStrengthValid Then Return True

    If loadedDensity_Validation_Active AndAlso Not explosive.isLoadedDensityEmpty AndAlso Not explosive.isLoadedDensityValid Then Return True

    Return False

  End Function

  ''' <summary>
  ''' Mirrors the seven conditions of getEmptyValuesMessage, including the missing-value check
  ''' through isVODCurveInvalid; the last condition is returned directly instead of through an If.
  ''' </summary>
  Public Function ContainsEmptyValues(explosive As ZaltaLor.Common.Core.Explosive) As Boolean

    If explosive Is Nothing Then Return False

    If thermoChemicalEnergy_Validation_Active AndAlso explosive.isThermoChemicalEnergyEmpty Then Return True
    If bulkStrength_Validation_Active AndAlso explosive.isBulkStrengthEmpty Then Return True
    If weightStrength_Validation_Active AndAlso explosive.isWeightStrengthEmpty Then Return True
    If loadedDensity_Validation_Active AndAlso explosive.isLoadedDensityEmpty Then Return True
    If vODCurveMissingValue_Validation_Active AndAlso explosive.isVODCurveInvalid() Then Return True
    If vODCurveEmpty_Validation_Active AndAlso explosive.isVODCurveEmpty Then Return True

    Return chargeDiameters_Validation_Active AndAlso explosive.isChargeDiametersEmpty

  End Function

#End Region

  ''' <summary>
  ''' A null explosive counts as valid. Invalid values fail whatever emptyValueIsValid says, while
  ''' empty values fail only when it is False; for example, an explosive whose only problem is an
  ''' empty bulk strength is valid with True and invalid with False.
  ''' </summary>
  Public Function isValid(explosive As Explosive, emptyValueIsValid As Boolean) As Boolean

    Dim explosiveIsNothing As Boolean

    'Explosive null
    explosiveIsNothing = (explosive Is Nothing)

    If explosiveIsNothing Then Return True

    'Invalid fields
    If ContainsInvalidValues(explosive) Then Return False

    'Empty fields
    If Not emptyValueIsValid AndAlso ContainsEmptyValues(explosive) Then Return False

    Return True

  End Function


#Region "Density"

  ''' <summary>
  ''' Only negative values are errors. Zero and NaN both pass with type None and empty text, since
  ''' NaN &lt; 0 is False.
  ''' </summary>
  Public Shared Function Density_ErrorWhen_Invalid(value As Double) As Common.String.Message

    Dim msg As String

    msg = String.Empty

    If value < 0 Then

      msg = gStr.str_Loaded_density_value

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    Return New Common.String.Message(msg, Common.String.Message.MessageType.None)

  End Function

  ''' <summary>
  ''' The negative test comes first, so negatives get the value text. NaN is not negative, so it
  ''' falls through to isNanOrZero and gets the must text, just like zero. For example, -1 gives Err
  ''' with str_Loaded_density_value, 0 gives Err with str_Loaded_density_must, and 2.5 gives None
  ''' with empty text.
  ''' </summary>
  Public Shared Function Density_ErrorWhen_InvalidOrEmpty(value As Double) As Common.String.Message

    Dim msg As String

    msg = String.Empty

    If value < 0 Then

      msg = gStr.str_Loaded_density_value

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    ElseIf value.isNanOrZero Then

      msg = gStr.str_Loaded_density_must

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    Return New Common.String.Message(msg, Common.String.Message.MessageType.None)

  End Function

#End Region


#Region "Weight_strength"

  ''' <summary>
  ''' Same rule as Density_ErrorWhen_Invalid but with the weight strength text: only negatives are
  ''' errors, and zero or NaN return None.
  ''' </summary>
  Public Shared Function WeightStrength_ErrorWhen_Invalid(value As Double) As Common.String.Message

    Dim msg As String
    Dim invalidValue As Boolean

    msg = String.Empty

    invalidValue = (value < 0)

    If invalidValue Then

      msg = gStr.str_Weight_strength_value

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    Return New Common.String.Message(msg, Common.String.Message.MessageType.None)

  End Function

  ''' <summary>
  ''' Same order as the density check: a negative value gives the value text, then NaN or zero gives
  ''' the must text, and anything else gives None.
  ''' </summary>
  Public Shared Function WeightStrength_ErrorWhen_InvalidOrEmpty(value As Double) As Common.String.Message

    Dim msg As String
    Dim invalidValue As Boolean

    msg = String.Empty

    invalidValue = (value < 0)

    If invalidValue Then

      msg = gStr.str_Weight_strength_value

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    If value.isNanOrZero Then

      msg = gStr.str_Weight_strength_must

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    Return New Common.String.Message(msg, Common.String.Message.MessageType.None)

  End Function

#End Region

#Region "Bulk strength"

  ''' <summary>
  ''' Only negatives are errors; zero and NaN return None with empty text.
  ''' </summary>
  Public Shared Function BulkStrength_ErrorWhen_Invalid(value As Double) As Common.String.Message

    Dim msg As String

    msg = String.Empty

    If value < 0 Then

      msg = gStr.str_Bulk_strength_value

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    Return New Common.String.Message(msg, Common.String.Message.MessageType.None)

  End Function

  Public Shared Function BulkStrength_ErrorWhen_InvalidOrEmpty(value As Double) As Common.String.Message

    Dim msg As String
    Dim isNan As Boolean

    msg = String.Empty

    If value < 0 Then

      msg = gStr.str_Bulk_strength_value

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    ' isNan is also True for zero, since it comes from isNanOrZero, so zero gets the must text
    ' here.
    isNan = value.isNanOrZero

    If isNan Then

      msg = gStr.str_Bulk_strength_must

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    Return New Common.String.Message(msg, Common.String.Message.MessageType.None)

  End Function

#End Region

#Region "ThermoChemicalEnergy"

  ''' <summary>
  ''' Only negatives are errors; zero and NaN return None with empty text.
  ''' </summary>
  Public Shared Function ThermoChemicalEnergy_ErrorWhen_Invalid(value As Double) As Common.String.Message

    Dim msg As String
    Dim invalidValue As Boolean

    msg = String.Empty

    invalidValue = value < 0

    If invalidValue Then

      msg = gStr.str_Thermochemical_energy_value

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    Return New Common.String.Message(msg, Common.String.Message.MessageType.None)

  End Function

  Public Shared Function ThermoChemicalEnergy_ErrorWhen_InvalidOrEmpty(value As Double) As Common.String.Message

    Dim msg As String
    Dim isNan As Boolean

    msg = String.Empty

    If value < 0 Then

      msg = gStr.str_Thermochemical_energy_value

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    ' As in the bulk strength check, isNan is also True for zero, so a zero energy gets the must
    ' text while negatives were already caught above.
    isNan = value.isNanOrZero

    If isNan Then

      msg = gStr.str_Thermochemical_energy_must

      Return New Common.String.Message(msg, Common.String.Message.MessageType.Err)

    End If

    Return New Common.String.Message(msg, Common.String.Message.MessageType.None)

  End Function

#End Region

End Class
End Namespace

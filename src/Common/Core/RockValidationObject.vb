' Decides whether a Rock's measured properties are acceptable and produces the text to show for
' them. Seven write-only flags choose which quantities matter. The instance methods then check
' only the flagged quantities, treating each as empty, present but invalid, or acceptable, using
' the Rock extension checks and the per-quantity message builders. getErrorMessage and isValid
' both call ContainsInvalidValues first and consult ContainsEmptyValues only when nothing is
' invalid, so an invalid value always outranks a missing one. The shared functions at the end each
' test one Double against a range and return a Message typed Err or None, matching the
' EndorsementDelegate signature.
Imports iRing.Aegis.Base
Imports iRing.GlobalResources
Imports ZaltaLor.Extensions

Namespace Common.Core

    ''' <summary>
    ''' Checks one value and returns the message to show for it (MessageType.None when it passes).
    ''' </summary>
    Public Delegate Function EndorsementDelegate(ByVal value As Double) As Common.String.Message
    Partial Public Class RockValidationObject

#Region "Varible Declaration"

        ''' <summary>
        ''' Each flag starts False, so its quantity is ignored by every instance check below until
        ''' the matching property is set to True.
        ''' </summary>
        Private _pWaveRequired As Boolean
        Private _sWaveRequired As Boolean
        Private _DensityRequired As Boolean
        Private _jrcRequired As Boolean
        ''' <summary>
        ''' _qRequired is the flag that gates the RQD checks in every method below.
        ''' </summary>
        Private _qRequired As Boolean
        Private _rmrRequired As Boolean
        Private _staticTensileStrengthRequired As Boolean

#End Region 'Variable Declaration

#Region "Is Required Properties"

        ''' <summary>
        ''' Write-only, so the flag can be set but not read back through this property. The
        ''' inequality test makes a repeated assignment a no-op, which leaves the same state as a
        ''' direct assignment.
        ''' </summary>
        Public WriteOnly Property PWaveRequired() As Boolean
            Set(ByVal value As Boolean)
                If Not _pWaveRequired = value Then
                    _pWaveRequired = value
                End If
            End Set
        End Property

        Public WriteOnly Property SWaveRequired() As Boolean
            Set(ByVal value As Boolean)
                If Not _sWaveRequired = value Then
                    _sWaveRequired = value
                End If
            End Set
        End Property

        Public WriteOnly Property DensityRequired() As Boolean
            Set(ByVal value As Boolean)
                If Not _DensityRequired = value Then
                    _DensityRequired = value
                End If
            End Set
        End Property

        Public WriteOnly Property JRCRequired() As Boolean
            Set(ByVal value As Boolean)
                If Not _jrcRequired = value Then
                    _jrcRequired = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Setting this to True turns on the RQD checks.
        ''' </summary>
        Public WriteOnly Property QRequired() As Boolean
            Set(ByVal value As Boolean)
                If Not _qRequired = value Then
                    _qRequired = value
                End If
            End Set
        End Property

        Public WriteOnly Property RMRRequired() As Boolean
            Set(ByVal value As Boolean)
                If Not _rmrRequired = value Then
                    _rmrRequired = value
                End If
            End Set
        End Property

        Public WriteOnly Property StaticTensileStrengthRequired() As Boolean
            Set(ByVal value As Boolean)
                If Not _staticTensileStrengthRequired = value Then
                    _staticTensileStrengthRequired = value
                End If
            End Set
        End Property

#End Region 'Properties

#Region "Error and Validation Message"

        ''' <summary>
        ''' Chooses at most one kind of text. A null rock gives an empty string. Any flagged value
        ''' that is present but invalid gives the error text from the one-argument overload.
        ''' Otherwise, only when showWarnings is True, missing flagged values give the warning text.
        ''' Example: S-wave flagged and empty, and P-wave invalid but not flagged, makes
        ''' ContainsInvalidValues False, so showWarnings decides between the S-wave warning and an
        ''' empty string.
        ''' </summary>
        Public Function getErrorMessage(ByVal rock As Rock, ByVal showWarnings As Boolean) As String
            Dim message As String
            Dim rockIsNothing As Boolean = rock Is Nothing
            Dim hasInvalidValues As Boolean

            If rockIsNothing Then
                message = String.Empty
            Else
                hasInvalidValues = ContainsInvalidValues(rock)

                ' Errors take priority here: when any value is invalid, empty values are not
                ' reported at all, even with showWarnings set.
                If hasInvalidValues Then
                    message = getErrorMessage(rock)
                Else
                    ' AndAlso short-circuits, so ContainsEmptyValues is not evaluated when
                    ' showWarnings is False.
                    If showWarnings AndAlso ContainsEmptyValues(rock) Then
                        message = getEmptyValuesMessage(rock)
                    Else
                        message = String.Empty
                    End If
                End If
            End If

            Return message
        End Function

        ''' <summary>
        ''' Runs every flagged check in sequence without stopping, and each failing check overwrites
        ''' errorMessage. Only the message of the last failure in this order survives. Example: with
        ''' S-wave and RQD both flagged and both invalid, the RQD text is returned. An empty value
        ''' never counts as invalid here; it is left to the warning path.
        ''' </summary>
        Public Function getErrorMessage(ByVal rock As Rock) As String
            Dim rval As String
            Dim errorMessage As String

            If rock Is Nothing Then
                rval = String.Empty
            Else
                errorMessage = String.Empty

                ' The empty test comes before the validity test, so isSWaveValid is reached only
                ' for a value that is present.
                If _sWaveRequired AndAlso Not isSWaveEmpty(rock) AndAlso Not isSWaveValid(rock) Then
                    errorMessage = getSWaveInvalidString(rock)
                End If

                If _pWaveRequired AndAlso Not isPWaveEmpty(rock) AndAlso Not isPWaveValid(rock) Then
                    errorMessage = getPWaveInvalidString(rock)
                End If

                If _DensityRequired AndAlso Not isDensityEmpty(rock) AndAlso Not isDensityValid(rock) Then
                    errorMessage = getDensityInvalidString(rock)
                End If

                If _staticTensileStrengthRequired AndAlso Not isSTSEmpty(rock) AndAlso Not isSTSValid(rock) Then
                    errorMessage = getSTSInvalidString(rock)
                End If

                If _rmrRequired AndAlso Not isRMREmpty(rock) AndAlso Not isRMRValid(rock) Then
                    errorMessage = getRMRInvalidString(rock)
                End If

                If _jrcRequired AndAlso Not isJRCEmpty(rock) AndAlso Not isJRCValid(rock) Then
                    errorMessage = getJRCInvalidString(rock)
                End If

                ' The RQD check runs last, so its text wins over any earlier failure.
                If _qRequired AndAlso Not isRQDEmpty(rock) AndAlso Not isRQDValid(rock) Then
                    errorMessage = getRQDInvalidString(rock)
                End If
                rval = errorMessage

            End If

            Return rval
        End Function

        ''' <summary>
        ''' Mirrors the error overload for missing values. Each flagged, empty quantity overwrites
        ''' warnings, so the returned text belongs to the last empty one in this order. Here RQD,
        ''' JRC and RMR follow STS, unlike in the error overload. Example: with density and RMR both
        ''' flagged and empty, the RMR warning is returned.
        ''' </summary>
        Public Function getEmptyValuesMessage(ByVal rock As Rock) As String
            Dim rval As String
            Dim warnings As String

            If rock Is Nothing Then
                rval = String.Empty
            Else
                warnings = String.Empty

                ' Only emptiness is tested here, with no validity test, so a present but invalid
                ' value never produces a warning.
                If _sWaveRequired AndAlso RockExtensions.isSWaveEmpty(rock) Then
                    warnings = getSWaveWarningString(rock)
                End If

                If _pWaveRequired AndAlso RockExtensions.isPWaveEmpty(rock) Then
                    warnings = getPWaveWarningString(rock)
                End If

                If _DensityRequired AndAlso RockExtensions.isDensityEmpty(rock) Then
                    warnings = getDensityWarningString(rock)
                End If

                If _staticTensileStrengthRequired AndAlso RockExtensions.isSTSEmpty(rock) Then
                    warnings = getSTSWarningString(rock)
                End If

                If _qRequired AndAlso RockExtensions.isRQDEmpty(rock) Then
                    warnings = getRQDWarningString(rock)
                End If

                If _jrcRequired AndAlso RockExtensions.isJRCEmpty(rock) Then
                    warnings = getJRCWarningString(rock)
                End If

                If _rmrRequired AndAlso RockExtensions.isRMREmpty(rock) Then
                    warnings = getRMRWarningString(rock)
                End If

                rval = warnings
            End If

            Return rval
        End Function

#End Region 'Error and Validation Message

#Region "Validation"

        ''' <summary>
        ''' Returns True at the first flagged quantity that is present and fails its validity test.
        ''' The order of the ElseIf chain changes only which helpers run, not the result. A null
        ''' rock counts as containing nothing invalid.
        ''' </summary>
        Public Function ContainsInvalidValues(ByVal rock As Rock) As Boolean
            Dim rval As Boolean

            If rock Is Nothing Then
                rval = False
            Else
                If _sWaveRequired AndAlso Not isSWaveEmpty(rock) AndAlso Not isSWaveValid(rock) Then
                    rval = True
                ElseIf _pWaveRequired AndAlso Not isPWaveEmpty(rock) AndAlso Not isPWaveValid(rock) Then
                    rval = True
                ElseIf _DensityRequired AndAlso Not isDensityEmpty(rock) AndAlso Not isDensityValid(rock) Then
                    rval = True
                ElseIf _staticTensileStrengthRequired AndAlso Not isSTSEmpty(rock) AndAlso Not isSTSValid(rock) Then
                    rval = True
                ElseIf _rmrRequired AndAlso Not isRMREmpty(rock) AndAlso Not isRMRValid(rock) Then
                    rval = True
                ElseIf _jrcRequired AndAlso Not isJRCEmpty(rock) AndAlso Not isJRCValid(rock) Then
                    rval = True
                ElseIf _qRequired AndAlso Not isRQDEmpty(rock) AndAlso Not isRQDValid(rock) Then
                    rval = True
                Else
                    rval = False
                End If
            End If

            Return rval
        End Function

        ''' <summary>
        ''' Returns True as soon as one flagged quantity is empty. Quantities whose flag is False
        ''' never count, even when empty, so with no flags set this is always False.
        ''' </summary>
        Public Function ContainsEmptyValues(ByVal rock As Rock) As Boolean
            Dim rval As Boolean

            If rock Is Nothing Then
                rval = False
            ElseIf _sWaveRequired AndAlso isSWaveEmpty(rock) Then
                rval = True
            ElseIf _pWaveRequired AndAlso isPWaveEmpty(rock) Then
                rval = True
            ElseIf _DensityRequired AndAlso isDensityEmpty(rock) Then
                rval = True
            ElseIf _staticTensileStrengthRequired AndAlso isSTSEmpty(rock) Then
                rval = True
            ElseIf _qRequired AndAlso isRQDEmpty(rock) Then
                rval = True
            ElseIf _jrcRequired AndAlso isJRCEmpty(rock) Then
                rval = True
            ElseIf _rmrRequired AndAlso isRMREmpty(rock) Then
                rval = True
            Else
                rval = False
            End If

            Return rval
        End Function

        ''' <summary>
        ''' A null rock is reported valid. Otherwise any invalid flagged value makes the rock
        ''' invalid, and missing flagged values do so only when emptyValueIsValid is False. Example:
        ''' one flagged value empty and none invalid gives True with emptyValueIsValid True, and
        ''' False with it False.
        ''' </summary>
        Public Function isValid(ByVal rock As Rock, ByVal emptyValueIsValid As Boolean) As Boolean
            Dim rval As Boolean
            Dim rockIsNothing As Boolean = rock Is Nothing
            Dim hasInvalidValues As Boolean

            If rockIsNothing Then
                rval = True
            Else
                hasInvalidValues = ContainsInvalidValues(rock)

                If hasInvalidValues Then
                    rval = False
                Else
                    ' Evaluated only when no value is invalid, so an empty value can fail the rock
                    ' only through this branch.
                    If Not emptyValueIsValid AndAlso ContainsEmptyValues(rock) Then
                        rval = False
                    Else
                        rval = True
                    End If
                End If
            End If

            Return rval
        End Function

#End Region 'Validation

#Region "Validate methods for each property"

        ''' <summary>
        ''' Range check for RQD on 0 to 100 inclusive, followed by a second rejection through
        ''' isNanOrZero. Every comparison with NaN is False in .NET, so a NaN passes the range test
        ''' and can only be caught by the isNanOrZero branch. Examples: 150 or -5 gives the range
        ''' error, and 50 gives MessageType.None.
        ''' </summary>
        Public Shared Function RQD_General(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String

            errorMessage = String.Empty

            If value > 100.0 OrElse value < 0.0 Then
                errorMessage = GR.Message.Output.RQD_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_one_hundred_
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            ElseIf value.isNanOrZero() Then
                errorMessage = GR.Message.Output.RQD_invalid_input
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
            End If

            Return rval
        End Function

        ''' <summary>
        ''' Checks the upper bound before the lower so each side gets its own message: 120 gives the
        ''' "less or equal to one hundred" text and -1 the "greater and or equal to zero" text.
        ''' There is no isNanOrZero step here, so 0 passes, and a NaN, failing both comparisons,
        ''' passes too.
        ''' </summary>
        Public Shared Function RQD_Specific(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String
            Dim greaterThanOneHundred As Boolean
            Dim lessThanZero As Boolean

            errorMessage = String.Empty
            greaterThanOneHundred = value > 100.0
            If greaterThanOneHundred Then
                errorMessage = GR.Message.Output.RQD_invalid_input_has_to_be_less_or_equal_to_one_hundred
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                lessThanZero = value < 0
                If lessThanZero Then
                    errorMessage = GR.Message.Output.RQD_invalid_input_has_to_be_greater_and_or_equal_to_zero
                    rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)

                Else
                    rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
                End If
            End If

            Return rval
        End Function

        ''' <summary>
        ''' Same shape as RQD_General with the upper bound at 20. Examples: 25 or -3 gives the range
        ''' error, 0 goes on to the isNanOrZero branch, and 12 passes.
        ''' </summary>
        Public Shared Function JRC_General(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String

            errorMessage = String.Empty

            If value > 20.0 OrElse value < 0.0 Then
                errorMessage = GR.Message.Output.JRC_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_twenty_
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            ElseIf value.isNanOrZero() Then
                errorMessage = GR.Message.Output.JRC_invalid_input
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
            End If

            Return rval
        End Function

        ''' <summary>
        ''' Separates the two bounds. Values above 20 get their own text, while the negative case
        ''' reuses the combined zero-to-twenty text. There is no isNanOrZero step, so 0 is accepted.
        ''' </summary>
        Public Shared Function JRC_Specific(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String

            errorMessage = String.Empty

            If value > 20.0 Then
                errorMessage = GR.Message.Output.JRC_invalid_input_has_to_be_less_or_equal_to_twenty
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            ElseIf value < 0.0 Then
                errorMessage = GR.Message.Output.JRC_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_twenty_
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
            End If

            Return rval
        End Function

        ''' <summary>
        ''' RMR counterpart of RQD_General on the 0 to 100 range, with its own resource texts.
        ''' Examples: 101 gives the range error, and 65 passes.
        ''' </summary>
        Public Shared Function RMR_General(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String

            errorMessage = String.Empty

            If value > 100.0 OrElse value < 0.0 Then
                errorMessage = GR.Message.Output.RMR_invalid_input_has_to_be_greater_and_or_equal_to_zero_and_less_or_equal_to_one_hundred_
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            ElseIf value.isNanOrZero() Then
                errorMessage = GR.Message.Output.RMR_invalid_input
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
            End If

            Return rval
        End Function

        ''' <summary>
        ''' Bounds-only RMR check with a separate message for each side. There is no isNanOrZero
        ''' step, so 0 and NaN both return MessageType.None.
        ''' </summary>
        Public Shared Function RMR_Specific(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String

            errorMessage = String.Empty

            If value > 100.0 Then
                errorMessage = GR.Message.Output.RMR_invalid_input_has_to_be_less_or_equal_to_one_hundred
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            ElseIf value < 0.0 Then
                errorMessage = GR.Message.Output.RMR_invalid_input_has_to_be_greater_and_or_equal_to_zero
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
            End If

            Return rval
        End Function


        ''' <summary>
        ''' Density has no upper bound. Negatives get the range text first, and only non-negative
        ''' values reach isNanOrZero. Example: -2.5 gives the range text, and 2.7 passes.
        ''' </summary>
        Public Shared Function Density(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String
            Dim shouldBeGreaterZero As Boolean

            errorMessage = String.Empty

            If value < 0.0 Then
                errorMessage = GR.Message.Output.Density_invalid_input_has_to_be_greater_and_or_equal_to_zero
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                shouldBeGreaterZero = value.isNanOrZero()
                If shouldBeGreaterZero Then
                    errorMessage = GR.Message.Output.Density_invalid_input
                    rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
                Else
                    rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
                End If
            End If

            Return rval
        End Function


        ''' <summary>
        ''' Uses the same two-stage pattern as Density: a negative check, then isNanOrZero. There is
        ''' no upper limit, so any large positive value passes.
        ''' </summary>
        Public Shared Function PWave(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String
            Dim lessThanZero As Boolean

            errorMessage = String.Empty

            lessThanZero = value < 0.0
            If lessThanZero Then
                errorMessage = GR.Message.Output.Pwave_invalid_input_has_to_be_greater_and_or_equal_to_zero
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                If value.isNanOrZero() Then
                    errorMessage = GR.Message.Output.Pwave_invalid_input
                    rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
                Else
                    rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
                End If
            End If

            Return rval
        End Function

        ''' <summary>
        ''' Identical in structure to PWave, differing only in the resource texts it returns.
        ''' </summary>
        Public Shared Function SWave(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message

            Dim errorMessage As String

            errorMessage = String.Empty
            If value < 0.0 Then
                errorMessage = GR.Message.Output.Swave_invalid_input_has_to_be_greater_and_or_equal_to_zero
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            ElseIf value.isNanOrZero Then
                errorMessage = GR.Message.Output.Swave_invalid_input
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
            End If

            Return rval
        End Function


        ''' <summary>
        ''' Builds a validator bound to one P-wave value. The lambda captures pwave, so each
        ''' returned delegate keeps the number it was created with. Any value below that number
        ''' returns Err, reusing the S-wave non-negative text, and any value equal or above returns
        ''' None. Example: created with 3000, it rejects 2500 and accepts 3000. No zero or NaN test
        ''' is made, and a NaN compares False and so passes.
        ''' </summary>
        Public Shared Function CreateSWaveErrorDelegate(ByVal pwave As Double) As EndorsementDelegate
            Dim function1 = Function(value As Double) As Common.String.Message
                                Dim rval As Common.String.Message
                                Dim errorMessage As String

                                errorMessage = String.Empty
                                If value < pwave Then
                                    errorMessage = GR.Message.Output.Swave_invalid_input_has_to_be_greater_and_or_equal_to_zero
                                    rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
                                Else
                                    rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
                                End If

                                Return rval
                            End Function

            ' CType gives the lambda the EndorsementDelegate type that the return signature
            ' requires.
            Return CType(function1, EndorsementDelegate)
        End Function

        ''' <summary>
        ''' Rejects only negatives, so 0 and NaN are accepted here. STS_Valid is the stricter form.
        ''' </summary>
        Public Shared Function StaticTensileStrength(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String

            errorMessage = String.Empty

            If value < 0.0 Then
                errorMessage = GR.Message.Output.STS_invalid_input_has_to_be_equal_or_larger_than_zero
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
            End If

            Return rval
        End Function

        ''' <summary>
        ''' Stricter static tensile strength check. After the negative test, a value flagged by
        ''' isNanOrZero is also rejected, and both branches return the same resource text. Example:
        ''' -1 is rejected by the first branch, 0 reaches the second, and 4.5 passes.
        ''' </summary>
        Public Shared Function STS_Valid(ByVal value As Double) As Common.String.Message
            Dim rval As Common.String.Message
            Dim errorMessage As String

            errorMessage = String.Empty

            If value < 0.0 Then
                errorMessage = GR.Message.Output.STS_invalid_input_has_to_be_equal_or_larger_than_zero
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            ElseIf value.isNanOrZero Then
                errorMessage = GR.Message.Output.STS_invalid_input_has_to_be_equal_or_larger_than_zero
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.Err)
            Else
                rval = New Common.String.Message(errorMessage, Common.String.Message.MessageType.None)
            End If

            Return rval
        End Function

#End Region 'Validation methods for each property

    End Class

End Namespace

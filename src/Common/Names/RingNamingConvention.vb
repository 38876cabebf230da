' Builds sequential ring names from a running index plus a prefix and suffix. Bracketed keywords
' in the prefix or suffix are replaced by a rounded x or y coordinate of a reference point.
' GetNextName formats the current index, advances it, and resolves keywords through
' ResolveKeyword, which calls ProcessKeywordParameters once per match. If resolution changed
' either part, the index is left out of the name. GetUniqueNextName repeats GetNextName until it
' gets a name not already in use, so the inherited index state moves forward on every attempt.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Imports iRing.Aegis.Base
Imports iRing.GlobalResources
Imports q

Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Names
Public Class RingNamingConvention
    Inherits SequentialNamingConvention

    Dim _containsKeywords As Boolean

    Public ReadOnly Property ContainsKeywords As Boolean
        Get
            Return _containsKeywords
        End Get
    End Property


    ''' <summary>
    ''' The index is formatted as digits or letters, the prefix and suffix are resolved against the
    ''' point, and the three are joined through the gbx(3216) format. A prefix or suffix that
    ''' contained a keyword replaces the index rather than accompanying it.
    ''' </summary>
    Public Function GetNextName(ring_reference_point As Point3) As String

        Dim indexName As String
        Dim indexFormat As String
        Dim prefix As String
        Dim suffix As String
        Dim isNeedReverse As Boolean

        ' When padding is off the format is empty, so ToString gives the plain numeric form.
        indexFormat = If(Me.ShowLeadingZeroes, String.Format(gbx(3184), Me.DigitsToPadTo), String.Empty)

        indexName = Me._CurrentIndex.ToString(indexFormat)

        ' The alphabetic form replaces the numeric string built just above.
        If Not Me.IsNumeric Then
            indexName = GetAlphaName(Me._CurrentIndex, False)
        End If

        ' The index advances before keywords are checked, so it is consumed even when it is left
        ' out of the name.
        Me._CurrentIndex += Increment

        prefix = ResolveKeyword(Me.Prefix, ring_reference_point)
        suffix = ResolveKeyword(Me.Suffix, ring_reference_point)

        isNeedReverse = False

        ' The comparison ignores case. A prefix without keywords comes back identical and keeps
        ' the index in the name.
        If String.Compare(prefix, Me.Prefix, True) <> 0 Then

            isNeedReverse = True

        End If

        If String.Compare(suffix, Me.Suffix, True) <> 0 Then

            isNeedReverse = True

        End If

        If isNeedReverse Then

            ' This change persists on the convention and affects every later call.
            Me.UseReverseOrder = False

        End If

        Return String.Format(gbx(3216), prefix, If(isNeedReverse, String.Empty, indexName), suffix)

    End Function

    ''' <summary>
    ''' A null or empty existingNames returns the first candidate unchanged. Each retry advances the
    ''' index by Increment, and Contains enumerates existingNames again on every pass.
    ''' </summary>
    Public Function GetUniqueNextName(ring_reference_point As Point3, existingNames As IEnumerable(Of String)) As String

        Dim nextName As String = Me.GetNextName(ring_reference_point)

        If existingNames Is Nothing OrElse Not existingNames.Any Then

            Return nextName

        End If

        While existingNames.Contains(nextName)

            nextName = Me.GetNextName(ring_reference_point)

        End While

        Return nextName

    End Function

    'Give the option to accept some keyword construct
    ''' <summary>
    ''' Valid construct  _
    ''' [y, <rounding integer>, <resolution>]  _
    ''' [x, <rounding integer>, <resolution>]  _
    ''' </summary>
    ''' <param name="input"></param>
    ''' <param name="ring_reference_point"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ResolveKeyword(input As String, ring_reference_point As Point3) As String

        ' Null or empty input, or a missing reference point, returns the input with no keywords
        ' resolved.
        If Not String.IsNullOrEmpty(input) Then

            If ring_reference_point Is Nothing Then

                Return input

            End If

            ' This is the same pattern CheckInput uses, and the Regex is rebuilt on every call.
            Dim pattern As String = gbx(3220)

            Dim regEx As New Regex(pattern, RegexOptions.None)

            Dim result = input

            ' Each match is handled on its own. The group named by gbx(4920) is split on commas:
            ' the first part selects the axis, the second becomes the resolution parameter and the
            ' third the rounding step. Missing parts are passed as empty strings.
            result = regEx.Replace(input, Function(m As Match) As String

                                              Dim returnValue As String
                                              Dim delimited As String
                                              Dim parsedParameters As String()
                                              Dim functionName As String

                                              delimited = m.Groups(gbx(4920)).ToString

                                              parsedParameters = delimited.Split(","c)

                                              functionName = parsedParameters(0).Trim

                                              If String.Compare(functionName, gbx(4924), True) = 0 Then

                                                  returnValue = ProcessKeywordParameters(ring_reference_point.y,
                                                                                         If(parsedParameters.Count >= 2, parsedParameters(1).Trim, String.Empty),
                                                                                         If(parsedParameters.Count >= 3, parsedParameters(2).Trim, String.Empty))

                                              ElseIf String.Compare(functionName, gbx(4928), True) = 0 Then

                                                  returnValue = ProcessKeywordParameters(ring_reference_point.x,
                                                                                         If(parsedParameters.Count >= 2, parsedParameters(1).Trim, String.Empty),
                                                                                         If(parsedParameters.Count >= 3, parsedParameters(2).Trim, String.Empty))

                                              Else

                                                  ' An unrecognised function name leaves the matched
                                                  ' text in the output unchanged.
                                                  returnValue = m.Value

                                              End If

                                              Return returnValue

                                          End Function)

            Return result

        End If

        Return input

    End Function

    ''' <summary>
    ''' The kept integer digits plus the processed fraction are formatted through gbx(2040). For
    ''' example, 1234.567 with resolution "2" and no step gives 34 + 0.567 = 34.567.
    ''' </summary>
    Private Function ProcessKeywordParameters(number As Double, roundingResolutionParameter As String, roundToParameter As String) As String

        Dim processedNumber As Double
        Dim rndResolutionParameter As Integer
        Dim roundTo As Double
        Dim fractionalPart As Double

        If String.IsNullOrEmpty(roundingResolutionParameter) Then

            ' With no resolution given, the whole integer part is kept.
            processedNumber = System.Math.Truncate(number)

        Else

            If Integer.TryParse(roundingResolutionParameter, rndResolutionParameter) Then

                ' Keeps the last N integer digits: 1234 Mod 10^2 = 34. A negative value keeps its
                ' sign, so -1234 gives -34.
                processedNumber = System.Math.Truncate(number) Mod System.Math.Pow(10, rndResolutionParameter)

            Else

                ' A resolution that is not an integer replaces the keyword with the gbx(3224)
                ' text, and no fraction is added.
                Return gbx(3224)

            End If

        End If

        ' Mod binds tighter than subtraction, so this is the fractional part minus its residue
        ' below 1e-10. For 1234.567 that is about 0.567; negative numbers give a negative
        ' fraction.
        fractionalPart = number Mod 1 - number Mod 1 Mod System.Math.Pow(10, -10)

        If Not String.IsNullOrEmpty(roundToParameter) Then

            ' An unparseable step falls back to 0.5.
            If Not Double.TryParse(roundToParameter, roundTo) Then

                roundTo = 0.5

            End If

            Dim rndNearest As Rounding = New Rounding(Rounding.RoundingOptions.RoundNearest, roundTo)

            ' Only the fractional part is rounded; the result is then added to the integer digits
            ' kept above.
            processedNumber += rndNearest.Round(fractionalPart)

        Else

            ' Without a step the full fraction is added back, as in 34 + 0.567.
            processedNumber += fractionalPart

        End If

        Return String.Format(gbx(2040), processedNumber)

    End Function

    ''' <summary>
    ''' Returns True only when the keyword pattern matches somewhere in input; null or empty input
    ''' gives False.
    ''' </summary>
    Private Function CheckInput(input As String) As Boolean

        Dim c As Boolean

        If Not String.IsNullOrEmpty(input) Then

            Dim pattern As String = gbx(3220)

            Dim regEx As New Regex(pattern, RegexOptions.None)

            Dim matchResult As Match = regEx.Match(input)

            c = matchResult.Success

        End If

        Return c

    End Function

End Class

End Namespace

' Reports the number formatting settings of cultures. Three shared properties read separators and
' the negative sign from the calling thread's current culture. ListCultureInformation renders a
' given CultureInfo as one multi-line text: its names, its date and time separators, and its
' number, currency and percent formats. The class keeps no state and cannot be instantiated, so
' every member is called through the class name.
Imports System.Globalization
Imports System.Threading
Imports System.Text


Namespace Common

    ''' <summary>
    ''' Helper functions for dealing with different cultures.
    ''' </summary>
    Public NotInheritable Class CultureHelper

#Region "Private Constructors"

        ''' <summary>
        ''' This private constructor is the only one, so no instance can be created outside the
        ''' class.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' The value is read fresh on every access from the thread's CurrentCulture, so a culture
        ''' change on that thread shows at the next read, and other threads may see different
        ''' values.
        ''' </summary>
        Public Shared ReadOnly Property NumberDecimalSeparator As String

            Get
                Return Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
            End Get

        End Property

        Public Shared ReadOnly Property NumberGroupSeparator As String

            Get
                Return Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator
            End Get

        End Property

        Public Shared ReadOnly Property NegativeSign As String

            Get
                Return Thread.CurrentThread.CurrentCulture.NumberFormat.NegativeSign
            End Get

        End Property

#End Region

#Region "Public Shared Methods"

        ''' <summary>
        '''     Returns everything you've ever wanted to know about a specific culture.
        ''' </summary>
        ''' <param name="target_culture">The target culture.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function ListCultureInformation(target_culture As CultureInfo) As String
            Dim info As String
            Dim result As StringBuilder
            Dim ni As NumberFormatInfo
            Dim part_length As String

            result = New StringBuilder()

            ' Each entry is appended and then closed with AppendLine, giving one "label: value"
            ' entry per line; a Nothing target_culture fails with a NullReferenceException at the
            ' first property read, before anything is returned.
            With result
                .AppendFormat("Culture Name: {0};", target_culture.Name).AppendLine()
                .AppendFormat("Native Name: {0};", target_culture.NativeName).AppendLine()
                .AppendFormat("Display Name: {0};", target_culture.DisplayName).AppendLine()
                .AppendFormat("English Name: {0};", target_culture.EnglishName).AppendLine()
                .AppendFormat("Language iso 3 lang: {0};", target_culture.ThreeLetterISOLanguageName).AppendLine()

                .AppendFormat("Language iso: {0};", target_culture.TwoLetterISOLanguageName).AppendLine()
                .AppendLine()
                ' Only the date and time separators of DateTimeFormat are listed; no patterns or
                ' calendar details are included.
                .AppendLine("DateTime Formatting:")
                .AppendFormat("	Date separator: {0};", target_culture.DateTimeFormat.DateSeparator).AppendLine()
                .AppendFormat("	Time separator: {0};", target_culture.DateTimeFormat.TimeSeparator).AppendLine()

                .AppendLine()
                .AppendLine("Number Formatting:")

                ' The NumberFormat object is fetched once and reused for all of the number,
                ' currency and percent lines below.
                ni = target_culture.NumberFormat

                .AppendFormat("	CurrencyZero    : {0}", _
                               ni.CurrencyDecimalDigits.ToString()).AppendLine()
                .AppendFormat("	CurrencyDecSep  : {0}", _
                               ni.CurrencyDecimalSeparator).AppendLine()
                .AppendFormat("	CurrencyGrpSep  : {0}", _
                               ni.CurrencyGroupSeparator).AppendLine()
                ' Group sizes are an integer array converted to strings and comma-joined, so an
                ' array {3, 2} prints as "(3, 2)".
                part_length = String.Join(", ", _
                                          ni.CurrencyGroupSizes.Select(Function(p) p.ToString()).ToArray())
                .AppendFormat("	CurrencyGrpSize : ({0})", part_length).AppendLine()
                .AppendFormat("	CurrencyNegPat  : {0}", _
                               ni.CurrencyNegativePattern).AppendLine()
                .AppendFormat("	CurrencyPosPat  : {0}", _
                               ni.CurrencyPositivePattern).AppendLine()
                .AppendFormat("	CurrencySymbol  : {0}", _
                               ni.CurrencySymbol).AppendLine()

                .AppendLine("")
                .AppendLine("    Other national digits:")

                ' NativeDigits holds ten digit strings, zero to nine, joined here by single
                ' spaces.
                .AppendFormat("    Other: {0}", String.Join(" ", ni.NativeDigits)).AppendLine()

                .AppendFormat("	NegativeSign    : {0}", _
                    ni.NegativeSign).AppendLine()
                .AppendFormat("	PositiveSign    : {0}", _
                    ni.PositiveSign).AppendLine()

                .AppendFormat("	Negative        : {0}", ni.NumberDecimalDigits).AppendLine()
                .AppendFormat("	CurrencyDecSep  : {0}", _
                               ni.NumberDecimalSeparator).AppendLine()
                .AppendFormat("	NumberGrpSep    : {0}", _
                               ni.NumberGroupSeparator).AppendLine()
                ' part_length is reused for each group-size list, so it is overwritten before each
                ' use.
                part_length = String.Join(", ", ni.NumberGroupSizes.Select(Function(p) p.ToString()).ToArray())
                .AppendFormat("	GroupSizes      : ({0})", part_length).AppendLine()
                .AppendFormat("	CurrencyNegPat  : {0}", ni.NumberNegativePattern).AppendLine()

                .AppendLine("")
                .AppendLine("Percent Formatting:")
                ' The percent settings come from the same NumberFormatInfo as the number settings
                ' above.
                .AppendFormat("	Negative        : {0}", ni.PercentDecimalDigits).AppendLine()
                .AppendFormat("	PercentDecSep   : {0}", ni.PercentDecimalSeparator).AppendLine()
                part_length = String.Join(", ", ni.PercentGroupSizes.Select(Function(p) p.ToString()).ToArray())
                .AppendFormat("	GroupSizes      : ({0})", part_length).AppendLine()
                .AppendFormat("	CurrencyNegPat  : {0}", ni.PercentNegativePattern).AppendLine()
                .AppendFormat("	Percent         : {0}", ni.PercentPositivePattern).AppendLine()
                .AppendFormat("	Percent         : {0}", ni.PercentSymbol).AppendLine()

                .AppendLine("")
                ' The infinity and NaN symbols close the report, so the returned string ends with
                ' a line break.
                .AppendFormat("	PosInfinity     : {0}", ni.PositiveInfinitySymbol).AppendLine()
                .AppendFormat("	NegInfinity     : {0}", ni.NegativeInfinitySymbol).AppendLine()
                .AppendFormat("	NaNSymbol       : {0}", ni.NaNSymbol).AppendLine()
            End With

            ' The builder's text is returned whole; nothing is cached between calls, so each call
            ' rebuilds the report.
            info = result.ToString()

            Return info
        End Function

#End Region

    End Class

End Namespace

' Converts and compares System.Drawing colours: RGB to HSV and back, blending two colours in HSV
' space, inverting a colour, and parsing a "#" hex string into a colour. LinearColorInterpolation
' passes both inputs through ColorToHSV, mixes the three components and hands the result to
' ColorFromHSV. The two converters must therefore agree on ranges: hue in degrees, saturation and
' value in [0,1]. Equality is judged by packed ARGB value rather than by the Color structure's own
' comparison.
Imports System.Text.RegularExpressions

Namespace Common.Colors
    Public NotInheritable Class ColorHelper
        Private Sub New()

        End Sub
        ''' <summary>
        ''' 线性颜色插值
        ''' </summary>
        ''' <param name="x">[0,1]内间距大的权重低，间距小的权重高</param>
        ''' <param name="start_color">起始颜色</param>
        ''' <param name="end_color">终止颜色</param>
        ''' <returns>插值好的颜色</returns>
        Public Shared Function LinearColorInterpolation(x As Double, start_color As Color, end_color As Color) As Color
            Dim result As Color
            Dim c1 As Tuple(Of Double, Double, Double)
            Dim c2 As Tuple(Of Double, Double, Double)
            Dim h As Double
            Dim s As Double
            Dim v As Double
            c1 = ColorToHSV(start_color)
            c2 = ColorToHSV(end_color)
            ' x weights the start colour, so x=1 returns start_color and x=0 returns end_color.
            ' Hue is mixed as a plain number with no wrap at 360, so hues 350 and 10 at x=0.5 give
            ' 180.
            h = x * c1.Item1 + (1 - x) * c2.Item1
            s = x * c1.Item2 + (1 - x) * c2.Item2
            v = x * c1.Item3 + (1 - x) * c2.Item3
            result = ColorFromHSV(h, s, v)
            Return result
        End Function
        ''' <summary>
        ''' Convert a color to HSV values. H in [0,360), SV in [0,1]
        ''' </summary>
        ''' <returns>There H is 0 when S is 0 as specified</returns>
        Public Shared Function ColorToHSV(ByVal color As Color) As Tuple(Of Double, Double, Double)
            ' Value and saturation come from the largest and smallest channel bytes, and hue comes
            ' from Color.GetHue, which gives 0 for greys. Example (255,128,0): max 255 and min 0,
            ' so S=1, V=1 and hue 30.
            Dim max As Integer = System.Math.Max(color.R, System.Math.Max(color.G, color.B))
            Dim min As Integer = System.Math.Min(color.R, System.Math.Min(color.G, color.B))
            Dim hue As Double = color.GetHue()
            ' Black has max 0, so it gets saturation 0 instead of a division by zero.
            Dim saturation As Double = If(max = 0, 0.0, 1.0 - 1.0 * min / max)
            Dim value As Double = max / 255.0
            Return New Tuple(Of Double, Double, Double)(hue, saturation, value)
        End Function

        ''' <summary>
        ''' Create color from HSV values. H: [0,360), SV: [0,1]
        ''' </summary>
        Public Shared Function ColorFromHSV(ByVal hue As Double, ByVal saturation As Double, ByVal value As Double) As Color
            Dim result As Color
            ' hi picks one of six 60-degree sectors and f is the position inside that sector. A
            ' hue of 360 wraps to sector 0, and a negative hue gives a negative hi that falls to
            ' the final Else.
            Dim hi As Integer = Convert.ToInt32(System.Math.Floor(hue / 60.0)) Mod 6
            Dim f As Double = hue / 60.0 - System.Math.Floor(hue / 60.0)

            value = value * 255.0
            ' Convert.ToInt32 rounds halves to even, and alpha is always 255. Example hue 30, S 1,
            ' V 1: hi 0, f 0.5, value 255, so v is 255, p is 0 and t is 127.5 rounded to 128,
            ' giving (255,128,0).
            Dim v As Integer = Convert.ToInt32(value)
            Dim p As Integer = Convert.ToInt32(value * (1 - saturation))
            Dim q As Integer = Convert.ToInt32(value * (1 - f * saturation))
            Dim t As Integer = Convert.ToInt32(value * (1 - (1 - f) * saturation))
            If hi = 0 Then
                result = Color.FromArgb(255, v, t, p)
            ElseIf hi = 1 Then
                result = Color.FromArgb(255, q, v, p)
            ElseIf hi = 2 Then
                result = Color.FromArgb(255, p, v, t)
            ElseIf hi = 3 Then
                result = Color.FromArgb(255, p, q, v)
            ElseIf hi = 4 Then
                result = Color.FromArgb(255, t, p, v)
            Else
                result = Color.FromArgb(255, v, p, q)
            End If
            Return result
        End Function
        ''' <summary>
        ''' 反色
        ''' </summary>
        Public Shared Function FindOppositeColor(value As Color) As Color
            Dim result As Color
            Dim flag As Boolean
            ' Black and white are matched by ARGB value and answered with the named Color.White
            ' and Color.Black. Callers that compare against those named colours therefore get a
            ' match.
            Dim flag2 As Boolean = value.ToArgb() = Color.Black.ToArgb()
            If flag2 Then
                result = Color.White
            Else
                flag = (value.ToArgb() = Color.White.ToArgb())
                If flag Then
                    result = Color.Black
                Else
                    ' Red, green and blue are inverted; alpha is kept.
                    Dim num As Integer = value.ToArgb() Xor &HFFFFFF
                    result = Color.FromArgb(num)
                End If
            End If
            Return result
        End Function
        Public Shared Function ColourFromData(ByVal colorString As String) As Color?
            Dim searchItem As String = colorString
            If String.IsNullOrEmpty(searchItem) Then
            Else
                ' Only strings starting with "#" are parsed. Null, empty or any other input
                ' returns Nothing, an empty Color?.
                If searchItem.StartsWith("#", StringComparison.OrdinalIgnoreCase) Then
                    Dim regex As New Regex("([0-9A-F]+)", RegexOptions.IgnoreCase)
                    Dim match As Match = regex.Match(searchItem)

                    If match.Success Then
                        ' The first run of hex digits replaces colorString and is first tried as a
                        ' KnownColor name, compared without regard to case.
                        colorString = match.Groups(1).Value
                        Dim knownColors As String() = [Enum].GetNames(GetType(KnownColor))
                        Dim predicate As Func(Of String, Boolean) = Function(c) String.Compare(c, colorString, StringComparison.OrdinalIgnoreCase) = 0
                        Dim colorName As String = knownColors.FirstOrDefault(predicate)
                        If Not String.IsNullOrEmpty(colorName) Then
                            Return Color.FromName(colorName)
                        End If

                        ' now try to create new color based on the string
                        regex = New Regex("([0-9A-F]{2})([0-9A-F]{2})([0-9A-F]{2})([0-9A-F]{2})?", RegexOptions.IgnoreCase)
                        Dim m As Match = regex.Match(colorString)
                        If m.Success Then
                            ' Eight digits lead with alpha; six are the red, green and blue of an opaque colour.
                            Dim offset As Integer = If(m.Groups(4).Success, 1, 0)
                            Dim a As Integer = If(m.Groups(4).Success, Convert.ToInt32(m.Groups(1).Value, 16), 255)
                            Dim r As Integer = Convert.ToInt32(m.Groups(1 + offset).Value, 16)
                            Dim g As Integer = Convert.ToInt32(m.Groups(2 + offset).Value, 16)
                            Dim b As Integer = Convert.ToInt32(m.Groups(3 + offset).Value, 16)
                            If a <= 255 AndAlso r <= 255 AndAlso g <= 255 AndAlso b <= 255 Then
                                Return Color.FromArgb(a, r, g, b)
                            End If
                        End If
                    End If
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' 颜色相等不能用==，用本函数替代
        ''' </summary>
        Public Shared Function Equals(a As Color, b As Color) As Boolean
            ' Comparing packed ARGB makes Color.Red equal to Color.FromArgb(255,255,0,0), which
            ' the Color = operator treats as different because one of them is named.
            Return a.ToArgb() = b.ToArgb()
        End Function

    End Class
End Namespace

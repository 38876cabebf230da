' Serves as a base for palettes that map integer indices to colours held in _ColorMap, which
' subclasses fill. GetColor returns Color.Empty for an unknown index. GetNearestIndex scans every
' entry for the key whose colour lies closest in RGB space.
Namespace Common.Colors
    Public MustInherit Class ColorPaletteMap
        Protected _ColorMap As Dictionary(Of Integer, Color)
        Public Overridable Function GetColor(ByVal index As Integer) As Color
            Dim result As Color
            Dim flag As Boolean = False
            flag = Me._ColorMap.ContainsKey(index)
            If flag Then
                result = Me._ColorMap(index)
            Else
                result = Color.Empty
            End If

            Return result
        End Function

        Public Overridable Function GetNearestIndex(ByVal target_color As Color) As Integer
            Dim result As Integer
            Dim num As Double = CDbl(target_color.R)
            Dim num2 As Double = CDbl(target_color.G)
            Dim num3 As Double = CDbl(target_color.B)

            ' 500 exceeds the largest possible RGB distance, about 441.7 from black to white, so
            ' any non-empty map yields a key; an empty map returns -1.
            Dim num4 As Double = 500.0
            Dim color_key As Integer = -1
            For Each pair As KeyValuePair(Of Integer, Color) In Me._ColorMap
                Dim itemColor As Color = pair.Value
                ' Distance is straight-line over red, green and blue, with alpha ignored; target
                ' (10,20,30) and entry (13,24,30) give sqrt(9+16+0)=5. An exact match returns at
                ' once. On ties the first entry in enumeration order is kept because the test is
                ' strict.
                Dim num6 As Double = System.Math.Pow(CDbl(itemColor.R) - num, 2.0)
                Dim num7 As Double = System.Math.Pow(CDbl(itemColor.G) - num2, 2.0)
                Dim num8 As Double = System.Math.Pow(CDbl(itemColor.B) - num3, 2.0)
                Dim num5 As Double = System.Math.Sqrt(num6 + num8 + num7)
                Dim flag3 As Boolean = num5 = 0

                If flag3 Then
                    result = pair.Key
                    Return result
                Else
                    If num5 < num4 Then
                        num4 = num5
                        color_key = pair.Key
                    End If
                End If
            Next
            result = color_key
            Return result
        End Function
    End Class
End Namespace

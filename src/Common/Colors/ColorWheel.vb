' Hands out colours from a fixed eight-colour palette, starting again at the first after the last.
' Each instance keeps its own counter for GetNextNonStaticColor. GetNextColor instead uses one
' lazily created shared instance and one shared counter for all callers.
Namespace Common.Colors
    Public Class ColorWheel
        Private _palette As Color()
        Private _nonStaticCounter As Integer

        ''' <summary>
        ''' A short fixed palette of distinct colours.
        ''' </summary>
        Public Sub New()
            Me._palette = New Color() {Color.Red, Color.Blue, Color.Green, Color.Orange, Color.Purple, Color.Cyan, Color.Magenta, Color.Yellow}
        End Sub

        Public Function GetColor(ByVal index As Integer) As Color
            ' Mod wraps the index, so index 8 returns Red again; the index must not be negative.
            Return Me._palette(index Mod Me._palette.Length)
        End Function


        Public Function GetNextNonStaticColor() As Color
            Dim result As Color
            Dim color As Color = GetColor(Me._nonStaticCounter)
            Me._nonStaticCounter += 1
            result = color
            Return result
        End Function
        ''' <summary>
        ''' Shared by every caller of GetNextColor and independent of any instance's
        ''' _nonStaticCounter.
        ''' </summary>
        Private Shared _nextColor As Integer = 0

        Private Shared s_instance As ColorWheel

        Public Shared Function GetNextColor() As Color
            Dim result As Color
            If s_instance Is Nothing Then
                s_instance = New ColorWheel()
            End If

            Dim color As Color = s_instance.GetColor(_nextColor)

            _nextColor += 1

            result = color

            Return result
        End Function
    End Class
End Namespace

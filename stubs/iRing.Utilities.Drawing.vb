' Stands in for the maker's iRing.Utilities.Colors and iRing.Utilities.Fonts (outside code that
' cannot be had): value comparison of colours and fonts.
Namespace Global.iRing.Utilities.Colors

    Public NotInheritable Class ColorUtilities
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Compares the ARGB values only, so a named colour equals the same colour built from
        ''' its components.
        ''' </summary>
        Public Overloads Shared Function Equals(color1 As Color, color2 As Color) As Boolean
            Return color1.ToArgb() = color2.ToArgb()
        End Function
    End Class

End Namespace

Namespace Global.iRing.Utilities.Fonts

    Public NotInheritable Class FontUtilities
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Two fonts are equal when both are Nothing or they share name, size, unit and style.
        ''' </summary>
        Public Overloads Shared Function Equals(font1 As Font, font2 As Font) As Boolean
            If font1 Is Nothing OrElse font2 Is Nothing Then Return font1 Is font2
            Return font1.Name = font2.Name AndAlso font1.Size = font2.Size AndAlso font1.Unit = font2.Unit AndAlso font1.Style = font2.Style
        End Function
    End Class

End Namespace

' Stands in for the maker's resource library iRing.GlobalResources (outside code that cannot be
' had): the texts and art the project takes from it. The art is a blank placeholder.
Namespace Global.iRing.GlobalResources.Properties

    Public NotInheritable Class Resources
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property triangle_rounded_outline As Byte()
            Get
                Return System.Text.Encoding.UTF8.GetBytes("<svg xmlns=""http://www.w3.org/2000/svg"" width=""24"" height=""24"" viewBox=""0 0 24 24""></svg>")
            End Get
        End Property
    End Class

End Namespace

Namespace Global.iRing.GlobalResources.Localizable

    Public NotInheritable Class Common
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property str_Kilograms As String = "Kilograms"
        Public Shared ReadOnly Property str_Pounds As String = "Pounds"
        Public Shared ReadOnly Property str_Grams As String = "Grams"
        Public Shared ReadOnly Property str_Grains As String = "Grains"
        Public Shared ReadOnly Property str_Tons As String = "Tons"
        Public Shared ReadOnly Property str_Tonnes As String = "Tonnes"
    End Class

End Namespace

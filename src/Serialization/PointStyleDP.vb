' Converts a PointStyle to and from a package holding its scale, color, SVG markup and nested text
' style. The text style is converted through TextStyleDP in both directions. The style's XmlData
' is carried under the name SvgImage. Loading creates an empty PointStyle and then sets its
' values.
Imports System.ComponentModel
Imports ZaltaLor.Common.ObjectStyles


Namespace Serialization
    <LicenseProvider(GetType(enc))>
    Public Class PointStyleDP

        Shared Sub New()
            LicenseManager.Validate(GetType(PointStyleDP))
        End Sub

        Public Property Scale As Double
        Public Property SvgImage As String
        Public Property Color As Color
        Public Property TextStyle As TextStyleDP

        Public Shared Function GetDataPackage(ps As PointStyle) As PointStyleDP
            Dim answer As PointStyleDP = New PointStyleDP

            ' The nested text style is packaged by its own type rather than copied field by field.
            answer.TextStyle = TextStyleDP.GetDataPackage(ps.TextStyle)
            With answer
                .Color = ps.Color
                .Scale = ps.Scale
                ' XmlData is stored under SvgImage, and LoadFromDataPackage writes it back to
                ' XmlData.
                .SvgImage = ps.XmlData
            End With

            Return answer
        End Function

        Public Shared Function LoadFromDataPackage(dataPackage As PointStyleDP) As PointStyle
            Dim answer As PointStyle

            ' A missing package gives Nothing rather than a default style.
            If dataPackage Is Nothing Then Return Nothing
            answer = New PointStyle

            With answer
                .Color = dataPackage.Color
                .Scale = dataPackage.Scale
            End With
            ' The text style is loaded after color and scale are set. A missing nested package is
            ' handled by TextStyleDP itself.
            answer.TextStyle = TextStyleDP.LoadFromDataPackage(dataPackage.TextStyle)
            ' SvgImage may be Nothing, and String.Copy throws on Nothing, so it is copied only when
            ' present. The copy gives the style its own string instance, not the package's.
            If dataPackage.SvgImage IsNot Nothing Then answer.XmlData = String.Copy(dataPackage.SvgImage)

            Return answer
        End Function

        Public Shared Function GetAcceptableTypeNames() As String()
            Return New String() {
                NameOf(PointStyleDP)
                }
        End Function
    End Class
End Namespace

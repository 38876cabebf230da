' Converts line, text, polygon and text label styles into flat data transfer packages and back
' again. PolygonStyleDP nests a FillStyleDP, a LineStyle2DP and a TextLabelDP, and TextLabelDP
' nests a TextStyleDP, so converting a polygon style walks down through the nested classes. Each
' GetDataPackage reads its argument's members directly and needs a non-null style. Each
' LoadFromDataPackage turns Nothing into Nothing. Each class validates its license in a shared
' constructor before it can first be used.
Imports ZaltaLor.Common.ObjectStyles
Imports ZaltaLor.Common.String
Imports ZaltaLor.Common
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Namespace Serialization

    ''' <summary>Line style data transfer object</summary>
    <LicenseProvider(GetType(LR))>
    Public Class LineStyle2DP

        ''' <summary>
        ''' Line Color
        ''' </summary>
        Public Property Color As Color

        ''' <summary>
        ''' Line Thickness
        ''' </summary>
        Public Property Thickness As Single

        ''' <summary>
        ''' Passed to the LineStyle2 constructor as its third argument, after Color and Thickness.
        ''' </summary>
        Public Property DashStyle As DashStyle

        ''' <summary>Get data transfer object from a LineStyle2</summary>
        Public Shared Function GetDataPackage(ls As LineStyle2) As LineStyle2DP
            ' The three values are copied one by one; ls must not be Nothing, or reading ls.Color
            ' throws.
            Dim dp As New LineStyle2DP
            dp.Color = ls.Color
            dp.Thickness = ls.Thickness
            dp.DashStyle = ls.DashStyle
            Return dp
        End Function

        ''' <summary>Load a LineStyle2 from a data transfer object</summary>
        Public Shared Function LoadFromDataPackage(dataPackage As LineStyle2DP) As LineStyle2
            Dim ls As LineStyle2
            ' A missing package yields a missing style, so an unset line style stays unset on
            ' load.
            If dataPackage Is Nothing Then
                ls = Nothing
            Else
                ls = New LineStyle2(dataPackage.Color, dataPackage.Thickness, dataPackage.DashStyle)
            End If
            Return ls
        End Function

        Public Shared Function GetAcceptableTypeNames() As String()
            ' The returned array holds only this class's own name.
            Return {"LineStyle2DP"}
        End Function

#Region "License"

        Shared Sub New()
            ' Runs once, before the type is first used; if LicenseManager.Validate throws, it
            ' surfaces as a TypeInitializationException and the type stays unusable for the rest
            ' of the application domain.
            LicenseManager.Validate(GetType(LineStyle2DP))
        End Sub

#End Region
    End Class

    ''' <summary>Text style data transfer object</summary>
    <LicenseProvider(GetType(LR))>
    Public Class TextStyleDP

        Public Property TextColor As Color

        Public Property TextFont As Font

        Public Property FontStyle As FontStyle

        ''' <summary>
        ''' The parameter type is fully qualified. ts must not be Nothing, since all three of its
        ''' members are read.
        ''' </summary>
        Public Shared Function GetDataPackage(ts As ZaltaLor.Common.ObjectStyles.TextStyle) As TextStyleDP
            Dim dp As TextStyleDP = New ZaltaLor.Serialization.TextStyleDP
            dp.TextColor = ts.TextColor
            dp.TextFont = ts.TextFont
            dp.FontStyle = ts.FontStyle
            Return dp
        End Function

        Public Shared Function LoadFromDataPackage(dataPackage As TextStyleDP) As TextStyle
            Dim ts As TextStyle
            If dataPackage Is Nothing Then
                ts = Nothing
            Else
                ' The constructor takes color, font and font style in that order.
                ts = New TextStyle(dataPackage.TextColor, dataPackage.TextFont, dataPackage.FontStyle)
            End If
            Return ts
        End Function

        Public Shared Function GetAcceptableTypeNames() As String()
            Return {"TextStyleDP"}
        End Function

#Region "License"

        Shared Sub New()
            LicenseManager.Validate(GetType(TextStyleDP))
        End Sub

#End Region
    End Class

    ''' <summary>Polygon style data transfer object</summary>
    <LicenseProvider(GetType(LR))>
    Public Class PolygonStyleDP

        Public Property Fill As FillStyleDP

        Public Property Outline As LineStyle2DP

        Public Property Label As TextLabelDP

        ''' <summary>
        ''' LineStyle2DP.GetDataPackage and TextLabelDP.GetDataPackage read their argument's
        ''' members, so ps.Outline and ps.Label must be set or these calls throw.
        ''' </summary>
        Public Shared Function GetDataPackage(ps As PolygonStyle) As PolygonStyleDP
            Dim dp As New PolygonStyleDP
            dp.Fill = FillStyleDP.GetDataPackage(ps.Fill)
            dp.Outline = LineStyle2DP.GetDataPackage(ps.Outline)
            dp.Label = TextLabelDP.GetDataPackage(ps.Label)
            Return dp
        End Function

        Public Shared Function LoadFromDataPackage(dataPackage As PolygonStyleDP) As PolygonStyle
            Dim ps As PolygonStyle
            If dataPackage Is Nothing Then
                ps = Nothing
            Else
                ' Each part is loaded on its own. A Nothing outline or label package gives a
                ' Nothing part, because those loaders map Nothing to Nothing.
                ps = New PolygonStyle
                ps.Fill = FillStyleDP.LoadFromDataPackage(dataPackage.Fill)
                ps.Outline = LineStyle2DP.LoadFromDataPackage(dataPackage.Outline)
                ps.Label = TextLabelDP.LoadFromDataPackage(dataPackage.Label)
            End If
            Return ps
        End Function

        Public Shared Function GetAcceptableTypeNames() As String()
            Return {"PolygonStyleDP"}
        End Function

#Region "License"

        Shared Sub New()
            LicenseManager.Validate(GetType(PolygonStyleDP))
        End Sub

#End Region
    End Class

    ''' <summary>Text label data transfer object</summary>
    <LicenseProvider(GetType(LR))>
    Public Class TextLabelDP

        Public Property Text As String

        Public Property TextStyle As TextStyleDP

        Public Shared Function GetDataPackage(tl As TextLabel) As TextLabelDP
            Dim tldp As TextLabelDP
            tldp = New TextLabelDP
            tldp.Text = tl.Text
            ' tl.TextStyle must be set here, because TextStyleDP.GetDataPackage reads its members.
            tldp.TextStyle = TextStyleDP.GetDataPackage(tl.TextStyle)
            Return tldp
        End Function

        Public Shared Function LoadFromDataPackage(dataPackage As TextLabelDP) As TextLabel
            Dim tl As TextLabel
            If dataPackage Is Nothing Then
                tl = Nothing
            Else
                ' A missing TextStyle package is set on the label as Nothing.
                tl = New TextLabel With {.Text = dataPackage.Text, .TextStyle = TextStyleDP.LoadFromDataPackage(dataPackage.TextStyle)}
            End If
            Return tl
        End Function

        Public Shared Function GetAcceptableTypeNames() As String()
            Return {"TextLabelDP"}
        End Function

#Region "License"

        ''' <summary>
        ''' Same license check as the other package classes, run once for this type.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(TextLabelDP))
        End Sub

#End Region
    End Class

End Namespace

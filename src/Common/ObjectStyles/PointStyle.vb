Imports System.ComponentModel
Imports iRing.Utilities
Imports iRing.Utilities.Colors
Imports Svg
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Extensions

Namespace Common.ObjectStyles

    ''' <summary>
    ''' Represents a collection of properties defining a point style for rendering or visualization purposes.
    ''' </summary>
    ''' <remarks>This class is typically used to configure the appearance and scaling of points, including color,
    ''' text style, and associated XML data. It supports property change notifications and provides utility methods for
    ''' cloning, comparison, and initialization from other instances.</remarks>
    <LicenseProvider(GetType(LicFileLicenseProvider))>
    Partial Public Class PointStyle
        Implements INotifyPropertyChanged, IBindableObject

        Private _XmlData As String

        Private _Scale As Double

        Private _Color As Color

        Private _TextStyle As TextStyle

        Public Const PiColor As String = "Color"

        Public Const PiScale As String = "Scale"

        Public Const PiTextStyle As String = "TextStyle"

        Public Const PiXmlData As String = "XmlData"

        Public Const MaximumScale As Double = 10

        Public Const MinimumScale As Double = 0.1

        Shared Sub New()
            ' If license validation throws here, PointStyle cannot be used at all.
            LicenseManager.Validate(GetType(PointStyle))
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(ByVal svg As SvgDocument, ByVal scale As Double, ByVal color As Color, ByVal textStyle As TextStyle)
            _XmlData = svg.GetXML()
            _Scale = scale
            _Color = color
            _TextStyle = textStyle
        End Sub

        ''' <summary>
        ''' Implements INotifyPropertyChanged interface
        ''' </summary>
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The Color of the point. This property can be used to control the color of the rendered object.
        ''' </summary>
        Public Property Color As Color
            Get
                Return _Color
            End Get
            Set(value As Color)
                If ColorUtilities.Equals(_Color, value) Then Return
                _Color = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Color)))
            End Set
        End Property
        ''' <summary>
        ''' Get or set the scale applied to the object. A value of 1 is "unscaled". 0 is invisible. 2 is twice the size, etc.
        ''' </summary>
        Public Property Scale As Double
            Get
                Return _Scale
            End Get
            Set(value As Double)
                ' Changes smaller than 0.001 are ignored and raise no event. For example, setting
                ' 1.0005 over 1.0 keeps 1.0.
                If CBool(System.Math.Abs(value - _Scale) < 0.001) Then Return
                _Scale = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Scale)))
            End Set
        End Property

        ''' <summary>
        ''' Get or set the TextStyle to be applied to the point.
        ''' </summary>
        Public Property TextStyle As TextStyle
            Get
                ' The getter never returns Nothing. It creates a default style and subscribes to
                ' it so nested changes bubble up.
                If _TextStyle Is Nothing Then
                    _TextStyle = New TextStyle()
                    AddHandler _TextStyle.PropertyChanged, AddressOf TextStyleChangedHandler
                End If
                Return _TextStyle
            End Get
            Set
                If Object.Equals(Value, _TextStyle) Then Return
                If _TextStyle IsNot Nothing Then
                    ' Unsubscribes from the old style so its later changes no longer raise events
                    ' from this point style.
                    RemoveHandler _TextStyle.PropertyChanged, AddressOf TextStyleChangedHandler
                End If
                _TextStyle = Value
                If _TextStyle IsNot Nothing Then
                    AddHandler _TextStyle.PropertyChanged, AddressOf TextStyleChangedHandler
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(TextStyle)))
            End Set
        End Property

        ''' <summary>
        ''' Get or set the object's XmlDatafile if defined.
        ''' </summary>
        Public Property XmlData As String
            Get
                Return _XmlData
            End Get
            Set(value As String)
                If _XmlData = value Then Return
                _XmlData = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(XmlData)))
            End Set
        End Property

        ''' <summary>
        ''' Create a preferred starting point style that is invisible.
        ''' </summary>
        Public Shared Function Invisible() As PointStyle
            Return New PointStyle(New SvgDocument, 1, Color.Transparent, New TextStyle(Color.Transparent, New Font("Segoe UI Variable Display", 12F), FontStyle.Regular))
        End Function

        ''' <summary>
        ''' Return a clone of this pointstyle object.
        ''' </summary>
        Public Function Clone() As PointStyle
            Dim rv As New PointStyle
            rv.Load(Me)
            Return rv
        End Function
        Public Function CloneBindableObject() As IBindableObject Implements IBindableObject.Clone
            Return Clone()
        End Function
        Public Sub TextStyleChangedHandler(sender As Object, e As PropertyChangedEventArgs)
            ' Forwards the nested event unchanged. Listeners receive the TextStyle as sender and
            ' its own property name, not "TextStyle".
            RaiseEvent PropertyChanged(sender, e)
        End Sub
        Public Overrides Function Equals(obj As Object) As Boolean
            If ReferenceEquals(Me, obj) Then Return True
            ' Requires the exact same runtime type, so a subclass instance never equals a base
            ' PointStyle.
            If obj Is Nothing OrElse obj.GetType() IsNot MyBase.GetType() Then Return False
            Dim other As PointStyle = DirectCast(obj, PointStyle)
            If Not Object.Equals(_XmlData, other.XmlData) Then Return False
            If Not ColorUtilities.Equals(Color, other.Color) Then Return False
            If Not Object.Equals(TextStyle, other.TextStyle) Then Return False
            ' Scale is compared with a tolerance of 0.00001. This is tighter than the 0.001 the
            ' setter uses to skip updates.
            If Not Scale.EffectivelyEquals(other.Scale, 0.00001) Then Return False
            Return True
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' No properties are passed in, so the hash does not vary with Color, Scale, TextStyle
            ' or XmlData. This avoids conflict with the tolerance-based Scale comparison in
            ' Equals.
            Return HashCodes.CreateHashCode(New Object() {})
        End Function
        ''' <summary>
        ''' Load the state of an existing PointStyle object into this object. 
        ''' </summary>
        Public Sub Load(item As IBindableObject) Implements IBindableObject.Load
            Dim i As PointStyle = TryCast(item, PointStyle)
            ' Nothing, or an object that is not a PointStyle, is silently ignored.
            If i Is Nothing Then
                Return
            End If
            ' Assigning through the setters raises PropertyChanged only for values that actually
            ' differ.
            Me.Color = i.Color
            Me.Scale = i.Scale
            ' Loads into this object's own TextStyle instead of sharing the source's instance, so
            ' the subscription stays on our style.
            Me.TextStyle.Load(i.TextStyle)
            ' Strings are immutable, so the source's value is assigned directly. A source with
            ' no XmlData leaves this object with none.
            Me.XmlData = i.XmlData
        End Sub

    End Class
End Namespace

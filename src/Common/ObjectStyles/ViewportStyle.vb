' Holds the three colours of a viewport style and raises PropertyChanged whenever one is set,
' using the public PI_ constants as the property names. Equals compares the colours by value, but
' while PropertyContext.Invalidate is true it answers False for every comparison.
Imports System.ComponentModel
Imports System.Drawing

Namespace Common.ObjectStyles
    Public Class ViewportStyle
        Implements INotifyPropertyChanged
#Region "Properties"
#Region "Colors"
        Private _TopColor As Color
        Public Const PI_TOP_COLOR = "TopColor"
        Public Property TopColor As Color
            Get
                Return _TopColor
            End Get
            Set(ByVal value As Color)
                ' Unlike TextOutlineColor, TopColor and BottomColor raise the event even when the
                ' new colour equals the old one.
                _TopColor = value
                OnPropertyChanged(PI_TOP_COLOR)
            End Set
        End Property
        Private _BottomColor As Color
        Public Const PI_BOTTOM_COLOR = "BottomColor"
        Public Property BottomColor As Color
            Get
                Return _BottomColor
            End Get
            Set(ByVal value As Color)
                _BottomColor = value
                OnPropertyChanged(PI_BOTTOM_COLOR)
            End Set
        End Property

        Private _TextOutlineColor As Color
        Public Const PI_TEXT_COLOR = "TextOutlineColor"

        ''' <summary>
        ''' Hidden from property grids, but it still takes part in Equals and raises change
        ''' notifications.
        ''' </summary>
        <Browsable(False)>
        Public Property TextOutlineColor As Color
            Get
                Return _TextOutlineColor
            End Get
            Set(ByVal value As Color)
                If _TextOutlineColor = value Then Return
                _TextOutlineColor = value
                OnPropertyChanged(PI_TEXT_COLOR)
            End Set
        End Property
#End Region
#End Region

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            ' While this is set, even an object compared with itself is reported unequal.
            If PropertyContext.Invalidate Then
                Return False
            End If
            If Me Is obj Then
                Return True
            End If
            ' The runtime types must match exactly, so a subclass instance never equals a plain
            ' ViewportStyle, and the reverse holds too.
            If obj Is Nothing OrElse obj.GetType IsNot Me.GetType Then Return False
            Dim other As ViewportStyle = obj
            ' Color's = compares the name and state as well as the ARGB value, so a named colour
            ' and an ARGB colour with the same value count as different.
            If other.TopColor <> Me.TopColor Then
                Return False
            End If
            If other.BottomColor <> Me.BottomColor Then
                Return False
            End If
            If other.TextOutlineColor <> Me.TextOutlineColor Then
                Return False
            End If
            Return True
        End Function

#Region "INotifyPropertyChanged"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Sub OnPropertyChanged(str As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
        End Sub
#End Region
    End Class
End Namespace

' Stores two fill colors, two text colors, a text outline thickness and a text font, and raises
' PropertyChanged after a setter stores a new value, passing the PI_ constant that spells that
' property's own name. TopColor and BottomColor store and notify on every assignment, even of the
' same color; the other setters return early when the value is unchanged, so no event fires.
Imports System.ComponentModel

Namespace Common.ObjectStyles
Public Class CadviewDisplayStyle
	Implements INotifyPropertyChanged
	''' <summary>
	''' OnPropertyChanged
	''' </summary>
	Public Sub OnPropertyChanged(str As String)
        ' Public, so callers can also raise the event with any name they pass; with no handlers
        ' attached, RaiseEvent does nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(str))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Private _topcolor As Color
	''' <summary>
	''' 颜色配置对应的属性名
	''' </summary>
	Public Const PI_TOP_COLOR As String = "TopColor"
	''' <summary>
	''' 顶部颜色
	''' </summary>
	Public Property TopColor As Color
		Get
            Return Me._topcolor
        End Get
        Set(value As Color)
            ' There is no equality check here, so assigning the color already stored still raises
            ' the event.
            Me._topcolor = value
            OnPropertyChanged(PI_TOP_COLOR)
        End Set
    End Property

	Private _bottomcolor As Color
	''' <summary>
	''' 颜色配置对应的属性名
	''' </summary>
	Public Const PI_BOTTOM_COLOR As String = "BottomColor"
	''' <summary>
	''' 底部颜色
	''' </summary>
	Public Property BottomColor As Color
		Get
            Return Me._bottomcolor
        End Get
        Set(value As Color)
            Me._bottomcolor = value
            OnPropertyChanged(PI_BOTTOM_COLOR)
        End Set
    End Property

	Private _textoutlinecolor As Color
	''' <summary>
	''' 颜色配置对应的属性名
	''' </summary>
	Public Const PI_TEXT_COLOR As String = "TextOutlineColor"
	''' <summary>
	''' 文字描边颜色
	''' </summary>
<Browsable(False)>
    Public Property TextOutlineColor As Color
        Get
            Return Me._textoutlinecolor
        End Get
        Set(value As Color)
            ' Color equality also compares the named state, so Color.Red replacing an unnamed
            ' FromArgb(255, 255, 0, 0) counts as a change and notifies.
            If Me._textoutlinecolor = value Then
                Return
            End If
            Me._textoutlinecolor = value
            OnPropertyChanged(PI_TEXT_COLOR)
        End Set
    End Property

	Private _textinsidecolor As Color
	''' <summary>
    '''颜色配置对应的属性名
    ''' </summary>
    Public Const PI_TEXT_INSIDE_COLOR As String = "TextInsideColor"
	''' <summary>
    '''文字内部颜色
    ''' </summary>
    <Browsable(False)>
    Public Property TextInsideColor As Color
        Get
            Return Me._textinsidecolor
        End Get
        Set(value As Color)
            If Me._textinsidecolor = value Then
                Return
            End If
            Me._textinsidecolor = value
            OnPropertyChanged(PI_TEXT_INSIDE_COLOR)
        End Set
    End Property

    Private _textoutlinethickness As Single

	''' <summary>
	''' 配置对应的属性名
	''' </summary>
	Public Const PI_TEXT_OUTLINE_THICKNESS As String = "TextOutlineThickness"
	''' <summary>
	''' 厚度
	''' </summary>
	Public Property TextOutlineThickness As Single
		Get
            Return Me._textoutlinethickness
        End Get
        Set(value As Single)
            ' Differences under 0.0001 are ignored: with 1.0 stored, setting 1.00005 keeps 1.0 and
            ' raises nothing.
            If System.Math.Abs(Me._textoutlinethickness - value) < 0.0001 Then
                Return
            End If
            Me._textoutlinethickness = value
            OnPropertyChanged(PI_TEXT_OUTLINE_THICKNESS)
        End Set
    End Property

    Private _textfont As Font

	''' <summary>
	''' 配置对应的属性名
	''' </summary>
	Public Const PI_TEXT_FONT As String = "TextFont"

	''' <summary>
	''' 文字字体
	''' </summary>
	Public Property TextFont As Font
		Get
            Return Me._textfont
        End Get
        Set(value As Font)
            ' Shared Object.Equals treats two Nothing values as equal and uses Font.Equals
            ' otherwise, so a new Font with the same family, size, style and unit is not stored.
            If Equals(Me._textfont, value) Then
                Return
            End If
            Me._textfont = value
            OnPropertyChanged(PI_TEXT_FONT)
        End Set
    End Property
End Class
End Namespace

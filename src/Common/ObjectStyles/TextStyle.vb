' Holds a text font, color and requested font style, and raises PropertyChanged when any of them
' changes. The FontFamily, FontSize and FontStyle setters never change the field directly: each
' builds a new Font and assigns it through TextFont, so that setter's equality check and
' notification apply to every change. GetValidStyle and GetBaseStyle limit a requested style to
' what the family reports as available. Read and Write store the data as a version number followed
' by font, color and style, and Clone uses them as a round trip through memory.
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Core.Interfaces
Imports System.ComponentModel
Imports System.Drawing
Imports iRing.Utilities.Serialization.Binary

Namespace Common.ObjectStyles
    <LicenseProvider(GetType(PropertySmartLicenseProvider))> Public Class TextStyle
        Implements INotifyPropertyChanged
        Implements IStreamable
        Implements IBindableObject

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' The property name is passed through as given; the setters pass literals that match the
        ''' PI_ constants. With no handlers attached, RaiseEvent does nothing.
        ''' </summary>
        Public Sub OnPropertyChanged(ByVal property_string As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(property_string))
        End Sub

        Shared Sub New()
            ' Runs once, before the type is first used; if validation throws, no instance can be
            ' created.
            LicenseManager.Validate(GetType(TextStyle))
        End Sub

        Sub New()
            Me.New(New Font("Arial", 12))
        End Sub

        Sub New(font As Drawing.Font)
            ' Goes through the setter, so an exact font is kept as given; _fontStyle stays at its
            ' default, Regular.
            Me.TextFont = font
        End Sub

        Public Sub New(ByVal inputStream As IO.Stream)
            Read(inputStream)
        End Sub

        Public Sub New(ByVal color As Drawing.Color, ByVal font As Drawing.Font, ByVal style As FontStyle)
            Me.New(font)
            _color = color
            ' Set after the font because the setter rebuilds the font from its family and size.
            ' For Regular, which equals the default field value, the setter exits early and the
            ' passed font is kept unchanged.
            Me.FontStyle = style
        End Sub

        Public Const PI_COLOR As String = "TextColor"
        Private _color As Drawing.Color
        Public Property TextColor() As Drawing.Color
            Get
                Return _color
            End Get
            Set(value As Color)
                ' Equal colors cause no assignment and no event.
                If iRing.Utilities.Colors.ColorUtilities.Equals(_color, value) Then
                    Exit Property
                End If
                _color = value
                OnPropertyChanged("TextColor")
            End Set
        End Property

        Public Const PI_TEXT_FONT As String = "TextFont"
        Private _textFont As Drawing.Font
        Public Property TextFont As Drawing.Font
            Get
                ' Falls back to Arial 12 whenever the field is null, so the derived properties
                ' below always have a font to read.
                If _textFont Is Nothing Then
                    _textFont = New Drawing.Font("Arial", 12)
                End If
                Return _textFont
            End Get
            Set(value As Font)
                ' Object.Equals defers to Font.Equals, so an equal but separate Font raises no
                ' event.
                If Object.Equals(_textFont, value) Then
                    Exit Property
                End If
                _textFont = value
                OnPropertyChanged("TextFont")
            End Set
        End Property

        Public Property FontFamily As Drawing.FontFamily
            Get
                Return TextFont.FontFamily
            End Get
            Set(value As Drawing.FontFamily)
                If Object.Equals(TextFont.FontFamily, value) Then
                    Exit Property
                End If

                ' Uses the font's current, already reduced style, not the stored requested style.
                ' A null family reaches GetValidStyle and throws there.
                Dim style As FontStyle = GetValidStyle(value, TextFont.Style)

                TextFont = New Drawing.Font(value, TextFont.Size, style)
            End Set
        End Property

        Public Property FontSize As Single
            Get
                Return TextFont.Size
            End Get
            Set(value As Single)
                ' The 0.01 tolerance ignores tiny float differences: at 12, a value of 12.005
                ' changes nothing, while 12.5 rebuilds the font.
                If System.Math.Abs(TextFont.Size - value) < 0.01 Then
                    Exit Property
                End If
                TextFont = New Drawing.Font(TextFont.FontFamily, value, TextFont.Style)
            End Set
        End Property


        Private _fontStyle As FontStyle
        Public Property FontStyle As FontStyle
            Get
                Return _fontStyle
            End Get
            Set(value As FontStyle)
                If Object.Equals(_fontStyle, value) Then
                    Exit Property
                End If

                ' The requested style is stored; the font is rebuilt with the part of it that
                ' the family supports.
                _fontStyle = value
                ' Example: Bold Or Italic on a family with only Regular and Bold gives Regular Or
                ' Bold, which is Bold.
                Dim style As FontStyle = GetValidStyle(TextFont.FontFamily, value)

                TextFont = New Drawing.Font(TextFont.FontFamily, TextFont.Size, style)
            End Set
        End Property


        ''' <summary>
        ''' A flag is kept only if it was requested and the family supports it. Strikeout is never
        ''' added here, so it can only come from GetBaseStyle. The base style is included even when
        ''' it was not requested.
        ''' </summary>
        Public Function GetValidStyle(fontFamily As FontFamily, style As FontStyle) As FontStyle
            If fontFamily Is Nothing Then
                Throw New ArgumentException("fontFamily cannot be null.")
            End If

            ' Start with the basic style (Regular, Italic, Bold, etc.)
            Dim validStyle As FontStyle = GetBaseStyle(fontFamily)

            ' Add Bold (if applicable and supported as a separate weight)
            If fontFamily.IsStyleAvailable(FontStyle.Bold) AndAlso style.HasFlag(FontStyle.Bold) Then
                ' Flags combine with Or, so for families whose base is Regular, which is zero,
                ' only the requested flags show.
                validStyle = validStyle Or FontStyle.Bold
            End If

            ' Add Italic (if applicable and supported as a style)
            If fontFamily.IsStyleAvailable(FontStyle.Italic) AndAlso style.HasFlag(FontStyle.Italic) Then
                validStyle = validStyle Or FontStyle.Italic
            End If

            ' Add Underline (if applicable and supported as a style)
            If fontFamily.IsStyleAvailable(FontStyle.Underline) AndAlso style.HasFlag(FontStyle.Underline) Then
                validStyle = validStyle Or FontStyle.Underline
            End If

            Return validStyle
        End Function

        ''' <summary>
        ''' Checked in a fixed order, and the first available style wins. Regular is returned both
        ''' when available and when none of the checked styles is.
        ''' </summary>
        Public Function GetBaseStyle(fontFamily As FontFamily) As FontStyle
            ' Determine the base style based on available styles
            If fontFamily Is Nothing Then
                Throw New ArgumentException("FontFamily cannot be null.")
            ElseIf fontFamily.IsStyleAvailable(FontStyle.Regular) Then
                Return FontStyle.Regular
            ElseIf fontFamily.IsStyleAvailable(FontStyle.Italic) Then
                Return FontStyle.Italic ' Some fonts only have Regular and Italic
            ElseIf fontFamily.IsStyleAvailable(FontStyle.Bold) Then
                Return FontStyle.Bold ' Fallback for bold-only fonts
            ElseIf fontFamily.IsStyleAvailable(FontStyle.Strikeout) Then
                Return FontStyle.Strikeout
            ElseIf fontFamily.IsStyleAvailable(FontStyle.Underline) Then
                Return FontStyle.Underline
            Else
                Return FontStyle.Regular ' Default fallback
            End If
        End Function

        Public Sub Read(ByVal inputStream As IO.Stream) Implements IStreamable.Read
            Dim reader As IO.BinaryReader = New IO.BinaryReader(inputStream)
            Dim version As Integer = reader.ReadInt32()
            ' The expected version, 1, is passed along with the type name so the helper can report
            ' a mismatch.
            iRing.Utilities.Serialization.Binary.VersionHelpers.CheckVersion(1, version, Me.GetType().Name)

            With reader
                If version >= 1 Then 'This hook is here to demonstrate how to perform a backwards compatibility check
                    ' Font and color are set on the fields directly and raise no events. Font must
                    ' be read first because the FontStyle setter rebuilds the font from it.
                    _textFont = .ReadFont
                    _color = .ReadColor
                    ' If the stored style equals the current _fontStyle, which is Regular on a new
                    ' instance, the font is kept exactly as read.
                    FontStyle = CType(.ReadInt32(), FontStyle)
                End If
            End With
        End Sub

        Const _CURRENT_VERSION As Integer = 1
        Public Sub Write(ByVal outputStream As IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
            Dim writer As IO.BinaryWriter = New IO.BinaryWriter(outputStream)
            With writer
                ' Fields are written in the same order Read consumes them. The writer is not
                ' disposed, so the caller's stream stays open.
                .Write(_CURRENT_VERSION)
                .Write(TextFont)
                .Write(TextColor)
                .Write(FontStyle)
            End With
        End Sub

        Public Function Clone() As TextStyle
            Dim clonedStyle As TextStyle
            Dim outputStream As IO.MemoryStream = New IO.MemoryStream

            Write(outputStream, iRing.Aegis.Base.Version.Version_20)
            ' Rewinding is required so the new instance starts reading at the version number.
            outputStream.Seek(0, IO.SeekOrigin.Begin)
            ' The copy is a new object with no PropertyChanged subscribers.
            clonedStyle = New TextStyle(outputStream)
            Return clonedStyle
        End Function

        Public Function CloneBindableObject() As IBindableObject Implements IBindableObject.Clone
            Return Me.Clone()
        End Function


        Public Overrides Function Equals(obj As Object) As Boolean
            If Me Is obj Then
                Return True
            End If

            ' Only the exact same type matches, so an instance of a subclass never equals a
            ' TextStyle.
            If obj Is Nothing OrElse obj.[GetType]() IsNot [GetType]() Then
                Return False
            End If

            Dim objStyle As TextStyle = CType(obj, TextStyle)

            If Not iRing.Utilities.Colors.ColorUtilities.Equals(TextColor, objStyle.TextColor) Then
                Return False
            End If
            ' Only color and font are compared; the stored requested FontStyle is not.
            If Not iRing.Utilities.Fonts.FontUtilities.Equals(TextFont, objStyle.TextFont) Then
                Return False
            End If
            Return True
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return iRing.Utilities.HashCodes.CreateHashCode()
        End Function

        Public Sub Load(item As IBindableObject) Implements IBindableObject.Load
            ' Nothing or any other type is ignored, leaving this instance unchanged.
            Dim s As TextStyle = TryCast(item, TextStyle)
            If s Is Nothing Then
                Exit Sub
            End If
            ' Assigns through the properties so each real change raises its event; FontStyle comes
            ' last and rebuilds the copied font from its family and size.
            TextFont = s.TextFont
            TextColor = s.TextColor
            FontStyle = s.FontStyle
        End Sub

    End Class
End Namespace

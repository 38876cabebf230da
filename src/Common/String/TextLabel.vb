' Models a text label that holds a string and a TextStyle, and raises PropertyChanged both for its
' own edits and for edits inside its current style. The style's getter creates it lazily and
' subscribes to it, and the setter moves that subscription to the new instance. Read and Write
' define a versioned binary layout of version, text, presence flag and then the style's own block.
' Clone uses that layout as a deep copy, and Load copies values into the existing instances.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.ObjectStyles
Imports iRing.Aegis.Base
Imports iRing.Utilities.Serialization.Binary

Namespace Common.String
    <LicenseProvider(GetType(j.gg))> _
    Partial Public Class TextLabel
        Implements INotifyPropertyChanged
        Implements IStreamable
        Implements IBindableObject

        ''' <summary>
        ''' Occurs when a property value changes.
        ''' </summary>
        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' When underling object or property is updated - notify property change handlers
        ''' </summary>
        ''' <param name="property_string">Updated property</param>
        Public Sub OnPropertyChanged(ByVal property_string As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(property_string))
        End Sub

        Public Sub New()
            MyBase.new()
        End Sub

        Public Sub New(ByVal inputStream As System.IO.Stream)
            Read(inputStream)
        End Sub

        Shared Sub New()
            LicenseManager.Validate(GetType(TextLabel))
        End Sub

        Private _Text As String

        Public Const PI_TEXT = "Text"

        Public Property Text() As String
            Get
                ' Normalizes a Nothing field, so Text never returns Nothing to Write, Equals or
                ' Load.
                If _Text Is Nothing Then _Text = String.Empty
                Return _Text
            End Get
            Set(value As String)
                ' Compares against the raw field, so assigning "" while the field is still Nothing
                ' counts as a change and raises the event.
                If String.Equals(value, _Text) Then Return
                _Text = value
                OnPropertyChanged("Text")
            End Set
        End Property



        Private _style As TextStyle

        Public Const PI_TEXT_STYLE = "TextStyle"

        Public Property TextStyle() As TextStyle
            Get
                ' Creating the default style raises no PropertyChanged here. The handler is
                ' attached so that later edits inside the style are forwarded.
                If _style Is Nothing Then
                    _style = New TextStyle()
                    AddHandler _style.PropertyChanged, AddressOf _label_PropertyChanged
                End If

                Return _style
            End Get
            Set(value As TextStyle)
                ' Two-argument Equals resolves to Object.Equals, so an instance equal to the
                ' current style is ignored and the old subscription stays. Assigning Nothing is
                ' allowed, and the next read of the getter then creates a fresh default style.
                If Equals(value, _style) Then Return
                Dim hasHandler As Boolean = _style IsNot Nothing
                If hasHandler Then
                    RemoveHandler _style.PropertyChanged, AddressOf _label_PropertyChanged
                End If

                _style = value

                If _style IsNot Nothing Then
                    AddHandler _style.PropertyChanged, AddressOf _label_PropertyChanged
                End If

                OnPropertyChanged("TextStyle")
            End Set
        End Property


        ''' <summary>
        ''' Relays any change inside the style under the single name TextStyle.
        ''' </summary>
        Private Sub _label_PropertyChanged(ByVal sender As Object, ByVal e As EventArgs)
            OnPropertyChanged("TextStyle")
        End Sub


        ''' <summary>
        '''  The current version of the stream format
        ''' </summary>
        Const STREAMED_READING_VERSION As Integer = 1

        Public Sub Read(ByVal inputStream As System.IO.Stream) Implements IStreamable.Read
            Dim br As New BinaryReader(inputStream)
            Dim streamVersion As Integer = br.ReadInt32
            VersionHelpers.CheckVersion(STREAMED_READING_VERSION, streamVersion, Me.GetType.Name)
            With br
                ' A version below 1 carries no fields, so the defaults stay.
                If streamVersion < 1 Then Return
                Text = .ReadString
                If .ReadBoolean Then
                    ' The style reads its block from the same stream right after the flag; this
                    ' order must match Write.
                    Me.TextStyle = New TextStyle(inputStream)
                End If
            End With
        End Sub

        Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
            Dim br As New BinaryWriter(outputStream)
            br.Write(STREAMED_READING_VERSION)
            With br
                .Write(Text)
                ' The getter never returns Nothing, so this flag is always True and a style block
                ' is always written. On a fresh label this also creates a default style.
                .Write(Me.TextStyle IsNot Nothing)
                If Me.TextStyle IsNot Nothing Then
                    Me.TextStyle.Write(outputStream, saveAsReleaseVersion)
                End If
            End With
        End Sub


        Public Function Clone() As TextLabel
            Dim ms As New MemoryStream
            Me.Write(ms, iRing.Aegis.Base.Version.V1000)
            ' Rewinding is required; otherwise the constructor would start reading at the end of
            ' the written data.
            ms.Seek(0, SeekOrigin.Begin)
            Dim copy As New TextLabel(ms)
            Return copy
        End Function


        Public Function CloneBindableObject() As IBindableObject Implements IBindableObject.Clone
            Return Me.Clone
        End Function

        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            If Me Is obj Then
                Return True
            End If

            ' Requires the exact same runtime type, so a derived label never equals a base one.
            If obj Is Nothing OrElse obj.GetType() IsNot Me.GetType() Then
                Return False
            End If

            Dim other As TextLabel = DirectCast(obj, TextLabel)

            If Not String.Equals(Text, other.Text) Then
                Return False
            End If

            If Not Equals(TextStyle, other.TextStyle) Then
                Return False
            End If

            Return True
        End Function

        Public Sub Load(ByVal item As IBindableObject) Implements IBindableObject.Load
            Dim other_label As TextLabel = TryCast(item, TextLabel)
            If other_label Is Nothing Then Return
            Text = other_label.Text
            ' Loads into the existing style rather than replacing it, which keeps the subscription
            ' attached.
            TextStyle.Load(other_label.TextStyle)
        End Sub

    End Class
End Namespace

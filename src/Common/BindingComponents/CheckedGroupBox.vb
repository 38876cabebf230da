' A group box whose title is a check box: toggling it enables or disables the box's other direct
' child controls and reports the change both through INotifyPropertyChanged and a CheckChanged
' event. Text and Checked read and write the title check box, not the group box itself.
Imports System.ComponentModel

Namespace Common.BindingComponents
<LicenseProvider(GetType(ClsLicenser))> _
Partial Public Class CheckedGroupBox
    Inherits GroupBox
    Implements INotifyPropertyChanged

    Shared Sub New()
        ' Runs once per type before any instance exists; a failed license check throws, so no
        ' instance can be made.
        LicenseManager.Validate(GetType(CheckedGroupBox))
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    <DefaultValue("CheckedGroupBox")>
    Public Shadows Property Text As String
        Get
            Return TitleCheckBox.Text
        End Get

        Set(value As String)
            TitleCheckBox.Text = value
        End Set
    End Property

    Public Shadows Property Checked As Boolean
        Get
            Return TitleCheckBox.Checked
        End Get
        Set(value As Boolean)
            ' Returning early keeps an unchanged value from raising a notification.
            If TitleCheckBox.Checked = value Then Return
            TitleCheckBox.Checked = value
            OnPropertyChanged("Checked")
        End Set
    End Property

    <Browsable(False)>
    Public Shadows Property CheckBox As CheckBox
        Get
            Return TitleCheckBox
        End Get
        Set(ByVal value As CheckBox)
            ' Since the handler below is bound with Handles, assigning here moves the
            ' CheckedChanged wiring to the new box.
            TitleCheckBox = value
        End Set
    End Property

    Public Event CheckChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private Sub TitleCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TitleCheckBox.CheckedChanged
        If Not sender Is TitleCheckBox Then Return
        For Each _control In Me.Controls
            Dim gukGraphicsInput = TryCast(_control, Control)
            If gukGraphicsInput IsNot Nothing AndAlso Not Object.ReferenceEquals(gukGraphicsInput, TitleCheckBox) Then
                ' Unchecking sets Enabled to False on each such child, and checking restores it.
                gukGraphicsInput.Enabled = TitleCheckBox.Checked
            End If
        Next

        OnPropertyChanged("Checked")
        RaiseEvent CheckChanged(sender, e)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
End Namespace

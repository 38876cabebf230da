' Carries a mouse event together with a check-box state and a cancel flag, so a handler sees where
' and how the box was clicked and can report back through Cancel. The license is checked once,
' when the type is first used.
Imports System.ComponentModel
Namespace Common.Components
<LicenseProvider(GetType(ComponentLicenseProvider))>
Public NotInheritable Class iRingCheckBoxEventArgs
    Inherits MouseEventArgs

    Shared Sub New()
        LicenseManager.Validate(GetType(iRingCheckBoxEventArgs))
    End Sub

    Public Sub New(ByVal mouseEvents As MouseEventArgs, ByVal checkBoxState As iRingCheckBox.iRingCheckBoxState)
        ' Copies the button, clicks, position and wheel delta into the base class and also keeps
        ' the original object. The two stay in step unless MouseEvents is later replaced. A
        ' Nothing argument fails here.
        MyBase.New(mouseEvents.Button, mouseEvents.Clicks, mouseEvents.X, mouseEvents.Y, mouseEvents.Delta)
        mvarMouseEvents = mouseEvents
        mvarCheckBoxState = checkBoxState
    End Sub

    Private mvarMouseEvents As MouseEventArgs
    Public Property MouseEvents() As MouseEventArgs
        Get
            Return mvarMouseEvents
        End Get
        Set(ByVal Value As MouseEventArgs)
            mvarMouseEvents = Value
        End Set
    End Property

    Private mvarCheckBoxState As iRingCheckBox.iRingCheckBoxState
    Public Property CheckBoxState() As iRingCheckBox.iRingCheckBoxState
        Get
            Return mvarCheckBoxState
        End Get
        Set(ByVal Value As iRingCheckBox.iRingCheckBoxState)
            mvarCheckBoxState = Value
        End Set
    End Property

    ''' <summary>
    ''' This starts as False. A handler sets it so that the code raising the event can read the
    ''' request to cancel.
    ''' </summary>
    Private mvarCancel As Boolean
    Public Property Cancel() As Boolean
        Get
            Return mvarCancel
        End Get
        Set(ByVal Value As Boolean)
            mvarCancel = Value
        End Set
    End Property

End Class

End Namespace

Namespace Common.Components
''' <summary>
''' Base text box of Common.Components.NumericTextBox. It records whether the Validating event has
''' been raised since the last Validated, so OnValidated overrides can tell a real validation.
''' </summary>
Public Class StringTextBox
    Inherits TextBox

    Protected Property IsValidatingEventRaised As Boolean

    Protected Overrides Sub OnValidating(e As System.ComponentModel.CancelEventArgs)
        MyBase.OnValidating(e)
        IsValidatingEventRaised = Not e.Cancel
    End Sub

    Protected Overrides Sub OnValidated(e As EventArgs)
        IsValidatingEventRaised = False
        MyBase.OnValidated(e)
    End Sub
End Class
End Namespace

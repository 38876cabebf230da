' A text box whose validation lets empty text through only when AllowNullStrings is True;
' otherwise it calls ResetTextBox and cancels validation, keeping focus. Non-empty text always
' takes the normal validation path.
Imports System.ComponentModel

Namespace Common.BindingComponents
   Partial Public Class NullStringTextbox

      Public Property AllowNullStrings() As Boolean

      Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
         Dim mysetting As Boolean
         If Not String.IsNullOrEmpty(Me.Text) Then
            MyBase.OnValidating(e)
         Else
            mysetting = AllowNullStrings
            If Not mysetting Then
               Me.ResetTextBox()
               e.Cancel = True
            Else
               MyBase.OnValidating(e)
            End If
         End If
      End Sub
   End Class

End Namespace

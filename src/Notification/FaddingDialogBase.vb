Namespace Notification
    ''' <summary>
    ''' Form that, with FadeOut set, lowers its opacity step by step before it closes.
    ''' </summary>
    Public Class FaddingDialogBase
        Inherits Form

        Private Const FADE_STEP As Double = 0.1

        Private WithEvents fadeTimer As New Timer With {.Interval = 30}
        Private faded As Boolean

        Public Property FadeOut As Boolean

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            ' The first close only starts the fade; the timer closes the form again once it is clear.
            If FadeOut AndAlso Not faded Then
                e.Cancel = True
                fadeTimer.Start()
                Return
            End If
            MyBase.OnFormClosing(e)
        End Sub

        Private Sub fadeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles fadeTimer.Tick
            Opacity -= FADE_STEP
            If Opacity <= 0 Then
                fadeTimer.Stop()
                faded = True
                Close()
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then fadeTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace

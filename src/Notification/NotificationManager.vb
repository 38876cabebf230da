' Keeps only the latest notification on screen by recording every notification control it shows in
' one shared list. Each public display routine first clears that list, hiding and disposing
' whatever is in it, then builds a notification, applies the settings its overload adds, shows it
' against the owner and records it, so the next call can remove it. Fading notifications come from
' CreateNotification, while DisplayNotificationControl builds a NotificationControl2. The
' auto-hide variants also switch on the notification's shutdown timer with the caller's delay.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Notification

    Public NotInheritable Class NotificationManager

        ''' <summary>
        ''' Shared by every caller and left Nothing until the first display call creates it; it
        ''' holds both fading notifications and NotificationControl2 instances so either kind can be
        ''' cleared later.
        ''' </summary>
        Shared notifications As List(Of Control)

        ''' <summary>
        ''' The private constructor prevents instances, since every member is Shared.
        ''' </summary>
        Private Sub New()

        End Sub

        'This subroutine displays a Fading Notification. It supports a single Fading notification
        'on the screen at a time.
        Public Overloads Shared Sub DisplaySingleFaddingNotification(ByVal title As String, ByVal message As String, ByVal owner As Control)
            ' Must run before Add below, because it creates the list on first use and removes the
            ' previous notification.
            ResetNotifications()
            ' Overloads without a font argument build this 12-point font with an empty family
            ' name.
            Dim text_font As Font = New Font("", 12)
            Dim notification As FaddingNotification = CreateNotification(title, message, text_font, Nothing)
            notification.Show(owner)
            ' The control is recorded only after it is shown, so the list holds what a later
            ' ClearAllNotifications must hide and dispose.
            notifications.Add(notification)
        End Sub

        Public Overloads Shared Sub DisplaySingleFaddingNotification(ByVal title As String, ByVal message As String, ByVal text_font As Font, ByVal owner As Control)
            ResetNotifications()
            Dim notification As FaddingNotification = CreateNotification(title, message, text_font, Nothing)
            notification.Show(owner)
            notifications.Add(notification)
        End Sub

        Public Overloads Shared Sub DisplaySingleFaddingNotification(ByVal title As String, ByVal message As String, ByVal text_font As Font, ByVal text_alignment As System.Drawing.ContentAlignment, ByVal owner As Control)
            ResetNotifications()
            Dim notification As FaddingNotification = CreateNotification(title, message, text_font, Nothing)
            ' The alignment is set after construction and before Show, so the first paint already
            ' uses it.
            notification.MessageAlignment = text_alignment
            notification.Show(owner)
            notifications.Add(notification)
        End Sub

        Public Overloads Shared Sub DisplaySingleFaddingNotification(ByVal title As String, ByVal message As String, ByVal img As System.Drawing.Image, ByVal owner As Control)
            ResetNotifications()
            Dim text_font As Font = New Font("", 12)
            Dim notification As FaddingNotification = CreateNotification(title, message, text_font, img)
            notification.Show(owner)
            notifications.Add(notification)
        End Sub

        'Clears the single Fading notification record.
        Private Shared Sub ResetNotifications()
            ' On first use there is nothing to clear, so the list is only created; afterwards any
            ' recorded notification is hidden and disposed.
            If notifications Is Nothing Then
                notifications = New List(Of Control)()
            ElseIf notifications.Count > 0 Then
                ClearAllNotifications()
            End If
        End Sub

        'Determines whether to Return large Or small Fading notification window.
        Private Shared Function CreateNotification(ByVal title As String, ByVal message As String, ByVal text_font As System.Drawing.Font, ByVal img As System.Drawing.Image) As FaddingNotification
            Dim noImage As Boolean
            ' An image picks the four-argument constructor and no image the three-argument one;
            ' both branches set FadeOut to True, so every notification built here fades.
            noImage = img Is Nothing
            If noImage = True Then
                Dim notification As FaddingNotification = New FaddingNotification(title, message, text_font)
                notification.FadeOut = True
                Return notification
            Else
                Dim notification As FaddingNotification = New FaddingNotification(title, message, text_font, img)
                notification.FadeOut = True
                Return notification
            End If
        End Function

        Public Overloads Shared Sub AutoHideFaddingNotification(ByVal title As String, ByVal message As String, ByVal shut_down_delay As Integer, ByVal owner As Control)
            ResetNotifications()
            Dim text_font As Font = New Font("", 12)
            Dim notification As FaddingNotification = CreateNotification(title, message, text_font, Nothing)
            ' The timer lets the notification hide itself after ShutdownTimerDelay; it stays in
            ' the list until the next clear.
            notification.UseShutdownTimer = True
            notification.ShutdownTimerDelay = shut_down_delay
            notification.Show(owner)
            notifications.Add(notification)
        End Sub

        Public Overloads Shared Sub AutoHideFaddingNotification(ByVal title As String, ByVal message As String, ByVal text_font As Font, ByVal shut_down_delay As Integer, ByVal owner As Control)
            ResetNotifications()
            Dim notification As FaddingNotification = CreateNotification(title, message, text_font, Nothing)
            notification.UseShutdownTimer = True
            notification.ShutdownTimerDelay = shut_down_delay
            notification.Show(owner)
            notifications.Add(notification)
        End Sub

        Public Overloads Shared Sub AutoHideFaddingNotification(ByVal title As String, ByVal message As String, ByVal text_font As Font, ByVal text_alignment As System.Drawing.ContentAlignment, ByVal text_color As System.Drawing.Color, ByVal shut_down_delay As Integer, ByVal owner As Control)
            ResetNotifications()
            Dim notification As FaddingNotification = CreateNotification(title, message, text_font, Nothing)
            notification.MessageAlignment = text_alignment
            notification.UseShutdownTimer = True
            notification.ShutdownTimerDelay = shut_down_delay
            ' Only this overload and the next one also set the message colour.
            notification.MessageColor = text_color
            notification.Show(owner)
            notifications.Add(notification)
        End Sub

        Public Overloads Shared Sub AutoHideFaddingNotification(ByVal title As String, ByVal message As String, ByVal text_font As Font, ByVal text_alignment As System.Drawing.ContentAlignment, ByVal text_color As System.Drawing.Color, ByVal shut_down_delay As Integer, ByVal form_height As Integer, ByVal owner As Control)
            ResetNotifications()
            Dim notification As FaddingNotification = CreateNotification(title, message, text_font, Nothing)
            notification.MessageAlignment = text_alignment
            notification.UseShutdownTimer = True
            notification.ShutdownTimerDelay = shut_down_delay
            notification.MessageColor = text_color
            ' Only this overload overrides the notification's form height.
            notification.FormHeight = form_height
            notification.Show(owner)
            notifications.Add(notification)
        End Sub

        Public Overloads Shared Sub AutoHideFaddingNotification(ByVal title As String, ByVal message As String, ByVal img As System.Drawing.Image, ByVal shut_down_delay As Integer, ByVal owner As Control)
            ResetNotifications()
            ' Same default 12-point font as the other overloads that take no font.
            Dim text_font As New Font("", 12)
            Dim notification As FaddingNotification = CreateNotification(title, message, text_font, img)
            notification.UseShutdownTimer = True
            notification.ShutdownTimerDelay = shut_down_delay
            notification.Show(owner)
            notifications.Add(notification)
        End Sub


        'Gets rid of all notifications.
        Public Shared Sub ClearAllNotifications()
            If notifications IsNot Nothing AndAlso notifications.Count > 0 Then
                ' Each control is hidden before it is disposed; the list is emptied only after the
                ' loop, because removing items inside For Each would break the enumeration.
                For Each ctrl As Control In notifications
                    ctrl.Hide()
                    ctrl.Dispose()
                Next
                ' Lets the message queue process the pending hide and dispose work before the
                ' record is emptied and a replacement is shown.
                Application.DoEvents()
                notifications.Clear()
            End If
        End Sub

        'Shows a simple small notification at the bottom of the page.
        Public Shared Sub DisplayNotificationControl(message As String, owner As Control, Optional image As Image = Nothing)
            ' Repeats ResetNotifications inline: an existing list with entries is cleared, and a
            ' missing list is created.
            If notifications IsNot Nothing AndAlso notifications.Count > 0 Then
                ClearAllNotifications()
            Else
                If notifications Is Nothing Then notifications = New List(Of Control)()
            End If
            Dim notification_control As New NotificationControl2(message, owner)
            ' Font, colours and layout are fixed here; callers choose only the message, owner and
            ' optional image.
            notification_control.Font = New Font("", 12)
            notification_control.FontColor = Color.Black
            notification_control.TextAreaBackColor = Color.White
            notification_control.Image = image
            ' Places the control 30 units from the owner's edge, which together with BottomMiddle
            ' centres it along the owner's bottom.
            notification_control.PositionFromEdgeOfControl = 30
            notification_control.Padding = New System.Windows.Forms.Padding(10)
            notification_control.RelativePosition = NotificationControl2.PositionType.BottomMiddle
            notification_control.HorizontalTextAlignment = StringAlignment.Center
            ' Shown through DisplayNotification instead of Show, but recorded in the same list, so
            ' a later fading notification or clear call removes it too.
            notification_control.DisplayNotification()
            notifications.Add(notification_control)
        End Sub

    End Class
End Namespace

Namespace My
    ' 以下事件可在 MyApplication 中進行處理:
    ' Startup: 當應用程式啟動時，會在建立啟動表單之前引發。
    ' Shutdown: 在關閉所有應用程式表單後引發。如果應用程式異常終止，則不會引發此事件。
    ' UnhandledException: 在應用程式發生未處理的例外狀況時引發。
    ' StartupNextInstance: 在啟動單一執行個體應用程式，且應用程式已處於使用中時引發。
    ' NetworkAvailabilityChanged: 在建立或關閉網路連接時引發。
    Partial Friend Class MyApplication
        ''' <summary>
        ''' False in batch runs: commands driven through ExecuteCommandPromptForKeepChanges are then
        ''' not run, and no message box is shown.
        ''' </summary>
        Public Property UserInteractionEnabled As Boolean = True
    End Class
End Namespace

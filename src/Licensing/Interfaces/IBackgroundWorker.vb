Namespace Licensing.Interfaces
    ''' <summary>
    ''' Runs the update process in the background and reports the outcome through WorkerCompleted,
    ''' using the standard RunWorkerCompletedEventArgs.
    ''' </summary>
    Public Interface IBackgroundWorker
        Event WorkerCompleted As EventHandler(Of System.ComponentModel.RunWorkerCompletedEventArgs)

        ReadOnly Property Busy As Boolean

#Region "METHODS"

        ''' <summary>
        ''' Begins performing the update process into background safely and in a non-blocking way
        ''' </summary>
        ''' <param name="delay">Delay in number of milliseconds before checking the key every time</param>
        ''' <remarks></remarks>
        Sub BeginRunningAsyncWorker(ByVal delay As Integer)

        Sub CancelWorker()

#End Region

    End Interface
End Namespace

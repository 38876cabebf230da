Imports System.ComponentModel
Imports System.Threading
Imports ZaltaLor.Licensing.Interfaces.Dongle

Namespace Licensing.Entities.Dongle

    '''---------------------------------------------------------------------------------------------------
    ''' <summary>   A worker that checks the state of the dongle on a regular basis. </summary>
    '''---------------------------------------------------------------------------------------------------
    Public Class KeyCheckerWorker
        Inherits BackgroundWorker
        Implements IKeyCheckerWorker

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' 	Enumeration for the type of key checks we can perform.
        ''' </summary>
        '''---------------------------------------------------------------------------------------------------
        Public Enum KeyCheckType
            FullCheck = 0
            PeriodicCheck = 1
        End Enum

        Private _checkerType As KeyCheckType

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' 	A reference to the high level information reported by a previous read from a dongle if the
        ''' 	hardware key is present.
        ''' </summary>
        '''---------------------------------------------------------------------------------------------------
        Private _initialKeyState As IKeyState

        ''' <summary>
        ''' A worker for one kind of check; a periodic check watches the dongle of initialKeyState.
        ''' Cancellable, and its completion is reported through WorkerCompleted.
        ''' </summary>
        Public Sub New(ByVal checkerType As KeyCheckType, Optional ByVal initialKeyState As IKeyState = Nothing)
            _checkerType = checkerType
            _initialKeyState = initialKeyState
            WorkerSupportsCancellation = True
            AddHandler RunWorkerCompleted, AddressOf Raise_WorkerCompleted
        End Sub

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>   Gets the type of check this worker performs. </summary>
        ''' <returns>   The type of check. </returns>
        '''---------------------------------------------------------------------------------------------------
        Public ReadOnly Property CheckerType As KeyCheckType Implements IKeyCheckerWorker.CheckerType
            Get
                Return _checkerType
            End Get
        End Property

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>   Performs the check selected by the checker type. </summary>
        ''' <param name="e">    DoWorkEventArgs object that contains the arguments. </param>
        '''---------------------------------------------------------------------------------------------------
        Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)
            ' Dispatches on the type fixed for this worker, so one instance only ever runs one
            ' kind of check.
            Select Case _checkerType
                Case KeyCheckType.FullCheck
                    PerformSingleFullCheck(e)
                Case KeyCheckType.PeriodicCheck
                    PerformPeriodicCheck(e)
                Case Else
                    ' Only reached for a value cast outside the two defined members; the exception
                    ' surfaces as the Error of the completion event.
                    Throw New Exception("Unsupported operation.")
            End Select
        End Sub

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>   Performs a check of the dongle, and reports the result. </summary>
        ''' <param name="e">    Reference to the event data, the key state is returned. </param>
        '''---------------------------------------------------------------------------------------------------
        Private Sub PerformSingleFullCheck(e As DoWorkEventArgs)
            ' The single check always returns the state read, whether or not a dongle is present.
            e.Result = PerformFullCheck()
        End Sub

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>   Checks the dongle state. </summary>
        ''' <returns>   The state read from the dongle. </returns>
        '''---------------------------------------------------------------------------------------------------
        Public Function PerformFullCheck() As KeyState Implements IKeyCheckerWorker.PerformFullCheck
            ' Runs synchronously on the calling thread; the background paths call the same read,
            ' so both report identical state.
            Return KeyLok.ReadKey()
        End Function

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>   Continually checks the state of the dongle of the serial number specified when the
        ''' 			worker was started, until the dongle is removed or changed. </summary>
        ''' <param name="e">    Reference to the event data. </param>
        '''---------------------------------------------------------------------------------------------------
        Private Sub PerformPeriodicCheck(e As DoWorkEventArgs)

            ' The loop wakes every 100 ms so that cancellation is noticed within about one tick,
            ' whatever delay was requested.
            Dim sleepMs = 100
            Dim milliseconds = DirectCast(e.Argument, Integer)
            ' Floating division rounded up, so the gap between reads is never shorter than
            ' requested: 250 ms gives 3 ticks (300 ms between reads), 0 or 100 ms gives a read on
            ' every tick.
            Dim totalWork = Math.Ceiling(milliseconds / sleepMs)
            Dim done = 0

            Do While True

                done = done + 1

                ' The counter starts at zero, so the first read comes one tick earlier than later
                ' ones; with 3 ticks, the first read is after 200 ms.
                If done >= totalWork Then

                    ' Checked before the read so a pending cancellation does not trigger one more
                    ' hardware access.
                    If Me.CancellationPending Then
                        e.Cancel = True
                        Return
                    End If

                    Dim dongleState = KeyLok.ReadKey()
                    ' The loop ends only when the key is gone or a different serial is seen; the
                    ' new state is handed back as the result.
                    If Not dongleState.IsDonglePresent OrElse Not dongleState.SerialNumber = _initialKeyState.SerialNumber Then
                        e.Result = dongleState
                        Return
                    End If

                    ' Reset only after a successful read, so the next read waits the full number
                    ' of ticks again.
                    done = 0

                End If

                Thread.Sleep(sleepMs)

                ' Result is left unset on cancellation; reading Result from a cancelled
                ' BackgroundWorker throws, so callers must test Cancelled first.
                If Me.CancellationPending Then
                    e.Cancel = True
                    Return
                End If

            Loop

        End Sub

        Public Event WorkerCompleted As EventHandler(Of RunWorkerCompletedEventArgs) Implements IKeyCheckerWorker.WorkerCompleted

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>   Query if this worker is running. </summary>
        ''' <returns>   true if busy, false if not. </returns>
        '''---------------------------------------------------------------------------------------------------
        Public ReadOnly Property Busy As Boolean Implements IKeyCheckerWorker.Busy
            Get
                Return Me.IsBusy
            End Get
        End Property

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' 	Starts an asynchronous, periodic check of the dongle with the specified serial number. The
        ''' 	results of the check are provided when a result is returned in the WorkerCompleted event.
        ''' </summary>
        ''' <param name="delay">    The delay between checks. 
        '''                         Once a check has been run it won't run again for at least the specified delay. 
        '''                         Checks will run continually until the asynchronous task is cancelled. </param>
        '''---------------------------------------------------------------------------------------------------
        Public Sub BeginRunningAsyncWorker(delay As Integer) Implements IKeyCheckerWorker.BeginRunningAsyncWorker

            ' A negative delay starts the worker with no argument instead of a delay.
            Dim errorOccurred = delay < 0

            If errorOccurred Then
                ' RunWorkerAsync throws InvalidOperationException if the worker is already busy,
                ' so callers should check Busy first.
                Me.RunWorkerAsync()
            Else
                Me.RunWorkerAsync(delay)
            End If
        End Sub

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>   Cancels the worker if it has been started. </summary>
        '''---------------------------------------------------------------------------------------------------
        Public Sub CancelWorker() Implements IKeyCheckerWorker.CancelWorker
            ' Only sets CancellationPending, which the periodic loop polls; it throws
            ' InvalidOperationException unless WorkerSupportsCancellation is true.
            Me.CancelAsync()
        End Sub

        '''---------------------------------------------------------------------------------------------------
        ''' <summary>   Raises the worker completed event. </summary>
        ''' <param name="sender">   The source of the event. </param>
        ''' <param name="e">        Run worker completed event information. </param>
        '''---------------------------------------------------------------------------------------------------
        Private Sub Raise_WorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
            RaiseEvent WorkerCompleted(sender, e)
        End Sub

    End Class

End Namespace

' Runs dongle checks on a background thread: OnDoWork dispatches on the checker type either to a
' single key read, whose KeyState becomes the result, or to a polling loop. The loop re-reads the
' key once per period until the dongle is absent, its serial number differs from the stored key
' state, or cancellation is requested. Periodic mode takes its period in milliseconds as the
' RunWorkerAsync argument.
Imports System.ComponentModel

Namespace Licensing.Dongle
<LicenseProvider(GetType(ProviderForNETLicensing))> _
Public Class KeyCheckerWorker
    Inherits BackgroundWorker

#Region "CONSTANTS AND CONSTRUCTORS"

    Shared Sub New()
        LicenseManager.Validate(GetType(KeyCheckerWorker))
    End Sub

    Public Enum KeyCheckType
        FullCheck = 0
        PeriodicCheck = 1
    End Enum

#End Region

#Region "MEMBERS AND PROPERTIES"

    Private m_CheckerType As KeyCheckType
    Private m_CurrentKeyState As KeyState

    Public ReadOnly Property CheckerType As KeyCheckType
        Get
            Return m_CheckerType
        End Get
    End Property

#End Region

#Region "WORKER"

    ''' <summary>
    ''' A value outside the enum throws, which BackgroundWorker reports as the Error of
    ''' RunWorkerCompleted.
    ''' </summary>
    Protected Overrides Sub OnDoWork(ByVal e As DoWorkEventArgs)
        Dim type = m_CheckerType

        Select Case type
            Case KeyCheckType.FullCheck
                Me.DoFullCheck(e)

            Case KeyCheckType.PeriodicCheck
                Me.DoPeriodicCheck(e)

            Case Else
                Throw New Exception(My.Resources.OnlyFullCheckSuported)

        End Select
    End Sub

    Private Sub DoFullCheck(ByVal a_args As DoWorkEventArgs)
        a_args.Result = Me.PerformFullCheck()
    End Sub

    Public Function PerformFullCheck() As KeyState
        Return KeyLok.ReadKey()
    End Function

    Private Sub DoPeriodicCheck(ByVal a_args As DoWorkEventArgs)
        'GET THE SLEEP PERIOD
        Dim interval_milliseconds = 100
        ' The argument must be a boxed Integer, or DirectCast throws InvalidCastException.
        ' Sleeping in 100 ms slices keeps cancellation responsive while reading the key only once
        ' per period: 1050 ms gives Ceiling(10.5) = 11 cycles, about one read every 1.1 s. A
        ' period of 0 or less reads the key on every cycle.
        Dim period_milliseconds = DirectCast(a_args.Argument, Integer)

        'CALC LOGIC CONDITION
        Dim nr_of_cycles = System.Math.Ceiling(CDbl(period_milliseconds) / CDbl(interval_milliseconds))
        Dim current_cycle = 0

        Dim expired = False

        'LOOP IN INTERVAL
        While (expired = False)
            'INCR CYCLE
            current_cycle += 1

            If (current_cycle >= nr_of_cycles) Then
                'CHECK IF OPERATION PENDING
                If (Me.CancellationPending = True) Then
                    a_args.Cancel = True
                    Return
                End If

                'PERFORM CHECK
                Dim current_state = KeyLok.ReadKey()

                ' Either condition ends the work with the fresh KeyState as Result; otherwise the
                ' cycle count resets and polling continues.
                If (current_state.IsDonglePresent = False OrElse current_state.SerialNumber <> m_CurrentKeyState.SerialNumber) Then
                    'COMPLETE
                    a_args.Result = current_state
                    Return
                End If

                'PROLERAG CHECK
                current_cycle = 0
            End If

            'GET NEXT CYCLE
            System.Threading.Thread.Sleep(interval_milliseconds)
            expired = Me.CancellationPending
        End While

        'SET CANCELLED
        a_args.Cancel = True
    End Sub

#End Region

End Class
End Namespace

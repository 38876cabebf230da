Imports ZaltaLor.Licensing.Interfaces
Imports ZaltaLor.Licensing.Entities.Dongle

Namespace Licensing.Interfaces.Dongle
    Public Interface IKeyCheckerWorker
        Inherits IBackgroundWorker

#Region "PROPERTIES"

        ''' <summary>
        ''' Which kind of check this worker runs, alongside the inherited background run and cancel
        ''' members.
        ''' </summary>
        ReadOnly Property CheckerType As ZaltaLor.Licensing.Entities.Dongle.KeyCheckerWorker.KeyCheckType

#End Region

#Region "METHODS"

        ''' <summary>
        ''' Performs a full iWC Dongle check. Can freeze the system if the dongle is not fully detectable.
        ''' </summary>
        ''' <remarks></remarks>
        Function PerformFullCheck() As KeyState

#End Region

    End Interface
End Namespace

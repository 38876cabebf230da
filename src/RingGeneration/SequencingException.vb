' Exception raised for sequencing failures; it carries a message through the base Exception and
' exposes read-only ring, hole and charge values to the handlers that catch it.
Imports ZaltaLor.Common.Core
Namespace RingGeneration
Public Class SequencingException
    Inherits Exception

    Private m_ring As ZaltaLor.Common.Core.Ring
    Private m_hole As ZaltaLor.Common.Core.Hole
    Private m_charge As ZaltaLor.Common.Core.Charge

    ''' <summary>
    ''' Only the message is passed on; this constructor leaves the ring, hole and charge fields at
    ''' their defaults.
    ''' </summary>
    Public Sub New(ByVal message As String)

        MyBase.New(message)


    End Sub

    Public ReadOnly Property Ring As ZaltaLor.Common.Core.Ring
        Get
            Return m_ring
        End Get

    End Property
    Public ReadOnly Property Hole As ZaltaLor.Common.Core.Hole
        Get
            Return m_hole

        End Get
    End Property

    Public ReadOnly Property charge As ZaltaLor.Common.Core.Charge
        Get
            Return m_charge
        End Get
    End Property

End Class
End Namespace

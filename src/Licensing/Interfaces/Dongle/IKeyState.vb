Imports ZaltaLor.Licensing.Entities.Dongle
Namespace Licensing.Interfaces.Dongle
    Public Interface IKeyState

        ReadOnly Property DateCreated As Date

        REM / Error Checking - Though this is faulty at times...
        Property SerialNumber As UShort

        ''' <summary>
        ''' A second serial alongside the UShort SerialNumber, wide enough to hold a 64-bit value.
        ''' </summary>
        Property CustomSerialNumber As ULong

        REM / Dongle Safety Property - Has a dongle been detected? ... Can false to true without checking current detection, but can be set to false to prevent continuous checking
        Property IsDonglePresent As Boolean

        REM / Dates
        Property SystemDate As Date?
        Property ExpiryDate As Date?
        ''' <summary>
        ''' IsExpired is stored separately and can be set, so nothing here derives it from
        ''' ExpiryDate and SystemDate.
        ''' </summary>
        Property IsExpired As Boolean

        REM / Safe Data
        Property RegisterBlocks As Dictionary(Of Integer, UShort)

        Property CurrentDongleType As KeyState.DongleType

        Property DongleExceptions As List(Of System.Exception)

    End Interface
End Namespace

' Exposes ModuleMain's settings controller, and the option controller it holds, as read-only
' module properties that callers can use without naming the module.
Imports ZaltaLor
Namespace Global.BaseCore
    Friend Module ModuleSystemSet
        Public ReadOnly Property SystemSetControl As SystemSetControl
            Get
                Return ModuleMain.SystemSetControl
            End Get
        End Property
        Public ReadOnly Property SystemOptionControl As SystemOptionControl
            Get
                ' Resolved through ModuleMain on every read, so it follows whichever settings
                ' controller is current.
                Return ModuleMain.SystemSetControl.SystemOptionControl
            End Get
        End Property
    End Module
End Namespace

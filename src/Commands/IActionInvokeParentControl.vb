Imports ZaltaLor.Commands
Imports System.Windows.Forms

Namespace Commands

    ''' <summary>
    ''' To be used by Actions that need to know the current active parent control (i.e. PropertyGrid page group)
    ''' </summary>
    Public Interface IActionInvokeParentControl
        ''' <summary>
        ''' The parent is passed on every call, so each invocation may receive a different control.
        ''' </summary>
        Sub Invoke(ByVal parent As Control)
    End Interface

End Namespace

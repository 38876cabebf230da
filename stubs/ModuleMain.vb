' Stands in for the host program's ModuleMain and its system-settings controls, which BaseCore's
' ModuleSystemSet reads. The library runs without the host, so no control is set.
Friend Module ModuleMain
    Friend SystemSetControl As SystemSetControl
End Module

Public Class SystemSetControl
    Public SystemOptionControl As SystemOptionControl
End Class

Public Class SystemOptionControl
End Class

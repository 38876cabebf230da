' Stands in for the KeyLok dongle driver (KL2DLL32.DLL / KL2DLL64.DLL, function KFUNC), a device
' library that cannot be had. No dongle is attached: every command goes unanswered and returns 0,
' so KeyLok finds no key present.
Namespace Global.ZaltaLor.Licensing.Entities.Dongle

    Friend Module KeyLokDriver

        Friend Function read_write_5_0(ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As UInt32
            Return 0UI
        End Function

        Friend Function read_write_5_0_64(ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As UInt32
            Return 0UI
        End Function

    End Module

End Namespace

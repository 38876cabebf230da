' Stands in for Env, the protection layer's check of the environment the program runs in, which
' AxisAlignedBoundingBox3 asks before it changes, compares or tests a box. It reports the OFEM
' environment only where the licence engine holds a valid licence (AppLicense.IsLicenseValid); it
' sets nothing itself, so without a licence those members do nothing.
Friend NotInheritable Class Env
    Friend Const OFEM As Integer = 1

    Private Sub New()
    End Sub

    Friend Shared Shadows Function [GetType]() As Integer
        Return If(IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG.AppLicense.IsLicenseValid, OFEM, 0)
    End Function
End Class

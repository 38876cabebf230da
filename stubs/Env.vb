' Stands in for Env, the protection layer's check of the environment the program runs in, which
' AxisAlignedBoundingBox3 asks before it changes, compares or tests a box. Like the licence-server
' stand-in it refuses: it never reports the OFEM environment, so those members do nothing.
Friend NotInheritable Class Env
    Friend Const OFEM As Integer = 1

    Private Sub New()
    End Sub

    Friend Shared Shadows Function [GetType]() As Integer
        Return 0
    End Function
End Class

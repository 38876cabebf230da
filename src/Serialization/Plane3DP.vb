' Converts a Geometry Plane3 to a package that holds its offset d and its normal, and converts it
' back. The normal is not stored as a Vector3 but wrapped in Vector3.DataSaveClass, so both
' directions go through that class. A null plane or a null package maps to Nothing.
Imports System.ComponentModel

Namespace Serialization
<LicenseProvider(GetType(j.gg))>
Public Class Plane3DP

    Shared Sub New()
        LicenseManager.Validate(GetType(Plane3DP))
    End Sub

    Sub New()
        MyBase.new()
    End Sub 'New

    Public Property d As Double
    Public Property normal As ZaltaLor.Common.Math.Geometry.Vector3.DataSaveClass

    Public Shared Function GetDataPackage(ByVal p As ZaltaLor.Common.Math.Geometry.Plane3) As Plane3DP
        Dim isNothing As Boolean = p Is Nothing
        If Not isNothing Then
            Dim cp As New Plane3DP()
            cp.d = p.d
            ' The vector is wrapped in a new save object, not shared with the source plane.
            cp.normal = New ZaltaLor.Common.Math.Geometry.Vector3.DataSaveClass(p.normal)
            Return cp
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function LoadFromDataPackage(ByVal dp As Plane3DP) As ZaltaLor.Common.Math.Geometry.Plane3
        Dim isNothing As Boolean = dp Is Nothing
        If Not isNothing Then
            Dim normal As ZaltaLor.Common.Math.Geometry.Vector3 = ZaltaLor.Common.Math.Geometry.Vector3.DataSaveClass.LoadFromSaveClass(dp.normal)
            ' The constructor takes the normal first and then d, the reverse of the order of the
            ' properties above.
            Return New ZaltaLor.Common.Math.Geometry.Plane3(normal, dp.d)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetAcceptableTypeNames() As String()
        Return New String() {"ZaltaLor.Common.Math.Geometry.Plane3"}
    End Function

End Class

End Namespace

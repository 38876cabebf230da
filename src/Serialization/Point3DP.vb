' Carries a Point3's three coordinates as plain Double properties X, Y and Z, with a copy step in
' each direction; loading a null package returns Nothing.
Imports System.ComponentModel

Namespace Serialization
<LicenseProvider(GetType(j.gg))>
Public Class Point3DP

    Shared Sub New()
        LicenseManager.Validate(GetType(Point3DP))
    End Sub

    Sub New()
        MyBase.new()
    End Sub 'New

    Public Property X As Double
    Public Property Y As Double
    Public Property Z As Double

    Public Shared Function GetDataPackage(ByVal p As ZaltaLor.Common.Math.Geometry.Point3) As Point3DP
        Dim cp As New Point3DP()
        ' The source exposes lowercase x, y and z, which are copied into the uppercase package
        ' properties.
        cp.X = p.x
        cp.Y = p.y
        cp.Z = p.z
        Return cp
    End Function

    Public Shared Function LoadFromDataPackage(ByVal dataPackage As Point3DP) As ZaltaLor.Common.Math.Geometry.Point3
        If dataPackage IsNot Nothing Then
            Return New ZaltaLor.Common.Math.Geometry.Point3(dataPackage.X, dataPackage.Y, dataPackage.Z)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetAcceptableTypeNames() As String()
        ' Returns two names for the same type: the full namespace path and the bare name Point3.
        Return New String() {"ZaltaLor.Common.Math.Geometry.Point3", "Point3"}
    End Function

End Class

End Namespace

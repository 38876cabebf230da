' Compares two singles within a tolerance, counting two NaNs as equal.
Imports System.Math

Namespace Common.Math
Public Class SingleHelper

    Private Sub New()
    End Sub

    Public Shared Function SingleEquals(a As Single, b As Single, precesion As Single) As Boolean

        If Single.IsNaN(a) AndAlso Single.IsNaN(b) Then Return True
        If Single.IsNaN(a) OrElse Single.IsNaN(b) Then Return False
        If Single.IsNaN(precesion) Then Return False
        ' The comparison is strict, so a zero precision never matches, not even for equal values.
        Return Abs(a - b) < precesion
    End Function

End Class

End Namespace

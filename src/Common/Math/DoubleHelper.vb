' Compares two doubles for approximate equality within a tolerance, treating NaN in any argument
' as unequal.
Namespace Common.Math
  Public Class DoubleHelper

    Private Sub New()
    End Sub

    Public Shared Function DoubleEquals(ByVal a As Double, ByVal b As Double, ByVal precesion As Double) As Boolean
      If Double.IsNaN(a) OrElse Double.IsNaN(b) Then
        Return False
      End If
      If Double.IsNaN(precesion) Then
        Return False
      End If

      ' Strict less-than, so a zero or negative tolerance never matches, and two equal infinities
      ' fail because their difference is NaN.
      Return System.Math.Abs(a - b) < precesion
    End Function
  End Class
End Namespace

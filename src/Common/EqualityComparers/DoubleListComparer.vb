' Compares lists of doubles element by element within an absolute tolerance. The shared Equals
' holds the test, and the IEqualityComparer implementation delegates to it.
Imports System.Collections.Generic

Namespace Common.EqualityComparers
Public Class DoubleListComparer
    Implements IEqualityComparer(Of List(Of Double))

    Public Shared Shadows Function Equals(ByVal x As List(Of Double), ByVal y As List(Of Double)) As Boolean
        If x Is y Then Return True
        If x Is Nothing OrElse y Is Nothing Then Return False
        If x.Count <> y.Count Then Return False

        For i = 0 To x.Count - 1
            ' NaN never equals itself, so NaN at the same position in both lists is explicitly
            ' counted as a match before the one-sided check below.
            If Double.IsNaN(x(i)) AndAlso Double.IsNaN(y(i)) Then Continue For
            If Double.IsNaN(x(i)) OrElse Double.IsNaN(y(i)) Then Return False
            ' The tolerance is absolute: 1.0 and 1.000005 match, but 1.0 and 1.00002 do not.
            If System.Math.Abs(x(i) - y(i)) > 0.00001 Then Return False
        Next
        Return True
    End Function

    Public Overloads Function ComparerEquals(ByVal x As List(Of Double), ByVal y As List(Of Double)) As Boolean Implements IEqualityComparer(Of List(Of Double)).Equals
        Return Equals(x, y)
    End Function

    Public Overloads Function GetHashCode(ByVal obj As List(Of Double)) As Integer Implements IEqualityComparer(Of List(Of Double)).GetHashCode
        Return HashCodeHelper.CreateHashCode()
    End Function
End Class
End Namespace

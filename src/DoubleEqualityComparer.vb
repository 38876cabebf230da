' Treats two doubles as equal when they differ by less than 0.0001; for example, 1.00001 and
' 1.00009 match, but 1.0 and 1.0002 do not.
Imports ZaltaLor.Common

Public Class DoubleEqualityComparer : Implements IEqualityComparer(Of Double)

    Public Overloads Function Equals(x As Double, y As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
        Return System.Math.Abs(x - y) < 0.0001
    End Function

    Public Overloads Function GetHashCode(obj As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
        Return HashCodeHelper.CreateHashCode()
    End Function

End Class

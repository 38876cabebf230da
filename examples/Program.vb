Imports System
Imports ZaltaLor.Common.Math

Module Program
  Sub Main()
    ' The roots of x^2 - 3x + 2.
    Dim roots = Equations.Quadratic(1, -3, 2)
    Console.WriteLine("roots: " & String.Join(", ", roots))
  End Sub
End Module

Imports ZaltaLor.Common.Math

Public Class MathTests

  <Fact>
  Public Sub QuadraticGivesBothRootsOrNone()
    ' x² − 3x + 2 gives 2 then 1; x² + 1 has no real root.
    Dim roots = Equations.Quadratic(1, -3, 2)
    Assert.Equal({2.0, 1.0}, roots.ToArray())
    Assert.Empty(Equations.Quadratic(1, 0, 1))
  End Sub

End Class

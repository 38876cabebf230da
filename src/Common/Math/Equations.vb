Namespace Common.Math
  ''' <summary>
  ''' Basic low-level math equations.
  ''' </summary>
  Public NotInheritable Class Equations

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the solutions of a quadratic formula as a list.
    ''' </summary>
    ''' <param name="a">The quadrat coefficient.</param>
    ''' <param name="b">The linear coefficient.</param>
    ''' <param name="c">The absolute coefficient.</param>
    ''' <returns>Returns a list of solutions</returns>
    Public Shared Function Quadratic(ByVal a As Double, ByVal b As Double, ByVal c As Double) As List(Of Double)
      Dim y As Double
      Dim d As Double
      d = b * b - 4 * a * c

      If d < 0 Then
        Return New List(Of Double)
      ElseIf d = 0 Then
        y = -0.5 * b / a
        Return New List(Of Double)(New Double() {y})
      End If

      ' We only get here if we have 2 results
      Dim q As Double
      ' The square root takes the sign of b, so the two terms never cancel. The second root then
      ' comes from the product c/a as c/q. Example: a=1, b=-3, c=2 give q=2 and roots 2 and 1.
      q = If(b > 0, -0.5 * (b + System.Math.Sqrt(d)), -0.5 * (b - System.Math.Sqrt(d)))

      Dim w1 As Double
      w1 = q / a

      Dim w2 As Double
      w2 = c / q

      Return New List(Of Double)(New Double() {w1, w2})
    End Function

  End Class
End Namespace

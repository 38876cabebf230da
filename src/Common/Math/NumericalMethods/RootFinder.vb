Imports System
Imports System.Math
Imports ZaltaLor.Extensions

Namespace Common.Math.NumericalMethods
''' <summary>
''' A continuous scalar function of one scalar variable, as the root finders take it.
''' </summary>
Public Delegate Function continuousScalarFunction(ByVal x As Double) As Double

Partial Public Class RootFinder

    ''' <summary>
    ''' A 'std' method to delivers a root of a continuous scalar function of one scalar variable by bisection with specified tolerance.
    ''' </summary>
    ''' <param name="f">The function for which the root is desired.</param>
    ''' <param name="x0">Endpoint of the initial interval in which the root is sought, <paramref name="x0"/> &lt; <paramref name="x1"/>.</param>
    ''' <param name="x1">Endpoint of the initial interval in which the root is sought, <paramref name="x0"/> &lt; <paramref name="x1"/>.</param>
    ''' <param name="tolerance">Requested bound on absolute accuracy.</param>
    ''' <returns> A point at which the function is known to be close to zero.</returns>
    ''' <remarks>
    ''' The end point of the interval is evaluated by bisection.
    ''' At least [ Log2 ((<paramref name="x1"/> -<paramref name="x0"/> ) /
    ''' <paramref name="tolerance"/>)]  bisections are performed, where [] indicates the ceiling function, for an interval in which the function changes sign.
    ''' </remarks>
    Public Shared Function bisectionMethod(ByVal f As continuousScalarFunction,
                                           ByVal x0 As Double,
                                           ByVal x1 As Double,
                                           ByVal tolerance As Double) As Double
        Dim n As Integer
        Dim fx0, fx1, fx, xsave As Double
        ' Endpoints within tolerance leave nothing to bisect: x0 counts as a root only if f(x0) is
        ' near zero, otherwise NaN.
        If x0.EffectivelyEquals(x1, tolerance) Then
            Return If(f(x0).EffectivelyEquals(0, tolerance), x0, Double.NaN)
        End If
        Dim notOpposite As Boolean

        ' Example: x0=0, x1=1, tolerance=1E-08 gives Log2(5E+07) ≈ 25.6, CInt rounds to 26, so
        ' n=27. If the tolerance exceeds half the interval, n can drop to zero or below and the
        ' loop is skipped.
        n = 1 + CInt(Log(Abs(x1 - x0) / 2 / tolerance) / Log(2))
        fx0 = f(x0)
        fx1 = f(x1)
        ' Same-sign endpoints cannot bracket a root. A zero at either endpoint gives a product of
        ' 0 and is accepted.
        notOpposite = (fx0 * fx1 > 0)
        If notOpposite Then
            Return Double.NaN
        End If
        ' Orient the bracket so f(x0) <= 0 <= f(x1), as the loop assumes. After the swap x0 may
        ' exceed x1, which the midpoint arithmetic tolerates.
        If fx0 > 0 Then
            xsave = x0
            x0 = x1
            x1 = xsave
            xsave = fx0
            fx0 = fx1
            fx1 = xsave
        End If
        For i As Integer = 1 To n
            fx = f((x0 + x1) / 2)
            ' Moving the endpoint whose sign matches the midpoint keeps the sign change inside the
            ' interval.
            If fx <= 0 Then
                x0 = (x0 + x1) / 2
            Else
                x1 = (x0 + x1) / 2
            End If
        Next i
        ' The midpoint of the final bracket lies within half its width of the sign change.
        Return (x0 + x1) / 2

    End Function


    ''' <summary>
    ''' A 'std' method to delivers a root of a continuous scalar function of one scalar variable by bisection 
    ''' </summary>
    ''' <param name="f">The function for which the root is desired.</param>
    ''' <param name="x0">Endpoint of the initial interval in which the root is sought, <paramref name="x0"/> &lt; <paramref name="x1"/>.</param>
    ''' <param name="x1">Endpoint of the initial interval in which the root is sought, <paramref name="x0"/> &lt; <paramref name="x1"/>.</param>
    ''' <returns> A point at which the function is known to be close to zero.</returns>
    ''' <remarks>
    ''' The end point of the interval is evaluated by bisection with a tolerance of 1E-08.
    ''' </remarks>
    Public Shared Function bisectionMethod(ByVal f As continuousScalarFunction,
                                           ByVal x0 As Double,
                                           ByVal x1 As Double) As Double

        ' Fixed absolute tolerance of 1E-08, independent of the interval's scale.
        Return bisectionMethod(f, x0, x1, 0.00000001)

    End Function


End Class

End Namespace

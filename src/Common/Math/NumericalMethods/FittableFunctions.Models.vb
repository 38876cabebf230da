Option Explicit On
Option Strict On

Imports System
Imports System.Math
Namespace Common.Math.NumericalMethods
''' <summary>
''' Curve models paired with partial derivatives by parameter index, as a fitter needs them; each
''' derivative function returns NaN for an index outside its model.
''' </summary>
Partial Public Class FittableFunctions

    ''' <summary>
    ''' Creates a value based on a Monomial func with x and the parameters
    ''' <para>y(x;a,b) = a * x^b</para>
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="parameters">the parameters <paramref name="parameters"/>[0]= a, <paramref name="parameters"/>[1]=b </param>
    ''' <returns></returns>
    Public Shared Function MonomialFunc(ByVal x As Double, ByVal ParamArray parameters() As Double) As Double
        ' Example: a=2, b=3, x=2 gives 2*8 = 16. A negative x with a non-integer b gives NaN, and
        ' x=0 with b<0 gives infinity.
        Return parameters(0) * (x ^ parameters(1))
    End Function
    ''' <summary>
    ''' creates the partial derivative at point (x) with <paramref name="parameters"/> for the <paramref name="parameter"/> value of  <see cref="MonomialFunc(Double, Double ())"></see>
    ''' <para>Partialderivative to Parameter a: x ^ b</para>
    ''' <para>Partialderivative to Parameter b: a * x^b * ln(x)</para>
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="parameters"></param>
    ''' <param name="parameter"></param>
    ''' <returns></returns>
    Public Shared Function MonomialPartialDerivativeFunc(ByVal x As Double, ByVal parameters() As Double, ByVal parameter As Integer) As Double
        Select Case parameter
            Case 0
                Return x ^ parameters(1)
            Case 1
                ' Log(x, E) is the natural log, so x=0 yields an infinite or NaN result and x<0
                ' yields NaN.
                Return parameters(0) * (x ^ parameters(1)) * Log(x, E)
            Case Else
                ' An unknown index yields NaN rather than an exception, so callers must check the
                ' result.
                Return Double.NaN
        End Select

    End Function

    ''' <summary>
    '''  Creates a value based on a linear func with x and its parameters.
    ''' <para>y(x;a,b) = a*x + b</para>
    '''</summary>
    ''' <param name="x"></param>
    ''' <param name="parameters">the parameters <paramref name="parameters"/>[0]= a, <paramref name="parameters"/>[1]=b </param>
    ''' <returns></returns>
    Public Shared Function LinearFunc(ByVal x As Double, ByVal ParamArray parameters() As Double) As Double
        Return parameters(0) * x + parameters(1)
    End Function
    ''' <summary>
    ''' creates the partial derivative at point (x) with <paramref name="parameters"/> for the <paramref name="parameter"/> value of  <see cref="LinearFunc(Double, Double ())"></see>
    ''' <para>Partialderivative to Parameter a: x</para>
    ''' <para>Partialderivative to Parameter b: 1</para>
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="parameters"></param>
    ''' <param name="parameter"></param>
    ''' <returns></returns>
    Public Shared Function LinearPartialDerivativeFunc(ByVal x As Double, ByVal parameters() As Double, ByVal parameter As Integer) As Double
        Select Case parameter
            Case 0
                Return x
            Case 1
                Return 1
            Case Else
                Return Double.NaN
        End Select

    End Function


    ''' <summary>
    ''' Creates a value based on a Exponential func with x and the parameters
    ''' <para>y(x;a,b,c) = a * exp( -b*x) + c</para>
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="parameters">the parameters <paramref name="parameters"/>[0]= a, <paramref name="parameters"/>[1]=b,<paramref name="parameters"/>[2]=c </param>
    ''' <returns></returns>
    Public Shared Function ExponentialFunc(ByVal x As Double, ByVal ParamArray parameters() As Double) As Double
        ' A positive b makes the term decay. Example: a=1, b=2, c=0, x=0.5 gives exp(-1) ≈ 0.368.
        Return parameters(0) * Exp(-1 * parameters(1) * x) + parameters(2)
    End Function
    ''' <summary>
    ''' creates the partial derivative at point (x) with <paramref name="parameters"/> for the <paramref name="parameter"/> value of  <see cref="ExponentialFunc(Double, Double ())"></see>
    ''' <para>Partialderivative to Parameter a: exp ( -b * x) </para>
    ''' <para>Partialderivative to Parameter b: -1 * a * x *exp( -b * x)</para>
    ''' <para>Partialderivative to Parameter c: 1</para>
    '''</summary>
    ''' <param name="x"></param>
    ''' <param name="parameters"></param>
    ''' <param name="parameter"></param>
    ''' <returns></returns>
    Public Shared Function ExponentialPartialDerivativeFunc(ByVal x As Double, ByVal parameters() As Double, ByVal parameter As Integer) As Double
        Select Case parameter
            Case 0
                Return Exp(-1 * parameters(1) * x)
            Case 1
                ' The derivative of exp(-b*x) with respect to b is -x*exp(-b*x), hence the leading
                ' -1 and x.
                Return -1 * parameters(0) * x * Exp(-1 * parameters(1) * x)
            Case 2
                Return 1
            Case Else
                Return Double.NaN
        End Select

    End Function

    ''' <summary>
    ''' Reads parameters(0) through parameters(7), so at least eight values must be passed or
    ''' indexing throws.
    ''' </summary>
    Public Shared Function VODFunc(ByVal x As Double, ByVal ParamArray parameters() As Double) As Double
        ' --- macht nur sinn wenn alle Werte parallel nach Osten verschoben sind
        ' xesf_y (x)= ysf_y( 0.004205 / (x /L)) * c(dg) * 3.28084 * Wsl(rel) *  10 ^ (-G1-G2) / (1.551 *d10)
        'xesf_y x beginnt bei 0, endet jenseits von leichote.


        ' ---  Parameters --------
        'parameters(0) = L
        'parameters(1) = G1
        'parameters(2)= G2
        'parameters(3)= ys
        'parameters(4)= a
        'parameters(5)= delta_V
        'parameters(6)= d10

        Dim Wsl As Double       ' relative Differenz Wasserspiegel-crest center
        Dim c_1 As Double       ' Konstante in der Berechnung 
        Dim c_2 As Double       ' Konstante nach dem e des Expoenten
        Dim c_3 As Double       ' quadrierter Teillexpression
        Dim yz As Double        ' Ergebnis als Funktion des wesentlichen Terms

        ' Uses parameters(7), which the list above does not cover.
        Wsl = (parameters(3)) * (parameters(7) - 1) + parameters(4)

        ' Calculate parameters for vod exponential expression
        c_1 = parameters(0) * Wsl * 3.28084
        ' A zero parameters(6) makes c_2 infinite.
        c_2 = Pow(10, (-parameters(1) - parameters(2))) / parameters(6)
        ' A zero Wsl makes c_3 infinite. A zero parameters(5) makes c_3 zero, and the division in
        ' the return then gives NaN.
        c_3 = Pow((parameters(5) / Wsl), 2)


        ' At x=0, yz is 1, so the result is parameters(4) - parameters(5)/c_3.
        yz = Exp(-1 * c_3 * c_1 * c_2 * x)

        ' When the product in the exponent is positive, yz tends to 0 as x grows and the result
        ' approaches parameters(4).
        Return parameters(4) - (parameters(5) * yz) / c_3


    End Function


End Class
End Namespace

Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Math.NumericalMethods
''' <summary>
''' Defines classes of functions which can be passed to ZaltaLor's BestFit class for curve fitting.
''' </summary>
Partial Public Class FittableFunctions
    ''' <summary>
    ''' A type of function which can be fit to data using ZaltaLor's BestFit class.
    ''' </summary>
    ''' <param name="x">The independent variable.</param>
    ''' <param name="parameters">An array of parameters which define the function.</param>
    Public Delegate Function FittableFunction(x As Double, parameters As Double()) As Double

    ''' <summary>
    ''' Returns the analytical partial derivative of a FittableFunction with respect to a parameter in its parameter list.
    ''' </summary>
    ''' <param name="x">The value of the independent variable of the function</param>
    ''' <param name="parameters">An array containing the parameters of the FittableFunction passed</param>
    ''' <param name="indexWRTdiffParam">The index of the parameter in the parameter array with respect to which we differentiate.</param>
    ''' <returns></returns>
    Public Delegate Function PartialDerivativeFunction(x As Double, parameters As Double(), indexWRTdiffParam As Integer) As Double

End Class
End Namespace

Namespace Common.Math.NumericalMethods
''' <summary>
''' Provides method for fitting a custom function to a set of data.
''' </summary>
Public Class BestFit

    Private func As FittableFunctions.FittableFunction
    Private derivFunc As FittableFunctions.PartialDerivativeFunction
    Private data As Geometry.Point2()
    Private coefficients As Double()
    Private newCoefficients As Double()
    Private fixedIndices As Integer()

    Private correlationMatrix As SquareMatrix
    Private deltaBeta() As Double
    Private betaSums() As Double

    Private prevMSE As Double
    Private currMSE As Double

    ''' <summary>
    ''' Damping factor for the Levenberg-Marquardt steps. It is divided by 10 after a step that
    ''' lowers the error and multiplied by 10 after one that does not. It keeps its value between
    ''' calls to Fit.
    ''' </summary>
    Private damper As Double = 0.01

    ''' <summary>
    ''' This stop threshold is compared with the summed squared error, not the mean, so its effect
    ''' scales with the number of data points.
    ''' </summary>
    Private improvementLimit As Double = 0.0000001
    Private maxIterations As Double = 1000

    ''' <summary>
    ''' Fixed indices must be distinct and within the coefficient range. This count subtracts the
    ''' array length while the loops skip free slots with Contains, so the two must agree.
    ''' </summary>
    Private ReadOnly Property NumFreeParams As Integer
        Get
            Return coefficients.Length - fixedIndices.Length
        End Get
    End Property

    ''' <summary>
    ''' Sets up the BestFit problem by defining the function to fit, the derivative of the function, and the data to fit.
    ''' </summary>
    ''' <param name="f">The function to fit to the data.</param>
    ''' <param name="pdf">The partial derivative of the function to fit.</param>
    ''' <param name="data">The data to fit.</param>
    ''' <param name="coefficients">An array of initial guess values for the coefficients of the function</param>
    Public Sub New(f As FittableFunctions.FittableFunction, pdf As FittableFunctions.PartialDerivativeFunction, data As Geometry.Point2(), coefficients As Double())

        Me.func = f
        Me.derivFunc = pdf
        Me.data = data
        ' The array is held by reference, so accepted steps overwrite the caller's array in place.
        Me.coefficients = coefficients
        Me.newCoefficients = New Double(coefficients.Length - 1) {}
        Me.fixedIndices = {}
        Me.FixParameters(Me.fixedIndices)
    End Sub

    ''' <summary>
    ''' Sets up the BestFit problem by defining the function to fit, the data to fit, and the step size used to determine derivatives numerically.
    ''' </summary>
    ''' <param name="f">The function to fit to the data.</param>
    ''' <param name="data">The data to fit.</param>
    ''' <param name="coefficients">An array of initial guess values for the coefficients of the function</param>
    Public Sub New(f As FittableFunctions.FittableFunction, data As Geometry.Point2(), coefficients As Double())

        Me.func = f
        ' With no derivative supplied, partials come from central differences in
        ' GetFirstPartialValue.
        Me.derivFunc = AddressOf GetFirstPartialValue
        Me.data = data
        Me.coefficients = coefficients
        Me.newCoefficients = New Double(coefficients.Length - 1) {}
        Me.fixedIndices = {}
        Me.FixParameters(Me.fixedIndices)
    End Sub

    ''' <summary>
    ''' Fix the coefficients specified in the passed array during the fit procedure
    ''' </summary>
    ''' <param name="parameter_indices">An array of indices corresponding to coefficients which should not be modified during the fit</param>
    Public Sub FixParameters(parameter_indices As Integer())
        Me.fixedIndices = parameter_indices
        ' The matrix and step vectors are sized to the number of free parameters, so this must run
        ' again whenever the fixed set changes.
        Me.correlationMatrix = New SquareMatrix(Me.NumFreeParams)
        Me.deltaBeta = New Double(Me.NumFreeParams - 1) {}
        Me.betaSums = New Double(Me.NumFreeParams - 1) {}
    End Sub

    ''' <summary>
    ''' Computes the current mean square error between the fitted function and the data.
    ''' </summary>
    Public Function ComputeMeanSquareError() As Double
        Dim meanSqErr As Double
        Dim SSE As Double

        Dim i As Integer
        Dim imax As Integer

        SSE = 0
        imax = Me.data.Length - 1
        For i = 0 To imax
            Dim funcValue As Double
            funcValue = Me.func(Me.data(i).x, Me.coefficients) - Me.data(i).y
            SSE += funcValue * funcValue
        Next i

        ' Empty data gives 0 / 0, which is NaN.
        meanSqErr = SSE / Me.data.Length
        Return meanSqErr
    End Function

    ''' <summary>
    ''' Computes the current mean percent error between the fitted function and the data.
    ''' </summary>
    Public Function ComputeMeanPercentError() As Double
        Dim meanPctErr As Double
        Dim sumPctErr As Double

        Dim i As Integer
        Dim imax As Integer

        sumPctErr = 0
        imax = Me.data.Length - 1
        For i = 0 To imax
            Dim funcValue As Double
            funcValue = Me.func(Me.data(i).x, Me.coefficients) - Me.data(i).y
            ' A point with y = 0 makes this term Infinity or NaN.
            sumPctErr += System.Math.Abs(funcValue / Me.data(i).y)
        Next i

        meanPctErr = 100 * sumPctErr / Me.data.Length
        Return meanPctErr
    End Function

    Public Function Fit() As List(Of Double)

        Dim numIterations As Integer = 0

        ' With nothing free, the starting coefficients are returned without iterating.
        If Me.NumFreeParams < 1 Then Return coefficients.ToList

        Do
            ' The order matters. The matrix and gradient both use the current coefficients,
            ' betaSums needs both of them, and the new coefficients need betaSums.
            Me.prevMSE = ComputeMeanSquareError(Me.coefficients)
            ComputeCorrelationMatrix()
            ComputeDeltaBeta()
            ComputeBetaSums()
            ComputeNewCoefficients()
            Me.currMSE = ComputeMeanSquareError(Me.newCoefficients)
            ' Only a step that lowers the error is kept. Otherwise the coefficients stay as they
            ' are and the next pass retries with heavier damping, which gives a shorter step.
            If Me.currMSE < Me.prevMSE Then
                Me.damper /= 10
                AcceptNewCoefficients()
            Else
                Me.damper *= 10
            End If
            ' The loop stops at maxIterations or when the error changes by less than
            ' improvementLimit. A rejected step also counts as an iteration.
            numIterations += 1
        Loop Until numIterations = Me.maxIterations OrElse System.Math.Abs(Me.prevMSE - Me.currMSE) < Me.improvementLimit

        Return coefficients.ToList

    End Function

    ''' <summary>
    ''' Unlike the public overload, this returns the plain sum of squares. It is only used to
    ''' compare a step against the current coefficients.
    ''' </summary>
    Private Function ComputeMeanSquareError(coeffs() As Double) As Double
        Dim meanSqErr As Double
        Dim SSE As Double

        Dim i As Integer
        Dim imax As Integer

        SSE = 0
        imax = Me.data.Length - 1
        For i = 0 To imax
            Dim funcValue As Double
            funcValue = Me.func(Me.data(i).x, coeffs) - Me.data(i).y
            SSE += funcValue * funcValue
        Next i

        meanSqErr = SSE
        Return meanSqErr
    End Function

    ''' <summary>
    ''' Builds the product of the transposed Jacobian with the Jacobian over the free parameters
    ''' only. Free parameters are packed into consecutive rows and columns in coefficient order.
    ''' </summary>
    Private Sub ComputeCorrelationMatrix()
        Dim row As Integer = 0

        For i = 0 To Me.coefficients.Length - 1
            If Me.fixedIndices.Contains(i) Then Continue For
            Dim col As Integer = 0
            For j As Integer = 0 To Me.coefficients.Length - 1
                If Me.fixedIndices.Contains(j) Then Continue For
                Me.correlationMatrix(row, col) = ComputeCorrelationValue(i, j)
                col += 1
            Next j
            row += 1
        Next i
    End Sub

    Private Function ComputeCorrelationValue(alpha1 As Integer, alpha2 As Integer) As Double
        Dim channelValue As Double = 0.0
        For i = 0 To Me.data.Length - 1
            channelValue += derivFunc(data(i).x, coefficients, alpha1) * derivFunc(data(i).x, coefficients, alpha2)
        Next i
        If alpha1 = alpha2 Then
            ' Scales the diagonal by (1 + damper), e.g. 4.0 with damper 0.01 becomes 4.04. A zero
            ' diagonal, from a parameter that affects no point, gets damper added so the matrix
            ' stays invertible.
            channelValue *= (1 + Me.damper)
            If channelValue = 0 Then
                channelValue += Me.damper
            End If
        End If
        Return channelValue
    End Function

    Private Sub ComputeDeltaBeta()
        Dim freeIndex As Integer = 0

        For i = 0 To Me.coefficients.Count - 1
            If Me.fixedIndices.Contains(i) Then Continue For
            Me.deltaBeta(freeIndex) = ComputeDeltaBeta(i)
            freeIndex += 1
        Next i
    End Sub

    Private Function ComputeDeltaBeta(alpha As Integer) As Double
        Dim channelValue As Double = 0.0
        For i = 0 To Me.data.Count - 1
            ' Residual (y - f) times the partial, so the solved step moves the fit toward the
            ' data.
            channelValue += (Me.data(i).y - Me.func(Me.data(i).x, Me.coefficients)) * Me.derivFunc(Me.data(i).x, Me.coefficients, alpha)
        Next i
        Return channelValue
    End Function

    Private Sub ComputeBetaSums()
        Dim lastRowIndex As Integer
        Dim lastCorrelationMatrixIndex As Integer
        Dim freeParamCounter As Integer
        Dim channel As Integer

        ' The matrix is replaced by its inverse. This works only because ComputeCorrelationMatrix
        ' refills it on every iteration.
        Me.correlationMatrix = SquareMatrix.Inverse(Me.correlationMatrix)

        lastRowIndex = Me.correlationMatrix.rowLength - 1

        For freeParamCounter = 0 To lastRowIndex
            Me.betaSums(freeParamCounter) = 0.0
            lastCorrelationMatrixIndex = Me.correlationMatrix.colLength - 1
            For channel = 0 To lastCorrelationMatrixIndex
                Me.betaSums(freeParamCounter) += Me.correlationMatrix(freeParamCounter, channel) * Me.deltaBeta(channel)
            Next channel
        Next freeParamCounter
    End Sub

    Private Sub ComputeNewCoefficients()
        Dim freeIndex As Integer = 0
        Dim lastCoeffIndex As Integer = Me.coefficients.Length - 1

        For i = 0 To lastCoeffIndex
            If Me.fixedIndices.Contains(i) Then
                Me.newCoefficients(i) = Me.coefficients(i)
            Else
                ' betaSums is indexed by free position, so freeIndex advances only on free
                ' coefficients.
                Me.newCoefficients(i) = Me.coefficients(i) + Me.betaSums(freeIndex)
                freeIndex += 1
            End If
        Next
    End Sub

    Private Sub AcceptNewCoefficients()
        Dim lastCoeffIndex As Integer = Me.coefficients.Length - 1

        For i = 0 To lastCoeffIndex
            Me.coefficients(i) = Me.newCoefficients(i)
        Next i
    End Sub

    Private Function GetFirstPartialValue(x As Double, p() As Double, i As Integer) As Double
        Dim numerator As Double
        Dim denominator As Double

        Dim shiftedParams() As Double

        Dim funcAtXLow As Double
        Dim funcAtXHigh As Double

        ' Step h for the central difference (f(p + h) - f(p - h)) / (2h).
        denominator = 0.000000009

        ' Works on a copy so the coefficient array being fitted is not altered.
        shiftedParams = CType(p.Clone(), Double())
        shiftedParams(i) = p(i) + denominator
        funcAtXHigh = Me.func(x, shiftedParams)

        shiftedParams(i) = p(i) - denominator
        funcAtXLow = Me.func(x, shiftedParams)

        numerator = (funcAtXHigh - funcAtXLow)

        Return numerator / (2 * denominator)
    End Function
End Class
End Namespace

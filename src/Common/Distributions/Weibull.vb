Namespace Common.Distributions
    ''' <summary>
    ''' The standard weibull function can be used on coarse particles and consists of two paramters xM and N.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Weibull
        Inherits FragmentationDistribution
        Public ReadOnly Property xM() As Double
            Get
                Return m_xM
            End Get
        End Property
        Private ReadOnly m_xM As Double
        Public ReadOnly Property N() As Double
            Get
                Return m_n
            End Get
        End Property
        Private ReadOnly m_n As Double

        ''' <summary>
        ''' Reads xM then N, as writeToStream writes them.
        ''' </summary>
        Public Sub New(inputStream As System.IO.Stream)
            MyBase.New(inputStream)
            Dim bR As New System.IO.BinaryReader(inputStream)
            m_xM = bR.ReadDouble
            m_n = bR.ReadDouble
        End Sub

        ''' <summary>
        ''' Returns a double value which contains the cumulative percentage if mass passing of this distribution at position x.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function evaluateCumulative(x As Double) As Double
            ' At x = xM the result is 1 - 2^-1 = 0.5, so half passes at xM. For example, xM 100, N
            ' 2, x 200 give 1 - 2^-4 = 0.9375. No unit scaling is applied to x.
            Return 1 - 2 ^ (-(x / m_xM) ^ m_n)
        End Function
        ''' <summary>
        ''' Returns a double value at position x, which contains the value of the histogram at position x.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function evaluateHistogram(x As Double) As Double
            ' Derivative of evaluateCumulative. At x = 0 it is infinite for N below 1, ln2/xM for
            ' N equal to 1, and 0 for N above 1.
            Return m_n * 2 ^ (-(x / m_xM) ^ m_n) * x ^ (m_n - 1) * System.Math.Log(2) / (m_xM ^ m_n)
        End Function

        ''' <summary>
        ''' Writes the distribution to a stream; this could either be an empty memory stream or a file stream
        ''' </summary>
        ''' <param name="outuputStream"></param>
        ''' <remarks></remarks>
        Public Overrides Sub writeToStream(outuputStream As System.IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Dim bW As System.IO.BinaryWriter
            bW = New System.IO.BinaryWriter(outuputStream)
            ' Layout is xM then N as two doubles, and readers must use that order.
            bW.Write(Me.m_xM)
            bW.Write(Me.m_n)
            bW.Flush()
        End Sub
    End Class

End Namespace

Namespace Common.Distributions
    ''' <summary>
    ''' The Double Weibull distribution is also a fragmentation distribution and consists of four parameters xM, N, xMF, and NF
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DoubleWeibull
        Inherits FragmentationDistribution
        Private ReadOnly xm As Double
        Private ReadOnly n As Double
        Private ReadOnly m As Double
        Private ReadOnly xf As Double
        Private ReadOnly nf As Double
        Private ReadOnly mf As Double

        ''' <summary>
        ''' Reads xm, n, xf, nf, m, mf, as writeToStream writes them.
        ''' </summary>
        Public Sub New(inputStream As System.IO.Stream)
            MyBase.New(inputStream)
            Dim bR As New System.IO.BinaryReader(inputStream)
            xm = bR.ReadDouble
            n = bR.ReadDouble
            xf = bR.ReadDouble
            nf = bR.ReadDouble
            m = bR.ReadDouble
            mf = bR.ReadDouble
        End Sub

#Region "Public Functions"
        Public Overrides Function evaluateCumulative(x As Double) As Double
            ' Weighted sum of two Weibull curves, each giving half its weight at its own median
            ' size. For example, m 0.6, mf 0.4 and x = xm = xf yield 0.3 + 0.2 = 0.5. No unit
            ' scaling is applied to x.
            Return m * (1 - 2 ^ (-(x / xm) ^ n)) + mf * (1 - 2 ^ (-(x / xf) ^ nf))
        End Function
        Public Overrides Function evaluateHistogram(x As Double) As Double
            ' Term-by-term derivative of evaluateCumulative.
            Return m * n * 2 ^ (-(x / xm) ^ n) * x ^ (n - 1) * System.Math.Log(2) / xm ^ n + mf * nf * 2 ^ (-(x / xf) ^ nf) * x ^ (nf - 1) * System.Math.Log(2) / xf ^ nf
        End Function
        ''' <summary>
        ''' Writes the distribution to a stream; this could either be an empty memory stream or a file stream
        ''' </summary>
        ''' <param name="outuputStream"></param>
        ''' <remarks></remarks>
        Public Overrides Sub writeToStream(outuputStream As System.IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Dim bW As System.IO.BinaryWriter
            bW = New System.IO.BinaryWriter(outuputStream)
            ' The stream order is xm, n, xf, nf, m, mf, which differs from the field order; a
            ' reader must follow it.
            bW.Write(xm)
            bW.Write(n)
            bW.Write(xf)
            bW.Write(nf)
            bW.Write(m)
            bW.Write(mf)
        End Sub

#End Region
    End Class
End Namespace

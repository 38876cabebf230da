' Holds a binned fragmentation distribution read from a stream and answers cumulative and
' histogram lookups by turning a size into a bin index. While loading, the constructor builds a
' running cumulative table that exists only in memory. writeToStream writes the same header and
' the raw bin values, so reading that output back rebuilds the table. Both lookups use the bin
' width worked out at load time.
Namespace Common.Distributions
    Public Class ArbitraryDistribution
        Inherits FragmentationDistribution
        Private m_histogramValues() As Double
        Private m_numberOfBins As Integer
        Private m_maxSize As Double
        Private m_delta As Double
        Private m_versionWhenLastDistributionWasWritten As Integer
        ''' <summary>
        ''' Entry i is the sum of bins 0..i, divided by m_versionWhenLastDistributionWasWritten and
        ''' scaled by m_cumulativeMaxValue; only readFromStream fills it.
        ''' </summary>
        Private m_cumulativeHist() As Double
        Private m_cumulativeMaxValue As Double 'maximale höhe der cumulation
        Private m_reserved As Integer

        Public Sub New(inputStream As System.IO.Stream)
            MyBase.New(inputStream)
            readFromStream(inputStream)
        End Sub

        Public Overrides Function evaluateCumulative(x As Double) As Double
            Dim index As Integer
            Dim result As Double
            ' Infinite x of either sign returns 1 without a table lookup.
            If Double.IsInfinity(x) = True Then
                Return 1.0
            End If
            result = 0
            x /= 1000 'Distributions are in metres, which leads to very small numbers upon calculation
            If x > 0 Then
                ' Example: 10 bins over a max size of 0.5 give a width of 0.05, so x = 120 becomes
                ' 0.12 and lands in bin 2 (2.4 truncated).
                index = CInt(System.Math.Truncate(x / m_delta))
                ' Sizes past the last bin read the last cumulative entry, so large x saturates; x
                ' at or below zero leaves the result at 0.
                If index > m_numberOfBins - 1 Then index = m_numberOfBins - 1
                result = m_cumulativeHist(index)
            End If
            ' An overshoot of up to 1.01 is tolerated and clipped to 1 on return; anything larger
            ' throws.
            If result > 1.01 Then
                Throw New Exception("")
            End If
            Return System.Math.Min(1, result)
        End Function
        Public Overrides Function evaluateHistogram(x As Double) As Double
            Dim index As Integer
            Dim result As Double
            result = 0
            x /= 1000
            ' Sizes outside (0, maxSize] after scaling give 0, so the clamp below matters only
            ' near maxSize, where truncation can give index numberOfBins.
            If x > 0 And x <= m_maxSize Then
                index = CInt(System.Math.Truncate(x / m_delta))
                If index > m_numberOfBins - 1 Then index = m_numberOfBins - 1
                result = m_histogramValues(index) / m_versionWhenLastDistributionWasWritten
            End If
            Return result
        End Function

        ''' <summary>
        ''' Loads the distribution from the given stream
        ''' </summary>
        ''' <param name="inputStream"></param>
        ''' <remarks></remarks>
        Private Sub readFromStream(inputStream As System.IO.Stream)
            Dim bR As System.IO.BinaryReader
            bR = New System.IO.BinaryReader(inputStream)
            ' The field order must match writeToStream: bin count, max size, divisor, cumulative
            ' scale, then one double per bin.
            m_numberOfBins = bR.ReadInt32
            m_maxSize = bR.ReadDouble
            m_versionWhenLastDistributionWasWritten = bR.ReadInt32
            m_delta = m_maxSize / m_numberOfBins
            m_cumulativeMaxValue = bR.ReadDouble
            ReDim m_histogramValues(m_numberOfBins - 1)
            ReDim m_cumulativeHist(m_numberOfBins - 1)
            Dim sumHist As Double = 0
            Dim maxIndex As Integer = m_numberOfBins - 1
            Dim i As Integer = 0
            While i <= maxIndex
                m_histogramValues(i) = bR.ReadDouble
                'calculate cummulation
                sumHist = sumHist + m_histogramValues(i)
                ' Example: with a divisor of 4, a scale of 1 and bins 1, 2, 1, the table becomes
                ' 0.25, 0.75, 1.0.
                m_cumulativeHist(i) = sumHist / m_versionWhenLastDistributionWasWritten * m_cumulativeMaxValue
                i += 1
            End While
        End Sub

        Public Overrides Sub writeToStream(outuputStream As System.IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)
            Dim bW As System.IO.BinaryWriter
            bW = New System.IO.BinaryWriter(outuputStream)
            bW.Write(m_numberOfBins)
            bW.Write(m_maxSize)
            bW.Write(m_versionWhenLastDistributionWasWritten)
            bW.Write(m_cumulativeMaxValue)
            ' Only the raw bin values are written; readFromStream rebuilds the cumulative table
            ' from them.
            For Each histValue As Double In m_histogramValues
                bW.Write(histValue)
            Next
            bW.Flush()
        End Sub

    End Class
End Namespace

Namespace Common.Distributions
    ''' <summary>
    ''' Provides an interface for all fragmentation distributions.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class FragmentationDistribution
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Writes the distribution to a stream; this could either be an empty memory stream or a file stream
        ''' </summary>
        ''' <param name="outputStream"></param>
        ''' <remarks></remarks>
        Public MustOverride Sub writeToStream(outputStream As System.IO.Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version)

        ''' <summary>
        ''' Returns a double value which contains the cumulative percentage of mass passing of this distribution at position x.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function evaluateCumulative(x As Double) As Double

        ''' <summary>
        ''' Returns a double value at position x, which contains the value of the histogram at position x.
        ''' </summary>
        ''' <param name="x"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function evaluateHistogram(x As Double) As Double

        ''' <summary>
        ''' Constructor for subclasses that set up their own state.
        ''' </summary>
        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Constructor for subclasses that load their own state from the stream, in the layout their writeToStream writes.
        ''' </summary>
        Public Sub New(inputStream As System.IO.Stream)

        End Sub

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    End Class
End Namespace

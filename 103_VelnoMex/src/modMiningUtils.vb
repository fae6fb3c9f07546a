''' <summary>
''' Data-mining statistics of one input of a solver (019 CMatrix, 030 CNeuralNetwork): per bin of
''' the input, the target's average, median, extremes, bounds, spread, quartiles and sample count;
''' and the input's own mean and standard deviation, by which the network rescales it. 084's
''' analysis forms show them.
''' </summary>
Public Module modMiningUtils

    Public Structure tVariableStatistics
        Public afAvg() As Single
        Public afMedian() As Single
        Public afMax() As Single
        Public afMin() As Single
        Public afBinHigh() As Single
        Public afBinLow() As Single
        Public anSamples() As Integer
        Public afStDev() As Single
        Public afQuartileUp() As Single
        Public afQuartileDown() As Single
        Public dAverage As Double
        Public dStandardDeviation As Double
    End Structure

End Module

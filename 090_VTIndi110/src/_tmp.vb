Partial Public Class CIndicatorLib
    Public Overrides Function indEaseOfMovement(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afEOM() As Single) As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function indMax(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues() As Single) As Single
        Throw New NotImplementedException
    End Function
    Public Overrides Function indMaxArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
        Throw New NotImplementedException
    End Function
    Public Overrides Function indMinArray(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afValues1() As Single, ByRef afValues2() As Single) As Single()
        Throw New NotImplementedException
    End Function
    Public Overrides Function indMovingMaximum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal nPeriods As Integer, ByRef afValues() As Single) As Single()
        Throw New NotImplementedException
    End Function
    Public Overrides Function indMovingMinimum(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal nPeriods As Integer, ByRef afValues() As Single) As Single()
        Throw New NotImplementedException
    End Function
    Public Overrides Function indNegVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function indPosVolumeIndex(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByRef afVI() As Single) As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function indVolatilityBreakout(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriodsATR As Integer, ByVal lPeriodsMedian As Integer, ByRef afVolatilityBreak() As Single) As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function indVolumePriceTrend(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afClose() As Single, ByRef afVol() As Single, ByVal lNumPeriods As Integer, ByRef afVPT() As Single) As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function indWeightedClose(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afWeightedClose() As Single) As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function indZigZag(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal afHigh As Single(), ByVal afLow As Single(), ByVal nPeriods As Integer, ByRef anPeaks() As Integer, ByRef anValleys() As Integer) As Boolean
        Throw New NotImplementedException
    End Function
    Public Overrides Function indZigZagOld(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByVal fPercentAdjusted As Single, ByRef anPeaks() As Integer, ByRef anValleys() As Integer) As Boolean
        Throw New NotImplementedException
    End Function
End Class

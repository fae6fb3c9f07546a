Option Explicit On

Imports ZenveLor

Partial Public Class CTrendline

    ''' <summary>
    ''' A line that needs a least-squares correlation of at least fReqCorrelation (RSquared) over
    ''' at least nMinPoints touching pivots (MinPoints).
    ''' </summary>
    Public Sub New(ByVal fReqCorrelation As Single, ByVal nMinPoints As Integer)
        mfReqCorrelation = fReqCorrelation
        mnMinPoints = nMinPoints
        InitReportVars()
    End Sub

    Partial Public Structure structData

        ''' <summary>
        ''' One series: lows and highs (ArrData by enuDataSelection), closes (Nothing for an
        ''' indicator, whose value stands in both lows and highs) and the data provider.
        ''' </summary>
        Public Sub New(ByVal afLow() As Single, ByVal afHigh() As Single, ByVal afClose() As Single, ByVal oDataProvider As CNSDPBase, ByVal bIndicator As Boolean)
            ArrData = New Single()() {afLow, afHigh}
            ArrClose = afClose
            oDP = oDataProvider
            NumRec = oDataProvider.NumRec
            bIsIndicator = bIndicator
        End Sub

    End Structure

End Class

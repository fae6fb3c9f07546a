Imports ZenveLor

''' <summary>
''' Channels: a run of bars whose bodies keep to a band no wider than parameter 0 ATRs around the
''' least-squares line of their closes, the line rising or falling by at least parameter 3 band
''' widths over the run; a close above the band is a long breakout and one below it a short one.
''' </summary>
Public Class CPatternChannels
    Inherits CPatternBand

    Public Sub New()
        MyBase.New(New String() {"CHR", "CHF"}, New String() {"Rising Channel", "Falling Channel"})
        InitializeDescription("Channels", "CHN", "Rising and falling channels: bodies held in a sloping band around the trend of their closes, left by a close above or below it.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(4, New String() {"Maximum Width (ATR)", "Minimum Length", "Maximum Length", "Minimum Travel (Widths)"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat}, _
                             New Single() {4, 15, 100, 1})
        mabParmIsEditable = New Boolean() {True, True, True, True}
        InitializeSystemMeasurements(2, New String() {"Length", "Width"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub

    Protected Overrides Function BandFits(ByVal oDP As CNSDPBase, ByVal afOpen() As Single, ByVal afClose() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                          ByRef fLowStart As Single, ByRef fLowEnd As Single, ByRef fHighStart As Single, ByRef fHighEnd As Single, ByRef nSubPattern As Integer) As Boolean
        Dim fCorrelation, fLow, fHigh As Single
        Dim fCoefA, fCoefB As Double

        FitBand(afOpen, afClose, nStartRec, nEndRec, fCoefA, fCoefB, fCorrelation, fLow, fHigh)
        If fHigh - fLow > mafParamValue(0) * oDP.ATR(nEndRec - 1) Then Return False
        If Math.Abs(fCoefB) * (nEndRec - 1 - nStartRec) < mafParamValue(3) * (fHigh - fLow) Then Return False

        fLowStart = CSng(CLeastSquares.Value(fCoefA, fCoefB, nStartRec)) + fLow
        fLowEnd = CSng(CLeastSquares.Value(fCoefA, fCoefB, nEndRec)) + fLow
        fHighStart = CSng(CLeastSquares.Value(fCoefA, fCoefB, nStartRec)) + fHigh
        fHighEnd = CSng(CLeastSquares.Value(fCoefA, fCoefB, nEndRec)) + fHigh
        nSubPattern = CInt(IIf(fCoefB > 0, 0, 1))
        Return True
    End Function

End Class

Imports ZenveLor

''' <summary>
''' Trading ranges: a run of bars whose bodies stay between a level support and resistance no
''' further apart than parameter 0 ATRs, while the closes drift by at most parameter 3 times that
''' height; a close above the range is a long breakout and one below it a short one.
''' </summary>
Public Class CPatternRanges
    Inherits CPatternBand

    Public Sub New()
        MyBase.New(New String() {"RNG"}, New String() {"Range"})
        InitializeDescription("Ranges", "RNG", "Trading ranges: bodies held between a level support and resistance, left by a close above or below them.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(4, New String() {"Maximum Height (ATR)", "Minimum Length", "Maximum Length", "Maximum Drift (Heights)"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat}, _
                             New Single() {3, 10, 60, 0.5})
        mabParmIsEditable = New Boolean() {True, True, True, True}
        InitializeSystemMeasurements(2, New String() {"Length", "Height"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub

    Protected Overrides Function BandFits(ByVal oDP As CNSDPBase, ByVal afOpen() As Single, ByVal afClose() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                          ByRef fLowStart As Single, ByRef fLowEnd As Single, ByRef fHighStart As Single, ByRef fHighEnd As Single, ByRef nSubPattern As Integer) As Boolean
        Dim nXSupport, nXResistance As Integer
        Dim fSupport, fResistance, fCorrelation, fLow, fHigh As Single
        Dim fCoefA, fCoefB As Double

        FindSupportResistance(afOpen, afClose, nStartRec, nEndRec, nXSupport, fSupport, nXResistance, fResistance)
        If fResistance - fSupport > mafParamValue(0) * oDP.ATR(nEndRec - 1) Then Return False
        FitBand(afOpen, afClose, nStartRec, nEndRec, fCoefA, fCoefB, fCorrelation, fLow, fHigh)
        If Math.Abs(fCoefB) * (nEndRec - 1 - nStartRec) > mafParamValue(3) * (fResistance - fSupport) Then Return False

        fLowStart = fSupport : fLowEnd = fSupport
        fHighStart = fResistance : fHighEnd = fResistance
        nSubPattern = 0
        Return True
    End Function

End Class

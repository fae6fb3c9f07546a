Imports ZenveLor

''' <summary>
''' Scallops: from a lip at the start of the run price rounds away by at least parameter 0 ATRs,
''' turning in the middle half of the run, and comes at least half way back. An ascending scallop
''' (lip at the run's highest body top, a rounded dip) is broken by a close above the lip; a
''' descending one (lip at the lowest body bottom, a rounded top) by a close below it. A close
''' beyond the far side of the band breaks the scallop the other way.
''' </summary>
Public Class CPatternScallops
    Inherits CPatternBand

    Public Sub New()
        MyBase.New(New String() {"SCA", "SCD"}, New String() {"Ascending Scallop", "Descending Scallop"})
        InitializeDescription("Scallops", "SCL", "Ascending and descending scallops: a rounded dip or top away from a lip, broken out past the lip.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(3, New String() {"Minimum Depth (ATR)", "Minimum Length", "Maximum Length"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {2, 10, 60})
        mabParmIsEditable = New Boolean() {True, True, True}
        InitializeSystemMeasurements(2, New String() {"Length", "Depth"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub

    Protected Overrides Function BandFits(ByVal oDP As CNSDPBase, ByVal afOpen() As Single, ByVal afClose() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                                          ByRef fLowStart As Single, ByRef fLowEnd As Single, ByRef fHighStart As Single, ByRef fHighEnd As Single, ByRef nSubPattern As Integer) As Boolean
        Dim nXSupport, nXResistance As Integer
        Dim fSupport, fResistance As Single
        Dim nQuarter As Integer = (nEndRec - nStartRec) \ 4
        Dim nLast As Integer = nEndRec - 1
        Dim fDepth As Single = mafParamValue(0) * oDP.ATR(nLast)

        FindSupportResistance(afOpen, afClose, nStartRec, nEndRec, nXSupport, fSupport, nXResistance, fResistance)
        If fResistance - fSupport < fDepth Then Return False

        If nXResistance = nStartRec And nXSupport >= nStartRec + nQuarter And nXSupport <= nLast - nQuarter _
           And Math.Max(afOpen(nLast), afClose(nLast)) >= (fSupport + fResistance) / 2 Then
            nSubPattern = 0
        ElseIf nXSupport = nStartRec And nXResistance >= nStartRec + nQuarter And nXResistance <= nLast - nQuarter _
           And Math.Min(afOpen(nLast), afClose(nLast)) <= (fSupport + fResistance) / 2 Then
            nSubPattern = 1
        Else
            Return False
        End If

        fLowStart = fSupport : fLowEnd = fSupport
        fHighStart = fResistance : fHighEnd = fResistance
        Return True
    End Function

End Class

Option Explicit On
Option Strict On

''' <summary>
''' Camarilla pivot levels.
''' </summary>
Friend Module Levels

    ''' <summary>
    ''' Levels around the session open from the previous session's range H - L: R1 to R4 lie
    ''' 1.1 * range / 12, / 6, / 4 and / 2 above the open, S1 to S4 as far below, the pivot is
    ''' (H + L + open) / 3 and the breakout level open * H / L. Example: open 100, H 104, L 96 give
    ''' R1 100.7333, R4 104.4, S4 95.6, pivot 100, breakout 108.3333.
    ''' CindCamPivot takes R1 to R4 into its variables fR4 to fR1 and draws them as its lines R1 to R4.
    ''' </summary>
    Friend Sub CamarillaLevels(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single,
                               ByRef fR1 As Single, ByRef fR2 As Single, ByRef fR3 As Single, ByRef fR4 As Single, ByRef fPivot As Single,
                               ByRef fS1 As Single, ByRef fS2 As Single, ByRef fS3 As Single, ByRef fS4 As Single, ByRef fBreakout As Single)
        Dim fRange As Single = (fHigh - fLow) * 1.1F

        fR1 = fOpen + fRange / 12
        fR2 = fOpen + fRange / 6
        fR3 = fOpen + fRange / 4
        fR4 = fOpen + fRange / 2
        fS1 = fOpen - fRange / 12
        fS2 = fOpen - fRange / 6
        fS3 = fOpen - fRange / 4
        fS4 = fOpen - fRange / 2
        fPivot = (fHigh + fLow + fOpen) / 3
        If fLow > 0 Then fBreakout = fOpen * fHigh / fLow Else fBreakout = fR4
    End Sub

End Module

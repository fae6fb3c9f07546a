' Defines a long-only oscillator trading system that watches a Wilder-style RSI of closing prices
' for a sharp drop. CreateSignals handles a requested record range and CreatePlot handles the
' whole series. Both pass into RunSignals, which reads the period parameter, builds the RSI with
' indStdRSI and tests each bar against a four-bar decline rule. Each bar that matches gets a long
' marker at its close. The three overridden members log any exception the native filter accepts
' instead of rethrowing it.
Option Strict On
Option Explicit On

Public Class CSystemT3S2
    Inherits ZenveLor.CSystemBase

    'amount of periods required to obtain a Standard RSI value
    Private mnPeriods As Integer

    Public Sub New()
        MyBase.New()
        InitializeDescription("T3S2", "T3S2", "Long when the standard RSI falls four bars in a row from under 60 and crosses below 10.")
        InitializeSystem(ZenveLor.enuSystemClass.enuSystemClassOscillator)
        ' Parameter 0 is the RSI period, defaulting to 14; WarmupPeriod and RunSignals both read
        ' it from index 0.
        InitializeParameters(0, "RSI Periods", ZenveLor.enuParamType.enuParamTypePeriod, 14)
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim lRet As Integer
        Dim sErrorDescription As String

        sErrorDescription = String.Empty

        Try

            ' The RSI period plus the three earlier bars the decline test looks back over; the
            ' default 14 gives 17. If the exception is caught here, lRet stays 0.
            lRet = CInt(afMaxParm(0)) + 3

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorDescription)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)

        End Try

        Return lRet
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                    ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, _
                    ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sErrorDescription As String

        sErrorDescription = String.Empty

        Try

            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorDescription)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)

        End Try
    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, _
                    ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                    ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sErrorDescription As String

        sErrorDescription = String.Empty

        Try

            ' Plotting always scans the full series, from record 0 to the last.
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorDescription)

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)

        End Try
    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                           ByVal oDP As ZenveLor.CNSDPBase, _
                           ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                           ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean)

        Dim nNumRec As Integer
        Dim afClose() As Single, nStdRSI() As Single
        Dim i As Integer

        nNumRec = lEndRec - lStartRec + 1
        mnPeriods = CInt(Me.ParameterValue(0))

        ' An empty or inverted range, a negative bound or a period under 1 ends the run with no
        ' signals.
        If nNumRec <= 0 Or (mnPeriods < 1) Then Exit Sub
        If lEndRec < 0 Then Exit Sub
        If lStartRec < 0 Then Exit Sub
        If lStartRec > lEndRec Then Exit Sub

        'Make whatever we need to make
        afClose = oDP.ArrClose

        ' The RSI array gets lEndRec + 1 entries, with index 0 left at zero; a series shorter than
        ' the period yields no signals.
        If indStdRSI(lStartRec, nNumRec, afClose, _
            mnPeriods, nStdRSI) = False Then Exit Sub

        'Compute the system to find those bars which would cause it's signals
        'and deposit it's markers into the indicator library

        For i = System.Math.Max(lStartRec + mnPeriods - 1, 3) To lEndRec
            ' Requires RSI to fall on each of the last three bars, starting under 60, and to cross
            ' below 10 on this bar. Example: 55, 30, 12, 8 qualifies, but 55, 30, 9, 8 does not.
            ' The loop start of at least 3 keeps i - 3 inside the array.
            If nStdRSI(i) < nStdRSI(i - 1) _
               AndAlso nStdRSI(i - 1) < nStdRSI(i - 2) _
               AndAlso nStdRSI(i - 2) < nStdRSI(i - 3) _
               AndAlso nStdRSI(i - 3) < 60 _
               AndAlso nStdRSI(i) < 10 _
               AndAlso nStdRSI(i - 1) >= 10 Then

                oSignals.AddSignalToPlot(ZenveLor.enuSignals.enuSignalsLong, i, afClose(i), ZenveLor.enuPCDChartZone.enuChartZonePricePlot)

            End If
        Next i

    End Sub

    ''' <summary>
    ''' Returns False without filling afStdRSI when the range is empty, runs past afClose, or is
    ''' shorter than nPeriods.
    ''' </summary>
    Private Shared Function indStdRSI(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal afClose() As Single, _
                 ByVal nPeriods As Integer, ByRef afStdRSI() As Single) As Boolean
        Dim lRec As Integer
        Dim fDiffClose As Single
        Dim fCU As Single
        Dim fCD As Single
        Dim fSU As Single
        Dim fSD As Single
        Dim fRS As Single

        'PURPOSE: Computes Wilder's RSI (Relative Strength Index) array called afStdRSI() for the stock.  This is a momentum oscillator useful for recognizing potential overbought (market is going to drop) and oversold (market is going to rise) turning points. http://www.traderslibrary.com/Store/Trading/rsi.aspx

        If nNumRec <= 0 Then Return False
        If (nStartRec + nNumRec - 1) < 0 Then Return False
        If (nStartRec + nNumRec) > afClose.Length Then Return False
        If nPeriods > (nStartRec + nNumRec - 1) Or nPeriods <= 0 Then Return False

        'Make it so
        ReDim afStdRSI(nStartRec + nNumRec - 1)

        ' Smoothing starts from zero at bar 1, with no seed average, so early values lean toward
        ' the first moves.
        For lRec = 1 To (nStartRec + nNumRec - 1)

            'Compute U/D
            fDiffClose = afClose(lRec) - afClose(lRec - 1)
            fCU = CSng(IIf(fDiffClose > 0, fDiffClose, 0))
            fCD = CSng(IIf(fDiffClose < 0, -fDiffClose, 0))

            'Compute RSI and average for each bar
            fSU = (fSU * (nPeriods - 1) + fCU) / nPeriods
            fSD = (fSD * (nPeriods - 1) + fCD) / nPeriods
            ' When the average loss is zero and there are gains, the RSI is 100. With neither,
            ' the previous ratio is kept.
            If fSD <> 0 Then
                ' For example, fSU 0.3 and fSD 0.1 give 3 and an RSI of 75; if both averages are
                ' still zero, fRS is 0 and the RSI is 0.
                fRS = fSU / fSD
            End If
            afStdRSI(lRec) = CSng(IIf(fSD = 0 AndAlso fSU <> 0, 100, 100 - 100 / (1 + fRS)))

        Next lRec

        'Return True on success
        indStdRSI = True

    End Function

End Class

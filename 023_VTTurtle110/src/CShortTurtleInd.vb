Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

''' <summary>
''' Indicator reporting the result of the last completed short breakout trade. Parameters in order
''' are EntryPeriods, ExitPeriods, ExitSize and ATRPeriods.
''' </summary>
Public Class CShortTurtleInd
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Turtle Trade Short Indicator", "TTShort", "Profit of the last closed short turtle trade: entry on a close below the entry channel low, exit on a close above the exit channel high or the ATR stop.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(0, "Entry Periods", enuParamType.enuParamTypePeriod, 55)
        InitializeParameters(1, "Exit Periods", enuParamType.enuParamTypePeriod, 20)
        InitializeParameters(2, "Exit Size", enuParamType.enuParamTypeFloat, 2)
        InitializeParameters(3, "ATR Periods", enuParamType.enuParamTypePeriod, 20)
        InitializeDisplaySettings(1, New String() {"Last Trade"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        'Plots the last trade indicator together with its high/low range
        '\Params: 0: EntryPeriods, 1: ExitPeriods, 2: ExitSize, 3: ATRPeriods

        Dim sNativeInfo As String = String.Empty

        ' Exceptions are caught only when FilterNativeException accepts them in the When filter,
        ' which runs before the stack unwinds, so the native exception pointers are still
        ' readable. Any other exception propagates to the caller.
        Try
            Dim afLongEP() As Single
            Dim afLongIndicator() As Single
            Dim afShortIndicator() As Single

            ReDim afLongEP(oDP.NumRec - 1)
            ReDim afLongIndicator(oDP.NumRec - 1)
            ReDim afShortIndicator(oDP.NumRec - 1)

            Dim fTempH As Single
            Dim fTempL As Single

            ' Both bounds start at zero, so the plotted range always includes zero. Results of 1
            ' to 4 give high 4 and low 0; results of -3 to 5 give 5 and -3.
            fTempH = 0
            fTempL = 0

            ' bLong is False, so afLongEP receives short trade results. Nothing is plotted when
            ' the calculation fails.
            If indLastTrade(oIndicators, 0, oDP.NumRec, _
                            Me.ParameterValue(0), _
                            Me.ParameterValue(1), _
                            Me.ParameterValue(2), _
                            Me.ParameterValue(3), _
                            oDP, afLongEP, False) Then
                Dim n As Integer

                'Find high/low for range
                For n = 0 To oDP.NumRec - 1
                    fTempH = Math.Max(afLongEP(n), fTempH)
                    fTempL = Math.Min(afLongEP(n), fTempL)
                Next n
                ' The range lines are flat: every bar carries the same high and the same low.
                For n = 0 To oDP.NumRec - 1
                    afLongIndicator(n) = fTempH
                    afShortIndicator(n) = fTempL
                Next n
                Call oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLongEP, Me.ArrLineColor(0), Me.ArrLineStyle(0), Me.ArrLineWidth(0), afLongIndicator, afShortIndicator)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        'Will use this routine to supply both the long and the short indicators
        '\Params: 0: EntryPeriods, 1: ExitPeriods, 2: ExitSize, 3: ATRPeriods
        Dim sNativeInfo As String = String.Empty

        Try
            ReDim afLongIndicator(oDP.NumRec - 1)

            If indLastTrade(oIndicators, 0, oDP.NumRec, _
                            Me.ParameterValue(0), _
                            Me.ParameterValue(1), _
                            Me.ParameterValue(2), _
                            Me.ParameterValue(3), _
                            oDP, afLongIndicator, False) Then
                ' Both outputs refer to the same array, so a change made through one shows in the
                ' other.
                afShortIndicator = afLongIndicator
                bSeperateArrays = False
                ' If the calculation fails the function falls through and returns False.
                Return True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Simulates one position at a time and writes, from bar lStartRec + iFirst on, the profit or
    ''' loss of the most recently closed trade. The value stays 0 until the first exit, and earlier
    ''' bars are not written. Every early exit returns False and leaves afIndicator untouched.
    ''' </summary>
    Friend Shared Function indLastTrade(ByVal oIndicators As CIndicatorLibBase, _
                           ByVal lStartRec As Integer, _
                           ByVal lNumRec As Integer, _
                           ByVal nEntryPeriods As Integer, _
                           ByVal nExitPeriods As Integer, _
                           ByVal fExitSize As Single, _
                           ByVal nATRPeriods As Integer, _
                           ByRef oDP As CNSDPBase, _
                           ByRef afIndicator() As Single, _
                           ByVal bLong As Boolean) As Boolean
        '<07/11/2008>

        '\Input Params:
        'nEntryPeriods - Number of days for a high entry
        'nExitPeriods - Number of days for a exit Low
        'fExitSize - Multiplier on ATR
        'nATRPeriods - Number of days for an ATR
        'afIndicator - the output array of the indicator
        'bLong - determines if you want long or short oriented profit taking

        '\Basics:
        'NOTE: This indicator should be universally applicable to ALL
        'indicators for which their is an article made about the system.
        'Begin calculating the indicator
        'You need a top high line and a bottom low line
        'when price closes above the high line, return to buy next opening
        'when price is > low line change a buy to a sell, and a sell to a buy
        'buy stops = short risk * ATR * exit size
        'sell stops = short risk * ATR * exit size
        'high line buy stop reverses everything
        'low line sell stop reverses everything

        '\How Used in NST
        'a)     Define a standard system where the indicator is used	//And define the system
        'b)     Define an indicator filtered system where the indicator      'Symbol = IND
        'c)     Define a filter where the indicator is used          'Symbol = INDFILTER
        'RULE 1:  IF IND <> 0 the filter passes

        'Declare variables
        Dim nLastEP As Single       'Last Entry price
        Dim nPriorHighEP() As Single    'Prior High over the period of N days
        Dim nPriorLowEP() As Single     'Prior Low over the period of N days
        Dim nExitHighEP() As Single     'Prior High over the period of M days
        Dim nExitLowEP() As Single      'Prior Low over the period of M days
        Dim nClose() As Single      'closing price
        Dim nLastTradeResult As Single  'result of the last completed trade
        Dim nVolAvg() As Single     'Average volatility over ATR time period
        Dim nTradeDiff As Single    'difference between last EP and current exit point
        Dim bOn As Boolean          'Bias
        Dim nHighPivot As Single    'ExitSize trailing stop
        Dim i As Integer            'counter

        'Size all the dimensions to the datasize
        ReDim nPriorHighEP(oDP.NumRec - 1)
        ReDim nPriorLowEP(oDP.NumRec - 1)
        ReDim nExitHighEP(oDP.NumRec - 1)
        ReDim nExitLowEP(oDP.NumRec - 1)
        ReDim nClose(oDP.NumRec - 1)
        ReDim nVolAvg(oDP.NumRec - 1)

        'Calculate Prices
        'Find the highest high over the period of N days
        'Find the lowest low over the period of N days
        'Find the highest high over the period of M days
        'Find the lowest low over the period of M days
        Dim iFirst As Integer = System.Math.Max(System.Math.Max(nATRPeriods, nEntryPeriods), nExitPeriods)

        If lStartRec < 0 Or lNumRec <= 0 Then
            Exit Function
        End If

        If (lStartRec + lNumRec - 1) < 0 Then
            Exit Function
        ElseIf (lStartRec + lNumRec - 1) > oDP.NumRec Then
            Exit Function
        End If

        If Not oIndicators.indHighestHigh(lStartRec, lNumRec, oDP.ArrHigh(), nEntryPeriods, nPriorHighEP) Then
            Exit Function
        End If

        If Not oIndicators.indHighestHigh(lStartRec, lNumRec, oDP.ArrHigh(), nExitPeriods, nExitHighEP) Then
            Exit Function
        End If

        If Not oIndicators.indLowestLow(lStartRec, lNumRec, oDP.ArrLow(), nEntryPeriods, nPriorLowEP) Then
            Exit Function
        End If

        If Not oIndicators.indLowestLow(lStartRec, lNumRec, oDP.ArrLow(), nExitPeriods, nExitLowEP) Then
            Exit Function
        End If

        ' nClose now refers to the close array of oDP rather than the one sized above.
        nClose = oDP.ArrClose

        If Not oIndicators.indWildersVolatility(lStartRec, lNumRec, oDP.ArrHigh, oDP.ArrLow, nClose, nATRPeriods, nVolAvg) Then
            Exit Function
        End If

        If bLong = True Then
            'Begin Trade Chain
            For i = lStartRec + iFirst To lStartRec + lNumRec - 1 Step 1
                'Check if the price has closed higher than Prior high
                'within the warm up period.. If so, we will start the trade chain.
                If bOn = False And nClose(i) > nPriorHighEP(i - 1) Then
                    bOn = True
                    'Set Last Entry Price to close
                    nLastEP = nClose(i)
                    'Set the ExitSize stop below the entry
                    nHighPivot = nLastEP - (fExitSize * nVolAvg(i))
                ElseIf bOn = True Then
                    'This is an exit so find the difference between
                    'last entry price and today's price.
                    nTradeDiff = nClose(i) - nLastEP
                    ' Because this branch is an ElseIf of the entry test, an exit bar cannot open
                    ' a new trade; re-entry is possible from the next bar.
                    If nClose(i) < nExitLowEP(i - 1) Or nClose(i) <= nHighPivot Then
                        'This is an exit
                        bOn = False
                        nLastTradeResult = nTradeDiff
                    End If
                End If
                ' Carries the last result forward, so the value changes only on exit bars.
                afIndicator(i) = nLastTradeResult
            Next i
        Else
            'Begin Trade Chain
            For i = lStartRec + iFirst To lStartRec + lNumRec - 1 Step 1
                'Check if the price has closed lower than Prior low
                'within the warm up period.. If so, we will start the trade chain.
                If bOn = False And nClose(i) < nPriorLowEP(i - 1) Then
                    bOn = True
                    'Set Last Entry Price to close
                    nLastEP = nClose(i)
                    'Set the ExitSize stop above the entry
                    nHighPivot = nLastEP + (fExitSize * nVolAvg(i))
                ElseIf bOn = True Then
                    'This is an exit so find the difference between
                    'last entry price and today's price.
                    nTradeDiff = nLastEP - nClose(i)
                    If nClose(i) > nExitHighEP(i - 1) Or nClose(i) >= nHighPivot Then
                        'This is an exit
                        bOn = False
                        nLastTradeResult = nTradeDiff
                    End If
                End If
                afIndicator(i) = nLastTradeResult
            Next i
        End If

        Return True

    End Function
End Class

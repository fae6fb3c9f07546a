Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Marks a BUY on each bar where PivotBars writes a positive value, which happens only when a
''' confirmed low pivot is higher than the one before it.
''' </summary>
Public Class CNSP33System
    Inherits CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("NSP-33", "NSP33", "Buys when a confirmed low pivot is higher than the one before it.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sFILE As String = ""

        ' Exceptions are caught only when FilterNativeException accepts them, and other exceptions
        ' pass to the caller. After logging, the function returns its default of False.
        Try

            ValidParameters = True
            Exit Function

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try

    End Function

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)
        Dim sFILE As String = ""

        Try


            Exit Sub

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try

    End Sub

    ''' <summary>
    ''' Always 100 whatever the parameters, so CreateSignals never marks a bar earlier than
    ''' nStartRec + 100.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sFILE As String = ""

        Try


            WarmupPeriod = 100

            Exit Function

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sFILE As String = ""

        Try

            ' Sized to every record, because PivotBars indexes it by absolute bar number across
            ' the whole series.
            Dim fLongIndicator() As Single
            Dim nBar As Integer

            'let computal funkctions get the current values and  save computal time
            Dim nWarmupPeriod As Integer = WarmupPeriod(mafParamValue)

            'ensure there is enough data
            If nEndRec < nStartRec Then Exit Sub
            ' PivotBars starts at bar 21 and its initialization reads bar 20, so at least 22
            ' records are needed.
            If oDP.NumRec <= 21 Then Exit Sub

            'set array sizes
            ReDim fLongIndicator(oDP.NumRec - 1)

            'call library function to calulate pivot values
            If PivotBars(oDP, oIndicators, fLongIndicator, True, -1.0F, 40) = False Then Exit Sub

            'loop thru each bar in the specified range
            For nBar = nStartRec To nEndRec

                ' The higher-low branch stores afLowPivot(0) - afLowPivot(1) > 0. The lower-high
                ' branch stores a negative difference, and bars never evaluated stay 0, so only
                ' higher lows reach AddSignal.
                If fLongIndicator(nBar) > 0 Then

                    'see that we have skipped the necessary warmup period
                    If nBar < nStartRec + nWarmupPeriod Then
                        'we have not
                        'do nothing
                    ElseIf nBar > nEndRec Then
                        'do nothing
                    Else
                        'add a buy sigma
                        Call oSignals.AddSignal(ZenveLor.enuSignals.enuSignalsLong, nBar)
                    End If

                End If
            Next nBar

            Exit Sub

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFILE)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sFILE, False)
        End Try


    End Sub


    ''' <summary>
    ''' Returns False if the volatility call fails, True once every bar from nStartPoint has been
    ''' scanned. Only the higher-low and lower-high branches write a nonzero value. A bar where
    ''' bSignal is True but neither branch matches gets 0, and bars where bSignal is False are left
    ''' as they were.
    ''' </summary>
    Private Function PivotBars(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByVal bAnchor As Boolean, ByVal fHump As Single, ByVal nLookback As Integer) As Boolean

        ' Arrays declared with this bound hold 4 entries (0 to 3), and bCalculatePivots shifts
        ' across all of them.
        Const nPivotCount As Integer = 3 'the maximum number of pivots stored (in each direction)

        Dim nPivotType As Integer 'direction of a bar pivot
        Dim fNewPivot As Single   'measurement value of current pivot being developed
        Dim nNewPivotBar As Integer    'bar number of current pivot being developed
        Dim anLowBar(nPivotCount) As Integer 'bar number of low pivots
        Dim afLowPivot(nPivotCount) As Single  'measurement values of low pivots
        Dim anHighBar(nPivotCount) As Integer 'bar number of high pivots
        Dim afHighPivot(nPivotCount) As Single 'measurement value of high pivots
        Dim bSignal As Boolean
        Dim nBar As Integer
        Dim afHigh() As Single     'set by reference to high prices on the data array
        Dim afLow() As Single      'set by reference to low prices on the data array
        Dim afClose() As Single    'set by reference to close prices on the data array
        ' A reversal is confirmed only when the close moves more than fPivotSense x ATR past the
        ' close on the developing pivot bar.
        Dim fPivotSense As Single = 1    'In ATR's before additional pivot is established
        Dim afAverageRange() As Single
        ' Must be at least 1, because bInitializePivots compares this bar's high with the bar
        ' before it.
        Dim nStartPoint As Integer = 21

        'set high, low, close to pointers
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow
        afClose = oDP.ArrClose

        'get average range
        ReDim afAverageRange(oDP.NumRec() - 1)
        ' 10-period ATR for every record. It scales both the reversal threshold and the fHump
        ' test.
        If oIndicators.indWildersVolatility(0, oDP.NumRec, afHigh, afLow, afClose, 10, afAverageRange) = False Then Exit Function

        'initialize variables
        Call CPivots.bInitializePivots(afHigh, afLow, afClose, nPivotType, fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot, bSignal, nPivotCount, nStartPoint)

        ' Scans every record, not just the requested range, so pivot state is identical whichever
        ' range the caller asks for.
        For nBar = nStartPoint To oDP.NumRec() - 1

            'calculate the most recent pivot point
            Call CPivots.bCalculatePivots(afHigh(nBar), afLow(nBar), afClose(nBar), afClose, nBar, nPivotType, fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot, fPivotSense, bSignal, afAverageRange)

            'calculate how log since last valid pivot bar occurred
            If bSignal = True Then

                'check for a low pivot
                If nPivotType = 1 And afLowPivot(0) > afLowPivot(1) And (bAnchor = False Or afLowPivot(1) < afLowPivot(2)) And anLowBar(1) > nBar - nLookback And afHighPivot(0) - afLowPivot(0) > (fHump * afAverageRange(nBar)) Then
                    ' Example: afLowPivot(0)=100, (1)=98, (2)=99. 100 > 98 and 98 < 99 (anchor),
                    ' so the bar gets 2. The previous low must also lie within nLookback bars.
                    afLongIndicator(nBar) = afLowPivot(0) - afLowPivot(1)
                    ' Clearing the flag stops this reversal from marking more bars until
                    ' bCalculatePivots confirms the next one.
                    bSignal = False
                ElseIf nPivotType = -1 And afHighPivot(0) < afHighPivot(1) And (bAnchor = False Or afHighPivot(1) > afHighPivot(2)) And anHighBar(1) > nBar - nLookback And afHighPivot(0) - afLowPivot(0) > (fHump * afAverageRange(nBar)) Then
                    afLongIndicator(nBar) = afHighPivot(0) - afHighPivot(1)
                    bSignal = False
                Else
                    ' bSignal stays True here, so later bars of the same leg are tested again
                    ' against that bar's ATR and lookback window.
                    afLongIndicator(nBar) = 0
                End If
            End If
        Next

        PivotBars = True

    End Function

End Class

Class CPivots

    ''' <summary>
    ''' Seeds pivot slots 0 to PivotCount-1 with the close at nStart, so early comparisons start
    ''' from equal values. Slot 0 and the developing pivot follow the direction set by nStart's high
    ''' against the prior high. No value is assigned to the result, so it returns False.
    ''' </summary>
    Public Shared Function bInitializePivots(ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean, ByVal PivotCount As Integer, ByVal nStart As Integer) As Boolean
        'bInitializePivots() is called initialize variables and array values for the developing array
        'of pivot bars before all mincount bars have been encountered

        Dim i As Integer

        'initialize pivots and barcounts to zero
        For i = 0 To PivotCount - 1
            afHighPivot(i) = afClose(nStart)
            afLowPivot(i) = afClose(nStart)
            anLowBar(i) = nStart
            anHighBar(i) = (nStart)
        Next i

        'initialize variables which apply to developing pivot
        If afHigh(nStart) > afHigh(nStart - 1) Then
            nPivotType = 1
            anLowBar(0) = nStart
            afLowPivot(0) = afLow(nStart)
            fNewPivot = afHigh(nStart)
            nNewPivotBar = (nStart)
        Else
            nPivotType = -1
            anHighBar(0) = (nStart)
            afHighPivot(0) = (afHigh(nStart))
            fNewPivot = (afLow(nStart))
            nNewPivotBar = (nStart)
        End If

        bSignalOK = False

    End Function

    Public Shared Function bCalculatePivots(ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByRef afMeasure() As Single, ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByVal fPivotSense As Single, ByRef bSignalOK As Boolean, ByRef afATR() As Single) As Boolean
        'bCalculatePivots() is called each bar after all MinCount bars have been encountered
        'and performs the necessary calculations for updating the pivot values

        Dim i As Integer
        Dim nMaxPivotCount As Integer

        ' Taken from the array length, so with the caller's arrays this is 4, not the pivot count
        ' passed to initialization.
        nMaxPivotCount = afLowPivot.Length
        bCalculatePivots = False 'default to failure

        If nPivotType > 0 Then
            'UPWARD TREND
            'see if new high for current bar
            If fHigh > fNewPivot Then
                'update value of (in-process) high pivot with new high
                fNewPivot = fHigh
                nNewPivotBar = nRec
                'see if current bar close is price for current down process
            ElseIf afMeasure(nRec) < (afMeasure(nNewPivotBar) - (fPivotSense * afATR(nRec))) Then
                'set new DOWN pivot to highest high found for measured period.
                'Shift other down pivots to next lower array position.
                For i = nMaxPivotCount - 1 To 1 Step -1
                    ' Walks downward so each slot is copied before it is overwritten. The oldest
                    ' entry falls off the end.
                    afHighPivot(i) = afHighPivot(i - 1)
                    anHighBar(i) = anHighBar(i - 1)
                Next i
                afHighPivot(0) = fNewPivot
                anHighBar(0) = nNewPivotBar

                'initialize UP direction for beginning of new pivot
                nPivotType = -1
                fNewPivot = fLow
                nNewPivotBar = (nRec)

                ' Set on every confirmed reversal, in either direction.
                bSignalOK = True

            End If

        ElseIf nPivotType < 0 Then
            'DOWNWARD TREND
            'see if new low for current bar
            If fLow < fNewPivot Then
                'update value of new pivot with new high
                fNewPivot = fLow
                nNewPivotBar = (nRec)
                'see if current close is new low for measured period
            ElseIf afMeasure(nRec) > (afMeasure(nNewPivotBar) + (fPivotSense * afATR(nRec))) Then
                'Set new UP pivot to high found for previous period.
                'Shift other UP pivots to next lower array position.
                For i = nMaxPivotCount - 1 To 1 Step -1
                    afLowPivot(i) = afLowPivot(i - 1)
                    anLowBar(i) = anLowBar(i - 1)
                Next i

                afLowPivot(0) = fNewPivot
                anLowBar(0) = nNewPivotBar

                'initialize DOWN direction for beginning of new pivot
                nPivotType = 1
                fNewPivot = (fHigh)
                nNewPivotBar = (nRec)
            

            bSignalOK = True

            End If


        End If

        'let check to see if pivots have been established by default they are the same bar
        If anLowBar(nMaxPivotCount - 1) <> anLowBar(nMaxPivotCount - 2) And anHighBar(nMaxPivotCount - 1) <> anHighBar(nMaxPivotCount - 2) Then bCalculatePivots = True

    End Function

End Class

' Implements a trailing stop that follows a simple moving average of closes at a cushion distance
' and becomes live only once price has touched the average. CalculateExit walks bars from entry,
' optionally capped by Maximum Bars, and keeps the stop inactive until the high (long) or low
' (short) reaches the average. It then exits on the first bar whose price crosses the stop built
' from the previous bar's average. GetStop turns the cushion into a price offset by unit, and
' CalculateParam works backwards to the cushion for a requested stop level. Plot redraws the
' average and stop per trade, split at activation.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports System.Runtime.InteropServices

Public Class CStops_MovingAvg
    Inherits CStopBase
    ''' <summary>
    ''' Parameter indices used throughout: 0 is the average period, 1 the maximum bars (0 means no
    ''' cap), 2 the cushion and 3 the ATR period. Three display entries are declared, and Plot draws
    ''' with indices 0, 1 and 2.
    ''' </summary>
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Moving Average CrossOver Stop", "Moving Avg", "Trails a cushion beyond a moving average once price has reached it.")
        InitializeParameters(4, New String() {"Period", "Maximum Bars", "Cushion", "ATR Period"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {20, 0, 1, 14})
        InitializeDisplaySettings(3, New String() {"Moving Average", "Inactive", "Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, True, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub


#Region " Parameter Definition Functions "
    ''' <summary>
    ''' Describes the period (index 0) and cushion (index 2) only; the maximum-bar cap is not
    ''' mentioned.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Dim sSummary As String
            Try
                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        sSummary = "Moving Average CrossOver Stop using a " & mafParamValue(0).ToString & " period moving average, and a cushion of " & mafParamValue(2).ToString & " points."
                    Case enuPriceUnit.enuPriceUnitPercent
                        sSummary = "Moving Average CrossOver Stop using a " & mafParamValue(0).ToString & " period moving average, and a cushion of " & mafParamValue(2).ToString & " percent."
                    Case enuPriceUnit.enuPriceUnitATR
                        sSummary = "Moving Average CrossOver Stop using a " & mafParamValue(0).ToString & " period moving average, and a cushion of " & mafParamValue(2).ToString & " ATR."
                    Case enuPriceUnit.enuPriceUnitPip
                        sSummary = "Moving Average CrossOver Stop using a " & mafParamValue(0).ToString & " period moving average, and a cushion of " & mafParamValue(2).ToString & " PIP."
                    Case Else
                        sSummary = "Moving Average CrossOver Stop using a " & mafParamValue(0).ToString & " period moving average, and a cushion of " & mafParamValue(2).ToString & "."
                End Select
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
            Return sSummary
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Updates tExitInfo in place. On a hit it sets nExitBar and the signal; otherwise the exit
    ''' stays as given, while the loss levels, bActive and nActiveBar reflect the last bar scanned.
    ''' Each bar is tested against the stop built from the previous bar's average, so a move of the
    ''' average takes effect one bar later.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor As Short(), ByVal anShortAdvisor As Short(), ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
        Dim sNativeExceptionInfo As String = String.Empty
        Dim fMovAvg() As Single
        Dim i, lLastActive As Integer
        Dim afHigh(), afLow() As Single
        Dim afCheckHigh(), afCheckLow() As Single
        Try

            'Data checks
            If lEntryRec <= 0 Then Exit Sub
            ' Entry record 0 is refused above because the entry options and the first stop read
            ' the bar before entry; ATR mode also needs a positive ATR period.
            If mafParamValue(3) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            'Makes stop active 
            tExitInfo.bActive = mbActive

            ' bCloseThruStop decides which prices can hit the stop, while mbUseClosePrice below
            ' decides which prices can activate it; the two choices are independent.
            If bCloseThruStop = True Then
                afCheckHigh = oDP.ArrClose
                afCheckLow = oDP.ArrClose
            Else
                afCheckHigh = oDP.ArrHigh
                afCheckLow = oDP.ArrLow
            End If
            If mbUseClosePrice = True Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If

            'Set entry price level
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuEntry
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If
            End Select

            'get setup for the first trade
            GetMovingAvg(oDP, fMovAvg)

            If fMovAvg Is Nothing Then Exit Sub

            Dim lEndRec As Integer
            ' Maximum Bars caps the scan at entry plus that many bars when the cap falls before
            ' the given exit. Example: entry 50, cap 20 and exit 100 give 70; with exit 60 the
            ' scan ends at 60.
            If mafParamValue(1) > 0 Then
                If lEntryRec + mafParamValue(1) < tExitInfo.nExitBar Then
                    lEndRec = lEntryRec + mafParamValue(1)
                Else
                    lEndRec = tExitInfo.nExitBar
                End If
            Else
                lEndRec = tExitInfo.nExitBar
            End If

            ' Bars whose average is still out of range get the close instead. lLastActive ends on
            ' the last such bar, or stays at the entry when the average is valid there, and the
            ' scan and GetStop's ATR bar both start from it.
            lLastActive = lEntryRec
            For i = lEntryRec To lEndRec
                If fMovAvg(i) > BAD_LOW_VALUE And fMovAvg(i) < BAD_HIGH_VALUE Then Exit For
                lLastActive = i
                fMovAvg(i) = oDP.Close(i)
            Next
            ' The first stop uses the average of the bar before lLastActive, so it is known before
            ' that bar is checked.
            tExitInfo.fCurrentLossLevel = GetStop(oDP, lLastActive, fEntryValue, fMovAvg((lLastActive - 1)), bLong)
            tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

            If bLong = True Then

                'Iterate array
                For i = lLastActive To lEndRec
                    ' Promoting fNextLossLevel here gives the one-bar lag: bar i is tested against
                    ' the stop from bar i-1's average.
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
                    If tExitInfo.bActive Then
                        ' Hits are tested only once active; the bar that activates the stop gets
                        ' no hit test.
                        If afCheckLow(i) <= tExitInfo.fCurrentLossLevel Then
                            tExitInfo.nExitBar = i
                            tExitInfo.nSigExit = enuStops.enuStopMovAvgXOver
                            Exit Sub
                        End If
                    ElseIf tExitInfo.bActive = False Then
                        ' Activation needs the high (or close) to reach the average, and once set
                        ' it stays set for the rest of the scan.
                        tExitInfo.bActive = (afHigh(i) >= fMovAvg(i))
                        If tExitInfo.bActive Then tExitInfo.nActiveBar = i
                    End If
                    ' Example: percent mode, entry 100, cushion 1: the offset is 1 percent of
                    ' entry, 1.0, so an average of 105 gives a stop of 104 for the next bar. The
                    ' offset depends on the entry price, not on the average.
                    tExitInfo.fNextLossLevel = GetStop(oDP, lLastActive, fEntryValue, fMovAvg(i), True)
                Next

            Else

                'Iterate array
                For i = lLastActive To lEndRec
                    tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel
                    If tExitInfo.bActive Then
                        ' Short side mirrors the long: a high (or close) at or above the stop ends
                        ' the trade, and activation needs the low to reach the average.
                        If afCheckHigh(i) >= tExitInfo.fCurrentLossLevel Then
                            tExitInfo.nExitBar = i
                            tExitInfo.nSigExit = enuStops.enuStopMovAvgXOver
                            Exit Sub
                        End If
                    ElseIf tExitInfo.bActive = False Then
                        tExitInfo.bActive = (afLow(i) <= fMovAvg(i))
                        If tExitInfo.bActive Then tExitInfo.nActiveBar = i
                    End If
                    tExitInfo.fNextLossLevel = GetStop(oDP, lLastActive, fEntryValue, fMovAvg(i), False)
                Next
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Requests a simple moving average of closes over the Period parameter from the data
    ''' provider's calculations and returns its first array. The provider must be a COTDPBase. If
    ''' the cast or request throws, afMovAvg keeps what the caller passed; CalculateExit and
    ''' CalculateParam pass an unassigned array and stop on Nothing.
    ''' </summary>
    Public Sub GetMovingAvg(ByVal oDP As CNSDPBase, ByRef afMovAvg() As Single)
        Dim sNativeExceptionInfo As String = String.Empty
        Dim oCalc As CCalculationsBase

        Try

            Dim aParams(1) As Single
            aParams(0) = mafParamValue(0)
            aParams(1) = enuPrice.enuClose
            oCalc = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeSimpleMovAvg, enuTerm.enuTermShort, aParams)
            afMovAvg = oCalc.ArraySingleData(0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Works backwards from GetStop: for a desired stop level over entry to lEndRec, it measures
    ''' the distance from the average with GetCushion and writes that distance to parameter 2 in the
    ''' current unit. Example: percent mode, entry 100 and a distance of 2 give a cushion of 2.
    ''' fStopLevel is only read, although it is passed ByRef.
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty
        Dim i As Integer
        Dim fMovAvg() As Single
        Try

            'Data checks
            If lEntryRec <= 0 Then Exit Sub
            If mafParamValue(3) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            'Set entry price level
            Select Case mnEntryCalcOption
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                Case INSStops.enuEntryCalcOptions.enuEntry
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If
            End Select

            'get setup for the first trade
            GetMovingAvg(oDP, fMovAvg)
            If fMovAvg Is Nothing Then Exit Sub

            ' Every out-of-range average in the span is replaced by the close, not only the
            ' leading ones as in CalculateExit.
            For i = lEntryRec To lEndRec
                If fMovAvg(i) <= BAD_LOW_VALUE Or fMovAvg(i) >= BAD_HIGH_VALUE Then fMovAvg(i) = oDP.Close(i)
            Next

            Dim fCushion As Single
            fCushion = GetCushion(lEntryRec, lEndRec, fMovAvg, fStopLevel, oDP, bLong)

            Dim fATR As Single
            If mnUnit = enuPriceUnit.enuPriceUnitATR Then
                ' The ATR is read at the bar before entry. If it is out of range or not positive,
                ' the cushion keeps its old value instead of using GetStop's 1 percent fallback.
                fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(3))
                If fATR > BAD_LOW_VALUE And fATR < BAD_HIGH_VALUE And fATR > 0 Then
                    mafParamValue(2) = fCushion / fATR
                Else
                    Exit Sub
                End If
            ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
                ' 100 * distance / entry reverses GetStop's entry * cushion / 100.
                mafParamValue(2) = 100 * fCushion / fEntryValue

            ElseIf (mnUnit = enuPriceUnit.enuPriceUnitPip) AndAlso (oDP.SymbolType = enuSymbolType.enuSymbolTypeForex) Then
                mafParamValue(2) = fCushion / oDP.ProfitData.Pip
            Else
                mafParamValue(2) = fCushion
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether the average was reached by comparing each bar's prior high (long) or low
    ''' (short) with that bar's average. If it was, the distance is measured from the average at
    ''' lEnd; otherwise from the average at lEntry. The result is positive when the stop lies on the
    ''' losing side of that average. Example: long, average 105 at lEnd and stop 102 give 3.
    ''' </summary>
    Private Function GetCushion(ByVal lEntry As Integer, ByVal lEnd As Integer, ByRef afMov() As Single, ByVal fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal bLong As Boolean) As Single
        Dim bActive As Boolean, afHigh(), afLow() As Single
        bActive = False

        If mbUseClosePrice = True Then
            afHigh = oDP.ArrClose
            afLow = oDP.ArrClose
        Else
            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow
        End If

        Dim val As Single
        For i As Integer = lEntry To lEnd
            If bLong Then
                If afHigh(i - 1) >= afMov(i) Then bActive = True : Exit For
            Else
                If afLow(i - 1) <= afMov(i) Then bActive = True : Exit For
            End If
        Next

        If bActive Then
            val = afMov(lEnd)
        Else
            val = afMov(lEntry)
        End If
        Return IIf(bLong, val - fStopLevel, fStopLevel - val)
    End Function

    ''' <summary>
    ''' Returns fValue minus the cushion offset for longs, plus it for shorts, rounded to the tick
    ''' size. ATR mode uses the ATR at the bar before lEntryRec and falls back to 1 percent of entry
    ''' when it is unusable. Percent is taken of the entry price, and pips apply only to forex
    ''' symbols; otherwise the cushion is raw points. Example: entry 200, 0.5 percent gives an
    ''' offset of 1, so an average of 210 gives 209 long and 211 short.
    ''' </summary>
    Private Function GetStop(ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal fValue As Single, ByVal bLong As Boolean) As Single
        Dim fStopOffset As Single
        Dim fATR As Single

        If mnUnit = enuPriceUnit.enuPriceUnitATR Then
            fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(3))
            If fATR > BAD_LOW_VALUE And fATR < BAD_HIGH_VALUE And fATR > 0 Then
                fStopOffset = mafParamValue(2) * fATR
            Else
                fStopOffset = fEntryValue * 0.01
            End If
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
            fStopOffset = fEntryValue * mafParamValue(2) / 100
        ElseIf (mnUnit = enuPriceUnit.enuPriceUnitPip) AndAlso (oDP.SymbolType = enuSymbolType.enuSymbolTypeForex) Then
            fStopOffset = mafParamValue(2) * oDP.ProfitData.Pip
        Else
            fStopOffset = mafParamValue(2)
        End If

        GetStop = RoundLevel(fValue + IIf(bLong = True, -fStopOffset, fStopOffset), oDP.TickSize)
    End Function

#Region " Stop/Target Plot Function "
    ''' <summary>
    ''' For each trade, draws the average and the stop line, each split at the first bar that
    ''' touches the average. No hit test is made, so the lines run to the trade's exit record, and
    ''' the stop at bar j uses bar j's own average with no lag.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeExceptionInfo As String = String.Empty
        Dim j As Integer
        Dim aafFigX()() As Single
        Dim aafFigY()() As Single
        Dim alFigPts() As Integer
        Dim anFigPtr() As Short

        Dim bActive As Boolean
        Try

            'Data checks
            If oDP.NumRec <= 0 Then
                Exit Sub
            End If
            If mafParamValue(3) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then
                Exit Sub
            End If

            Dim lEntryRec, lExitRec, lEndRec, lNextStart, lLastActive As Integer
            Dim fEntryValue As Single
            Dim bLong As Boolean

            Dim lExitIndex As Integer
            Dim bExitVal As Boolean
            Dim afMovAvg(), afHigh(), afLow() As Single
            Dim afCurrentStop() As Single


            If mbUseClosePrice = True Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If

            'get setup for the first trade
            GetMovingAvg(oDP, afMovAvg)

            'Get first entry
            bExitVal = oSignals.GetNextTrade(0, lEntryRec, lExitRec, lNextStart, lEndRec, fEntryValue, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bExitVal And lEntryRec = 0 Then bExitVal = oSignals.GetNextTrade(lNextStart, lEntryRec, lExitRec, lNextStart, lEndRec, fEntryValue, bLong)

            Do While (bExitVal And lEntryRec > 0)

                ' afCurrentStop is allocated fresh for each trade, so no values from the previous
                ' trade are drawn.
                ReDim afCurrentStop(oDP.NumRec - 1)
                bActive = False
                lLastActive = -1

                If mafParamValue(1) > 0 Then
                    ' A trade lasting longer than mafParamValue(1) bars is drawn only up to that
                    ' many bars after entry, matching the tracking cap in CalculateExit.
                    If lExitRec > lEntryRec + mafParamValue(1) Then lExitRec = lEntryRec + mafParamValue(1)
                End If

                ' Trades whose exit record is not past the Period parameter are skipped.
                If lExitRec > mafParamValue(0) Then 'Sufficient Data to plot?

                    ' Leaves j at the first bar with a valid average, or one past lExitRec if
                    ' there is none; closes fill the bars before it.
                    For j = lEntryRec To lExitRec
                        If afMovAvg(j) > BAD_LOW_VALUE And afMovAvg(j) < BAD_HIGH_VALUE Then Exit For
                        afMovAvg(j) = oDP.Close(j)
                    Next

                    'Set entry price level
                    Select Case mnEntryCalcOption
                        ' The entry price is taken while lEntryRec still holds the real entry bar,
                        ' before it is moved to j below.
                        Case INSStops.enuEntryCalcOptions.enuClose
                            fEntryValue = oDP.Close(lEntryRec - 1)
                        Case INSStops.enuEntryCalcOptions.enuOpen
                            fEntryValue = oDP.Open(lEntryRec)
                        Case INSStops.enuEntryCalcOptions.enuEntry
                        Case INSStops.enuEntryCalcOptions.enuHighLow
                            If bLong Then
                                fEntryValue = oDP.Low(lEntryRec - 1)
                            Else
                                fEntryValue = oDP.High(lEntryRec - 1)
                            End If
                    End Select

                    ' From here the drawing, and GetStop's ATR bar, start at the first valid
                    ' average instead of the entry.
                    lEntryRec = j
                    afCurrentStop(lEntryRec) = GetStop(oDP, lEntryRec, fEntryValue, afMovAvg(lEntryRec), bLong)
                    For j = lEntryRec To lExitRec
                        If bLong Then
                            ' Activation latches: once the high (or close) has reached the
                            ' average, it stays True for the rest of the trade.
                            bActive = (afHigh(j) >= afMovAvg(j) Or bActive)
                        Else
                            bActive = (afLow(j) <= afMovAvg(j) Or bActive)
                        End If


                        If bActive And lLastActive < 0 Then
                            lLastActive = j
                        End If

                        ' Before activation the stop holds the level from the starting bar's
                        ' average; from the first active bar it follows each bar's average.
                        If lLastActive >= 0 Then
                            afCurrentStop(j) = GetStop(oDP, lEntryRec, fEntryValue, afMovAvg(j), bLong)
                        Else
                            afCurrentStop(j) = GetStop(oDP, lEntryRec, fEntryValue, afMovAvg(lEntryRec), bLong)
                        End If

                    Next
                    ' If the average was never reached, the whole trade counts as inactive and the
                    ' active segments shrink to the exit bar.
                    If lLastActive < 0 Then lLastActive = lExitRec


                    ' Segments before activation use index 1 for both lines; after activation the
                    ' average uses 0 and the stop 2. All trades share the figure arrays and
                    ' lExitIndex, so they end up in one figure.
                    PlotPolyLine(lEntryRec, lLastActive, afMovAvg, 1, aafFigX, aafFigY, alFigPts, anFigPtr, lExitIndex)
                    PlotPolyLine(lLastActive, lExitRec, afMovAvg, 0, aafFigX, aafFigY, alFigPts, anFigPtr, lExitIndex)
                    PlotPolyLine(lEntryRec, lLastActive, afCurrentStop, 1, aafFigX, aafFigY, alFigPts, anFigPtr, lExitIndex)
                    PlotPolyLine(lLastActive, lExitRec, afCurrentStop, 2, aafFigX, aafFigY, alFigPts, anFigPtr, lExitIndex)
                End If

                bExitVal = oSignals.GetNextTrade(lNextStart, lEntryRec, lExitRec, lNextStart, lEndRec, fEntryValue, bLong)

            Loop

            ' All collected segments are drawn in one call across the full record range.
            PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, aafFigX, aafFigY, alFigPts, anFigPtr, lExitIndex, manLineColor, manLineStyle, manLineWidth)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub
#End Region


    ''' <summary>
    ''' Only the cushion, index 2, is reported as adjustable, which is the one parameter
    ''' CalculateParam writes.
    ''' </summary>
    Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                Return (nParamIndex = 2)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
        End Get
    End Property
End Class

' Implements an inactivity exit: a trade is closed a set number of bars after entry unless price
' has first moved a minimum gain in its favour. GetStop turns the Minimum Gain parameter into a
' price level above the entry for longs and below it for shorts, in points, percent, ATR or pips
' depending on the unit. CalculateExit scans bars from entry. It leaves the exit untouched once
' that level is reached, or moves it to the bar limit if the limit comes first. Plot draws the
' same level as a flat segment over each trade, and ValidParameters checks all three parameter
' values.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports System.Runtime.InteropServices

Public Class CStops_Inactivity
    Inherits CStopBase
    ''' <summary>
    ''' Parameters are stored by index: 0 is the bar count, 1 the minimum gain and 2 the ATR period,
    ''' the order in which every other member reads mafParamValue. Percent is passed as the price
    ''' unit and enuEntry as the entry option.
    ''' </summary>
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Inactivity Stop", "Inactivity", "Exits a trade that has not gained a minimum amount within a number of bars.")
        InitializeParameters(3, New String() {"Number of Bars", "Minimum Gain", "ATR Period"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod}, New Single() {10, 1, 14})
        InitializeDisplaySettings(1, New String() {"Minimum Gain"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub


#Region " Parameter Definition Functions "
    ''' <summary>
    ''' Builds the text from the gain (index 1) and bar count (index 0), and names the unit only for
    ''' the four known units; the defaults in percent read as a gain of 1 percent within 10 bars.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Dim sSummary As String
            Try
                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        sSummary = "Inactivity exit with a minimum gain of " & mafParamValue(1).ToString & " points within " & mafParamValue(0).ToString & " bars."
                    Case enuPriceUnit.enuPriceUnitPercent
                        sSummary = "Inactivity exit with a minimum gain of " & mafParamValue(1).ToString & " percent within " & mafParamValue(0).ToString & " bars."
                    Case enuPriceUnit.enuPriceUnitATR
                        sSummary = "Inactivity exit with a minimum gain of " & mafParamValue(1).ToString & " ATR within " & mafParamValue(0).ToString & " bars."
                    Case enuPriceUnit.enuPriceUnitPip
                        sSummary = "Inactivity exit with a minimum gain of " & mafParamValue(1).ToString & " PIPs within " & mafParamValue(0).ToString & " bars."
                    Case Else
                        sSummary = "Inactivity exit with a minimum gain of " & mafParamValue(1).ToString & " within " & mafParamValue(0).ToString & " bars."
                End Select
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
            Return sSummary
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Works only on tExitInfo: it may pull nExitBar earlier to the bar limit and mark the exit as
    ''' inactivity, but never moves it later. If the gain level is reached first, or the trade
    ''' already ends before the limit, the exit is left as given. Example: long, entry 100 at record
    ''' 50, 1 percent gain, 10 bars: the level is 101, and if no high (or close) up to bar 60
    ''' reaches 101, the exit becomes bar 60.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor As Short(), ByVal anShortAdvisor As Short(), ByRef tExitInfo As ZenveLor.INSStops.TypeExitInfo)
        Dim sNativeExceptionInfo As String = String.Empty
        Dim fStopLevel As Single
        Try

            'Data checks
            If lEntryRec <= 0 Then Exit Sub
            ' Entry record 0 is refused above because the entry options read the bar before entry.
            ' A negative bar count is refused too, while a count of 0 makes the entry bar itself
            ' the limit; ATR mode also needs a positive ATR period for GetStop.
            If mafParamValue(0) < 0 Then Exit Sub
            If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

            'Makes stop active 
            tExitInfo.bActive = True

            'Set entry price level
            Select Case mnEntryCalcOption
                ' The close option uses the bar before entry, while the open option uses the entry
                ' bar itself.
                Case INSStops.enuEntryCalcOptions.enuClose
                    fEntryValue = oDP.Close(lEntryRec - 1)
                Case INSStops.enuEntryCalcOptions.enuOpen
                    fEntryValue = oDP.Open(lEntryRec)
                ' enuEntry keeps the fEntryValue passed in.
                Case INSStops.enuEntryCalcOptions.enuEntry
                ' enuHighLow uses the previous bar's low for a long and its high
                ' for a short.
                Case INSStops.enuEntryCalcOptions.enuHighLow
                    If bLong Then
                        fEntryValue = oDP.Low(lEntryRec - 1)
                    Else
                        fEntryValue = oDP.High(lEntryRec - 1)
                    End If
            End Select

            'get stop price level
            fStopLevel = GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue)

            ' With mbUseClosePrice both arrays point at closes, so only closing prices can count
            ' as reaching the gain.
            Dim afHigh(), afLow() As Single
            If mbUseClosePrice = True Then
                afHigh = oDP.ArrClose
                afLow = oDP.ArrClose
            Else
                afHigh = oDP.ArrHigh
                afLow = oDP.ArrLow
            End If

            Dim j As Integer
            If bLong = True Then

                'Iterate through array looking for stop level hit
                For j = lEntryRec To tExitInfo.nExitBar
                    ' The gain test comes before the bar-limit test, so a bar at exactly entry
                    ' plus the bar count that reaches the level still cancels the inactivity exit.
                    If afHigh(j) >= fStopLevel Then Exit Sub
                    'Price close exit?
                    If j >= (lEntryRec + mafParamValue(0)) Then
                        ' The exit bar is the limit itself rather than j; with a whole-number
                        ' count j meets the test exactly at that bar. If nExitBar lies before the
                        ' limit, the loop ends with no change.
                        tExitInfo.nExitBar = lEntryRec + mafParamValue(0)
                        tExitInfo.nSigExit = enuStops.enuStopInactivity
                        Exit Sub
                    End If
                Next

            Else

                'Iterate through array looking for stop level hit
                For j = lEntryRec To tExitInfo.nExitBar
                    ' Short side mirrors the long: a low (or close) at or below the level under
                    ' the entry cancels the inactivity exit.
                    If afLow(j) <= fStopLevel Then Exit Sub
                    'Price close exit?
                    If j >= (lEntryRec + mafParamValue(0)) Then
                        tExitInfo.nExitBar = lEntryRec + mafParamValue(0)
                        tExitInfo.nSigExit = enuStops.enuStopInactivity
                        Exit Sub
                    End If
                Next
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the gain offset to the entry price for longs and subtracts it for shorts, then rounds
    ''' to the tick size. ATR mode multiplies by the ATR of the bar before entry and falls back to 1
    ''' percent of entry when that ATR is out of range or not positive. Pips apply only to forex
    ''' symbols; otherwise the gain is used as raw points. Example: entry 50 at 2 percent gives an
    ''' offset of 1, so the level is 51 long and 49 short.
    ''' </summary>
    Private Function GetStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal fEntryValue As Single) As Single
        Dim fStopOffset As Single
        Dim fATR As Single

        If mnUnit = enuPriceUnit.enuPriceUnitATR Then
            fATR = oDP.ATREx(lEntryRec - 1, mafParamValue(2))
            If fATR > BAD_LOW_VALUE And fATR < BAD_HIGH_VALUE And fATR > 0 Then
                fStopOffset = mafParamValue(1) * fATR
            Else
                fStopOffset = fEntryValue * 0.01
            End If
        ElseIf mnUnit = enuPriceUnit.enuPriceUnitPercent Then
            fStopOffset = fEntryValue * mafParamValue(1) / 100
        ElseIf (mnUnit = enuPriceUnit.enuPriceUnitPip) AndAlso (oDP.SymbolType = enuSymbolType.enuSymbolTypeForex) Then
            fStopOffset = mafParamValue(1) * oDP.ProfitData.Pip
        Else
            fStopOffset = mafParamValue(1)
        End If

        Return (RoundLevel(fEntryValue + IIf(bLong = True, fStopOffset, -fStopOffset), oDP.TickSize))
    End Function

#Region " Stop/Target Plot Function "
    ''' <summary>
    ''' Draws the gain level as a horizontal segment from each trade's entry record to its exit
    ''' record. Segments are collected in the figure arrays and handed to PlotPriceMultiLine once,
    ''' after all trades.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeExceptionInfo As String = String.Empty
        Dim aafFigX()() As Single
        Dim aafFigY()() As Single

        Dim alFigPts() As Integer
        Dim anFigPtr() As Short

        Try
            If oDP.NumRec <= 0 Then
                Exit Sub
            End If

            'Data checks
            If mafParamValue(2) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then
                Exit Sub
            End If

            Dim lEntryRec, lExitRec, lEndRec, lNextStart As Integer
            Dim fEntryValue As Single
            Dim bLong As Boolean
            Dim fStopLevel As Single

            Dim lExitIndex As Integer
            Dim bExitVal As Boolean

            'Get first entry
            bExitVal = oSignals.GetNextTrade(0, lEntryRec, lExitRec, lNextStart, lEndRec, fEntryValue, bLong)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bExitVal And lEntryRec = 0 Then bExitVal = oSignals.GetNextTrade(lNextStart, lEntryRec, lExitRec, lNextStart, lEndRec, fEntryValue, bLong)

            ' The loop ends when GetNextTrade returns False.
            Do While (bExitVal And lEntryRec > 0)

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


                ' The entry price and level come from the same steps as in CalculateExit, so the
                ' drawn level is the one the exit logic tests.
                fStopLevel = GetStop(oDP, oIndicators, bLong, lEntryRec, fEntryValue)

                ' The segment spans the whole trade as reported by the signals, not only the
                ' bar-count window.
                PlotLine(lEntryRec, fStopLevel, lExitRec, fStopLevel, 0, aafFigX, aafFigY, alFigPts, anFigPtr, lExitIndex)
                bExitVal = oSignals.GetNextTrade(lNextStart, lEntryRec, lExitRec, lNextStart, lEndRec, fEntryValue, bLong)

            Loop

            PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, aafFigX, aafFigY, alFigPts, anFigPtr, lExitIndex, manLineColor, manLineStyle, manLineWidth)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub
#End Region


    ''' <summary>
    ''' Checks every parameter against its type. Periods must be whole, non-negative and fit an
    ''' Integer, and floats must be non-negative and not above Single.MaxValue. Example: 10.5
    ''' converts to 10, leaving 0.5, so it is rejected.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim bValid As Boolean = True

            'Carefully check whether the parameter values are valid
            For i As Integer = 0 To mafParamValue.Length - 1
                If manParamType(i) = enuParamType.enuParamTypePeriod Then
                    If mafParamValue(i) < 0 Or mafParamValue(i) > Integer.MaxValue Or Math.Abs(mafParamValue(i) - CType(mafParamValue(i), Integer)) > 0 Then
                        bValid = False
                    End If
                Else
                    If mafParamValue(i) < 0 Or mafParamValue(i) > Single.MaxValue Then
                        bValid = False
                    End If
                End If
            Next

            If Not bValid Then
                ' One generic message is given whichever parameter failed.
                sErrorDescription = TL("Invalid Parameter")
            End If
            Return bValid
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            ' An exception counts as invalid parameters.
            Return False
        End Try

    End Function

End Class

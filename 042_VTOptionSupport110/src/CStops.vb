' Defines two stops for the option module. The position-trailing stop takes the whole position's
' value at entry, subtracts an offset built from the Stop parameter in the chosen unit, and
' converts that value to a price level. On each later bar it raises the value to the bar's
' position value less the same offset, and never lets it fall. The trade ends on the first bar
' whose low (or high, for a short) reaches the level. CalculateExit and Plot both copy their
' position arrays into lists and pass them to CalculateExitEx, which fills per-bar levels that
' Plot turns into polylines. CalculateParam runs the offset math in reverse, and the up-trailing
' stop reuses the simple trailing stop but always computes as a long.
Option Strict On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTStops110

Public Class CStops_SimplePositionTrailingProfit
    Inherits CStopBase

    Public Sub New()
        InitializeDescription("Simple Position Trailing Profit Stop", "SimplePosTrailing", "Trails the stop a fixed amount below the highest value of the whole position since entry.")
        ' Parameter 0 is the stop distance read by CalculateOffset, 1 is the ATR period used only
        ' with the ATR unit, and 2 caps the bars scanned, where 0 means no cap; the defaults are
        ' 25, 14 and 0.
        InitializeParameters(3, New String() {"Stop", "ATR Period", "Maximum Bars"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {25, 14, 0})
        InitializeDisplaySettings(1, New String() {"Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPercent, True, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

#Region "Public methods and properties"

    ''' <summary>
    ''' Builds a one-line description from the Stop value plus a unit word picked from mnUnit; a
    ''' unit with no word of its own ends with a bare period. If the filter accepts an exception, it
    ''' is logged and the getter returns Nothing, because no Return runs.
    ''' </summary>
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sNativeStack As String = String.Empty

            Try

                Select Case mnUnit
                    Case enuPriceUnit.enuPriceUnitPoints
                        Return msName & " with  a stop of " & mafParamValue(0).ToString & " points."

                    Case enuPriceUnit.enuPriceUnitPercent
                        Return msName & " with  a stop of " & mafParamValue(0).ToString & " percent."

                    Case enuPriceUnit.enuPriceUnitATR
                        Return msName & " with  a stop of " & mafParamValue(0).ToString & " ATR."

                    Case enuPriceUnit.enuPriceUnitPip
                        Return msName & " with  a stop of " & mafParamValue(0).ToString & " PIP."

                    Case Else
                        Return msName & " with  a stop of " & mafParamValue(0).ToString & "."

                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Reports True in every case; the exit logic below likewise values the whole list of
    ''' positions, not a single price.
    ''' </summary>
    Public Overrides ReadOnly Property PositionBased() As Boolean
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Return True

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only the Stop parameter is adjustable, which matches CalculateParam: it writes
    ''' mafParamValue(0) and nothing else.
    ''' </summary>
    Public Overrides ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Return nParamIndex = 0

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Handles one trade. It copies the positions into a list and runs CalculateExitEx with a
    ''' scratch level array, which is dropped afterwards; only tExitInfo carries the result back.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, _
        ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal aoPositions() As CPositionInfo, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeStack As String = String.Empty
        Dim afStopLevels() As Single
        Dim posInfo As CPositionInfo
        Dim posList As List(Of CPositionInfo)

        Try
            ' Sized to every record because CalculateExitEx writes levels by absolute bar index.
            ReDim afStopLevels(oDP.NumRec - 1)

            ' With no positions, posList stays Nothing and CalculateExitEx returns at once,
            ' leaving tExitInfo exactly as the caller passed it.
            If aoPositions IsNot Nothing Then
                posList = New List(Of CPositionInfo)

                For Each posInfo In aoPositions
                    posList.Add(posInfo)
                Next

            End If

            CalculateExitEx(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, posList, tExitInfo, afStopLevels)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the stop line for every trade the signals report. It reruns CalculateExitEx per trade
    ''' and sends all collected segments to the plot in one call at the end.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, _
        ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeStack As String = String.Empty
        Dim afStopLevels() As Single
        Dim afX()() As Single
        Dim afY()() As Single
        Dim anNumPoints() As Integer
        Dim anStyleIndex() As Short
        Dim tTrade As CPositionInfo()

        Dim bLong As Boolean
        Dim bMoreTrades As Boolean

        Dim posList As List(Of CPositionInfo)

        Dim fEntryValue As Single
        Dim lEntryRec1 As Integer
        Dim lExitRec1 As Integer
        Dim lNextEntryRec As Integer
        Dim lNextExitRec As Integer
        Dim nPointSeriesIndex As Integer

        Try
            ' A single array serves all trades, indexed by bar, so each segment PlotPolyLine
            ' copies reads the bars its own trade wrote.
            ReDim afStopLevels(oDP.NumRec - 1)

            'Crank through the trades in bar-order...
            bMoreTrades = oSignals.GetNextTrade(0, lEntryRec1, lExitRec1, lNextEntryRec, lNextExitRec, fEntryValue, bLong, tTrade)
            ' Only the first trade can enter at record 0 (entries only move forward). It is skipped
            ' rather than ending the walk, since the stop reads the bar before entry.
            If bMoreTrades And lEntryRec1 = 0 Then bMoreTrades = oSignals.GetNextTrade(lNextEntryRec, lEntryRec1, lExitRec1, lNextEntryRec, lNextExitRec, fEntryValue, bLong, tTrade)

            ' The walk ends when no trade remains or a trade enters at record 0.
            Do While (bMoreTrades And lEntryRec1 > 0)
                Dim tExitInfo As INSStops.TypeExitInfo = New INSStops.TypeExitInfo()

                ' CalculateExitEx reads nExitBar as the last bar to scan, so it is seeded with the
                ' signals' exit before the call.
                tExitInfo.nExitBar = lExitRec1

                ' A trade without positions must not take the previous trade's.
                posList = Nothing
                If tTrade IsNot Nothing Then
                    posList = New List(Of CPositionInfo)

                    For Each posInfo As CPositionInfo In tTrade
                        posList.Add(posInfo)
                    Next

                End If


                CalculateExitEx(bLong, oDP, oIndicators, lEntryRec1, fEntryValue, False, anLongAdvisor, anShortAdvisor, posList, tExitInfo, afStopLevels)

                ' nActiveBar stays 0 only when CalculateExitEx returned before setting its
                ' defaults; the whole entry-to-exit span then goes to the style-1 segment.
                ' Example: entry 10 and exit 20 with a computed stop give nActiveBar 10. The first
                ' call then spans one bar and draws nothing, because PlotPolyLine needs two
                ' points, and the second draws bars 10 to 20 in style 0.
                If tExitInfo.nActiveBar = 0 Then tExitInfo.nActiveBar = lExitRec1

                'Prior to entry...
                PlotPolyLine(lEntryRec1, tExitInfo.nActiveBar, afStopLevels, 1, afX, afY, anNumPoints, anStyleIndex, nPointSeriesIndex)

                'Prior to exit...
                PlotPolyLine(tExitInfo.nActiveBar, lExitRec1, afStopLevels, 0, afX, afY, anNumPoints, anStyleIndex, nPointSeriesIndex)

                'Crank through the trades...
                bMoreTrades = oSignals.GetNextTrade(lNextEntryRec, lEntryRec1, lExitRec1, lNextEntryRec, lNextExitRec, fEntryValue, bLong, tTrade)
            Loop

            ' Sends every segment gathered across all trades to the price pane over the full
            ' record range; if no segment reached two points, nothing is drawn.
            PlotPriceMultiPolyLine(oPlot, 0, oDP.NumRec - 1, afX, afY, anNumPoints, anStyleIndex, nPointSeriesIndex, manLineColor, manLineStyle, manLineWidth)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Core stop walk. It sets the starting level from the entry value less the offset; then, bar
    ''' by bar, it records the current level, tests for an exit and prepares the next level from
    ''' that bar's position value. tExitInfo.nExitBar is both an input (the last bar to scan) and an
    ''' output (the bar that hit the stop).
    ''' </summary>
    Private Sub CalculateExitEx(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, _
        ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal colPositions As List(Of CPositionInfo), ByRef tExitInfo As INSStops.TypeExitInfo, _
        ByRef afStopLevels() As Single)
        Dim fStopValue As Single
        Dim fValue As Single
        Dim fPointValue As Single
        Dim fLimitValue As Single
        Dim dValue As Double

        Dim afLow() As Single
        Dim afHigh() As Single
        Dim afExitHigh() As Single
        Dim afExitLow() As Single

        Dim dtExpiration As Date
        Dim nBarLimit As Integer
        Dim nBar As Integer


        ' A failed guard returns before bActive or nActiveBar is set. Entry at record 0 is refused
        ' because the starting level and the ATR both read the bar before entry.
        If colPositions Is Nothing Then Exit Sub
        If colPositions.Count <= 0 Then Exit Sub
        If lEntryRec <= 0 Then Exit Sub
        If oDP Is Nothing Then Exit Sub
        If oDP.Close(lEntryRec - 1) < 0 Then Exit Sub
        ' The ATR unit needs a positive period, since CalculateOffset reads ATR over
        ' mafParamValue(1) bars.
        If mafParamValue(1) <= 0 AndAlso mnUnit = enuPriceUnit.enuPriceUnitATR Then Exit Sub

        'Default...
        tExitInfo.bActive = True
        tExitInfo.nActiveBar = lEntryRec

        ' Maximum Bars caps the scan. Example: entry 100, cap 5 and exit 120 give 105 < 120, so
        ' nBarLimit is 105 and bars 100 to 105 are tested; with a cap of 0 or 30 the scan runs to
        ' bar 120.
        If mafParamValue(2) > 0 Then
            If (lEntryRec + mafParamValue(2) < tExitInfo.nExitBar) Then
                nBarLimit = lEntryRec + CInt(mafParamValue(2))
            Else
                nBarLimit = tExitInfo.nExitBar
            End If
        Else
            nBarLimit = tExitInfo.nExitBar
        End If


        If bCloseThruStop Then
            afExitHigh = oDP.ArrClose
            afExitLow = oDP.ArrClose
        Else
            afExitHigh = oDP.ArrHigh
            afExitLow = oDP.ArrLow
        End If

        ' The exit test below uses the exit arrays above, so with bCloseThruStop only closes can
        ' touch the stop.
        If mbUseClosePrice Then
            afHigh = oDP.ArrClose
            afLow = oDP.ArrClose
        Else
            afHigh = oDP.ArrHigh
            afLow = oDP.ArrLow
        End If

        ' Calculate expiration
        dtExpiration = CType(oDP.Date(oDP.NumRec - 1), Date).AddDays(1)

        ' The scan stops at the first bar dated on or after dtExpiration. That date starts one day
        ' past the last record and is pulled back to the earliest expiration of any option in the
        ' position.
        For Each posInfo As CPositionInfo In colPositions
            If posInfo.SymbolType = enuSymbolType.enuSymbolTypeOption Then
                If posInfo.Contract.ExpirationDate < dtExpiration Then
                    dtExpiration = posInfo.Contract.ExpirationDate
                End If
            End If
        Next

        ' Percent example: entry value 1000, a Margin result of 2000 and Stop 25 give an offset of
        ' 2000 × 25 × 0.01 = 500, so the starting stop value is 500.
        fPointValue = CSng(CTradeStats.PositionValueAtEntry(colPositions))
        fValue = (fPointValue - CalculateOffset(colPositions, oDP, lEntryRec, mafParamValue(0)))

        'Do not set the value to zero!
        If Abs(fValue) <= 0.001 Then fValue = 0.001! * TIIf(fValue < 0, -1.0!, 1.0!)
        ' fStopValue is the ratchet. It starts at the entry value less the offset, after a result
        ' within 0.001 of zero has been pushed out to 0.001 with the sign chosen by whether it was
        ' negative, and inside the loop it is only ever replaced by a larger value.
        fStopValue = fValue

        ' When entry is the last record, the entry bar's close converts the value; otherwise the
        ' bar before entry is used. A failed conversion returns with bActive already set but no
        ' level stored.
        If lEntryRec = oDP.NumRec - 1 Then
            'In the current week - use the current quantity...
            If Not PositionValueToPrice(fStopValue, colPositions, oDP, lEntryRec, oDP.Close(lEntryRec), True, fLimitValue, bLong) Then
                Exit Sub
            End If
        Else
            'In the previous week - use the previous quantity...
            If Not PositionValueToPrice(fStopValue, colPositions, oDP, lEntryRec - 1, oDP.Close(lEntryRec - 1), True, fLimitValue, bLong) Then
                Exit Sub
            End If
        End If

        ' Both levels start equal and rounded to the tick size.
        tExitInfo.fCurrentLossLevel = RoundLevel(fLimitValue, oDP.TickSize)
        tExitInfo.fNextLossLevel = tExitInfo.fCurrentLossLevel

        For nBar = lEntryRec To nBarLimit
            'See if we've gone beyond the "TMinusX" contract expirations...
            If CDate(oDP.Date(nBar)) >= dtExpiration Then
                Exit Sub
            End If

            ' Promoting the pending level first means each bar is tested against the level built
            ' from the previous bar's value, never its own.
            tExitInfo.fCurrentLossLevel = tExitInfo.fNextLossLevel

            ' The level is stored before the exit test, so the exit bar also shows its level on
            ' the plot.
            afStopLevels(nBar) = tExitInfo.fCurrentLossLevel

            'Exit if needed...
            If bLong Then
                ' A long stops out when the low, or the close under bCloseThruStop, is at or below
                ' the level; equality counts as a hit.
                If afExitLow(nBar) <= tExitInfo.fCurrentLossLevel Then
                    tExitInfo.nExitBar = nBar
                    tExitInfo.nSigExit = enuStops.enuStopPositionTrailing
                    tExitInfo.bDirection = bLong
                    Exit Sub
                End If
            Else
                ' A short stops out when the high, or the close, is at or above the level.
                If afExitHigh(nBar) >= tExitInfo.fCurrentLossLevel Then
                    tExitInfo.nExitBar = nBar
                    tExitInfo.nSigExit = enuStops.enuStopPositionTrailing
                    tExitInfo.bDirection = bLong
                    Exit Sub
                End If
            End If

            'Set the next loss level...
            dValue = CTradeStats.PositionValue(colPositions, oDP, nBar)
            ' The offset is still computed at lEntryRec, so in the ATR unit the distance stays the
            ' ATR of the bar before entry for the whole trade.
            fValue = (CSng(dValue) - CalculateOffset(colPositions, oDP, lEntryRec, mafParamValue(0)))

            ' Ratchet example: with stop value 500 and offset 500, a bar valued at 1100 gives 600
            ' and replaces it. A later bar valued at 1050 gives 550 and is ignored, so the stop
            ' value stays 600.
            If fValue > fStopValue Then
                fStopValue = fValue
            End If

            ' The ratcheted value is converted at this bar's close and becomes the level tested on
            ' the next bar.
            If Not PositionValueToPrice(fStopValue, colPositions, oDP, nBar, oDP.Close(nBar), True, fLimitValue, bLong) Then
                Exit Sub
            End If

            tExitInfo.fNextLossLevel = RoundLevel(fLimitValue, oDP.TickSize)
        Next

    End Sub

    ''' <summary>
    ''' Works the offset backwards. It values the position at fStopLevel on lEndRec, takes the
    ''' shortfall from the entry value as the offset, and converts that to a Stop parameter in the
    ''' current unit, overwriting mafParamValue(0).
    ''' </summary>
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, _
    ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean, ByVal aoPositions() As CPositionInfo)
        Dim sNativeStack As String = String.Empty
        Dim fPointsRequired As Single
        Dim dCurrentValue As Double

        Dim posInfo As CPositionInfo
        Dim posList As List(Of CPositionInfo)

        Try
            If lEntryRec <= 0 Then Exit Sub
            ' If the position array is missing, the parameter is left unchanged.
            If aoPositions Is Nothing Then Exit Sub

            posList = New List(Of CPositionInfo)

            For Each posInfo In aoPositions
                posList.Add(posInfo)
            Next

            dCurrentValue = CTradeStats.PositionValue(posList, oDP, oDP.Date(lEndRec), oDP.Date(lEndRec), fStopLevel)
            ' Example: an entry value of 1000 and a value of 750 at the stop give 250; in the
            ' percent unit with a Margin result of 2000, that becomes 250 × 100 / 2000 = 12.5.
            fPointsRequired = CSng(CTradeStats.PositionValueAtEntry(posList) - dCurrentValue)

            mafParamValue(0) = CalculateParamFromOffset(posList, oDP, lEntryRec, fPointsRequired)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Turns the Stop parameter into a distance in position-value terms according to mnUnit. A unit
    ''' with no case here yields 0, because fOffset is never assigned.
    ''' </summary>
    Private Function CalculateOffset(ByVal colPositions As List(Of CPositionInfo), ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fParamValue As Single) As Single
        Dim fatr As Single
        Dim fOffset As Single

        Select Case mnUnit
            Case enuPriceUnit.enuPriceUnitPercent
                'The position margin
                fOffset = CSng(CTradeStats.Margin(colPositions, 1.0!) * fParamValue * 0.01)

            Case enuPriceUnit.enuPriceUnitPoints
                'Just set the offset to the parameter value...
                fOffset = fParamValue

            Case enuPriceUnit.enuPriceUnitATR
                ' ATR is taken at the bar before entry, using the period in parameter 1; for
                ' example, ATR 2.5 with Stop 3 gives an offset of 7.5.
                fatr = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))
                fOffset = fatr * fParamValue

            Case enuPriceUnit.enuPriceUnitPip
                ' Only forex symbols scale by the pip size; other symbols use the parameter as
                ' points.
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    fOffset = CSng(oDP.ProfitData.Pip * fParamValue)
                Else
                    fOffset = fParamValue
                End If

            Case enuPriceUnit.enuPriceUnitNone
                'No offset
                fOffset = 0

        End Select

        Return fOffset
    End Function

    ''' <summary>
    ''' Inverse of CalculateOffset, used by CalculateParam. Where the divisor is unusable it returns
    ''' the current Stop unchanged, and a unit with no case returns 0 because no Return runs.
    ''' </summary>
    Private Function CalculateParamFromOffset(ByVal colPositions As List(Of CPositionInfo), ByVal oDP As CNSDPBase, ByVal lEntryRec As Integer, ByVal fOffset As Single) As Single
        Dim dMargin As Double
        Dim fatr As Single

        Select Case mnUnit
            Case enuPriceUnit.enuPriceUnitPercent
                'The position margin
                dMargin = CTradeStats.Margin(colPositions, 1.0!)

                If dMargin <> 0 Then
                    Return CSng((fOffset * 100) / dMargin)
                Else
                    Return mafParamValue(0)
                End If

            Case enuPriceUnit.enuPriceUnitPoints
                'Just set the offset to the parameter value...
                Return fOffset

            Case enuPriceUnit.enuPriceUnitATR
                fatr = oDP.ATREx(lEntryRec - 1, CInt(mafParamValue(1)))

                ' Divides only by an ATR that is positive and below 1E+38; any other ATR keeps the
                ' current Stop.
                If (fatr > -1.0E+38) And (fatr < 1.0E+38) And (fatr > 0) Then
                    Return fOffset / fatr
                Else
                    Return mafParamValue(0)
                End If

            Case enuPriceUnit.enuPriceUnitPip
                If oDP.SymbolType = enuSymbolType.enuSymbolTypeForex Then
                    Return fOffset / CSng(oDP.ProfitData.Pip)
                Else
                    Return fOffset
                End If

            Case enuPriceUnit.enuPriceUnitNone
                'No offset
                Return 0

        End Select

    End Function

#End Region


End Class


''' <summary>
''' Simple trailing stop that always computes as a long, whatever direction the caller passes.
''' </summary>
Public Class CStops_UpTrailing
    Inherits CStops_SimpleTrailingProfit

    ''' <summary>
    ''' The parameters, lines and stop settings are the simple trailing stop's; only the name is its own.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Up Trailing Stop", "UpTrailing", "Trails the stop a fixed distance behind the lows since entry, always as for a long position.")
    End Sub
#Region "Public methods and properties"

    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
        ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, _
        ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeStack As String = String.Empty

        Try
            ' The caller's bLong never reaches the base, so short trades get the same stop as long
            ' ones.
            CalculateExitEx(True, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, tExitInfo)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
        ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sNativeStack As String = String.Empty

        Try
            ' The direction is fixed to long here as well, so a solved parameter matches the exits
            ' computed above.
            CalculateParamEx(fEntryValue, fStopLevel, oDP, oIndicators, lEntryRec, lEndRec, True)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As System.Int16, ByVal anShortAdvisor() As System.Int16)
        Dim sNativeStack As String = String.Empty

        Try
            PlotEx(oDP, oSignals, oIndicators, oPlot, anLongAdvisor, anShortAdvisor, False, True)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub


#End Region
End Class

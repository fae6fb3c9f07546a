' Defines a trailing stop for a trading-system host. The stop starts a set number of ATRs beyond
' the close of the entry bar. It then moves toward price each bar by a set number of the previous
' bar's ATRs: up for longs, down for shorts. CalculateExit replays that path bar by bar and marks
' the first bar whose low (long) or high (short) crosses the prior bar's stop. Plot draws the same
' path for each trade through GetStop, which repeats the recurrence without the exit test; all of
' them read the constructor's parameters by index.
Option Strict On
Option Explicit On

Imports ZenveLor
Public Class CRisingStop
    Inherits CStopBase

    ''' <summary>
    ''' Parameter slots 0, 1 and 2 hold the initial ATR multiple, the per-bar ATR multiple and the
    ''' ATR period. CalculateExit and GetStop read them back by these indexes, so the order here
    ''' must not change.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Rising Stop", "RisingStop", "Starts at the close less (long) or plus (short) a number of ATRs and moves each bar by a number of the previous bar's ATRs.")
        InitializeParameters(0, "Initial ATRs", enuParamType.enuParamTypeFloat, 2)
        InitializeParameters(1, "ATRs per Bar", enuParamType.enuParamTypeFloat, 0.5)
        InitializeParameters(2, "ATR Periods", enuParamType.enuParamTypePeriod, 14)
        InitializeDisplaySettings(1, New String() {"Rising Stop"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPoints, False, True, False, INSStops.enuEntryCalcOptions.enuClose, False)
    End Sub

    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sCurFuncName As String = "Summary"
            Dim sNatCallStack As String = String.Empty

            Try

                Summary = "Rising Stop"

                Exit Property

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatCallStack)
                ' Reached only when FilterNativeException returns True for the exception; any
                ' other exception is not caught here and passes to the caller.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatCallStack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' On entry tExitInfo.nExitBar is the last bar to scan. On return it holds the bar where the
    ''' stop was hit; if no bar hit it, nExitBar and nSigExit are left as passed in.
    ''' </summary>
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, _
                                        ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sCurFuncName As String = "CalculateExit"
        Dim sNatCallStack As String = String.Empty

        Try
            Dim nRecEntry As Integer
            Dim adClose() As Single, adHigh() As Single, adLow() As Single, fPrice() As Single
            Dim nAtrPeriod As Integer, nOffset As Integer

            nRecEntry = tExitInfo.nExitBar  'used to pass in by ref and get out by ref (prevents trailing past new entry rec)

            ' With a non-positive ATR period in point units the method leaves before bActive is
            ' set, so no stop is reported.
            If mafParamValue(2) <= 0 And mnUnit = enuPriceUnit.enuPriceUnitPoints Then Exit Sub
            adClose = oDP.ArrClose()
            adHigh = oDP.ArrHigh()
            adLow = oDP.ArrLow()

            tExitInfo.bActive = True

            ' Starting at bar 1 or later keeps the nRecCtr - 1 lookups in range. fPrice grows by
            ' one slot per bar and each new slot starts at 0, so on the first bar the previous
            ' stop reads 0 and the initial-ATR branch runs. That branch runs again on any later
            ' bar whose previous stop is 0 or less.
            For nRecCtr As Integer = Math.Max(lEntryRec, 1) To tExitInfo.nExitBar
                ReDim Preserve fPrice(nRecCtr)
                If bLong And fPrice(nRecCtr - 1) <= 0 Then
                    ' Example for a long: close 100, ATR 2 and 2 initial ATRs give 100 - 2 * 2 =
                    ' 96. On the next bar, a previous-bar ATR of 2 and 0.5 ATRs per bar move it to
                    ' 96 + 0.5 * 2 = 97.
                    fPrice(nRecCtr) = adClose(nRecCtr) - Me.ParameterValue(0) * oDP.ATREx(nRecCtr, CInt(Me.ParameterValue(2)))
                ElseIf Not bLong And fPrice(nRecCtr - 1) <= 0 Then
                    fPrice(nRecCtr) = adClose(nRecCtr) + Me.ParameterValue(0) * oDP.ATREx(nRecCtr, CInt(Me.ParameterValue(2)))
                ElseIf bLong Then
                    ' Later bars step from the prior stop using the ATR of the prior bar, not of
                    ' the current one.
                    fPrice(nRecCtr) = fPrice(nRecCtr - 1) + Me.ParameterValue(1) * oDP.ATREx(nRecCtr - 1, CInt(Me.ParameterValue(2)))
                ElseIf Not bLong Then
                    fPrice(nRecCtr) = fPrice(nRecCtr - 1) - Me.ParameterValue(1) * oDP.ATREx(nRecCtr - 1, CInt(Me.ParameterValue(2)))
                End If
                ' A bar is tested against the stop set on the bar before it. Requiring that stop
                ' to be above 0 keeps the first bar from triggering, since its predecessor slot is
                ' 0; lEntryRec must also be positive.
                If bLong And ((adLow(nRecCtr) < fPrice(nRecCtr - 1)) And fPrice(nRecCtr - 1) > 0) And lEntryRec > 0 Then
                    ' The first crossing wins: the exit bar and a profit-trail signal are written
                    ' back and the scan stops.
                    tExitInfo.nExitBar = nRecCtr: tExitInfo.nSigExit = enuStops.enuStopProfitTrail
                    Exit For
                ElseIf Not bLong And ((adHigh(nRecCtr) > fPrice(nRecCtr - 1)) And fPrice(nRecCtr - 1) > 0) And lEntryRec > 0 Then
                    tExitInfo.nExitBar = nRecCtr: tExitInfo.nSigExit = enuStops.enuStopProfitTrail
                    Exit For
                End If
            Next


            Exit Sub

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatCallStack, False)
        End Try
    End Sub

    'Occurs once for every open trade
    'If an exit is triggered, the entry and exit record can be used to access a specific trade prices from oDP
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sCurFuncName As String = "Plot"
        Dim sNatCallStack As String = String.Empty


        Try
            Dim nEntryRec As Integer, nExitRec As Integer, fEntryPrice As Single, nPosition As Integer, nPositionStart As Integer, bLong As Boolean
            Dim nDPPlotRange As Integer, afPrice() As Single, afEndToDate() As Single, lCtr As Integer, lArrayCtr As Integer
            Dim anPlotDates() As Integer

            ' Nothing is drawn for an empty series or, as in CalculateExit, for a non-positive ATR
            ' period in point units.
            If oDP.NumRec <= 0 Then Exit Sub
            If mafParamValue(2) <= 0 And mnUnit = enuPriceUnit.enuPriceUnitPoints Then Exit Sub

            ' GetNextTrade is called first from position 0 and then from the returned nPosition,
            ' walking the trades one at a time until it returns False.
            If oSignals.GetNextTrade(0, nEntryRec, nExitRec, nPosition, nPositionStart, fEntryPrice, bLong) = True Then
                Do
                    Dim fStop As Single
                    fStop = GetStop(oDP, bLong, nEntryRec, nEntryRec)

                    lArrayCtr = 0
                    ' Computes one stop per bar, from the bar after entry through the exit bar.
                    ' Each GetStop call replays the path from the entry bar, so the work grows
                    ' with the square of the trade length.
                    For lCtr = Math.Max(nEntryRec + 1, 1) To nExitRec
                        ReDim Preserve afPrice(lArrayCtr)
                        ReDim Preserve anPlotDates(lArrayCtr)
                        ' Each stop is placed one bar after the bar it was computed on. This
                        ' matches CalculateExit, where a bar is tested against the previous bar's
                        ' stop.
                        anPlotDates(lArrayCtr) = lCtr + 1

                        afPrice(lArrayCtr) = GetStop(oDP, bLong, nEntryRec, lCtr)

                        lArrayCtr += 1
                    Next

                    oPlot.PlotPricePolyLine(anPlotDates, afPrice, nExitRec - nEntryRec - 1, manLineColor(0), manLineStyle(0), manLineWidth(0))

                    If oSignals.GetNextTrade(nPosition, nEntryRec, nExitRec, nPosition, nPositionStart, fEntryPrice, bLong) = False Then
                        Exit Do
                    End If
                Loop
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatCallStack, False)
        End Try
    End Sub
    'Occurs before any exit is calculated.  Leave the sub empty unless you need entry information before any exit is calculated
    Public Overrides Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sCurFuncName As String = "CalculateParam"
        Dim sNatCallStack As String = String.Empty


        Try

            'No Calculation Available


            Exit Sub

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatCallStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stop computed on bar nRec for a trade entered at lEntryRec. It uses the same
    ''' recurrence as CalculateExit but with no exit test, and returns 0 when nRec is not after the
    ''' entry bar.
    ''' </summary>
    Private Function GetStop(ByVal oDP As INSDP, ByVal bLong As Boolean, ByVal lEntryRec As Integer, ByVal nRec As Integer) As Single
        Dim adClose() As Single, fPrice() As Single
        Dim nAtrPeriod As Integer, nOffset As Integer
        Dim nRecCtr As Integer

        If lEntryRec >= nRec Then Return 0

        adClose = oDP.ArrClose()

        For nRecCtr = Math.Max(lEntryRec, 1) To nRec
            ReDim Preserve fPrice(nRecCtr)
            If bLong And fPrice(nRecCtr - 1) <= 0 Then
                fPrice(nRecCtr) = adClose(nRecCtr) - Me.ParameterValue(0) * oDP.ATREx(nRecCtr, CInt(Me.ParameterValue(2)))
            ElseIf Not bLong And fPrice(nRecCtr - 1) <= 0 Then
                fPrice(nRecCtr) = adClose(nRecCtr) + Me.ParameterValue(0) * oDP.ATREx(nRecCtr, CInt(Me.ParameterValue(2)))
            ElseIf bLong Then
                fPrice(nRecCtr) = fPrice(nRecCtr - 1) + Me.ParameterValue(1) * oDP.ATREx(nRecCtr - 1, CInt(Me.ParameterValue(2)))
            ElseIf Not bLong Then
                fPrice(nRecCtr) = fPrice(nRecCtr - 1) - Me.ParameterValue(1) * oDP.ATREx(nRecCtr - 1, CInt(Me.ParameterValue(2)))
            End If
        Next

        ' After the For loop nRecCtr is one past nRec, so this reads the stop for bar nRec itself.
        Return fPrice(nRecCtr - 1)
    End Function
End Class

' Implements an intraday exit that closes a trade a set number of minutes before its trading
' session ends, and works only on minute bars. CalculateExit scans from the entry bar to the exit
' already held in the shared exit record. It maps each bar to its session close through the data's
' trade-period object and pulls the exit earlier when the boundary bar falls inside the trade.
' Plot replays the signal file's trades through CalculateExit and marks each boundary exit.
' ValidParameters keeps the minutes a non-negative whole number.
Option Strict Off
Option Explicit On

Imports ZenveLor

Public Class CStops_TimeBoundary

    Inherits CStopBase
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Trade Session Boundary Stop", "Session Boundary", "Exits intraday trades a set number of minutes before the trade session closes.")
        ' The single parameter is read back as mafParamValue(0) in Summary and CalculateExit; the
        ' default of 15 aims the exit 15 minutes before each bar's session close.
        InitializeParameters(1, New String() {"Minutes Before Close"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {15})
        InitializeDisplaySettings(1, New String() {"Exit"})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub


    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sDesc As String = String.Empty

            Try
                ' Summary is assigned directly, so if building the text throws, the property
                ' returns Nothing after the error is logged.
                Summary = "Trade Session Boundary Stop, " & mafParamValue(0) & " minutes before session close."

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
            End Try

        End Get
    End Property


    Public Overloads Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)

        Dim sDesc As String = String.Empty

        Try
            ' Any periodicity other than minutes returns with tExitInfo untouched, bActive included.
            If (oDP.Periodicity <> enuPeriodicity.enuPeriodMinutes) Then
                Exit Sub
            End If

            If (oDP.NumRec <= 0) Then
                Exit Sub
            End If


            ' bActive is set only after both guards pass, so a caller can tell from it whether the
            ' stop was evaluated for this data.
            tExitInfo.bActive = True

            ' The trade-period object is requested for the data's own periodicity and compression,
            ' and it supplies both the close date of a bar and the mapping of a computed time back
            ' onto a trade date.
            Dim oPData As INSTradePeriodPC = CType(oDP, COTDPBase).TradePeriod(oDP.Periodicity, oDP.Compression)
            Dim ldDate() As Date = oDP.ArrDate
            Dim dBarClose As Date
            Dim dStopExit As Date
            Dim lBar As Integer
            Dim lPrevBar As Integer

            ' The scan runs only up to the exit already in tExitInfo, so this stop can move an
            ' exit earlier but never later.
            For lBar = lEntryRec To tExitInfo.nExitBar
                ' For example, if MakeCloseDate gives 16:00 for a 14:30 bar and the setting is 15,
                ' dStopExit becomes 15:45 before it is mapped through MakeTradeDate.
                dBarClose = oPData.MakeCloseDate(ldDate(lBar))

                ' A zero setting skips the subtraction and targets the close date itself.
                If (mafParamValue(0) <> 0) Then
                    dStopExit = dBarClose.AddMinutes(-CInt(mafParamValue(0)))
                Else
                    dStopExit = dBarClose
                End If

                dStopExit = oPData.MakeTradeDate(dStopExit)
                ' The boundary time is turned into a bar index, which is compared below with the
                ' scanned bar and the held exit.
                lPrevBar = oDP.FindRecordByDate(dStopExit)

                ' A boundary bar beyond the held exit means another exit already comes first, so
                ' the whole scan stops rather than trying later bars.
                If (lPrevBar > tExitInfo.nExitBar) Then
                    'must be a prev stop or sig exit
                    Exit Sub
                ElseIf (lPrevBar > 0 And lPrevBar > lBar) Then
                    ' When the found bar is stamped earlier than the target time, the following
                    ' bar is taken instead, so the exit does not land on a bar dated before the
                    ' boundary.
                    If (oDP.Date(lPrevBar) < dStopExit) Then
                        lPrevBar = lPrevBar + 1
                        ' With no following bar, or one past the held exit, no exit is set: this
                        ' rule only moves an exit earlier.
                        If (lPrevBar >= oDP.NumRec Or lPrevBar > tExitInfo.nExitBar) Then
                            'out of data
                            Exit Sub
                        End If
                    End If
                    ' The first qualifying bar wins, and nSigExit tags the exit as this stop's so
                    ' that Plot can pick it out.
                    tExitInfo.nExitBar = lPrevBar
                    tExitInfo.nSigExit = enuStops.enuStopTimeBoundary
                    Exit Sub
                End If
            Next

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
        End Try

    End Sub


    Public Overloads Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        'does not plot anything on the price field
        Dim sDesc As String = String.Empty

        Try
            Dim afLine()() As Single
            Dim afDate()() As Single
            Dim anStyle() As Short = {CShort(manLineStyle(0))}
            Dim anColor() As Integer
            Dim anWidth() As Short
            Dim bLong As Boolean
            Dim lBar As Integer
            Dim lEntryRec As Integer
            Dim lPeakBar As Integer
            Dim lUnused As Integer
            Dim tExitInfo As INSStops.TypeExitInfo
            Dim lExitBar As Integer
            Dim bTradeExists As Boolean
            Dim lPlotIndex As Integer


            If (oDP.Periodicity <> enuPeriodicity.enuPeriodMinutes) Then
                Exit Sub
            End If

            If (oDP.NumRec <= 0) Then
                Exit Sub
            End If

            'this should pull the 'actual' trades from the SIGNALS file
            bTradeExists = oSignals.GetNextTrade(0, lEntryRec, lPeakBar, lBar, lUnused, 0, bLong)
            Do While (bTradeExists)

                ' Both are reset for each trade so that a tag from one trade cannot carry into the
                ' next; nExitBar is seeded with the bar GetNextTrade returned, which caps how far
                ' CalculateExit scans.
                lExitBar = -1
                tExitInfo = Nothing
                tExitInfo.nExitBar = lPeakBar

                'only ONE condition is calculated.
                CalculateExit(bLong, oDP, oIndicators, lEntryRec, 0, False, anLongAdvisor, anShortAdvisor, tExitInfo)
                ' Only exits tagged by this stop are drawn, so a trade whose exit was left
                ' unchanged gets no mark.
                If (tExitInfo.nSigExit = enuStops.enuStopTimeBoundary) Then
                    lExitBar = tExitInfo.nExitBar
                End If

                If (lExitBar > 0) Then
                    ' The mark is vertical at the exit bar, running from the entry bar's close to
                    ' the exit bar's close.
                    modStops.PlotLine(lExitBar, oDP.Close(lEntryRec), lExitBar, oDP.Close(lExitBar), False, afLine, afDate, anColor, anWidth, lPlotIndex)
                End If

                ' Each search resumes from lBar as returned for the current trade.
                bTradeExists = oSignals.GetNextTrade(lBar, lEntryRec, lPeakBar, lBar, lUnused, 0, bLong)
            Loop

            ' All segments that PlotLine collected for every trade are drawn in one call across
            ' the full record range.
            modStops.PlotPriceMultiLine(oPlot, 0, oDP.NumRec - 1, afLine, afDate, anColor, anWidth, lPlotIndex, manLineColor, manLineStyle, manLineWidth)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
        End Try

    End Sub


    Public Overloads Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sDesc As String = String.Empty

        Try
            Dim bIsValid As Boolean

            bIsValid = True

            Dim lIdx As Integer

            For lIdx = 0 To mafParamValue.Length - 1
                ' Each parameter must be a whole number from 0 to 2147483647; for example, 15.5
                ' becomes 16 under CInt, which leaves a difference of 0.5, so it fails.
                If mafParamValue(lIdx) < 0 Or mafParamValue(lIdx) > 2147483647 Or Math.Abs(mafParamValue(lIdx) - CInt(mafParamValue(lIdx))) > 0 Then
                    'minutes need to be integers
                    bIsValid = False

                End If
            Next

            If Not (bIsValid) Then
                ' The error text is set only on failure; on success sErrorDescription is left as
                ' the caller passed it.
                sErrorDescription = TL("Invalid Parameter")
            End If

            ValidParameters = bIsValid

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDesc)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sDesc, False)
        End Try

    End Function


End Class

' Supplies a stop that closes a trade when a short-period CCI crosses a longer-period CCI against
' the position while the longer CCI was still on the position's side of zero on the prior bar. The
' constructor registers the two period parameters, 14 and 6 by default, and CalculateExit reads
' them back through ParameterValue. CalculateExit computes both CCIs over one shared window
' running from before entry to the incoming exit bar, then scans forward for the first crossing
' and writes it into tExitInfo. Plot draws nothing, and Summary builds text from the first
' parameter and the Unit setting.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStops_WCITCCIintoCCI
    Inherits CStopBase

    Public Sub New()
        InitializeDescription("WCI TCCI Into CCI Stop", "WCI TCCI", "Exits when the shorter (turbo) CCI crosses the CCI against the trade while the CCI is still on the trade's side of zero.")
        ' Parameter 0 is the longer CCI period and parameter 1 the shorter one. CalculateExit
        ' refuses to run unless the first is at least the second.
        InitializeParameters(2, New String() {"CCI Periods", "TCCI Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, New Single() {14, 6})
        InitializeDisplaySettings(0)
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitPoints, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

    'NAME: Sample Stop
    'DESCRIPTION: Sample Stop code only.
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sErr As String = String.Empty

        Try

            ' STANDARD DECLARATIONS
            Dim nStartExitRec As Integer            'First record to look for an exit
            Dim nExitRec As Integer                 'Records used as counters in the loops

            Dim nCCIPeriodsterm1 As Integer
            Dim nCCIPeriodsterm2 As Integer

            Dim afHigh() As Single
            Dim afLow() As Single
            Dim afClose() As Single
            Dim afCCIterm1() As Single
            Dim afCCIterm2() As Single

            'Get values for the variable parameters
            nCCIPeriodsterm1 = CInt(ParameterValue(0))
            nCCIPeriodsterm2 = CInt(ParameterValue(1))

            ' Both guards return before bActive is set, so tExitInfo comes back as the caller
            ' passed it when the periods are inverted or the longer period is under 2.
            If nCCIPeriodsterm1 < nCCIPeriodsterm2 Then
                Exit Sub
            End If

            If nCCIPeriodsterm1 < 2 Then
                Exit Sub
            End If

            'Load necessary arrays with data
            afHigh = oDP.ArrHigh()
            afLow = oDP.ArrLow()
            afClose = oDP.ArrClose()

            'Set the start of the exit
            nStartExitRec = Math.Max(lEntryRec + 1, 2 * nCCIPeriodsterm1)

            ' From here on the stop is marked active even if no crossing is found, in which case
            ' nExitBar keeps the value the caller supplied.
            tExitInfo.bActive = True

            'Load indicator arrays
            oIndicators.indCCI(Math.Max(0, lEntryRec - 2 * nCCIPeriodsterm1 + 1), tExitInfo.nExitBar - lEntryRec + 2 * nCCIPeriodsterm1, afHigh, afLow, afClose, nCCIPeriodsterm1, afCCIterm1)
            oIndicators.indCCI(Math.Max(0, lEntryRec - 2 * nCCIPeriodsterm1 + 1), tExitInfo.nExitBar - lEntryRec + 2 * nCCIPeriodsterm1, afHigh, afLow, afClose, nCCIPeriodsterm2, afCCIterm2)

            'Loop to find exit on this serie of bars
            If bLong Then
                ' Long exit: the short CCI is at or below the long CCI on this bar, was above it
                ' on the previous bar, and the long CCI was positive then. When the scan starts at
                ' lEntryRec + 1, the previous bar is the entry bar itself.
                For nExitRec = nStartExitRec To tExitInfo.nExitBar
                    If (afCCIterm2(nExitRec) <= afCCIterm1(nExitRec) And _
                        afCCIterm2(nExitRec - 1) > afCCIterm1(nExitRec - 1) And _
                        afCCIterm1(nExitRec - 1) > 0) Then

                        'IMPLEMENTATION SPECIFIC:  Test Criteria for Long stop condition "reverse signal to the short"
                        'Return the found exit bar which generates exit bar.
                        tExitInfo.nExitBar = nExitRec
                        ' The first qualifying bar wins: it replaces nExitBar, and the loop is
                        ' left at once.
                        tExitInfo.nSigExit = enuStops.enuStopReversing
                        Exit Sub
                    End If
                Next
            Else
                ' Short exit mirrors the long test: a cross from below to at-or-above while the
                ' long CCI was negative on the previous bar.
                For nExitRec = nStartExitRec To tExitInfo.nExitBar
                    If (afCCIterm2(nExitRec) >= afCCIterm1(nExitRec) And _
                        afCCIterm2(nExitRec - 1) < afCCIterm1(nExitRec - 1) And _
                        afCCIterm1(nExitRec - 1) < 0) Then

                        'IMPLEMENTATION SPECIFIC:  Test Criteria for Short stop condition "reverse signal to the long"
                        'Return the found exit bar which generates exit bar.
                        tExitInfo.nExitBar = nExitRec
                        tExitInfo.nSigExit = enuStops.enuStopReversing
                        Exit Sub
                    End If
                Next
            End If

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            ' This is reached only when FilterNativeException accepts the exception. The entry
            ' joins the managed stack trace with the text left in sErr.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    'NAME: Sample Stop
    'DESCRIPTION: Sample Stop code only.
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        ' The Try block is empty, so this stop adds nothing to the chart.
        Dim sErr As String = String.Empty

        Try

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    'NAME: Sample Stop
    'DESCRIPTION: Sample Stop Code only.
    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sReturn As String

            Dim fValue As Single

            Dim sErr As String = String.Empty

            Try
                ' The text uses parameter 0, the longer CCI period, with wording picked by Unit. A
                ' Unit outside the four listed cases leaves sReturn unassigned, so Nothing is
                ' returned.
                fValue = ParameterValue(0)
                Select Case Unit
                    Case enuPriceUnit.enuPriceUnitPoints
                        sReturn = "Sample stop with a stop of " & Format(fValue, "") & " points."
                    Case enuPriceUnit.enuPriceUnitPercent
                        sReturn = "Sample Stop with a stop of " & Format(fValue, "") & " percent."
                    Case enuPriceUnit.enuPriceUnitATR
                        sReturn = "Sample Stop with a stop of " & Format(fValue, "") & " ATR."
                    Case enuPriceUnit.enuPriceUnitPip
                        sReturn = "Sample Stop with a stop of " & Format(fValue, "") & " PIP."
                End Select


                Return sReturn
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property


End Class

Option Strict On
Option Explicit On

Imports ZenveLor
Imports System.Runtime.InteropServices

''' <summary>
''' Buy on a bullish reversal candle whose close is above the previous bullish reversal close. Sell
''' on the mirror case.
''' </summary>
Public Class CSystemHIRLO
    Inherits CSystemBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("HIRLO", "HIRLO", "Buy on a bullish reversal candle that closes above the previous bullish reversal close, sell on a bearish one that closes below the previous bearish reversal close.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {10})
        InitializeDisplaySettings(0)
    End Sub
    '
    ' ### Custom System Code ###
    '

    '
    ' The AdvisorText property should return a short description of the LAST signal created by this system (ex: "a buy signal").
    '
    Public Overrides ReadOnly Property AdvisorText As String
        Get
            Dim sDebug As String = String.Empty ' must be initialized

            Try
                Return "a HIRLO signal"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
            End Try
        End Get
    End Property

    '
    ' The WarmupPeriod function should return the number of records needed before valid signals can be created as the lngMaxParm.
    ' This is the highest value of all the parameters that affect the look-back period (ex: if two MAs are used, return the high value).
    ' If no values in an indicator array are used in creating the signal (ex: open price is used in a system) then return 0 for the warmup.
    '
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sDebug As String = String.Empty ' must be initialized

        Try
            ' CInt rounds the parameter. RunSignals places its first signal nLength + 1 records
            ' after the start record.
            Return CInt(afMaxParm(0)) ' parameters(0) is the lookback period
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
        End Try
    End Function

    '
    ' The ValidParameters function should return True if the selected parameters are valid for the system
    ' to return usable signals.  It should return False and pass back a description of the problem in
    ' pass-back parameter sErrorDescription when the parameters are not valid (ex: fast MA is >= slow MA).
    ' The string that you pass back should not contain any vbCrLf characters.
    '
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sDebug As String = String.Empty ' must be initialized

        Try
            ' CInt uses banker's rounding, so 0.5 becomes 0 and is rejected, while 0.6 becomes 1
            ' and passes.
            If CInt(mafParamValue(0)) < 1 Then
                sErrorDescription = "Periods cannot be less than one (1)."
                ValidParameters = False
                Exit Function
            End If

            ' everything checks out
            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
        End Try
    End Function

    '
    ' The Signals procedure is called once a day for EOD data and DURING EVERY TICK for Intraday data.
    ' One signal array element is passed for each record default.dat record. For each new Intraday record defined by the user, an additional signal will also be passed.
    ' This procedure is used to tell the program what action to take when your developed system generates
    ' a buy or sell signal. For an array element, a Buy/Sell Signal would be created by calling AddSignal
    ' and passing an enuSignals value to tell the program whether to buy or sell. You can also call
    ' GetSignal to return the signal status of the last signal given to the record you are passing.
    ' Note: This procedure gets called every time the Automated Systems Runs and is not usually called from
    ' your code.
    '
    Public Overrides Sub CreateSignals(lStartRec As Integer, lEndRec As Integer, oDP As CNSDPBase, oSignals As CSignalsBase, oIndicators As CIndicatorLibBase)
        Dim sDebug As String = String.Empty ' must be initialized

        Try
            ' create signals
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
        End Try
    End Sub

    '
    ' This procedure works exactly like the CreateSignals, except it is called if the user requests that
    ' the system be plotted (required for Save As, Print and other reports).
    '
    Public Overrides Sub CreatePlot(oDP As CNSDPBase, oSignals As CSignalsBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotBase)
        Dim sDebug As String = String.Empty ' must be initialized

        Try
            ' create signals
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
        End Try
    End Sub

    '
    ' This is the code that generates the system entry signals programatically.
    '
    Private Sub RunSignals(nStartRec As Integer, nEndRec As Integer, oDP As CNSDPBase, oSignals As CSignalsBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotBase, bPlot As Boolean)
        Dim aClose() As Single
        Dim aOpen() As Single
        Dim nCount As Integer
        Dim fCurrentHIGH As Single
        Dim fCurrentLOW As Single
        Dim fOldHigh As Single
        Dim fOldLow As Single
        Dim nRecNum As Integer
        Dim nTotalRecords As Integer
        Dim nLength As Integer

        ' assign local variables of parameter values
        nLength = CInt(mafParamValue(0))

        ' verify record count
        nTotalRecords = nEndRec - nStartRec + 1
        ' An empty or inverted range produces no signals.
        If nTotalRecords <= 0 Then Exit Sub

        ' confirm parameters
        If nLength < 1 Then Exit Sub

        ' valid record check
        If nStartRec < 0 Then Exit Sub

        ' retrieve price arrays
        aClose = oDP.ArrClose
        ' Both arrays must reach index nEndRec.
        aOpen = oDP.ArrOpen

        ' create signal for every record between start and end
        For nRecNum = nStartRec + nLength + 1 To nEndRec
            ' The window is scanned oldest to newest, so later reversals overwrite earlier ones.
            ' Levels start at 0 and are never reset, and consecutive windows overlap. A reversal
            ' seen again therefore shifts into the old slot. With only one reversal in view, old
            ' and current end up equal and no signal fires.
            For nCount = nLength To 0 Step -1
                ' A bearish candle directly after a bullish one records its close as the current
                ' low. A candle whose close equals its open counts as neither.
                If aClose(nRecNum - nCount) < aOpen(nRecNum - nCount) AndAlso aClose(nRecNum - nCount - 1) > aOpen(nRecNum - nCount - 1) Then
                    fOldLow = fCurrentLOW
                    fCurrentLOW = aClose(nRecNum - nCount)
                End If
                If aClose(nRecNum - nCount) > aOpen(nRecNum - nCount) AndAlso aClose(nRecNum - nCount - 1) < aOpen(nRecNum - nCount - 1) Then
                    fOldHigh = fCurrentHIGH
                    fCurrentHIGH = aClose(nRecNum - nCount)
                End If

            Next nCount
            ' At nCount = 0 this record's own close has just become fCurrentHIGH. A buy therefore
            ' needs this close to exceed the prior bullish reversal close, for example 10.5
            ' against 10.2.
            If aClose(nRecNum) > aOpen(nRecNum) Then
                If aClose(nRecNum - 1) < aOpen(nRecNum - 1) Then
                    If fOldHigh < fCurrentHIGH Then
                        ' The signal price is this record's close.
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, nRecNum, aClose(nRecNum), enuPCDChartZone.enuChartZoneNone)
                    End If
                End If
            End If
            If aClose(nRecNum) < aOpen(nRecNum) Then
                If aClose(nRecNum - 1) > aOpen(nRecNum - 1) Then
                    ' A sell needs this bearish reversal close to be below the prior one.
                    If fOldLow > fCurrentLOW Then
                        oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, nRecNum, aClose(nRecNum), enuPCDChartZone.enuChartZoneNone)
                    End If
                End If
            End If
        Next nRecNum
    End Sub
End Class

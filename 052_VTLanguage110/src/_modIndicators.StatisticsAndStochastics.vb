' Exposes indicator and statistics series to scripts by calling routines on the moIndicators
' object, and returns one Single array per bar, or Nothing when an exception is caught. Most
' indicators come in a pair of overloads. The short one reads the current symbol's series from
' SymbolData and forwards to the full one, which takes explicit arrays. The full overload calls
' the moIndicators routine over the range 0 to the first input's length, then runs
' CIndicatorLib.CleanData on the chosen output. A routine that returns False, or a False CleanData
' result, raises the shared failure flag through _SetVBAFailure(True). A failed routine also swaps
' in a zero-filled array as long as the input, so callers still get one value per bar.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Editor
Imports VTIndi110

Partial Public Module _modIndicators

#Region "V3 Indicator Functions"
    ''' <summary>
    ''' RSI has only this full overload, so the script supplies the series itself. The steps below
    ''' are the template that every full overload in this module follows: fix the range, call the
    ''' routine, then clean the output or fall back to zeros.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("RSI", "VTIndi110.CRelStrengthIndex", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH)> _
    Public Function RelativeStrengthIndex(ByVal afData() As Single, ByVal nPeriods As Int32) As Single()
        ' Handed to FilterNativeException in the catch filter, then appended under the native-info
        ' heading of the log entry.
        Dim strNativeInfo As String = String.Empty
        ' Stays Nothing unless the Try block reaches its last assignment, so a caught exception
        ' makes the function return Nothing rather than an array.
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afRSI() As Single

            lStart = 0
            ' lEnd holds the element count, not the last index. For 250 bars the routine is called
            ' with 0 and 250.
            lEnd = afData.Length
            ' afRSI is declared without a size and read after the call, so its contents come from
            ' indRelStrengthIndex. The Boolean result chooses between cleaning that output and
            ' replacing it.
            If moIndicators.indRelStrengthIndex(lStart, lEnd, afData, nPeriods, afRSI) Then
                ' A False result from CleanData only raises the failure flag. The array is still
                ' returned as it stands after CleanData has run on it.
                If Not VTIndi110.CIndicatorLib.CleanData(afRSI) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' Length - 1 gives one zero per input bar: 250 closes produce afRSI(0 To 249), all
                ' 0.0, so callers that index bar by bar stay in range. An empty input gives
                ' ReDim(-1), which is a zero-length array.
                ReDim afRSI(afData.Length - 1)
            End If
            afNewData = afRSI
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ' The log text joins the managed stack trace and the native info. The closing False
            ' argument is the same in every catch of this module.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try

        ' Returns the cleaned output, the zero-filled fallback, or Nothing after a caught
        ' exception.
        Return afNewData
    End Function
    ''' <summary>
    ''' Short RVI overload. It reads the current symbol's closes and passes both period arguments on
    ''' in the same order.
    ''' </summary>
    <CProperty("RVI", "VTIndi110.CRelativeVolatilityIndex", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH), COTLanguageFunctions()> _
    Public Function RelativeVolatilityIndex(ByVal nPeriods As Int32, ByVal lStdDevPeriods As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' The full overload has its own Try. An exception it catches is logged once there and
            ' comes back here as Nothing. Only exceptions its filter declines reach this Catch,
            ' where the same filter runs again.
            afNewData = RelativeVolatilityIndex(SymbolData.ArrClose, nPeriods, lStdDevPeriods)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <COTLanguageFunctions(), CProperty("RVI", "VTIndi110.CRelativeVolatilityIndex", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH)> _
    Public Function RelativeVolatilityIndex(ByVal afData() As Single, ByVal nPeriods As Int32, ByVal lStdDevPeriods As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afRVI() As Single

            lStart = 0
            lEnd = afData.Length
            ' Both periods go to the routine unchecked. Zero or negative values are left to
            ' indRelativeVolatilityIndex; if it rejects them, the False result leads to the
            ' zero-filled fallback.
            If moIndicators.indRelativeVolatilityIndex(lStart, lEnd, afData, nPeriods, lStdDevPeriods, afRVI) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afRVI) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afRVI(afData.Length - 1)
            End If
            afNewData = afRVI
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    ''' <summary>
    ''' Short overload with no parameters. The whole close series is the only input.
    ''' </summary>
    <CProperty("RAP", "VTIndi110.CRunningAveragePrice", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH), COTLanguageFunctions()> _
    Public Function RunningAveragePrice() As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' Forwards SymbolData.ArrClose unchanged, so the result has one value per bar of the
            ' current symbol.
            afNewData = RunningAveragePrice(SymbolData.ArrClose)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <COTLanguageFunctions(), CProperty("RAP", "VTIndi110.CRunningAveragePrice", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH)> _
    Public Function RunningAveragePrice(ByVal afData() As Single) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afRAP() As Single

            lStart = 0
            lEnd = afData.Length
            ' This routine takes only the range and the data, with no period argument, unlike the
            ' other single-series calls here.
            If moIndicators.indRunningAveragePrice(lStart, lEnd, afData, afRAP) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afRAP) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afRAP(afData.Length - 1)
            End If
            afNewData = afRAP
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
#End Region
#Region "V3.3 added Indicator Functions"
    ''' <summary>
    ''' Compares the current symbol's closes with the closes of the symbol named by sSymbol, fetched
    ''' through GetClose.
    ''' </summary>
    <CProperty("CORRNORM", "VTIndi110.CCorrelationNormalized", "Indicator", "", "", "", CProperty.enuLongsShorts.BOTH), COTLanguageFunctions()> _
    Public Function CorrelationNormalized(ByVal nPeriods As Int32, ByVal sSymbol As String) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' Argument order changes here. This overload takes the period before the symbol, while
            ' the full overload takes both series first and the period last.
            afNewData = CorrelationNormalized(SymbolData.ArrClose, GetClose(sSymbol), nPeriods)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <CProperty("CORRNORM", "VTIndi110.CCorrelationNormalized", "Indicator", "", "", "", CProperty.enuLongsShorts.BOTH), COTLanguageFunctions()> _
    Public Function CorrelationNormalized(ByVal afData1() As Single, ByVal afData2() As Single, ByVal nPeriods As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afCorrNorm() As Single

            lStart = 0
            ' Only afData1 sets the range and the fallback size. afData2 is passed on without a
            ' length check, so with 300 and 280 bars lEnd is 300 and a failure returns 300 zeros.
            lEnd = afData1.Length
            If moIndicators.indCorrelationNormalized(lStart, lEnd, afData1, afData2, nPeriods, afCorrNorm) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afCorrNorm) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afCorrNorm(afData1.Length - 1)
            End If
            afNewData = afCorrNorm
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    ''' <summary>
    ''' No short overload exists for CORR, and its class-name argument is empty. The default string
    ''' "C, GetClose(""$SPX"")" plus 50 follows the full overload's order: first series, second
    ''' series, period.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("CORR", "", "Indicator", "C, GetClose(""$SPX""), 50", "", "", CProperty.enuLongsShorts.BOTH)> _
    Public Function Correlation(ByVal afData1() As Single, ByVal afData2() As Single, ByVal nPeriods As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afCorr() As Single

            lStart = 0
            ' As with CorrelationNormalized, the first series alone fixes the range and the
            ' fallback length.
            lEnd = afData1.Length
            If moIndicators.indCorrelation(lStart, lEnd, afData1, afData2, nPeriods, afCorr) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afCorr) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afCorr(afData1.Length - 1)
            End If
            afNewData = afCorr
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    ''' <summary>
    ''' The default string "C, C, 50" feeds the same series as both inputs with 50 periods, matching
    ''' the three parameters in order.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("COV", "", "Indicator", "C, C, 50", "", "", CProperty.enuLongsShorts.BOTH)> _
    Public Function CoVariance(ByVal afData1() As Single, ByVal afData2() As Single, ByVal nPeriods As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afCov() As Single

            lStart = 0
            lEnd = afData1.Length
            ' The call has the same shape as indCorrelation: two series, a period, then one output
            ' array.
            If moIndicators.indCoVariance(lStart, lEnd, afData1, afData2, nPeriods, afCov) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afCov) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afCov(afData1.Length - 1)
            End If
            afNewData = afCov
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    ''' <summary>
    ''' Short overload that measures the spread of the current symbol's closes over nPeriods.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("STD", "VTIndi110.CStandardDev", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH)> _
    Public Function StandardDeviation(ByVal nPeriods As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' Only the close series is forwarded. Other price fields need the full overload.
            afNewData = StandardDeviation(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <CProperty("STD", "VTIndi110.CStandardDev", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH), COTLanguageFunctions()> _
    Public Function StandardDeviation(ByVal afData() As Single, ByVal nPeriods As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afStdDev() As Single

            lStart = 0
            lEnd = afData.Length
            ' A single series and a period go in, one output array comes out. A rejected period
            ' takes the zero-filled branch.
            If moIndicators.indStdDev(lStart, lEnd, afData, nPeriods, afStdDev) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afStdDev) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afStdDev(afData.Length - 1)
            End If
            afNewData = afStdDev
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
#End Region

#Region "V3.3.2 added Indicator Functions"
    ''' <summary>
    ''' The three band functions share the default "14, 14, 0", which matches nLRPeriods,
    ''' nSmoothingPeriods and nOffset in order. The attribute marks the lower band SHORTS, the
    ''' middle band BOTH and the upper band LONGS.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("SEB_LOWER", "", "Indicator", "14, 14, 0", "", "C", CProperty.enuLongsShorts.SHORTS)> _
    Public Function StandardErrorBandLower(ByVal nLRPeriods As Int32, ByVal nSmoothingPeriods As Int32, ByVal nOffset As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' Forwards the closes with all three band parameters unchanged.
            afNewData = StandardErrorBandLower(SymbolData.ArrClose, nLRPeriods, nSmoothingPeriods, nOffset)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <CProperty("SEB_LOWER", "", "Indicator", "14, 14, 0", "", "C", CProperty.enuLongsShorts.SHORTS), COTLanguageFunctions()> _
    Public Function StandardErrorBandLower(ByVal afData() As Single, ByVal nLRPeriods As Int32, ByVal nSmoothingPeriods As Int32, ByVal nOffset As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            ' All three outputs are declared because indStandardErrorBands fills lower, middle and
            ' upper in one call. This function keeps only the lower band. Asking for all three
            ' bands separately runs the routine three times over the same data.
            Dim afSEBmid() As Single
            Dim afSEBlower() As Single
            Dim afSEBupper() As Single
            lStart = 0
            lEnd = afData.Length
            ' The outputs are passed in the order lower, middle, upper. Swapping afSEBlower with
            ' another array here would return a different band.
            If moIndicators.indStandardErrorBands(lStart, lEnd, afData, nLRPeriods, nSmoothingPeriods, nOffset, afSEBlower, afSEBmid, afSEBupper) Then
                ' Only the band that is returned is cleaned. The middle and upper arrays are
                ' discarded when the function exits.
                If Not VTIndi110.CIndicatorLib.CleanData(afSEBlower) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afSEBlower(afData.Length - 1)
            End If
            afNewData = afSEBlower
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <CProperty("SEB_MIDDLE", "", "Indicator", "14, 14, 0", "", "C", CProperty.enuLongsShorts.BOTH), COTLanguageFunctions()> _
    Public Function StandardErrorBandMid(ByVal nLRPeriods As Int32, ByVal nSmoothingPeriods As Int32, ByVal nOffset As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' Same forwarding as the lower band, but it reaches the overload that keeps the middle
            ' output.
            afNewData = StandardErrorBandMid(SymbolData.ArrClose, nLRPeriods, nSmoothingPeriods, nOffset)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <COTLanguageFunctions(), CProperty("SEB_MIDDLE", "", "Indicator", "14, 14, 0", "", "C", CProperty.enuLongsShorts.BOTH)> _
    Public Function StandardErrorBandMid(ByVal afData() As Single, ByVal nLRPeriods As Int32, ByVal nSmoothingPeriods As Int32, ByVal nOffset As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afSEBmid() As Single
            Dim afSEBlower() As Single
            Dim afSEBupper() As Single
            lStart = 0
            lEnd = afData.Length
            ' Identical call to the lower-band function. Only the selection below differs.
            If moIndicators.indStandardErrorBands(lStart, lEnd, afData, nLRPeriods, nSmoothingPeriods, nOffset, afSEBlower, afSEBmid, afSEBupper) Then
                ' The middle band is the second output slot, and it is the one cleaned and
                ' returned.
                If Not VTIndi110.CIndicatorLib.CleanData(afSEBmid) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afSEBmid(afData.Length - 1)
            End If
            afNewData = afSEBmid
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <CProperty("SEB_UPPER", "", "Indicator", "14, 14, 0", "", "C", CProperty.enuLongsShorts.LONGS), COTLanguageFunctions()> _
    Public Function StandardErrorBandUpper(ByVal nLRPeriods As Int32, ByVal nSmoothingPeriods As Int32, ByVal nOffset As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' Forwards closes and band parameters to the overload that keeps the third output.
            afNewData = StandardErrorBandUpper(SymbolData.ArrClose, nLRPeriods, nSmoothingPeriods, nOffset)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <COTLanguageFunctions(), CProperty("SEB_UPPER", "", "Indicator", "14, 14, 0", "", "C", CProperty.enuLongsShorts.LONGS)> _
    Public Function StandardErrorBandUpper(ByVal afData() As Single, ByVal nLRPeriods As Int32, ByVal nSmoothingPeriods As Int32, ByVal nOffset As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afSEBmid() As Single
            Dim afSEBlower() As Single
            Dim afSEBupper() As Single
            lStart = 0
            lEnd = afData.Length
            ' Identical call again. The third output slot, afSEBupper, is the one this function
            ' uses.
            If moIndicators.indStandardErrorBands(lStart, lEnd, afData, nLRPeriods, nSmoothingPeriods, nOffset, afSEBlower, afSEBmid, afSEBupper) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afSEBupper) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' The fallback length comes from afData, as in the other two band functions, so
                ' all three stay aligned bar for bar.
                ReDim afSEBupper(afData.Length - 1)
            End If
            afNewData = afSEBupper
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
#End Region

#Region "V3.4 added Indicator Functions"
    ''' <summary>
    ''' The attribute's "H,L,C" matches the three series this pair reads: high, low and close.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("STO", "VTIndi110.CStochastics", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.BOTH)> _
    Public Function Stochastics(ByVal nPeriodK As Int32, ByVal nPeriodKslow As Int32, ByVal nPeriodD As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' SymbolData arrays are passed in high, low, close order, which is the full overload's
            ' parameter order.
            afNewData = Stochastics(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriodK, nPeriodKslow, nPeriodD)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <COTLanguageFunctions(), CProperty("STO", "VTIndi110.CStochastics", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.BOTH)> _
    Public Function Stochastics(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
                                ByVal nPeriodK As Int32, ByVal nPeriodKslow As Int32, ByVal nPeriodD As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Dim lStart As Int32
        Dim lEnd As Int32
        Try
            Dim afPercD() As Single
            Dim afStd() As Single

            lStart = 0
            ' Only afHigh sets the range and the fallback length. afLow and afClose are passed
            ' without their own length check.
            lEnd = afHigh.Length
            ' The routine fills two output arrays. This function returns the first slot, held in
            ' the local named afPercD, and ignores the second slot, afStd.
            If moIndicators.indStochastic(lStart, lEnd, afHigh, afLow, afClose, nPeriodK, nPeriodKslow, nPeriodD, afPercD, afStd) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afPercD) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' On failure the zero array replaces the first-slot output and is sized from the
                ' high series.
                ReDim afPercD(afHigh.Length - 1)
            End If
            afNewData = afPercD
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <CProperty("STO_D", "VTIndi110.CStochastics", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.BOTH), COTLanguageFunctions()> _
    Public Function StochasticDPerc(ByVal lPeriodK As Int32, ByVal lPeriodKslow As Int32, ByVal lPeriodD As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' Same series and period order as Stochastics, but it reaches the overload that keeps
            ' the second output.
            afNewData = StochasticDPerc(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, lPeriodK, lPeriodKslow, lPeriodD)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    <COTLanguageFunctions(), CProperty("STO_D", "VTIndi110.CStochastics", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.BOTH)> _
    Public Function StochasticDPerc(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
                                    ByVal lPeriodK As Int32, ByVal lPeriodKslow As Int32, ByVal lPeriodD As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single

        Dim lStart As Int32
        Dim lEnd As Int32
        Try

            ' afPercK takes the routine's first output here and is dropped. So this function and
            ' Stochastics differ only in which slot they return.
            Dim afPercK() As Single
            Dim afPercD() As Single

            lStart = 0
            lEnd = afHigh.Length
            ' afPercD sits in the second output slot in this call, while Stochastics puts its
            ' afPercD in the first. The same local name therefore holds different outputs in the
            ' two functions.
            If moIndicators.indStochastic(lStart, lEnd, afHigh, afLow, afClose, lPeriodK, lPeriodKslow, lPeriodD, afPercK, afPercD) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afPercD) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' The fallback keeps the returned array the length of afHigh, consistent with the
                ' range passed to the routine.
                ReDim afPercD(afHigh.Length - 1)
            End If
            afNewData = afPercD
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
    ''' <summary>
    ''' Short overload: the forecast is computed from the current symbol's closes over nPeriods.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("TSF", "VTIndi110.CTimeSeriesForecast", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH)> _
    Public Function TimeSeriesForecast(ByVal nPeriods As Int32) As Single()
        Dim strNativeInfo As String = String.Empty
        Dim afNewData() As Single
        Try
            ' Forwards to the TimeSeriesForecast overload that takes an explicit series. Its own
            ' Try decides whether a failure returns zeros or Nothing.
            afNewData = TimeSeriesForecast(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, False)
        End Try
        Return afNewData
    End Function
#End Region

End Module

' Exposes the money flow index, several moving-average variants, both moving-average envelope
' bands and the negative volume index as script functions, marked by the COTLanguageFunctions and
' CProperty attributes. Most indicators come as a pair: a parameter-only overload reads price
' series from SymbolData and forwards them to an array overload. The array overload calls the
' matching moIndicators routine with start index 0 and the first array's length. If that routine
' returns False, the overload sets the failure flag and returns a zero-filled array as long as the
' input; otherwise it passes the result through CleanData. Exceptions that pass the native filter
' are logged, and the function then returns Nothing.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports Editor
Imports VTIndicators110


Partial Public Module _modIndicators

    ''' <summary>
    ''' The attributes repeat those on the array overload below. The "H,L,C,V" field matches the
    ''' four series this overload reads from SymbolData: high, low, close and volume.
    ''' </summary>
    <CProperty("MFI", "VTIndi110.CMoneyFlowIndex", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
    Public Function MoneyFlowIndex(ByVal nPeriods As Integer) As Single()
        ' Starts empty and is filled only by FilterNativeException when the Catch filter runs, so
        ' the log line carries native details only for native faults.
        Dim sITMessage As String = String.Empty

        Try
            ' Calls the array overload with the symbol's full high, low, close and volume arrays.
            ' Failure flagging and zero-filling for this call happen inside that overload.
            MoneyFlowIndex = MoneyFlowIndex( _
                              SymbolData.ArrHigh(), SymbolData.ArrLow(), _
                              SymbolData.ArrClose(), SymbolData.ArrVolume(), _
                              nPeriods)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            ' The When clause runs FilterNativeException before the stack unwinds. Only exceptions
            ' it accepts are caught here, and any others propagate to the caller. Because the
            ' function name is never assigned on this path, the caller receives Nothing instead of
            ' an array.
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <COTLanguageFunctions()> _
    <CProperty("MFI", "VTIndi110.CMoneyFlowIndex", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.Shorts)> _
    Public Function MoneyFlowIndex( _
              ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, _
              ByVal nPeriods As Integer) As Single()
        ' Left unallocated here. On the success path, its contents come only from what
        ' indMoneyFlowIndex produces.
        Dim afMFI() As Single
        Dim nBegDataIdx As Integer
        Dim nSize As Integer
        Dim sITMessage As String = String.Empty

        Try
            ' The calculation always starts at the first bar. Indicators that need a window leave
            ' early positions without values, and CleanData handles those later.
            nBegDataIdx = 0
            ' The count comes from afHigh alone, but low, close and volume are passed with the
            ' same count, so they are expected to be at least as long as afHigh.
            nSize = afHigh.Length
            If Not moIndicators.indMoneyFlowIndex(nBegDataIdx, nSize, afHigh, afLow, afClose, afVolume, nPeriods, afMFI) Then
                ' handle error
                _SetVBAFailure(True)
                ' Keeps one output slot per input bar even on failure. For example, 250 high
                ' values yield 250 zeros at indices 0 to 249. An empty afHigh gives ReDim
                ' afMFI(-1), which is a zero-length array.
                ReDim afMFI(afHigh.Length - 1)
            Else
                ' success; remove non-value periods
                If Not VTIndi110.CIndicatorLib.CleanData(afMFI) Then _SetVBAFailure(True)
            End If

            ' On success this is the array as it stands after CleanData. A False from CleanData
            ' only raises the failure flag, and the array is still returned.
            MoneyFlowIndex = afMFI
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' The fourth argument, written """S""", is the letter S enclosed in literal quote characters.
    ''' S is one of the codes the dispatching overload below accepts.
    ''' </summary>
    <CProperty("MOV", "VTIndi110.CSimpleMovAvg", "Indicator", """S""", "", "C", CProperty.enuLongsShorts.Longs)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverage(ByVal nPeriods As Integer, ByVal sType As String) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Uses closing prices only. Both sType and nPeriods are passed through unchanged.
            MovingAverage = MovingAverage(SymbolData.ArrClose(), nPeriods, sType)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <COTLanguageFunctions()> _
    <CProperty("MOV", "VTIndi110.CSimpleMovAvg", "Indicator", """S""", "", "C", CProperty.enuLongsShorts.Longs)> _
    Public Function MovingAverage( _
              ByVal afData() As Single, ByVal nPeriods As Integer, _
              ByVal sType As String) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Both letter cases are listed because each Case tests exact equality. A longer value
            ' such as "Simple", an empty string, or Nothing does not match any letter and falls to
            ' Case Else.
            Select Case sType
                ' Each branch delegates to the array overload of that average type. Failure
                ' flagging, zero-filling and CleanData therefore all happen there, not in this
                ' method.
                Case "E", "e" : MovingAverage = MovingAverageExponential(afData, nPeriods)
                Case "S", "s" : MovingAverage = MovingAverageSimple(afData, nPeriods)
                Case "T", "t" : MovingAverage = MovingAverageTriangular(afData, nPeriods)
                Case "W", "w" : MovingAverage = MovingAverageWeighted(afData, nPeriods)
                Case "Z", "z" : MovingAverage = MovingAverageZeroLagExponential(afData, nPeriods)
                Case Else ' oops don't recognize this one!
                    ' An unrecognised code is treated like a failed calculation. The failure flag
                    ' is set, and the caller still gets an array sized to the data.
                    _SetVBAFailure(True)
                    ' Holds zeros for every bar. For example, sType "X" with 100 closes returns
                    ' 100 zeros.
                    Dim afMov(afData.Length - 1) As Single
                    MovingAverage = afMov
            End Select
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike most other pairs in this module, the second CProperty argument is empty. The defaults
    ''' field "14, 14, 14" lists three numbers, one for each period parameter.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("AMA", "", "Indicator", "14, 14, 14", "", "C", CProperty.enuLongsShorts.Shorts)> _
    Public Function MovingAverageAdaptive(ByVal nEffPeriods As Integer, ByVal nFastPeriods As Integer, _
            ByVal nSlowPeriods As Integer) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Arguments keep this method's own order: efficiency, fast, then slow periods.
            MovingAverageAdaptive = MovingAverageAdaptive(SymbolData.ArrClose(), nEffPeriods, nFastPeriods, nSlowPeriods)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <COTLanguageFunctions()> _
    <CProperty("AMA", "", "Indicator", "14, 14, 14", "", "C", CProperty.enuLongsShorts.Shorts)> _
    Public Function MovingAverageAdaptive( _
              ByVal afData() As Single, ByVal nEffPeriods As Integer, _
              ByVal nFastPeriods As Integer, ByVal nSlowPeriods As Integer) As Single()
        ' Receives the adaptive average only through indMovingAverageAdaptive on success, or
        ' through the ReDim on failure.
        Dim afAMA() As Single
        Dim nBegDataIdx As Integer
        Dim nSize As Integer
        Dim sITMessage As String = String.Empty

        Try
            nBegDataIdx = 0
            nSize = afData.Length
            ' The library routine takes fast, slow and then efficiency periods, which differs from
            ' the public parameter order of efficiency, fast, slow. If either signature is
            ' reordered, this mapping must be kept or the periods will silently swap.
            If Not moIndicators.indMovingAverageAdaptive(nBegDataIdx, nSize, afData, nFastPeriods, nSlowPeriods, nEffPeriods, afAMA) Then
                ' handle error
                _SetVBAFailure(True)
                ' Zero-filled fallback with one entry per close value, matching the length the
                ' success path works on.
                ReDim afAMA(afData.Length - 1)
            Else
                ' success; remove non-value periods
                If Not VTIndi110.CIndicatorLib.CleanData(afAMA) Then _SetVBAFailure(True)
            End If

            MovingAverageAdaptive = afAMA
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' The lower band reads high and low series rather than closes. The attribute defaults
    ''' "9,1,1,0" list four values, one for each of the four parameters.
    ''' </summary>
    <CProperty("ENV_LOWER", "", "Indicator", "9,1,1,0", "", "H,L", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverageEnvelopeLower(ByVal nPeriods As Integer, ByVal nOffset As Integer, _
            ByVal fPctAbove As Single, ByVal fPctBelow As Single) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' All four numeric parameters pass through unchanged. Only the series source is fixed
            ' here.
            MovingAverageEnvelopeLower = MovingAverageEnvelopeLower(SymbolData.ArrHigh(), SymbolData.ArrLow(), nPeriods, nOffset, fPctAbove, fPctBelow)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <CProperty("ENV_LOWER", "", "Indicator", "9,1,1,0", "", "H,L", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverageEnvelopeLower( _
              ByVal afHigh() As Single, ByVal afLow() As Single, _
              ByVal nPeriods As Integer, ByVal nOffset As Integer, _
              ByVal fPctAbove As Single, ByVal fPctBelow As Single) As Single()
        ' indMovingAverageEnvelope produces both bands in one call, so both arrays must be
        ' supplied. This method keeps only the lower band, and afEnvUpper is discarded after the
        ' call.
        Dim afEnvLower() As Single
        Dim afEnvUpper() As Single
        Dim nBegDataIdx As Integer
        Dim nSize As Integer
        Dim sITMessage As String = String.Empty

        Try
            nBegDataIdx = 0
            nSize = afHigh.Length
            ' Output order is upper band first, then lower band. Swapping these two arguments
            ' would return the wrong band with no error raised.
            If Not moIndicators.indMovingAverageEnvelope(nBegDataIdx, nSize, afHigh, afLow, nPeriods, nOffset, fPctAbove, fPctBelow, afEnvUpper, afEnvLower) Then
                ' handle error
                _SetVBAFailure(True)
                ' Failure returns zeros sized to afHigh, which is also the count passed to the
                ' library call.
                ReDim afEnvLower(afHigh.Length - 1)
            Else
                ' success; remove non-value periods
                If Not VTIndi110.CIndicatorLib.CleanData(afEnvLower) Then _SetVBAFailure(True)
            End If

            ' Only the lower band is cleaned and returned. The upper band from the same call is
            ' never cleaned or used.
            MovingAverageEnvelopeLower = afEnvLower
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' Same defaults and inputs as the lower band, but the last CProperty argument is
    ''' enuLongsShorts.None where the lower band uses Both.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("ENV_UPPER", "", "Indicator", "9,1,1,0", "", "H,L", CProperty.enuLongsShorts.None)> _
    Public Function MovingAverageEnvelopeUpper(ByVal nPeriods As Integer, ByVal nOffset As Integer, _
            ByVal fPctAbove As Single, ByVal fPctBelow As Single) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Reads the same high and low arrays as the lower-band entry point, so both bands come
            ' from identical inputs.
            MovingAverageEnvelopeUpper = MovingAverageEnvelopeUpper(SymbolData.ArrHigh(), SymbolData.ArrLow(), nPeriods, nOffset, fPctAbove, fPctBelow)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <CProperty("ENV_UPPER", "", "Indicator", "9,1,1,0", "", "H,L", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverageEnvelopeUpper( _
              ByVal afHigh() As Single, ByVal afLow() As Single, _
              ByVal nPeriods As Integer, ByVal nOffset As Integer, _
              ByVal fPctAbove As Single, ByVal fPctBelow As Single) As Single()
        ' The lower band is required only as an output slot for the shared envelope call. Each
        ' band function runs the full envelope calculation on its own.
        Dim afEnvLower() As Single
        Dim afEnvUpper() As Single
        Dim nBegDataIdx As Integer
        Dim nSize As Integer
        Dim sITMessage As String = String.Empty

        Try
            nBegDataIdx = 0
            nSize = afHigh.Length
            ' The call is identical to the one in MovingAverageEnvelopeLower. Only which output
            ' array is kept differs.
            If Not moIndicators.indMovingAverageEnvelope(nBegDataIdx, nSize, afHigh, afLow, nPeriods, nOffset, fPctAbove, fPctBelow, afEnvUpper, afEnvLower) Then
                ' handle error
                _SetVBAFailure(True)
                ' One zero per high value. For example, 30 bars give an array with indices 0 to
                ' 29.
                ReDim afEnvUpper(afHigh.Length - 1)
            Else
                ' success; remove non-value periods
                If Not VTIndi110.CIndicatorLib.CleanData(afEnvUpper) Then _SetVBAFailure(True)
            End If

            ' Returns the cleaned upper band, or the zero array when the calculation reported
            ' failure.
            MovingAverageEnvelopeUpper = afEnvUpper
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' This pair is also reached through MovingAverage with sType "E" or "e".
    ''' </summary>
    <CProperty("EMA", "VTIndi110.CExpMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverageExponential(ByVal nPeriods As Integer) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Uses closing prices, the same series the MovingAverage dispatcher passes in.
            MovingAverageExponential = MovingAverageExponential(SymbolData.ArrClose(), nPeriods)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <COTLanguageFunctions()> _
    <CProperty("EMA", "VTIndi110.CExpMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    Public Function MovingAverageExponential(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        ' Filled by indExpMovAvg on success. Otherwise it is sized by the ReDim below.
        Dim afEMA() As Single
        Dim nBegDataIdx As Integer
        Dim nSize As Integer
        Dim sITMessage As String = String.Empty

        Try
            nBegDataIdx = 0
            nSize = afData.Length
            ' Start index 0 and the full array length mean the average covers every supplied
            ' value.
            If Not moIndicators.indExpMovAvg(nBegDataIdx, nSize, afData, nPeriods, afEMA) Then
                ' handle error
                _SetVBAFailure(True)
                ' Gives callers an array of the same length as afData even when the library
                ' reports an error.
                ReDim afEMA(afData.Length - 1)
            Else
                ' success; remove non-value periods
                If Not VTIndi110.CIndicatorLib.CleanData(afEMA) Then _SetVBAFailure(True)
            End If

            MovingAverageExponential = afEMA
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' Also reached through MovingAverage with "S" or "s".
    ''' </summary>
    <CProperty("SMA", "VTIndi110.CSimpleMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverageSimple(ByVal nPeriods As Integer) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Passes closing prices. The period count is not checked here and is left to the
            ' library call.
            MovingAverageSimple = MovingAverageSimple(SymbolData.ArrClose(), nPeriods)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <COTLanguageFunctions()> _
    <CProperty("SMA", "VTIndi110.CSimpleMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    Public Function MovingAverageSimple(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        ' Output of indSimpleMovAvg, or zeros on failure.
        Dim afSMA() As Single
        Dim nBegDataIdx As Integer
        Dim nSize As Integer
        Dim sITMessage As String = String.Empty

        Try
            nBegDataIdx = 0
            nSize = afData.Length
            ' A False result leads to the failure flag and zero array below. A True result leads
            ' to cleaning.
            If Not moIndicators.indSimpleMovAvg(nBegDataIdx, nSize, afData, nPeriods, afSMA) Then
                ' handle error
                _SetVBAFailure(True)
                ' For example, afData with 5 values gives afSMA with indices 0 to 4, all zero.
                ReDim afSMA(afData.Length - 1)
            Else
                ' success; remove non-value periods
                If Not VTIndi110.CIndicatorLib.CleanData(afSMA) Then _SetVBAFailure(True)
            End If

            MovingAverageSimple = afSMA
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' Also reached through MovingAverage with "T" or "t".
    ''' </summary>
    <CProperty("TMA", "VTIndi110.CTriangularMovingAverage", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverageTriangular(ByVal nPeriods As Integer) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Passes closing prices to the array overload.
            MovingAverageTriangular = MovingAverageTriangular(SymbolData.ArrClose(), nPeriods)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <CProperty("TMA", "VTIndi110.CTriangularMovingAverage", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverageTriangular(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        ' Output of indTriangularMovingAverage, or zeros on failure.
        Dim afTMA() As Single
        Dim nBegDataIdx As Integer
        Dim nSize As Integer
        Dim sITMessage As String = String.Empty

        Try
            nBegDataIdx = 0
            nSize = afData.Length
            ' Same start index and length scheme as the other single-series averages.
            If Not moIndicators.indTriangularMovingAverage(nBegDataIdx, nSize, _
                  afData, nPeriods, afTMA) Then
                ' handle error
                _SetVBAFailure(True)
                ' Zero-filled to the input length so the output still lines up with the bars.
                ReDim afTMA(afData.Length - 1)
            Else
                ' success; remove non-value periods
                If Not VTIndi110.CIndicatorLib.CleanData(afTMA) Then _SetVBAFailure(True)
            End If

            MovingAverageTriangular = afTMA
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' Also reached through MovingAverage with "W" or "w".
    ''' </summary>
    <CProperty("WMA", "VTIndi110.CWeightedMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverageWeighted(ByVal nPeriods As Integer) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Passes closing prices to the array overload.
            MovingAverageWeighted = MovingAverageWeighted(SymbolData.ArrClose(), nPeriods)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <CProperty("WMA", "VTIndi110.CWeightedMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
    Public Function MovingAverageWeighted(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        ' Despite its name, this variable holds the weighted average returned by
        ' indWeightedMovAvg, not a simple average.
        Dim afSMA() As Single
        Dim nBegDataIdx As Integer
        Dim nSize As Integer
        Dim sITMessage As String = String.Empty

        Try
            nBegDataIdx = 0
            nSize = afData.Length
            ' The only difference from the simple-average overload is the library routine called.
            If Not moIndicators.indWeightedMovAvg(nBegDataIdx, nSize, _
                  afData, nPeriods, afSMA) Then
                ' handle error
                _SetVBAFailure(True)
                ' On failure the returned array has one zero per input value.
                ReDim afSMA(afData.Length - 1)
            Else
                ' success; remove non-value periods
                If Not VTIndi110.CIndicatorLib.CleanData(afSMA) Then _SetVBAFailure(True)
            End If

            MovingAverageWeighted = afSMA
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' Also reached through MovingAverage with "Z" or "z".
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("ZMA", "VTIndi110.CZeroLagExpMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    Public Function MovingAverageZeroLagExponential(ByVal nPeriods As Integer) As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Passes closing prices to the array overload.
            MovingAverageZeroLagExponential = MovingAverageZeroLagExponential(SymbolData.ArrClose(), nPeriods)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
    <COTLanguageFunctions()> _
    <CProperty("ZMA", "VTIndi110.CZeroLagExpMovAvg", "Indicator", "", "", "C", CProperty.enuLongsShorts.Shorts)> _
    Public Function MovingAverageZeroLagExponential(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()
        ' Output of indZeroLagExponentialMovingAverage, or zeros on failure.
        Dim afZLEMA() As Single
        Dim nBegDataIdx As Integer
        Dim nSize As Integer
        Dim sITMessage As String = String.Empty

        Try
            nBegDataIdx = 0
            nSize = afData.Length
            ' Start index 0 and the full length, like the other averages in this module.
            If Not moIndicators.indZeroLagExponentialMovingAverage(nBegDataIdx, nSize, _
                    afData, nPeriods, afZLEMA) Then
                ' handle error
                _SetVBAFailure(True)
                ' The fallback array matches afData's length, so callers can index it the same way
                ' as a successful result.
                ReDim afZLEMA(afData.Length - 1)
            Else
                ' success; remove non-value periods
                If Not VTIndi110.CIndicatorLib.CleanData(afZLEMA) Then _SetVBAFailure(True)
            End If

            MovingAverageZeroLagExponential = afZLEMA
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' The "C,V" field matches the two series, close and volume, that this entry point reads.
    ''' </summary>
    <CProperty("NVI", "VTIndi110.CNegVolIndex", "Indicator", "", "", "C,V", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
    Public Function NegativeVolumeIndex() As Single()
        Dim sITMessage As String = String.Empty

        Try
            ' Takes no parameters and forwards the symbol's close and volume arrays to the
            ' two-array overload. A caught exception here is logged, and the caller receives
            ' Nothing.
            NegativeVolumeIndex = NegativeVolumeIndex(SymbolData.ArrClose(), SymbolData.ArrVolume())
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sITMessage)
            Call LogError(ex, Err.Number, Err.Description, _
                  ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sITMessage, False)
        End Try
    End Function
End Module

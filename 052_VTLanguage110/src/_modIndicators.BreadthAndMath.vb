' Exposes market breadth series and element-wise math functions to the scripting language. Each
' function carries COTLanguageFunctions and a CProperty that gives its script name and category.
' Apart from the parameterless CumulativeSum, every function passes an index range and an output
' array to the shared moIndicators object and returns what that object fills in. The breadth
' functions read the shared SymbolData and pad or zero-fill their result to SymbolData.NumRec,
' while the math functions size their output from the input array. A failed calculation calls
' _SetVBAFailure(True) instead of throwing. Exceptions accepted by the FilterNativeException
' filter are logged with native stack details, and the function then returns Nothing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Editor
Imports ZenveLor
Imports VTIndi110.CIndicatorLib


Partial Public Module _modIndicators

#Region "Functions"

#Region "Indicators"

    ' Assign the variable that will hold the object that has
    ' the functions that allow calculation of an indicator.


#Region "CIndicatorLib Indicators"

#Region "Market Breadth"

    ''' <summary>
    ''' Returns the McClellan Oscillator for the chosen exchange, computed by indMarketBreadth over
    ''' the current SymbolData. The result always covers every bar. For example, with NumRec 250 and
    ''' 240 values returned, ReDim Preserve keeps those 240 and sets indices 240 to 249 to 0. A
    ''' failed call instead returns 250 zeros. A longer result is returned as it is.
    ''' </summary>
    <CProperty("MB_MCO", "VTIndi110.CMarketBreadthMCO", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth), Editor.COTLanguageFunctions()> _
    Public Function MB_McClellanOscillator(ByVal nExchange As CIndicatorLibBase.enuMarketBreadthExchange) As Single()

        Const FUNCTION_NAME As String = "MB_McClellanOscillator"

        ' Passed to FilterNativeException inside the Catch filter, then appended to the logged
        ' text under the native exception heading.
        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        ' Starts as Nothing and depends on indMarketBreadth to fill it. On the success path its
        ' Length is read directly, so the call must have left an array here.
        Dim afMB() As Single = Nothing
        ' Handed to indMarketBreadth alongside afMB. This function does not read them afterwards.
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try

            ' Calc the MB indicator.
            If moIndicators.indMarketBreadth(CIndicatorLibBase.enuMarketBreadthIndicator.enuMcClellanOscillator, nExchange, SymbolData, afMB, nLBound, nUBound) = True Then
                ' call the indicator is also one run
                CleanData(afMB)
                ' size the data based on size of the underlying data
                If afMB.Length < SymbolData.NumRec Then
                    ' size up if required:
                    ReDim Preserve afMB(SymbolData.NumRec - 1)
                End If

            Else
                ' Failure is recorded through _SetVBAFailure rather than an exception, so the
                ' caller still gets an array back.
                _SetVBAFailure(True)
                ' ReDim without Preserve discards whatever indMarketBreadth left and creates a
                ' fresh array of NumRec zeros, the same length a short success result is padded
                ' to.
                ReDim afMB(SymbolData.NumRec - 1)

            End If

            ' On both the success and failure paths the returned array has at least NumRec
            ' elements.
            Return afMB

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            ' Only exceptions for which FilterNativeException returns True reach this point.
            ' Others propagate to the caller. After logging, control leaves the Try without a
            ' Return, so the function yields Nothing rather than an array.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Same flow as MB_McClellanOscillator, but requests the McClellan Summation Index for the
    ''' given exchange. The CleanData result is ignored here, as in every breadth function, so only
    ''' a failed indMarketBreadth sets the failure flag.
    ''' </summary>
    <CProperty("MB_MSI", "VTIndi110.CMarketBreadthMSI", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth), Editor.COTLanguageFunctions()> _
    Public Function MB_McClellanSummationIndex(ByVal nExchange As CIndicatorLibBase.enuMarketBreadthExchange) As Single()

        Const FUNCTION_NAME As String = "MB_McClellanSummationIndex"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afMB() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try

            ' Calc the MB indicator.
            If moIndicators.indMarketBreadth(CIndicatorLibBase.enuMarketBreadthIndicator.enuMcClellanSummationIndex, nExchange, SymbolData, afMB, nLBound, nUBound) = True Then
                ' call the indicator is also one run
                CleanData(afMB)
                ' size the data based on size of the underlying data
                If afMB.Length < SymbolData.NumRec Then
                    ' size up if required:
                    ReDim Preserve afMB(SymbolData.NumRec - 1)
                End If

            Else
                ' Flags the failure so the caller can detect it, then falls through to return a
                ' zero series.
                _SetVBAFailure(True)
                ' Zero series of NumRec elements. For example, NumRec 500 gives indices 0 to 499,
                ' all 0.
                ReDim afMB(SymbolData.NumRec - 1)

            End If

            Return afMB

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            ' After logging, the function returns Nothing, because the Catch has no Return.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Smooths the equity put/call ratio with a simple moving average over nPeriods bars. The
    ''' exchange is fixed to enuGlobal, so scripts supply only the period. AndAlso skips the average
    ''' when the breadth call fails, and a failure in either call leads to the zero-filled branch.
    ''' Cleaning and padding apply to the averaged series, not to the raw ratio.
    ''' </summary>
    <CProperty("MB_PCRE", "VTIndi110.CMarketBreadthPCRE", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth), Editor.COTLanguageFunctions()> _
    Public Function MB_PutCallRatioEquities(ByVal nPeriods As Integer) As Single()

        Const FUNCTION_NAME As String = "MB_PutCallRatioEquities"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afMB() As Single = Nothing
        ' Receives the moving average. This array, not afMB, is cleaned, padded and returned.
        Dim afMA() As Single = Nothing
        ' Passed to indMarketBreadth and then unchanged to indSimpleMovAvg, so the average runs
        ' over whatever range the breadth call leaves in these two variables.
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try

            ' Calc the MB indicator.
            If moIndicators.indMarketBreadth(CIndicatorLibBase.enuMarketBreadthIndicator.enuPutCallRatioEquities, CIndicatorLibBase.enuMarketBreadthExchange.enuGlobal, SymbolData, afMB, nLBound, nUBound) = True AndAlso _
             moIndicators.indSimpleMovAvg(nLBound, nUBound, afMB, nPeriods, afMA) Then
                ' call the indicator is also one run
                CleanData(afMA)
                ' size the data based on size of the underlying data
                If afMA.Length < SymbolData.NumRec Then
                    ' size up if required:
                    ReDim Preserve afMA(SymbolData.NumRec - 1)
                End If

            Else
                ' Reached when either the breadth call or the moving average returns False. The
                ' two cases are not told apart.
                _SetVBAFailure(True)
                ' Replaces any partial moving average with NumRec zeros.
                ReDim afMA(SymbolData.NumRec - 1)

            End If

            ' Returns the smoothed ratio, padded with zeros at the end when indSimpleMovAvg
            ' produced fewer than NumRec values.
            Return afMA

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Moving average of the index put/call ratio over nPeriods bars. It has the same structure as
    ''' MB_PutCallRatioEquities and differs only in the enuPutCallRatioIndexes selector. The
    ''' exchange is again fixed to enuGlobal.
    ''' </summary>
    <CProperty("MB_PCRI", "VTIndi110.CMarketBreadthPCRI", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth), Editor.COTLanguageFunctions()> _
    Public Function MB_PutCallRatioIndexes(ByVal nPeriods As Integer) As Single()

        Const FUNCTION_NAME As String = "MB_PutCallRatioIndexes"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afMB() As Single = Nothing
        ' Output of indSimpleMovAvg. This array is the returned series.
        Dim afMA() As Single = Nothing
        ' Bounds flow from the breadth call into the moving average call, so both calls work on
        ' one range.
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try

            ' Calc the MB indicator.
            If moIndicators.indMarketBreadth(CIndicatorLibBase.enuMarketBreadthIndicator.enuPutCallRatioIndexes, CIndicatorLibBase.enuMarketBreadthExchange.enuGlobal, SymbolData, afMB, nLBound, nUBound) = True AndAlso _
             moIndicators.indSimpleMovAvg(nLBound, nUBound, afMB, nPeriods, afMA) Then
                ' call the indicator is also one run
                CleanData(afMA)
                ' size the data based on size of the underlying data
                If afMA.Length < SymbolData.NumRec Then
                    ' size up if required:
                    ReDim Preserve afMA(SymbolData.NumRec - 1)
                End If

            Else
                ' Either call failing lands here, and the returned series becomes all zeros.
                _SetVBAFailure(True)
                ' NumRec zeros, so the output length still matches the symbol's bar count.
                ReDim afMA(SymbolData.NumRec - 1)

            End If

            Return afMA

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            ' After logging, no array is returned and the caller receives Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Moving average of the total put/call ratio over nPeriods bars. It follows the same two-step
    ''' breadth-then-average flow as the other put/call functions, using the enuPutCallRatioTotal
    ''' selector and the global exchange.
    ''' </summary>
    <CProperty("MB_PCRT", "VTIndi110.CMarketBreadthPCRT", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth), Editor.COTLanguageFunctions()> _
    Public Function MB_PutCallRatioTotal(ByVal nPeriods As Integer) As Single()

        Const FUNCTION_NAME As String = "MB_PutCallRatioTotal"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afMB() As Single = Nothing
        ' Holds the averaged output that is cleaned, padded and returned.
        Dim afMA() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try

            ' Calc the MB indicator.
            If moIndicators.indMarketBreadth(CIndicatorLibBase.enuMarketBreadthIndicator.enuPutCallRatioTotal, CIndicatorLibBase.enuMarketBreadthExchange.enuGlobal, SymbolData, afMB, nLBound, nUBound) = True AndAlso _
             moIndicators.indSimpleMovAvg(nLBound, nUBound, afMB, nPeriods, afMA) Then

                ' call the indicator is also one run
                CleanData(afMA)
                ' size the data based on size of the underlying data
                If afMA.Length < SymbolData.NumRec Then
                    ' size up if required:
                    ReDim Preserve afMA(SymbolData.NumRec - 1)
                End If

            Else
                ' A failure in either step is flagged here, and the function still returns a
                ' full-length array.
                _SetVBAFailure(True)
                ' Fresh zero array of NumRec elements. For example, NumRec 100 gives 100 zeros.
                ReDim afMA(SymbolData.NumRec - 1)

            End If

            Return afMA

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            ' After logging, the function returns Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Returns the volatility index series from indMarketBreadth with the global exchange and no
    ''' smoothing. Its result is padded to NumRec, or replaced by NumRec zeros on failure, exactly
    ''' as in MB_McClellanOscillator.
    ''' </summary>
    <CProperty("MB_VIX", "VTIndi110.CMarketBreadthVIX", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth), Editor.COTLanguageFunctions()> _
    Public Function MB_VolatilityIndex() As Single()

        Const FUNCTION_NAME As String = "MB_VolatilityIndex"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afMB() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try

            ' Calc the MB indicator.
            If moIndicators.indMarketBreadth(CIndicatorLibBase.enuMarketBreadthIndicator.enuVIX, CIndicatorLibBase.enuMarketBreadthExchange.enuGlobal, SymbolData, afMB, nLBound, nUBound) = True Then
                ' call the indicator is also one run
                CleanData(afMB)
                ' size the data based on size of the underlying data
                If afMB.Length < SymbolData.NumRec Then
                    ' size up if required:
                    ReDim Preserve afMB(SymbolData.NumRec - 1)
                End If

            Else
                ' Flags the failed breadth calculation without throwing.
                _SetVBAFailure(True)
                ' Zero series the length of the symbol's data.
                ReDim afMB(SymbolData.NumRec - 1)

            End If

            Return afMB

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            ' After logging, no array is returned.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function

#End Region

    ''' <summary>
    ''' Element-wise absolute value over indices 0 to Length - 1 of the input. Unlike the breadth
    ''' functions, the output is never padded to NumRec, and the CleanData result is checked. For
    ''' example, input {-2, 3} gives {2, 3}.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("ABS", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function Absolute(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "Absolute"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try

            ' afData must not be Nothing, because its Length is read before any call. An empty
            ' array gives nUBound = -1.
            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the abs indicator.
            If moIndicators.indAbsoluteValue(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' A False from CleanData only flags the failure. The computed afOutput is
                    ' still returned.
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' Zeros with the input's length. For an empty input, ReDim afOutput(-1) creates a
                ' zero-length array.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Element-wise arc cosine over the whole input through indACoSine. Failure handling matches
    ''' Absolute: the output length follows afData, and a CleanData rejection is flagged but the
    ''' output is still returned.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("ACOS", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function Acosine(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "Acosine"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            ' The range covers every input element, starting at index 0.
            nUBound = afData.Length - 1

            ' Calc the arc cosine indicator.
            If moIndicators.indACoSine(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    _SetVBAFailure(True)
                End If

            Else
                ' indACoSine reported failure, so the caller receives zeros instead of partial
                ' results.
                _SetVBAFailure(True)
                ' Zero array with the same length as afData.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Element-wise arc sine through indASine, with the same bounds, cleaning and failure rules as
    ''' Acosine.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("ASIN", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function Asine(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "Asine"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the arc sine indicator.
            If moIndicators.indASine(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' Flags a CleanData rejection while still returning the computed values.
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' Zeros sized to the input when indASine fails.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Element-wise arc tangent through indATan over indices 0 to Length - 1, with output sized by
    ''' the input.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("ATAN", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function Atangent(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "Atangent"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the arc tangent indicator.
            If moIndicators.indATan(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' The failure flag is raised, but the output is kept.
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' Zero array with the input's length.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Two-argument arc tangent through indATan2. The range comes from afData1 alone, and afData2
    ''' is handed over with the same bounds. For example, a 100-element afData1 gives 0 to 99 for
    ''' both inputs.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("ATAN2", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function Atangent2(ByVal afData1() As Single, ByVal afData2() As Single) As Single()

        Const FUNCTION_NAME As String = "Atangent2"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            ' Only afData1 sets the range, and afData2's length is not read here.
            nUBound = afData1.Length - 1

            ' Calc the arc tangent2 indicator.
            If moIndicators.indATan2(nLBound, nUBound, afData1, afData2, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    _SetVBAFailure(True)
                End If

            Else
                ' indATan2 reported failure.
                _SetVBAFailure(True)
                ' The zero output takes its length from afData1, matching the bounds used for the
                ' call.
                ReDim afOutput(afData1.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Element-wise cosine through indCoSine, with output length equal to the input length.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("COS", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function CoSine(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "CoSine"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the cosine indicator.
            If moIndicators.indCoSine(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' A CleanData rejection is flagged, and the computed values are still
                    ' returned.
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' Zeros sized to the input.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Element-wise hyperbolic cosine through indCoSineH, using the same bounds and failure rules
    ''' as CoSine.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("COSH", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function CoSineH(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "CoSineH"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the cosineH indicator.
            If moIndicators.indCoSineH(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' Flags a CleanData rejection without discarding the output.
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' Zeros sized to the input when indCoSineH fails.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Parameterless overload that runs the cumulative sum over the closing prices returned by
    ''' SymbolData.ArrClose(). Both overloads carry the CUMSUM name, and they differ only in whether
    ''' the series is supplied.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("CUMSUM", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function CumulativeSum() As Single()

        Const FUNCTION_NAME As String = "CumulativeSum"

        Dim sNativeErrStackTrace As String = String.Empty

        Try

            ' Flagging and zero-filling on failure happen inside the overload called here. This
            ' Catch covers only exceptions that escape it, such as from ArrClose.
            Return CumulativeSum(SymbolData.ArrClose())

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            ' After logging, this overload returns Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Running total of the input through indCumulativeSum over indices 0 to Length - 1. For
    ''' example, {1, 2, 3} gives {1, 3, 6}. The output length follows the input, not NumRec.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("CUMSUM", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function CumulativeSum(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "CumulativeSum"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            ' An empty input gives nUBound = -1. A Nothing input fails here, when Length is read.
            nUBound = afData.Length - 1

            ' Calc the Cum Sum indicator.
            If moIndicators.indCumulativeSum(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' A CleanData rejection is flagged, but the running totals are still returned.
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' Zeros sized to the input when indCumulativeSum fails.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Element-wise e raised to each value, through indExponential, with output sized by the input.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("EXP", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function Exponential(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "Exponential"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the exponential indicator.
            If moIndicators.indExponential(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' The failure flag is raised, but the output is kept.
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' Zero array with the input's length.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Element-wise fractional part through indFracPortion, over the full input range.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("FRAC", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function Fraction(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "Fraction"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the fraction portion indicator.
            If moIndicators.indFracPortion(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' A CleanData rejection is flagged, and the output is returned regardless.
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' Zeros sized to the input when indFracPortion fails.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Integer portion of each value through indInteger. It is the only function here returning
    ''' Integer(), and CleanData is never applied to its output. On success, aanOutput is returned
    ''' exactly as indInteger left it.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("INT", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function GetInt(ByVal afData() As Single) As Integer()

        Const FUNCTION_NAME As String = "Int"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        ' Integer output array, filled by indInteger on success.
        Dim aanOutput() As Integer = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try

            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the integer portion indicator.
            If moIndicators.indInteger(nLBound, nUBound, afData, aanOutput) = True Then

            Else
                ' The only failure path here, because no cleaning step follows a successful call.
                _SetVBAFailure(True)
                ' Integer zeros with the input's length.
                ReDim aanOutput(afData.Length - 1)

            End If

            Return aanOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Element-wise natural logarithm through indLog over indices 0 to Length - 1, with output
    ''' sized by the input.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("LOG", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function Logarithm(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "Logarithm"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the natural logarithm indicator.
            If moIndicators.indLog(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' A CleanData rejection is flagged, but the output is still returned.
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' Zeros sized to the input when indLog fails.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function


    ''' <summary>
    ''' Element-wise base-10 logarithm through indLog10, with the same range and failure handling as
    ''' Logarithm. For example, 100 maps to 2.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("LOG10", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.enuBoth)> _
    Public Function Logarithm10(ByVal afData() As Single) As Single()

        Const FUNCTION_NAME As String = "Logarithm10"

        Dim sNativeErrStackTrace As String = String.Empty

        Dim afDummy() As Single = Nothing
        Dim afOutput() As Single = Nothing
        Dim nLBound As Integer = Nothing
        Dim nUBound As Integer = Nothing

        Try
            nLBound = 0
            nUBound = afData.Length - 1

            ' Calc the log10 indicator.
            If moIndicators.indLog10(nLBound, nUBound, afData, afOutput) = True Then
                ' call the indicator is also one run
                If CleanData(afOutput) = False Then
                    ' The failure flag is raised, but the output is kept.
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' Zero array with the input's length.
                ReDim afOutput(afData.Length - 1)

            End If

            Return afOutput

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrStackTrace)
            ' After logging, the function returns Nothing instead of an array.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrStackTrace, False)

        End Try

    End Function

#End Region

#End Region


#End Region


End Module

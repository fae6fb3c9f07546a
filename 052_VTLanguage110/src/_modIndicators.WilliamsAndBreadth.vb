' Produces indicator series with one Single per bar: Williams %R, rolling maximum and minimum, a
' simple average, seasonality and COT series for futures, and market-breadth series. The overloads
' that take only a period read the current symbol's arrays from SymbolData and forward them to the
' array overloads, which call the shared moIndicators, moSeasonality, moCOTIndex or moNetLongs
' objects. Every function follows the same pattern: compute, run CleanData on success, and on
' failure raise the failure flag through _SetVBAFailure and return a zero-filled array sized to
' the bars. Exceptions are caught only when ZenveLor.modOTError.FilterNativeException accepts
' them, and are then logged with native details appended.
Imports System.Runtime.InteropServices

Partial Public Module _modIndicators

    ''' <summary>
    ''' Williams %R on the current symbol passes the high, low and close arrays of SymbolData with
    ''' nPeriods to the array overload, so cleaning and failure handling all happen there.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("WILR", "VTIndi110.CWILLR", "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function WilliamsPercentR(ByVal nPeriods As Integer) As Single()
        ' sNC is handed to FilterNativeException and then appended to the logged stack text under
        ' the native-info header; every function in this module uses it the same way.
        Dim sNC As String = String.Empty

        Try
            WilliamsPercentR = WilliamsPercentR(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ' Because of the When filter, only exceptions that FilterNativeException accepts reach
            ' this logging, and any others propagate to the caller. Nothing is rethrown here, so
            ' the function returns Nothing because its result was never assigned.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' Array overload: afHigh alone sets the range for all three arrays, so afLow and afClose must
    ''' be at least as long as afHigh.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("WILR", "VTIndi110.CWILLR", "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function WilliamsPercentR(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()
        Dim sNC As String = String.Empty
        ' afOut is passed into indWillR and read back from it when the call succeeds. On failure
        ' it is replaced with a zero-filled array below.
        Dim afOut() As Single

        Try
            Dim nStart As Integer = 0
            ' nEnd is a count, not a last index: for 250 bars the range handed over is 0 to 250.
            Dim nEnd As Integer = afHigh.Length

            ' indWillR reports success as a Boolean, and only then is afOut run through CleanData.
            ' If CleanData returns False, the array is still returned, but the failure flag is
            ' raised.
            If (moIndicators.indWillR(nStart, nEnd, afHigh, afLow, afClose, nPeriods, afOut)) Then
                If Not VTIndi110.CIndicatorLib.CleanData(afOut) Then Call _SetVBAFailure(True)
            Else
                Call _SetVBAFailure(True)
                ' The fallback ReDim gives one zero per high bar. For example, 250 bars produce
                ' indexes 0 to 249, and an empty afHigh produces ReDim afOut(-1), which is a
                ' zero-length array.
                ReDim afOut(afHigh.Length - 1)
            End If

            WilliamsPercentR = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' The rolling maximum over nDaysBack bars reads the symbol's close array, not the high array,
    ''' before forwarding to the array overload.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MAX", "", "Indicator", "250", "", "H", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function Maximum(ByVal nDaysBack As Integer) As Single()
        Dim sNC As String = String.Empty

        Try
            Maximum = Maximum(SymbolData.ArrClose, nDaysBack)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' Array overload: indMovingMaximum returns the array itself and signals failure with Nothing,
    ''' unlike the Boolean result of indWillR.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MAX", "", "Indicator", "250", "", "H", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function Maximum(ByVal afData As Single(), ByVal nDaysBack As Integer) As Single()
        Dim sNC As String = String.Empty

        Try
            Dim afOut As Single()
            Dim nStart As Integer = 0
            Dim nEnd As Integer = afData.Length

            afOut = moIndicators.indMovingMaximum(nStart, nEnd, nDaysBack, afData)
            ' A Nothing result becomes a zero-filled array of afData.Length plus the failure flag.
            ' A False from CleanData only raises the flag and keeps the computed values.
            If afOut Is Nothing Then
                ReDim afOut(afData.Length - 1)
                Call _SetVBAFailure(True)
            ElseIf Not VTIndi110.CIndicatorLib.CleanData(afOut) Then
                Call _SetVBAFailure(True)
            End If

            Maximum = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' The rolling minimum over nDaysBack bars also reads the symbol's close array before
    ''' forwarding to the array overload.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MIN", "", "Indicator", "250", "", "L", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function Minimum(ByVal nDaysBack As Integer) As Single()
        Dim sNC As String = String.Empty

        Try
            Minimum = Minimum(SymbolData.ArrClose, nDaysBack)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MIN", "", "Indicator", "250", "", "L", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function Minimum(ByVal afData As Single(), ByVal nDaysBack As Integer) As Single()
        Dim sNC As String = String.Empty

        Try
            Dim afOut As Single()
            Dim nStart As Integer = 0
            Dim nEnd As Integer = afData.Length

            ' The same result handling as Maximum applies here. The flag is set before the ReDim,
            ' which does not change the returned array.
            afOut = moIndicators.indMovingMinimum(nStart, nEnd, nDaysBack, afData)
            If afOut Is Nothing Then
                Call _SetVBAFailure(True)
                ReDim afOut(afData.Length - 1)
            ElseIf Not VTIndi110.CIndicatorLib.CleanData(afOut) Then
                Call _SetVBAFailure(True)
            End If

            Minimum = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' The simple average of the symbol's closes over nDaysBack bars is computed through the array
    ''' overload.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("AVG", "VTIndi110.CSimpleMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.nBothOK)> _
    Public Function Average(ByVal nDaysBack As Integer) As Single()
        Dim sNC As String = String.Empty

        Try
            Average = Average(SymbolData.ArrClose, nDaysBack)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' This overload delegates to MovingAverageSimple and returns its array unchanged. No CleanData
    ''' call or failure flag is applied in this method, so that behaviour depends entirely on
    ''' MovingAverageSimple.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("AVG", "VTIndi110.CSimpleMovAvg", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.nBothOK)> _
    Public Function Average(ByVal afData As Single(), ByVal nDaysBack As Integer) As Single()
        Dim sNC As String = String.Empty

        Try
            Average = MovingAverageSimple(afData, nDaysBack)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' Seasonality takes no parameters. It asks moSeasonality for its entry-filter series using the
    ''' current SymbolData and the shared moIndicators object.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("SEAFUT", "VTIndi110.CSeasonalityIndicator", "Indicator", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function SeasonalityFutures() As Single()
        Dim sNC As String = String.Empty

        Dim bIn As Boolean
        Dim afOut() As Single
        Dim afTmp() As Single

        Try
            ' AndAlso short-circuits, so for a symbol that is not a future, GetEntryFilterData
            ' never runs and a zero series with the failure flag is returned. afTmp and bIn are
            ' only passed to the call and are not read afterwards.
            If SymbolData.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture AndAlso moSeasonality.GetEntryFilterData(SymbolData, moIndicators, afOut, afTmp, bIn) Then
                ' The Boolean result of CleanData is discarded here, so unlike Maximum and
                ' Minimum, a False from it does not raise the failure flag.
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
            Else
                Call _SetVBAFailure(True)
                ' This fallback is sized from ArrHigh.Length, whereas the market-breadth functions
                ' size theirs from SymbolData.NumRec.
                ReDim afOut(SymbolData.ArrHigh.Length - 1)
            End If

            SeasonalityFutures = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' The COT index runs the shared moCOTIndex object over the current futures symbol, with
    ''' nPeriods supplied as its first parameter.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("COT_INDEX", "VTIndi110.CCOTIndex", "Indicator", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function COTIndex(ByVal nPeriods As Integer) As Single()
        Dim sNC As String = String.Empty

        Dim bIn As Boolean
        Dim afOut() As Single
        Dim afTmp() As Single

        Try
            ' The period is stored in parameter slot 0 before GetEntryFilterData runs so that the
            ' computation sees it, and 26 becomes 26.0. This write happens even for symbols that
            ' are not futures, and the value stays on moCOTIndex for later calls.
            moCOTIndex.ParameterValue(0) = CType(nPeriods, Single)
            If SymbolData.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture AndAlso moCOTIndex.GetEntryFilterData(SymbolData, moIndicators, afOut, afTmp, bIn) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
            Else
                Call _SetVBAFailure(True)
                ReDim afOut(SymbolData.ArrHigh.Length - 1)
            End If

            COTIndex = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' Net longs follows the same flow as SeasonalityFutures but uses moNetLongs, and no parameter
    ''' is set before the call.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("COT_NET", "VTIndi110.CCOTNetLongs", "Indicator", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function COTNetLongs() As Single()
        Dim sNC As String = String.Empty

        Dim bIn As Boolean
        Dim afOut() As Single
        Dim afTmp() As Single

        Try
            If SymbolData.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture AndAlso moNetLongs.GetEntryFilterData(SymbolData, moIndicators, afOut, afTmp, bIn) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
            Else
                Call _SetVBAFailure(True)
                ReDim afOut(SymbolData.ArrHigh.Length - 1)
            End If

            COTNetLongs = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function

    ''' <summary>
    ''' Each MB_ function differs mainly in its enuMarketBreadthIndicator constant. nExchange picks
    ''' the exchange, and indMarketBreadth computes the series from SymbolData.
    ''' </summary>
    <Editor.CProperty("MB_AD", "VTIndi110.CMarketBreadthAD", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MB_AdvanceDeclineLine(ByVal nExchange As ZenveLor.CIndicatorLibBase.enuMarketBreadthExchange) As Single()
        Dim sNC As String = String.Empty

        Const nIndicator As ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator = ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator.enuAdvanceDecline

        Dim afOut() As Single
        ' nTmpStart and nTmpEnd start at 0 and are passed to indMarketBreadth in end-then-start
        ' order. This function reads neither of them afterwards.
        Dim nTmpStart As Integer
        Dim nTmpEnd As Integer

        Try
            If moIndicators.indMarketBreadth(nIndicator, nExchange, SymbolData, afOut, nTmpEnd, nTmpStart) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
                ' A shorter breadth result is padded to the bar count with ReDim Preserve. For
                ' example, 180 values with NumRec 300 keeps the first 180 values and adds 120
                ' zeros, while a longer result is left as it is.
                If afOut.Length < SymbolData.NumRec Then ReDim Preserve afOut(SymbolData.NumRec - 1)
            Else
                Call _SetVBAFailure(True)
                ' The fallback is one zero per record in SymbolData.NumRec. A NumRec of 0 gives a
                ' zero-length array.
                ReDim afOut(SymbolData.NumRec - 1)
            End If

            MB_AdvanceDeclineLine = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function

    ''' <summary>
    ''' This function uses the same flow and padding as MB_AdvanceDeclineLine, with the enuAbove50MA
    ''' indicator.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MB_50MA", "VTIndi110.CMarketBreadth50", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function MB_Above50MA(ByVal nExchange As ZenveLor.CIndicatorLibBase.enuMarketBreadthExchange) As Single()
        Dim sNC As String = String.Empty

        Const nIndicator As ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator = ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator.enuAbove50MA
        Dim afOut() As Single
        Dim nTmpStart As Integer
        Dim nTmpEnd As Integer

        Try
            If moIndicators.indMarketBreadth(nIndicator, nExchange, SymbolData, afOut, nTmpEnd, nTmpStart) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
                If afOut.Length < SymbolData.NumRec Then ReDim Preserve afOut(SymbolData.NumRec - 1)
            Else
                Call _SetVBAFailure(True)
                ReDim afOut(SymbolData.NumRec - 1)
            End If

            MB_Above50MA = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function

    ''' <summary>
    ''' This function uses the same flow and padding as MB_AdvanceDeclineLine, with the
    ''' enuAbove150MA indicator.
    ''' </summary>
    <Editor.CProperty("MB_150MA", "VTIndi110.CMarketBreadth150", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MB_Above150MA(ByVal nExchange As ZenveLor.CIndicatorLibBase.enuMarketBreadthExchange) As Single()
        Dim sNC As String = String.Empty

        Const nIndicator As ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator = ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator.enuAbove150MA

        Dim afOut() As Single
        Dim nTmpStart As Integer
        Dim nTmpEnd As Integer

        Try
            If moIndicators.indMarketBreadth(nIndicator, nExchange, SymbolData, afOut, nTmpEnd, nTmpStart) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
                If afOut.Length < SymbolData.NumRec Then ReDim Preserve afOut(SymbolData.NumRec - 1)
            Else
                Call _SetVBAFailure(True)
                ReDim afOut(SymbolData.NumRec - 1)
            End If

            MB_Above150MA = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' This function uses the same flow and padding as MB_AdvanceDeclineLine, with the
    ''' enuAbove200MA indicator.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MB_200MA", "VTIndi110.CMarketBreadth200", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function MB_Above200MA(ByVal nExchange As ZenveLor.CIndicatorLibBase.enuMarketBreadthExchange) As Single()
        Dim sNC As String = String.Empty

        Const nIndicator As ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator = ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator.enuAbove200MA
        Dim afOut() As Single
        Dim nTmpStart As Integer
        Dim nTmpEnd As Integer

        Try
            If moIndicators.indMarketBreadth(nIndicator, nExchange, SymbolData, afOut, nTmpEnd, nTmpStart) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
                If afOut.Length < SymbolData.NumRec Then ReDim Preserve afOut(SymbolData.NumRec - 1)
            Else
                Call _SetVBAFailure(True)
                ReDim afOut(SymbolData.NumRec - 1)
            End If

            MB_Above200MA = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function
    ''' <summary>
    ''' This function uses the same flow and padding as MB_AdvanceDeclineLine, with the enu2W
    ''' indicator.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MB_HL2WK", "VTIndi110.CMarketBreadth2W", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function MB_HighLowRatio2Week(ByVal nExchange As ZenveLor.CIndicatorLibBase.enuMarketBreadthExchange) As Single()
        Dim sNC As String = String.Empty

        Const nIndicator As ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator = ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator.enu2W
        Dim afOut() As Single
        Dim nTmpStart As Integer
        Dim nTmpEnd As Integer

        Try
            If moIndicators.indMarketBreadth(nIndicator, nExchange, SymbolData, afOut, nTmpEnd, nTmpStart) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
                If afOut.Length < SymbolData.NumRec Then ReDim Preserve afOut(SymbolData.NumRec - 1)
            Else
                Call _SetVBAFailure(True)
                ReDim afOut(SymbolData.NumRec - 1)
            End If

            MB_HighLowRatio2Week = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function

    ''' <summary>
    ''' This function uses the same flow and padding as MB_AdvanceDeclineLine, with the enu4W
    ''' indicator.
    ''' </summary>
    <Editor.CProperty("MB_HL4WK", "VTIndi110.CMarketBreadth4W", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MB_HighLowRatio4Week(ByVal nExchange As ZenveLor.CIndicatorLibBase.enuMarketBreadthExchange) As Single()
        Dim sNC As String = String.Empty

        Const nIndicator As ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator = ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator.enu4W
        Dim afOut() As Single
        Dim nTmpStart As Integer
        Dim nTmpEnd As Integer

        Try
            If moIndicators.indMarketBreadth(nIndicator, nExchange, SymbolData, afOut, nTmpEnd, nTmpStart) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
                If afOut.Length < SymbolData.NumRec Then ReDim Preserve afOut(SymbolData.NumRec - 1)
            Else
                Call _SetVBAFailure(True)
                ReDim afOut(SymbolData.NumRec - 1)
            End If

            MB_HighLowRatio4Week = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function

    ''' <summary>
    ''' TRIN is computed in two stages: the raw breadth series is fetched into afX and then smoothed
    ''' with a simple moving average over nPeriods. The smoothed array is the one returned.
    ''' </summary>
    <Editor.CProperty("MB_TRIN", "VTIndi110.CMarketBreadthARMS", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MB_TradersIndex(ByVal nExchange As ZenveLor.CIndicatorLibBase.enuMarketBreadthExchange, ByVal nPeriods As Integer) As Single()
        Dim sNC As String = String.Empty

        Const nIndicator As ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator = ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator.enuTRIN
        Dim afOut() As Single
        Dim afX() As Single
        Dim nTmpStart As Integer
        Dim nTmpEnd As Integer

        Try
            ' The moving average runs only if the breadth call succeeded. nTmpEnd and nTmpStart,
            ' as they stand after indMarketBreadth, go to indSimpleMovAvg in the same
            ' end-then-start order. A failure in either stage leads to the zero-filled fallback.
            If moIndicators.indMarketBreadth(nIndicator, nExchange, SymbolData, afX, nTmpEnd, nTmpStart) AndAlso _
                    moIndicators.indSimpleMovAvg(nTmpEnd, nTmpStart, afX, nPeriods, afOut) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
                ' Padding is applied to the smoothed array, not to afX. For example, 290 smoothed
                ' values with NumRec 300 gain 10 trailing zeros.
                If afOut.Length < SymbolData.NumRec Then ReDim Preserve afOut(SymbolData.NumRec - 1)
            Else
                Call _SetVBAFailure(True)
                ReDim afOut(SymbolData.NumRec - 1)
            End If
            MB_TradersIndex = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function


    ''' <summary>
    ''' The bullish percent index uses the same flow and padding as MB_AdvanceDeclineLine, with the
    ''' enuBullishPercentIndex indicator.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MB_BPI", "VTIndi110.CMarketBreadthBPI", "Market Breadth", "", "", "", Editor.CProperty.enuLongsShorts.nLongOK)> _
    Public Function MB_BullishPercentIndex(ByVal nExchange As ZenveLor.CIndicatorLibBase.enuMarketBreadthExchange) As Single()
        Dim sNC As String = String.Empty

        Const nIndicator As ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator = ZenveLor.CIndicatorLibBase.enuMarketBreadthIndicator.enuBullishPercentIndex
        Dim afOut() As Single
        Dim nTmpStart As Integer
        Dim nTmpEnd As Integer

        Try
            If moIndicators.indMarketBreadth(nIndicator, nExchange, SymbolData, afOut, nTmpEnd, nTmpStart) Then
                Call VTIndi110.CIndicatorLib.CleanData(afOut)
                If afOut.Length < SymbolData.NumRec Then ReDim Preserve afOut(SymbolData.NumRec - 1)
            Else
                Call _SetVBAFailure(True)
                ReDim afOut(SymbolData.NumRec - 1)
            End If

            MB_BullishPercentIndex = afOut
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNC)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNC, False)
        End Try
    End Function

End Module

' Exposes plugin indicators as language functions that each return one Single value per bar. Every
' public function wraps a single helper call in a Try block. Its Catch runs only when
' FilterNativeException accepts the exception, and then the stack trace and native details are
' logged. The score functions go through PluginAIScore or PluginGAValue. Those helpers resolve the
' indicator by name, create it, fill its parameters and strategy, load its strategy block and
' return either the long or the short entry-filter series. All other functions hand a name, True
' and an ordered parameter array to PluginData.
Imports Editor
Imports ZenveLor
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports VTIndi110

Partial Public Module _modIndicators
    ''' <summary>
    ''' The attribute ties the language name NNS_Long to a plugin class and marks it as a long-side
    ''' function; NNS_Short below names the same class with Shorts, so the two form a pair.
    ''' </summary>
    <CProperty("NNS_Long", "VTARMSupport110.CIndicatorNNScore", "Plugins", "", "", "", CProperty.enuLongsShorts.Longs)> _
    <COTLanguageFunctions()>
    Public Function NNS_Long(ByVal nNNScoreID As Int32, ByVal sStrategy As String) As Single()
        ' The filter receives this string alongside the exception pointers, and its content is
        ' appended after the native-info header in the log text.
        Dim strExceptionString As String = String.Empty

        Try

            ' Passing True makes PluginAIScore return the longs series; NNS_Short differs only by
            ' passing False.
            Return PluginAIScore("NN Score", nNNScoreID, sStrategy, True)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            ' No Return follows the logging, so after a caught native exception the function ends
            ' with its default value, Nothing, rather than an array; callers get no zero-filled
            ' series in this case.
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("NNS_Short", "VTARMSupport110.CIndicatorNNScore", "Plugins", "", "", "", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()>
    Public Function NNS_Short(ByVal nNNScoreID As Int32, ByVal sStrategy As String) As Single()
        Dim strExceptionString As String = String.Empty

        Try

            ' Same indicator and parameters as NNS_Long; False selects the shorts array produced
            ' by the same GetEntryFilterData call.
            Return PluginAIScore("NN Score", nNNScoreID, sStrategy, False)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("CBS_Long", "VTARMSupport110.CIndicatorCBScore", "Plugins", "", "", "", CProperty.enuLongsShorts.Longs)> _
    <COTLanguageFunctions()>
    Public Function CBS_Long(ByVal nConsensusID As Int32, ByVal sStrategy As String) As Single()
        Dim strExceptionString As String = String.Empty

        Try

            ' The consensus ID fills parameter slot 0 exactly as the NN score ID does; only the
            ' registered indicator name differs.
            Return PluginAIScore("CB Score", nConsensusID, sStrategy, True)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("CBS_Short", "VTARMSupport110.CIndicatorCBScore", "Plugins", "", "", "", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()>
    Public Function CBS_Short(ByVal nConsensusID As Int32, ByVal sStrategy As String) As Single()
        Dim strExceptionString As String = String.Empty

        Try

            ' Short-side twin of CBS_Long, differing only in the False flag.
            Return PluginAIScore("CB Score", nConsensusID, sStrategy, False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("GAR_Long", "VTARMSupport110.CIndicatorGARules", "Plugins", "", "", "", CProperty.enuLongsShorts.Longs)> _
    <COTLanguageFunctions()>
    Public Function GAR_Long(ByVal nGASignalsID As Int32, ByVal sStrategy As String) As Single()
        Dim strExceptionString As String = String.Empty

        Try

            ' GA Rules uses the same two-slot layout, with the signals ID in slot 0 and the
            ' strategy in string slot 1.
            Return PluginAIScore("GA Rules", nGASignalsID, sStrategy, True)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("GAR_Short", "VTARMSupport110.CIndicatorGARules", "Plugins", "", "", "", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()>
    Public Function GAR_Short(ByVal nGASignalsID As Int32, ByVal sStrategy As String) As Single()
        Dim strExceptionString As String = String.Empty

        Try

            ' Short-side twin of GAR_Long.
            Return PluginAIScore("GA Rules", nGASignalsID, sStrategy, False)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("GAV_Long", "VTARMSupport110.CIndicatorGAValue", "Plugins", "", "", "", CProperty.enuLongsShorts.Longs)> _
    <COTLanguageFunctions()>
    Public Function GAV_Long(ByVal nStat As Int32, ByVal nRule As Int32, ByVal nGASignalsID As Int32, ByVal sStrategy As String) As Single()
        Dim strExceptionString As String = String.Empty

        Try

            ' PluginGAValue places stat, rule and signals ID in numeric slots 0 to 2 and puts the
            ' strategy into string slot 3, unlike the two-slot layout of the score functions.
            Return PluginGAValue("GA Value", nStat, nRule, nGASignalsID, sStrategy, True)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("GAV_Short", "VTARMSupport110.CIndicatorGAValue", "Plugins", "", "", "", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()>
    Public Function GAV_Short(ByVal nStat As Int32, ByVal nRule As Int32, ByVal nGASignalsID As Int32, ByVal sStrategy As String) As Single()
        Dim strExceptionString As String = String.Empty

        Try

            ' Short-side twin of GAV_Long.
            Return PluginGAValue("GA Value", nStat, nRule, nGASignalsID, sStrategy, False)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a registered score indicator, runs it over SymbolData and returns its longs when
    ''' bLong is True and its shorts otherwise. If the name is unregistered or the indicator reports
    ''' no data, it signals failure and returns a zero-filled series.
    ''' </summary>
    Private Function PluginAIScore(ByVal sIndicatorName As String, ByVal nScoreID As Int32, ByVal sStrategy As String, ByVal bLong As Boolean) As Single()
        Dim sngLongs As Single()
        Dim sngShorts As Single()
        Dim sngParams As Single()
        Dim nIndex As Int32
        Dim insIndicator As CIndicatorBase
        Dim strIndicator As String

        ' Slot 1 holds Nothing, which becomes 0 for Single, as a placeholder until the strategy
        ' string is set. With ID 7 the array is {7, 0}. Because the array has two entries, the
        ' loop below relies on the plugin reporting at most two parameters.
        sngParams = New Single() {nScoreID, Nothing}

        ' The collection is keyed by display name, such as "NN Score", and its value is the string
        ' handed to gdelCreatePlottable.
        If CLanguageLib.mcolIndicators.Contains(sIndicatorName) Then
            strIndicator = CLanguageLib.mcolIndicators(sIndicatorName)
            ' A new indicator instance is created on each call, so no parameter state carries over
            ' between calls.
            insIndicator = gdelCreatePlottable(strIndicator)
            For nIndex = 0 To insIndicator.NumParameters - 1
                ' Numeric parameters are written before the strategy string, so the placeholder in
                ' slot 1 never overwrites it.
                insIndicator.ParameterValue(nIndex) = sngParams(nIndex)
            Next nIndex
            ' The strategy must be set before the block load on the next line, which runs on the
            ' configured instance.
            insIndicator.ParameterValueString(1) = sStrategy
            ' The returned instance replaces the local one, so GetEntryFilterData runs on whatever
            ' object the loader hands back.
            insIndicator = gdelLoadPlottableStrategyBlock(insIndicator)
            ' A single call produces both series; a False result skips to the failure path below,
            ' even when the name was found.
            If insIndicator.GetEntryFilterData(SymbolData, New CIndicatorLib, sngLongs, sngShorts, False) Then
                If bLong Then
                    ' Only the selected array is passed to CleanData before it is returned; the
                    ' other array is discarded.
                    CIndicatorLib.CleanData(sngLongs)
                    Return sngLongs
                Else
                    CIndicatorLib.CleanData(sngShorts)
                    Return sngShorts
                End If
            End If
        End If

        ' Reached when the name is not registered or GetEntryFilterData returned False. The
        ' failure flag is raised before an empty series is returned.
        _SetVBAFailure(True)
        If bLong Then
            ' ReDim with NumRec - 1 as the upper bound gives NumRec zeros. With NumRec 500 that is
            ' indices 0 to 499; with NumRec 0 the array is empty.
            ReDim sngLongs(SymbolData.NumRec - 1)
            Return sngLongs
        Else
            ReDim sngShorts(SymbolData.NumRec - 1)
            Return sngShorts
        End If
    End Function


    ''' <summary>
    ''' Same flow as PluginAIScore, but with three numeric inputs and the strategy stored in string
    ''' parameter 3.
    ''' </summary>
    Private Function PluginGAValue(ByVal sIndicatorName As String, ByVal nStat As Int32, ByVal nRule As Int32, ByVal nScoreID As Int32, ByVal sStrategy As String, ByVal bLong As Boolean) As Single()
        Dim sngLongs As Single()
        Dim sngShorts As Single()
        Dim sngParams As Single()
        Dim nIndex As Int32
        Dim insIndicator As CIndicatorBase
        Dim strIndicator As String

        ' With nStat 2, nRule 5 and ID 7 this yields {2, 5, 7, 0}; slot 3 is the placeholder that
        ' the strategy string fills on the line after the loop.
        sngParams = New Single() {nStat, nRule, nScoreID, Nothing}

        If CLanguageLib.mcolIndicators.Contains(sIndicatorName) Then
            strIndicator = CLanguageLib.mcolIndicators(sIndicatorName)
            insIndicator = gdelCreatePlottable(strIndicator)
            For nIndex = 0 To insIndicator.NumParameters - 1
                insIndicator.ParameterValue(nIndex) = sngParams(nIndex)
            Next nIndex
            ' Index 3 matches the Nothing placeholder position in sngParams; moving either one
            ' alone would mismatch the parameter layout.
            insIndicator.ParameterValueString(3) = sStrategy
            insIndicator = gdelLoadPlottableStrategyBlock(insIndicator)
            ' As in PluginAIScore, one call fills both arrays, and a False result leads to the
            ' zero-filled fallback.
            If insIndicator.GetEntryFilterData(SymbolData, New CIndicatorLib, sngLongs, sngShorts, False) Then
                If bLong Then
                    CIndicatorLib.CleanData(sngLongs)
                    Return sngLongs
                Else
                    CIndicatorLib.CleanData(sngShorts)
                    Return sngShorts
                End If
            End If
        End If

        ' Reached when the name is not registered or GetEntryFilterData returned False, as in
        ' PluginAIScore.
        _SetVBAFailure(True)
        If bLong Then
            ' Zero-filled fallback of length SymbolData.NumRec, the same as in PluginAIScore.
            ReDim sngLongs(SymbolData.NumRec - 1)
            Return sngLongs
        Else
            ReDim sngShorts(SymbolData.NumRec - 1)
            Return sngShorts
        End If
    End Function

    <CProperty("WT_LH", "VTWaveTrader110.CDevLastHigh", "Plugins", "", "", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function WT_LH(ByVal fSensitivity As Single, ByVal nATRPeriods As Int32, ByVal nCount As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' The array order must match the plugin's parameter order: sensitivity, ATR periods,
            ' then count. Int32 arguments are widened to Single here.
            Return PluginData("WaveTrader Last High", True, New Single() {fSensitivity, nATRPeriods, nCount})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("WT_LL", "VTWaveTrader110.CDevLastLow", "Plugins", "", "", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function WT_LL(ByVal fSensitivity As Single, ByVal nATRPeriods As Int32, ByVal nCount As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' Same parameter layout as WT_LH, but for the last-low indicator.
            Return PluginData("WaveTrader Last Low", True, New Single() {fSensitivity, nATRPeriods, nCount})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("WT_ZZ", "VTWaveTrader110.CWTZigZag", "Plugins", "", "", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function WT_ZZ(ByVal fSensitivity As Single, ByVal nATRPeriods As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' Same as the WaveTrader functions above, without the count argument.
            Return PluginData("WaveTrader ZigZag", True, New Single() {fSensitivity, nATRPeriods})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("VFO", "VTVolumeSystemsTwo110.CVolumeFlowOscillator", "Plugins", "", "", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function VFO(ByVal nPeriods As Int32, ByVal nSmoothing As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' Two parameters are passed in order: periods, then smoothing.
            Return PluginData("Volume Flow Oscillator", True, New Single() {nPeriods, nSmoothing})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("VHI", "VTVolumeSystemsTwo110.CVolumeHeatIndicator", "Plugins", "", "", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function VHI(ByVal nPeriods As Int32, ByVal nSmoothing As Int32, ByVal fBandwidth As Single) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' A fourth slot of Nothing, which is 0, is sent after bandwidth, so the plugin
            ' receives four parameters although the language function takes three.
            Return PluginData("Volume Heat Indicator", True, New Single() {nPeriods, nSmoothing, fBandwidth, Nothing})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("VWMA", "VTVolumeSystemsTwo110.CVolWeightedMA", "Plugins", "", "", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function VWMA(ByVal nPeriods As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' A single parameter, the period count.
            Return PluginData("Volume Weighted Moving Average", True, New Single() {nPeriods})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("VWMACD", "VTVolumeSystemsTwo110.CVolWeightedMACD", "Plugins", "", "", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function VWMACD(ByVal nShortPeriods As Int32, ByVal nLongPeriods As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' Short periods come before long periods in the array, matching the argument order.
            Return PluginData("Volume Weighted MACD", True, New Single() {nShortPeriods, nLongPeriods})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    ''' <summary>
    ''' The language-facing name G_CBL in the attribute differs from the VB function name GuppyCBL.
    ''' </summary>
    <CProperty("G_CBL", "VTGuppyTwo110.CGuppyCBL", "Plugins", "", "", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function GuppyCBL(ByVal nCount As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try


            ' The count is the only parameter.
            Return PluginData("Guppy CBL", True, New Single() {nCount})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the entries above, this attribute fills its fifth field with the display name "Call
    ''' Value".
    ''' </summary>
    <CProperty("CALLVAL", "VTOptionSupportTwo110.CCallValue", "Plugins", "", "Call Value", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function CallValue(ByVal bInTheMoney As Boolean, ByVal nStrike As Int32, ByVal nExpiration As Int32, ByVal nRoll As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' CSng on a Boolean gives -1 for True and 0 for False, so an in-the-money flag reaches
            ' the plugin as -1.0, not 1.0.
            Return PluginData("Call Value", True, New Single() {CSng(bInTheMoney), nStrike, nExpiration, nRoll})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("PUTTH", "VTOptionSupportTwo110.CTheoreticalPut", "Plugins", "", "Theoretical Put", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function TheoreticalPut(ByVal nDaysToExpiration As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' The days-to-expiration count is the only parameter.
            Return PluginData("Theoretical Put", True, New Single() {nDaysToExpiration})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("CALLTH", "VTOptionSupportTwo110.CTheoreticalCall", "Plugins", "", "Theoretical Call", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function TheoreticalCall(ByVal nDaysToExpiration As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try

            ' Same single-parameter layout as TheoreticalPut.
            Return PluginData("Theoretical Call", True, New Single() {nDaysToExpiration})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("PUTVAL", "VTOptionSupportTwo110.CPutValue", "Plugins", "", "Put Value", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function PutValue(ByVal bInTheMoney As Boolean, ByVal nStrike As Int32, ByVal nExpiration As Int32, ByVal nRoll As Int32) As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' Same layout as CallValue, including the -1 or 0 encoding of bInTheMoney.
            Return PluginData("Put Value", True, New Single() {CSng(bInTheMoney), nStrike, nExpiration, nRoll})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("IMPVOL", "VTOptionSupportTwo110.CImpliedVolatility", "Plugins", "", "Implied Volatility", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function ImpliedVolatility() As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' An empty array is passed because this indicator takes no parameters.
            Return PluginData("Implied Volatility", True, New Single() {})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

    <CProperty("HISTVOL", "VTOptionSupportTwo110.CHistoricalVolatility", "Plugins", "", "Historical Volatility", "", CProperty.enuLongsShorts.None)> _
    <COTLanguageFunctions()>
    Public Function HistoricalVolatility() As Single()
        Dim strExceptionString As String = String.Empty
        Try
            ' An empty parameter array, as for ImpliedVolatility.
            Return PluginData("Historical Volatility", True, New Single() {})
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strExceptionString)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strExceptionString), False)
        End Try
    End Function

End Module

' Exposes add-on indicators as functions callable from the OT language, each tagged with CProperty
' and COTLanguageFunctions. Every public function follows the same pattern: it calls PluginData,
' or one of the private helpers here, inside a Try whose When filter hands the native exception
' pointers to FilterNativeException. If the filter accepts the exception, the function logs it,
' raises the shared VBA failure flag and returns a zero-filled array of SymbolData.NumRec values.
' The private helpers resolve a display name through mcolIndicators to a type name and build a
' fresh indicator with gdelCreatePlottable. They copy numeric arguments into its parameters, then
' set one string parameter at a fixed index, and read the result from GetEntryFilterData over the
' shared SymbolData.
#Region " Imports "

Imports VTIndi110.CIndicatorLib
Imports System.Runtime.InteropServices.Marshal
Imports VelnoMex.modUtility
Imports VelnoMex.modUtility.VTMsgBoxResult
Imports VelnoMex.modUtility.VTMsgBoxStyle
Imports ZenveLor.modOTError
Imports VTLanguage110.modMain
Imports VTEditor110.My.Resources
Imports VTIndi110
Imports ZenveLor
Imports VTLanguage110._modMain
Imports VTLanguage110.CLanguageLib
Imports System.Reflection

#End Region

Partial Public Module _modIndicators
#Region " Interfaces "
#End Region
#Region " Constants "
#End Region
#Region " Properties "
#End Region
#Region " Enums "
#End Region
#Region " Types (Structures and Classes) "
#End Region
#Region " Methods "


#End Region

#Region " Symbol+Intraday OT Language Functions "


#End Region

#Region "Intrinsic Trend 110"
	''' <summary>
	''' Intrinsic Trend Quality passes its three arguments to PluginData in declaration order, with
	''' True as the Boolean argument. The structure shown here is repeated by every public function
	''' below.
	''' </summary>
	<CProperty("IT_QUALITY", "VTIntrinsicTrend110.CIntrinsicTrendIndTrendQuality", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
	<COTLanguageFunctions()> _
	Public Function IntrinsicTrendQuality(ByVal fMajorPivotSense As Single, ByVal fBandwidth As Single, ByVal nPeriods As Integer) As Single()
		' Starts empty and is handed to FilterNativeException by the When clause, so the log text
		' below has a defined value even if the filter leaves it untouched.
		Dim sExceptionMessage As String = String.Empty
		' The When filter runs before the stack unwinds, which is why Marshal.GetExceptionPointers
		' can still see the exception record there. Exceptions the filter rejects are not caught
		' and propagate to the caller.
		Try
			Return PluginData("Intrinsic Trend Quality", True, fMajorPivotSense, fBandwidth, nPeriods)
		Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
			' The managed stack trace and the native details gathered by the filter are joined
			' into one log entry, separated by a blank line and a header.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
			' Raises the module's shared failure flag, so the caller can detect the failure even
			' though the function still returns normally.
			_SetVBAFailure(True)
			' The upper bound is NumRec - 1, so the array has exactly one zero per record. For
			' example, NumRec = 500 yields indices 0 to 499, and NumRec = 0 yields an empty array.
			Return New Single(SymbolData.NumRec - 1) {}
		End Try
	End Function
    ''' <summary>
    ''' Same wrapper pattern as above, forwarding the pivot sense and the period count.
    ''' </summary>
    <CProperty("IT_SLOPE", "VTIntrinsicTrend110.CIntrinsicTrendIndTrendSlope", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Public Function IntrinsicTrendSlope(ByVal fMajorPivotSense As Single, ByVal nPeriods As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("Intrinsic Trend Slope", True, fMajorPivotSense, nPeriods)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
	''' <summary>
	''' Same wrapper pattern, and the same two arguments as IntrinsicTrendSlope but a different
	''' indicator name.
	''' </summary>
	<CProperty("IT_STRENGTH", "VTIntrinsicTrend110.CIntrinsicTrendIndStrength", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
	<COTLanguageFunctions()> _
	Public Function IntrinsicTrendStrength(ByVal fMajorPivotSense As Single, ByVal nPeriods As Integer) As Single()
		Dim sExceptionMessage As String = String.Empty
		Try
			Return PluginData("Intrinsic Trend Strength", True, fMajorPivotSense, nPeriods)
		Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
			_SetVBAFailure(True)
			Return New Single(SymbolData.NumRec - 1) {}
		End Try
	End Function

#End Region

#Region "Ichi Cloud 110"
    ''' <summary>
    ''' Forwards one period count to PluginData under the display name that mcolIndicators must
    ''' contain.
    ''' </summary>
    <CProperty("IC_CONV", "VTIchiCloud110.CConversionLine", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Public Function ConversionLine(ByVal nPeriods As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("Ichi Conversion Line", True, nPeriods)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
    ''' <summary>
    ''' Identical to ConversionLine apart from the indicator name and the CProperty type.
    ''' </summary>
    <CProperty("IC_BASE", "VTIchiCloud110.CBaseLine", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Public Function BaseLine(ByVal nPeriods As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("Ichi Base Line", True, nPeriods)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
    ''' <summary>
    ''' LeadingSpanA and LeadingSpanB share the indicator name, the type name and all four
    ''' arguments. They differ only in the Boolean passed to PluginData and in their Longs or Shorts
    ''' tag.
    ''' </summary>
    <CProperty("IC_LSA", "VTIchiCloud110.CIchiCloud", "Plugins", "", "", "", CProperty.enuLongsShorts.Longs)> _
    <COTLanguageFunctions()> _
    Public Function LeadingSpanA(ByVal nConversionPeriods As Integer, ByVal nBasePeriods As Integer, ByVal nSpanBPeriods As Integer, ByVal nLeadShift As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("Ichi Cloud", True, nConversionPeriods, nBasePeriods, nSpanBPeriods, nLeadShift)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
    ''' <summary>
    ''' Passes False where LeadingSpanA passes True, and is tagged Shorts instead of Longs.
    ''' </summary>
    <CProperty("IC_LSB", "VTIchiCloud110.CIchiCloud", "Plugins", "", "", "", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
    Public Function LeadingSpanB(ByVal nConversionPeriods As Integer, ByVal nBasePeriods As Integer, ByVal nSpanBPeriods As Integer, ByVal nLeadShift As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("Ichi Cloud", False, nConversionPeriods, nBasePeriods, nSpanBPeriods, nLeadShift)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
#End Region

#Region "Advanced Cycle Trader Two 110"
    ''' <summary>
    ''' Forwards the minimum and maximum period bounds unchanged, with no ordering check between
    ''' them.
    ''' </summary>
    <CProperty("FCCI", "VTAdvancedCycleTraderTwo110.CFocusedCCI", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Public Function FCCI(ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("Focused CCI", True, nMinPeriods, nMaxPeriods)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
    ''' <summary>
    ''' Same shape as FCCI, differing only in the indicator name and the CProperty type.
    ''' </summary>
    <CProperty("FRSI", "VTAdvancedCycleTraderTwo110.CFocusedRelStrengthIndex", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Public Function FRSI(ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("Focused RSI", True, nMinPeriods, nMaxPeriods)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
    ''' <summary>
    ''' Single-argument wrapper around PluginData.
    ''' </summary>
    <CProperty("OSF", "VTAdvancedCycleTraderTwo110.COptiSmooth", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Public Function OSF(ByVal nPeriods As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("OptiSmooth Filter", True, nPeriods)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
    ''' <summary>
    ''' Three period arguments are forwarded in declaration order, and that order has to match the
    ''' plugin's parameter order.
    ''' </summary>
    <CProperty("SmoothD", "VTAdvancedCycleTraderTwo110.CSmoothD", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
    Public Function SmoothD(ByVal nShortPeriods As Integer, ByVal nMaxPeriods As Integer, ByVal nTriggerPeriods As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("SmoothD", True, nShortPeriods, nMaxPeriods, nTriggerPeriods)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
#End Region

#Region " RS1 110 Indicators "
    ''' <summary>
    ''' Goes through PluginDataRS1 rather than PluginData because the reference symbol is a string
    ''' parameter.
    ''' </summary>
    <CProperty("RSS", "VTRS1110.CRS1SmoothStrength", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
	Public Function RSS(ByVal nPeriods As Integer, ByVal nSmoothingPeriods As Integer, ByVal nUnits As Integer, ByVal sRefSymbol As String) As Single()
		Dim sExceptionMessage As String = String.Empty
		Try
			' Exceptions raised inside PluginDataRS1, such as a failed cast, reach this Try and
			' are subject to the same native-exception filter.
			Return PluginDataRS1("RS1 Smooth Strength", nPeriods, nSmoothingPeriods, nUnits, sRefSymbol)
		Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
			_SetVBAFailure(True)
			Return New Single(SymbolData.NumRec - 1) {}
		End Try
	End Function
    ''' <summary>
    ''' Builds an RS1 indicator directly so it can take a string parameter. On success it returns
    ''' the cleaned first output series. If the name is not registered, or GetEntryFilterData
    ''' returns False, it sets the failure flag and returns zeros.
    ''' </summary>
    Private Function PluginDataRS1(ByVal sIndicatorName As String, ByVal nPeriods As Integer, ByVal nSmoothingPeriods As Integer, ByVal nUnits As Integer, ByVal sRefSymbol As String) As Single()
        Dim afData1() As Single, afData2() As Single
        Dim abNewData As Boolean

        ' Slot 3 holds 0 only as a placeholder because the reference symbol is stored there as a
        ' string afterwards. The indicator must report at most four parameters, otherwise indexing
        ' afParams throws.
        Dim afParams() As Single = {nPeriods, nSmoothingPeriods, nUnits, 0}
        Dim nParam As Integer

        Dim bWarmup As Boolean
        Dim sIndTypeName As String
        Dim indiBase As CIndicatorBase
        abNewData = True
        ' mcolIndicators maps the display name to a type name. A name that is not registered skips
        ' straight to the failure path below.
        If mcolIndicators.Contains(sIndicatorName) Then
            sIndTypeName = CType(mcolIndicators(sIndicatorName), String)
            ' A new indicator instance is created on every call, so no parameter state carries
            ' over between calls.
            indiBase = CType(gdelCreatePlottable(sIndTypeName), CIndicatorBase)
            'Set the parameters to match argument values
            For nParam = 0 To indiBase.NumParameters - 1
                indiBase.ParameterValue(nParam) = afParams(nParam)
            Next
            ' Assigned after the loop, so the loop's numeric write of 0 to index 3 is never the
            ' last value set on that slot.
            indiBase.ParameterValueString(3) = sRefSymbol
            ' Computes over the shared SymbolData with a fresh CIndicatorLib. afData2 is filled
            ' but never returned here.
            If indiBase.GetEntryFilterData(SymbolData, New CIndicatorLib, afData1, afData2, bWarmup) Then
                CleanData(afData1)
                Return afData1
            End If
        End If
        ' Reached both when the name is missing and when GetEntryFilterData reports failure.
        _SetVBAFailure(True)
        ' ReDim without Preserve allocates a new zeroed array of NumRec elements, discarding
        ' anything the indicator wrote to afData1.
        ReDim afData1(SymbolData.NumRec - 1)
        Return afData1
    End Function
#End Region

#Region " Indicator Functions "
    ''' <summary>
    ''' Same wrapper pattern as the plugin functions, but tagged with the "Indicator" category
    ''' instead of "Plugins".
    ''' </summary>
    <CProperty("MF", "VTIndi110.CIndMoneyFlow", "Indicator", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
	Public Function MF(ByVal nPeriods As Integer) As Single()
		Dim sExceptionMessage As String = String.Empty
		Try
			Return PluginData("Money Flow", True, nPeriods)
		Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
			_SetVBAFailure(True)
			Return New Single(SymbolData.NumRec - 1) {}
		End Try
	End Function
	''' <summary>
	''' Uses PluginDataRelMom so the reference symbol can be passed as a string parameter.
	''' </summary>
	<CProperty("RelMom", "VTIndi110.CIndRelativeMomentum", "Indicator", "", "", "", CProperty.enuLongsShorts.Both)> _
	<COTLanguageFunctions()> _
	Public Function RelMom(ByVal nPeriods As Integer, ByVal sRefSymbol As String) As Single()
		Dim sExceptionMessage As String = String.Empty
		Try
			Return PluginDataRelMom("Relative Momentum", nPeriods, sRefSymbol)
		Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
			_SetVBAFailure(True)
			Return New Single(SymbolData.NumRec - 1) {}
		End Try
	End Function

    ''' <summary>
    ''' Same flow as PluginDataRS1, with one numeric parameter followed by the reference symbol at
    ''' index 1.
    ''' </summary>
    Private Function PluginDataRelMom(ByVal sIndicatorName As String, ByVal nPeriods As Integer, ByVal sRefSymbol As String) As Single()
        Dim afData1() As Single, afData2() As Single
        Dim abNewData As Boolean

        ' Index 1 is a placeholder overwritten by the string assignment after the loop.
        ' NumParameters must not exceed 2.
        Dim afParams() As Single = {nPeriods, 0}
        Dim nParam As Integer

        Dim bWarmup As Boolean
        Dim sIndTypeName As String
        Dim indiBase As CIndicatorBase
        abNewData = True
        If mcolIndicators.Contains(sIndicatorName) Then
            sIndTypeName = CType(mcolIndicators(sIndicatorName), String)
            indiBase = CType(gdelCreatePlottable(sIndTypeName), CIndicatorBase)
            'Set the parameters to match argument values
            For nParam = 0 To indiBase.NumParameters - 1
                indiBase.ParameterValue(nParam) = afParams(nParam)
            Next
            ' Must follow the numeric loop, for the same reason as in PluginDataRS1.
            indiBase.ParameterValueString(1) = sRefSymbol
            If indiBase.GetEntryFilterData(SymbolData, New CIndicatorLib, afData1, afData2, bWarmup) Then
                CleanData(afData1)
                Return afData1
            End If
        End If
        _SetVBAFailure(True)
        ReDim afData1(SymbolData.NumRec - 1)
        Return afData1
    End Function
#End Region

#Region " TradeScope Indicators "
    ''' <summary>
    ''' The Boolean and the TradeScope name are handed to PluginTradeScopeBias, which stores the
    ''' name as a string parameter.
    ''' </summary>
    <CProperty("TSB", "VTTradeScope110.CTradeScopeBias", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
	Public Function TSB(ByVal bSymbol As Boolean, ByVal sTradeScopeName As String) As Single()
		Dim sExceptionMessage As String = String.Empty
		Try
			Return PluginTradeScopeBias("TradeScope Bias", bSymbol, sTradeScopeName)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
		End Try
	End Function
    ''' <summary>
    ''' Requests the first output series by passing bUpper = True, and is tagged Longs.
    ''' </summary>
    <CProperty("TSP_Upper", "VTTradeScope110.CTradeScopeProbability", "Plugins", "", "", "", CProperty.enuLongsShorts.Longs)> _
    <COTLanguageFunctions()> _
    Public Function TSP_Upper(ByVal bSymbol As Boolean, ByVal nSegment As Integer, ByVal sTradeScopeName As String) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginTradeScopeProbability("TradeScope Probability", bSymbol, nSegment, sTradeScopeName, True)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
    ''' <summary>
    ''' Same call as TSP_Upper except that it passes bUpper = False to get the second output series,
    ''' and it is tagged Shorts.
    ''' </summary>
    <CProperty("TSP_Lower", "VTTradeScope110.CTradeScopeProbability", "Plugins", "", "", "", CProperty.enuLongsShorts.Shorts)> _
    <COTLanguageFunctions()> _
	Public Function TSP_Lower(ByVal bSymbol As Boolean, ByVal nSegment As Integer, ByVal sTradeScopeName As String) As Single()
		Dim sExceptionMessage As String = String.Empty
		Try
			Return PluginTradeScopeProbability("TradeScope Probability", bSymbol, nSegment, sTradeScopeName, False)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
		End Try
    End Function
    ''' <summary>
    ''' Works like the other helpers but returns either output of GetEntryFilterData. bUpper picks
    ''' afData1 or afData2, both on success and for the zero-filled fallback.
    ''' </summary>
    Private Function PluginTradeScopeProbability(ByVal sIndicatorName As String, _
                                                 ByVal bSymbol As Boolean, _
                                                 ByVal nSegment As Integer, _
                                                 ByVal sTradeScopeName As String, _
                                                 ByVal bUpper As Boolean) As Single()
        Dim afData1() As Single, afData2() As Single
        Dim abNewData As Boolean

        ' CInt of a VB Boolean gives -1 for True and 0 for False, so the indicator receives -1.0
        ' or 0.0. Index 2 is a placeholder for the TradeScope name, and NumParameters must not
        ' exceed 3.
        Dim afParams() As Single = {CInt(bSymbol), nSegment, 0}
        Dim nParam As Integer

        Dim bWarmup As Boolean
        Dim sIndTypeName As String
        Dim indiBase As CIndicatorBase
        abNewData = True
        If mcolIndicators.Contains(sIndicatorName) Then
            sIndTypeName = CType(mcolIndicators(sIndicatorName), String)
            indiBase = CType(gdelCreatePlottable(sIndTypeName), CIndicatorBase)
            'Set the parameters to match argument values
            For nParam = 0 To indiBase.NumParameters - 1
                indiBase.ParameterValue(nParam) = afParams(nParam)
            Next
            ' Set after the numeric loop so the name is the last value written to index 2.
            indiBase.ParameterValueString(2) = sTradeScopeName
            If indiBase.GetEntryFilterData(SymbolData, New CIndicatorLib, afData1, afData2, bWarmup) Then
                ' Only the chosen series is cleaned with CleanData. The other is discarded.
                If bUpper Then
                    CleanData(afData1)
                    Return afData1
                Else
                    CleanData(afData2)
                    Return afData2
                End If
            End If
        End If
        ' On failure the fallback array is still chosen by bUpper, although both choices have the
        ' same length and hold only zeros.
        _SetVBAFailure(True)
        If bUpper Then
            ReDim afData1(SymbolData.NumRec - 1)
            Return afData1
        Else
            ReDim afData2(SymbolData.NumRec - 1)
            Return afData2
        End If
    End Function
    ''' <summary>
    ''' A single-output version of PluginTradeScopeProbability with no segment argument, so the
    ''' TradeScope name sits at index 1.
    ''' </summary>
    Private Function PluginTradeScopeBias(ByVal sIndicatorName As String, _
                                                 ByVal bSymbol As Boolean, _
                                                 ByVal sTradeScopeName As String) As Single()
        Dim afData1() As Single, afData2() As Single
        Dim abNewData As Boolean

        ' As in the probability helper, True becomes -1.0 and False becomes 0.0. NumParameters
        ' must not exceed 2.
        Dim afParams() As Single = {CInt(bSymbol), 0}
        Dim nParam As Integer

        Dim bWarmup As Boolean
        Dim sIndTypeName As String
        Dim indiBase As CIndicatorBase
        abNewData = True
        If mcolIndicators.Contains(sIndicatorName) Then
            sIndTypeName = CType(mcolIndicators(sIndicatorName), String)
            indiBase = CType(gdelCreatePlottable(sIndTypeName), CIndicatorBase)
            'Set the parameters to match argument values
            For nParam = 0 To indiBase.NumParameters - 1
                indiBase.ParameterValue(nParam) = afParams(nParam)
            Next
            ' Assigned after the loop so it follows the numeric write of 0 to index 1.
            indiBase.ParameterValueString(1) = sTradeScopeName
            If indiBase.GetEntryFilterData(SymbolData, New CIndicatorLib, afData1, afData2, bWarmup) Then
                CleanData(afData1)
                Return afData1
            End If
        End If
        _SetVBAFailure(True)
        ReDim afData1(SymbolData.NumRec - 1)
        Return afData1
    End Function
#End Region

#Region " MVX-15 Indicator "
    ''' <summary>
    ''' Forwards one sensitivity value as a Single to PluginData under the MVX-15 display name.
    ''' </summary>
    <CProperty("MVX15", "VTMVX15110.CMVX15Indicator", "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    <COTLanguageFunctions()> _
	Public Function MVX15(ByVal fSensitivity As Single) As Single()
		Dim sExceptionMessage As String = String.Empty
		Try
			Return PluginData("MVX-15 Indicator", True, fSensitivity)
		Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
			_SetVBAFailure(True)
			Return New Single(SymbolData.NumRec - 1) {}
		End Try
	End Function
#End Region

#Region " Ultimate Indicator Suite 110 "
    ''' <summary>
    ''' Tagged Longs while passing True to PluginData, and forwards the range and EMA period counts
    ''' in that order.
    ''' </summary>
    <CProperty("DStoch", "VTUltimateIndicatorSuite110.CIndicatorDoubleStochastic", "Plugins", "", "", "", CProperty.enuLongsShorts.Longs)> _
    <COTLanguageFunctions()> _
    Public Function DStoch(ByVal nRangePeriods As Integer, ByVal nEMAPeriods As Integer) As Single()
        Dim sExceptionMessage As String = String.Empty
        Try
            Return PluginData("Double Stochastic", True, nRangePeriods, nEMAPeriods)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sExceptionMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionMessage)
            _SetVBAFailure(True)
            Return New Single(SymbolData.NumRec - 1) {}
        End Try
    End Function
#End Region

#Region " Events "
#End Region
End Module

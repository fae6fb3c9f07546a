' Exposes a set of price indicators as script-callable functions that return one Single per input
' bar, with every calculation delegated to the moIndicators object. Most indicators come in two
' overloads: a short form reads the current symbol's series from SymbolData and passes them to an
' array form, and the array form runs the moIndicators routine from index 0 over the whole input.
' The array forms share one outcome pattern. A false result from the routine sets the shared
' failure flag through _SetVBAFailure and returns a zero-filled array of the input length. A
' result that CleanData rejects also sets the flag but is still returned. Exceptions accepted by
' FilterNativeException are logged with their native stack, and the function then returns Nothing.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports System.Runtime.InteropServices
Imports VelnoMex


Partial Public Module _modIndicators

    '*****************************************************************************************************************
    '* LinearRegressionSlope
    '*****************************************************************************************************************
    <Editor.CProperty("LNREG_SLOPE", "VTIndi110.CLinearRegressionSlope", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    <Editor.COTLanguageFunctions()> _
    Public Function LinearRegressionSlope(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Const sPROC As String = "LinearRegressionSlope"

        ' sNativeStack starts empty and is passed to FilterNativeException in the Catch filter;
        ' whatever it holds afterwards is appended to the logged trace under the NATIVE EXCEPTION
        ' heading.
        Dim sNativeStack As String = String.Empty
        Dim afInputs() As Single
        Dim afValues() As Single
        Dim nStart As Integer

        Try

            ' The calculation always begins at the first bar, and afData.Length is passed as the
            ' count. For 500 bars, that covers indices 0 to 499.
            nStart = 0

            ' afValues is declared with no size, so on success its contents come only from this
            ' call. afInputs is passed along with it, but only afValues is returned to the caller.
            If (moIndicators.indLinearRegressionSlope(nStart, afData.Length, nPeriods, afData, afValues, afInputs)) Then
                ' A call that reports success can still be rejected by CleanData. In that case the
                ' failure flag is raised, but the array is returned unchanged, so a caller can
                ' receive values and a raised flag together.
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                ' The failure flag is raised before the fallback array is built, so the flag is
                ' set even though the caller still gets an array of the right length.
                _SetVBAFailure(True)
                ' ReDim on a Single array fills it with zeros, so a failed call still yields one
                ' element per input bar. For example, 300 bars give afValues(0 To 299), all 0.
                ' Empty input gives ReDim afValues(-1), which is an empty array.
                ReDim afValues(afData.Length - 1)
            End If

            ' The result is assigned as the last step, so if anything above throws, the function
            ' keeps its default value of Nothing.
            LinearRegressionSlope = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers still
            ' describes the faulting context. This block runs only when FilterNativeException
            ' returns True; otherwise the exception propagates to the caller. Err.Number and
            ' Err.Description refer to the same exception, because VB fills Err on entry to a
            ' Catch block. The final False argument is passed to LogError unchanged.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*****************************************************************************************************************
    '* LinearRegressionSlopeHistogram
    '*****************************************************************************************************************
    <Editor.CProperty("LNREG_HIST", "VTIndi110.CLinearRegressionSlopeHist", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    <Editor.COTLanguageFunctions()> _
    Public Function LinearRegressionSlopeHistogram(ByVal nPeriods As Integer, ByVal nMAPeriods1 As Integer, ByVal nMAPeriods2 As Integer) As Single()

        Const sPROC As String = "LinearRegressionSlopeHistogram"

        Dim sNativeStack As String = String.Empty

        Try

            ' The short form computes on the symbol's closing prices. If the array overload logs
            ' an exception and returns Nothing, this wrapper returns Nothing as well and does not
            ' log a second time.
            LinearRegressionSlopeHistogram = LinearRegressionSlopeHistogram(SymbolData.ArrClose, nPeriods, nMAPeriods1, nMAPeriods2)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("LNREG_HIST", "VTIndi110.CLinearRegressionSlopeHist", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function LinearRegressionSlopeHistogram(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal nMAPeriods1 As Integer, ByVal nMAPeriods2 As Integer) As Single()

        Const sPROC As String = "LinearRegressionSlopeHistogram"

        Dim sNativeStack As String = String.Empty
        Dim nStart As Integer
        Dim afValues() As Single

        Try

            ' The array overload starts at bar 0 like the others, so the result is aligned index
            ' for index with afData.
            nStart = 0

            ' The argument order differs from LinearRegressionSlope: the data array comes before
            ' the three period counts, and only afValues comes back.
            If (moIndicators.indLinearRegressionSlopeHistogram(nStart, afData.Length, afData, nPeriods, nMAPeriods1, nMAPeriods2, afValues)) Then
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' The fallback length comes from afData, so the zero-filled result still lines up
                ' bar for bar with the input series.
                ReDim afValues(afData.Length - 1)
            End If

            LinearRegressionSlopeHistogram = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*****************************************************************************************************************
    '* LowestLow
    '*****************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("LLV", "VTIndi110.CLowestLow", "Indicator", "", "", "L", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function LowestLow(ByVal nPeriods As Integer) As Single()

        Const sPROC As String = "LowestLow"

        Dim sNativeStack As String = String.Empty

        Try

            ' The short form scans the symbol's lows, while the array overload scans whichever
            ' series it is given.
            LowestLow = LowestLow(SymbolData.ArrLow, nPeriods)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.CProperty("LLV", "VTIndi110.CLowestLow", "Indicator", "", "", "L", Editor.CProperty.enuLongsShorts.Shorts)> _
    <Editor.COTLanguageFunctions()> _
    Public Function LowestLow(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Const sPROC As String = "LowestLow"

        Dim sNativeStack As String = String.Empty
        Dim nStart As Integer
        Dim afValues() As Single

        Try

            nStart = 0

            ' A single input series and one period count produce the output series of the same bar
            ' count.
            If (moIndicators.indLowestLow(nStart, afData.Length, afData, nPeriods, afValues)) Then
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' On failure, a 120-bar input returns 120 zeros rather than Nothing, so callers
                ' that index by bar do not go out of range.
                ReDim afValues(afData.Length - 1)
            End If

            LowestLow = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*****************************************************************************************************************
    '* MACD
    '*****************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MACD", "VTIndi110.CMACD", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MovingAverageConvergenceDivergence(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Const sPROC As String = "MovingAverageConvergenceDivergence"

        Dim sNativeStack As String = String.Empty

        Try

            ' Both MACD period counts are forwarded unchanged, in the same order, with the
            ' symbol's closing prices as the data.
            MovingAverageConvergenceDivergence = MovingAverageConvergenceDivergence(SymbolData.ArrClose, nPeriods1, nPeriods2)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.CProperty("MACD", "VTIndi110.CMACD", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergence(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Const sPROC As String = "MovingAverageConvergenceDivergence"

        Dim sNativeStack As String = String.Empty
        Dim nStart As Integer
        Dim afValues() As Single

        Try

            nStart = 0

            ' The whole MACD calculation is handled by this one call. Its two period counts are
            ' passed in the order the caller gave them.
            If (moIndicators.indMACD(nStart, afData.Length, afData, nPeriods1, nPeriods2, afValues)) Then
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' The zero fallback has the same length as afData, matching what a successful run
                ' returns for that input.
                ReDim afValues(afData.Length - 1)
            End If

            MovingAverageConvergenceDivergence = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*****************************************************************************************************************
    '* MACD - Trigger
    '*****************************************************************************************************************
    <Editor.CProperty("MACD_Trigger", "", "Indicator", "12,26,9", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergenceTrigger(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByVal nPeriods3 As Integer) As Single()

        Const sPROC As String = "MovingAverageConvergenceDivergenceTrigger"

        Dim sNativeStack As String = String.Empty

        Try

            ' The short form forwards all three period counts with the symbol's closing prices to
            ' the array overload below.
            MovingAverageConvergenceDivergenceTrigger = MovingAverageConvergenceDivergenceTrigger(SymbolData.ArrClose, nPeriods1, nPeriods2, nPeriods3)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.CProperty("MACD_Trigger", "", "Indicator", "12,26,9", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergenceTrigger(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByVal nPeriods3 As Integer) As Single()

        Dim afMACD() As Single
        Dim afValues() As Single
        Dim nStart As Integer

        Const sPROC As String = "MovingAverageConvergenceDivergenceTrigger"

        Dim sNativeStack As String = String.Empty

        Try

            nStart = 0

            ' The two steps are chained with AndAlso, so if indMACD fails, indExpMovAvg never runs
            ' and the failure branch is taken. The second step averages the MACD series from index
            ' 0 over afMACD.Length using nPeriods3, and its output is returned rather than the
            ' MACD line itself. With the attribute default 12,26,9, nPeriods1 is 12, nPeriods2 is
            ' 26 and nPeriods3 is 9.
            If (moIndicators.indMACD(nStart, afData.Length, afData, nPeriods1, nPeriods2, afMACD) AndAlso _
                moIndicators.indExpMovAvg(0, afMACD.Length, afMACD, nPeriods3, afValues)) Then
                ' Only the output of the second step is checked by CleanData, because afMACD is an
                ' intermediate result that is never returned.
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' The fallback is sized from afData, not afMACD, because afMACD may still be
                ' Nothing when the first step fails, and reading its Length would throw.
                ReDim afValues(afData.Length - 1)
            End If

            MovingAverageConvergenceDivergenceTrigger = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    '*****************************************************************************************************************
    '* MovingAverageCrossOverCount
    '*****************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MA_XOCOUNT", "", "Indicator", "14,100", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MACrossOverCount(ByVal nPeriods As Integer, ByVal nLookBack As Integer) As Single()

        Const sPROC As String = "MACrossOverCount"

        Dim sNativeStack As String = String.Empty

        Try

            ' This calls MAXoverCount directly on closing prices rather than going through the
            ' MACrossOverCount array overload; both routes reach the same calculation.
            MACrossOverCount = MAXoverCount(SymbolData.ArrClose, nPeriods, nLookBack)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MA_XOCOUNT", "", "Indicator", "14,100", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MACrossOverCount(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal nLookBack As Integer) As Single()
        Const sPROC As String = "MACrossOverCount"

        Dim sNativeStack As String = String.Empty

        Try
            ' This is a pass-through to MAXoverCount. If that function logs an exception and
            ' returns Nothing, the Nothing passes straight back to the caller.
            MACrossOverCount = MAXoverCount(afData, nPeriods, nLookBack)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    '*************************************************************************************************************
    <Editor.CProperty("MA_XOCOUNT", "", "Indicator", "14,100", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MAXoverCount(ByVal nPeriods As Integer, ByVal nLookBack As Integer) As Single()

        Const sPROC As String = "MAXoverCount"

        Dim sNativeStack As String = String.Empty

        Try
            ' The attribute default 14,100 matches nPeriods and nLookBack in that order. The short
            ' form supplies the symbol's closing prices as the data.
            MAXoverCount = MAXoverCount(SymbolData.ArrClose, nPeriods, nLookBack)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    '*************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MA_XOCOUNT", "", "Indicator", "14,100", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MAXoverCount(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal nLookBack As Integer) As Single()

        Const sPROC As String = "MAXoverCount"

        Dim sNativeStack As String = String.Empty
        Dim nStart As Integer
        Dim afValues() As Single

        Try

            nStart = 0

            ' Both the period count and the look-back count go straight to the routine, which runs
            ' over every bar from index 0.
            If (moIndicators.indMACrossOverCount(nStart, afData.Length, afData, nPeriods, nLookBack, afValues)) Then
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' The fallback is sized from afData, so it has the same length no matter which of
                ' the four entry points led here.
                ReDim afValues(afData.Length - 1)
            End If

            MAXoverCount = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function


    '*****************************************************************************************************************
    '* MACD_Histogram
    '*****************************************************************************************************************
    <Editor.CProperty("MACD_HIST", "VTIndi110.CMACDHistogram", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergenceHistogram(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByVal nPeriods3 As Integer) As Single()

        Const sPROC As String = "MovingAverageConvergenceDivergenceHistogram"

        Dim sNativeStack As String = String.Empty

        Try

            ' The three MACD-related period counts are forwarded unchanged together with the
            ' symbol's closing prices.
            MovingAverageConvergenceDivergenceHistogram = MovingAverageConvergenceDivergenceHistogram(SymbolData.ArrClose, nPeriods1, nPeriods2, nPeriods3)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.CProperty("MACD_HIST", "VTIndi110.CMACDHistogram", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MovingAverageConvergenceDivergenceHistogram(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer, ByVal nPeriods3 As Integer) As Single()

        Const sPROC As String = "MovingAverageConvergenceDivergenceHistogram"

        Dim sNativeStack As String = String.Empty
        Dim nStart As Integer
        Dim afValues() As Single

        Try

            nStart = 0

            ' The histogram is produced by a single call taking all three period counts, unlike
            ' the trigger, which is built here from two separate calls.
            If (moIndicators.indMACDHistogram(nStart, afData.Length, afData, nPeriods1, nPeriods2, nPeriods3, afValues)) Then
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' On failure, the caller gets zeros for every bar of afData.
                ReDim afValues(afData.Length - 1)
            End If

            MovingAverageConvergenceDivergenceHistogram = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*****************************************************************************************************************
    '* MAFI
    '*****************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MAFI", "VTIndi110.CMarketFacilitationIndex", "Indicator", "", "", "H,L,V", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MarketFacilitationIndex() As Single()

        Const sPROC As String = "MarketFacilitationIndex"

        Dim sNativeStack As String = String.Empty

        Try

            ' Three series from the symbol are passed: highs, lows and volume, in the order the
            ' array overload expects.
            MarketFacilitationIndex = MarketFacilitationIndex(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrVolume)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MAFI", "VTIndi110.CMarketFacilitationIndex", "Indicator", "", "", "H,L,V", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MarketFacilitationIndex(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afVolume() As Single) As Single()

        Const sPROC As String = "MarketFacilitationIndex"

        Dim sNativeStack As String = String.Empty
        Dim nStart As Integer
        Dim afValues() As Single

        Try

            nStart = 0

            ' The bar count is taken from afHigh.Length alone. afLow and afVolume are passed
            ' without any length check here, so they need to line up bar for bar with afHigh.
            If (moIndicators.indMarketFacilitationIndex(nStart, afHigh.Length, afHigh, afLow, afVolume, afValues)) Then
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' The fallback is sized from afHigh as well, so its length can differ from afLow
                ' or afVolume if the inputs are mismatched.
                ReDim afValues(afHigh.Length - 1)
            End If

            MarketFacilitationIndex = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*****************************************************************************************************************
    '* MassIndex
    '*****************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MASSI", "VTIndi110.CMassIndex", "Indicator", "", "", "H,L", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MassIndex(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Const sPROC As String = "MassIndex"

        Dim sNativeStack As String = String.Empty

        Try

            ' Highs and lows from the symbol are forwarded along with the two period counts, in
            ' the order given.
            MassIndex = MassIndex(SymbolData.ArrHigh, SymbolData.ArrLow, nPeriods1, nPeriods2)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MASSI", "VTIndi110.CMassIndex", "Indicator", "", "", "H,L", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MassIndex(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Const sPROC As String = "MassIndex"

        Dim sNativeStack As String = String.Empty
        Dim nStart As Integer
        Dim afValues() As Single

        Try

            nStart = 0

            ' As with the other two-series indicators, the count passed is afHigh.Length, and
            ' afLow is assumed to cover the same bars.
            If (moIndicators.indMassIndex(nStart, afHigh.Length, afHigh, afLow, nPeriods1, nPeriods2, afValues)) Then
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' Zeros sized to afHigh are returned when the routine reports failure, for example
                ' a 50-bar high series yields 50 zeros.
                ReDim afValues(afHigh.Length - 1)
            End If

            MassIndex = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*****************************************************************************************************************
    '* Median Price
    '*****************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MP", "VTIndi110.CMedianPrice", "Indicator", "", "", "H,L", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MedianPrice() As Single()

        Const sPROC As String = "MedianPrice"

        Dim sNativeStack As String = String.Empty

        Try

            ' This takes no parameters: the result depends only on the symbol's current highs and
            ' lows.
            MedianPrice = MedianPrice(SymbolData.ArrHigh, SymbolData.ArrLow)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MP", "VTIndi110.CMedianPrice", "Indicator", "", "", "H,L", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function MedianPrice(ByVal afHigh() As Single, ByVal afLow() As Single) As Single()

        Const sPROC As String = "MedianPrice"

        Dim sNativeStack As String = String.Empty
        Dim nStart As Integer
        Dim afValues() As Single

        Try

            nStart = 0

            ' There is no period argument, so each output value can come only from the high and
            ' low inputs the routine receives. The count is still taken from afHigh.Length.
            If (moIndicators.indMedianPrice(nStart, afHigh.Length, afHigh, afLow, afValues)) Then
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' On failure, the array is sized from afHigh, consistent with the count passed to
                ' the routine above.
                ReDim afValues(afHigh.Length - 1)
            End If

            MedianPrice = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*****************************************************************************************************************
    '* Momentum
    '*****************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MOM", "VTIndi110.CMomentum", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function Momentum(ByVal nPeriods As Integer) As Single()

        Const sPROC As String = "Momentum"

        Dim sNativeStack As String = String.Empty

        Try

            ' The short form computes momentum on the symbol's closing prices with the given
            ' period count.
            Momentum = Momentum(SymbolData.ArrClose, nPeriods)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*************************************************************************************************************
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("MOM", "VTIndi110.CMomentum", "Indicator", "", "", "C", Editor.CProperty.enuLongsShorts.Shorts)> _
    Public Function Momentum(ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()

        Const sPROC As String = "Momentum"

        Dim sNativeStack As String = String.Empty
        Dim nStart As Integer
        Dim afValues() As Single

        Try

            nStart = 0

            ' The count passed is the length of afClose, so with 200 closes the routine covers
            ' indices 0 to 199.
            If (moIndicators.indMomentum(nStart, afClose.Length, afClose, nPeriods, afValues)) Then
                If (Not VTIndi110.CIndicatorLib.CleanData(afValues)) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' A failed call returns zeros for every close, keeping the array the same length
                ' as afClose.
                ReDim afValues(afClose.Length - 1)
            End If

            Momentum = afValues

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' As in every array overload here, an exception caught after the routine call leaves
            ' the result unassigned, so Momentum returns Nothing rather than a zero-filled array.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function


End Module

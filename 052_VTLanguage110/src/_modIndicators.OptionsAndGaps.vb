' Exposes plugin-computed indicator series as script-callable functions, each returning a Single
' array. Every function follows the same path: it copies its arguments, in declared order, into a
' Single array, then hands PluginData a fixed indicator name, a Boolean flag and that array, and
' returns PluginData's result. Integer arguments are widened to Single along the way, so
' PluginData only ever sees position and value, never the argument names. An exception is caught
' only when modOTError.FilterNativeException accepts it. In that case it is logged together with
' any native detail the filter gathered, and the function returns Nothing; any other exception
' passes through to the caller. No module-level state is kept here, so the functions can be called
' in any order.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modNewTypes
Imports VTIndicators110.VTIndicators
Imports ZenveLor
Partial Public Module _modIndicators

    ''' <summary>
    ''' Call Volume takes no settings, so a zero-length array is passed rather than Nothing, and
    ''' PluginData always receives a real array whose Length is 0. The two attributes carry a short
    ''' token and a dotted class name, and their order varies between functions without effect.
    ''' </summary>
    <Editor.CProperty("CALLV", "VTOptionSupportTwo110.CCallVolume", "Plugins", "", "Call Volume", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function CallVolume() As Single()
        ' Declared outside the Try because a variable declared inside a Try block is out of scope
        ' in its Catch. The filter and the handler both need it. Starting it empty keeps the
        ' concatenated log text well formed even if nothing is added.
        Dim sNativeInfo As String = String.Empty

        Try
            ' Assigning to the function name sets the return value. If PluginData throws, this
            ' assignment never happens and the result stays at its default of Nothing.
            CallVolume = PluginData("Call Volume", True, New Single() {})
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' The When filter runs before the stack unwinds, while the exception is still being
            ' dispatched, which is why Marshal.GetExceptionPointers is called there rather than
            ' here. If the filter returns False, this handler is skipped and the exception
            ' propagates. Inside a Catch, VB sets Err from the caught exception, so Err.Number and
            ' Err.Description describe ex. The native text is appended after a blank line under
            ' its own heading.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Same shape as CallVolume; only the indicator name sent to PluginData differs.
    ''' </summary>
    <Editor.CProperty("PUTV", "VTOptionSupportTwo110.CPutVolume", "Plugins", "", "Put Volume", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function PutVolume() As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            PutVolume = PluginData("Put Volume", True, New Single() {})
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Parameterless request like the volume functions, keyed by the open-interest name with the
    ''' flag True.
    ''' </summary>
    <Editor.CProperty("CALLOI", "VTOptionSupportTwo110.CCallOI", "Plugins", "", "Call Open Interest", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function CallOpenInterest() As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            CallOpenInterest = PluginData("Call Open Interest", True, New Single() {})
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Same as CallOpenInterest but keyed by the put-side name.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("PUTOI", "VTOptionSupportTwo110.CPutOI", "Plugins", "", "Put Open Interest", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function PutOpenInterest() As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            PutOpenInterest = PluginData("Put Open Interest", True, New Single() {})
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Parameterless ratio request; any ratio arithmetic happens inside PluginData, not here.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("PCRATIO", "VTOptionSupportTwo110.CPutCallRatio", "Plugins", "", "Put Call Ratio", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function PutCallRatio() As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            PutCallRatio = PluginData("Put Call Ratio", True, New Single() {})
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Sends the two period bounds in order, minimum in slot 0 and maximum in slot 1. For example,
    ''' AADX(8, 40) sends {8.0, 40.0}. PluginData receives only positions, so swapped arguments are
    ''' not detected here.
    ''' </summary>
    <Editor.CProperty("AADX", "VTAdvancedCycleTrader110.CAdaptADX", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function AADX(ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            ' VB array declarations give the upper bound, so fParams(1) has two elements,
            ' fParams(2) three and fParams(0) one.
            Dim fParams(1) As Single

            ' Integer to Single is a widening conversion, but Single holds only 24 bits of
            ' mantissa. A value such as 16,777,217 arrives as 16,777,216.
            fParams(0) = nMinPeriods
            fParams(1) = nMaxPeriods
            AADX = PluginData("Adaptive ADX", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' ABOL_Upper and ABOL_Lower send the same indicator name and an identical three-slot array.
    ''' The Boolean passed to PluginData, True here and False in ABOL_Lower, is the only difference
    ''' between the two requests, so any difference in their results comes from that flag.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("ABOL_Upper", "VTAdvancedCycleTrader110.CAdaptBollingerBands", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function ABOL_Upper(ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer, ByVal fDeviation As Single) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(2) As Single

            fParams(0) = nMinPeriods
            fParams(1) = nMaxPeriods
            ' fDeviation is already a Single and is stored unchanged, after the two period bounds.
            ' ABOL_Upper(10, 30, 2.5) sends {10.0, 30.0, 2.5}.
            fParams(2) = fDeviation
            ABOL_Upper = PluginData("Adaptive Bollinger Bands", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Mirror of ABOL_Upper with the flag False. Keep the slot order identical in both functions,
    ''' or the two bands will be computed from different settings.
    ''' </summary>
    <Editor.CProperty("ABOL_Lower", "VTAdvancedCycleTrader110.CAdaptBollingerBands", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function ABOL_Lower(ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer, ByVal fDeviation As Single) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(2) As Single

            fParams(0) = nMinPeriods
            fParams(1) = nMaxPeriods
            fParams(2) = fDeviation
            ABOL_Lower = PluginData("Adaptive Bollinger Bands", False, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Same two-slot layout as AADX; only the indicator name differs.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("ACCI", "VTAdvancedCycleTrader110.CAdaptCCI", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function ACCI(ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(1) As Single

            fParams(0) = nMinPeriods
            fParams(1) = nMaxPeriods
            ACCI = PluginData("Adaptive CCI", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Same two-slot layout as AADX and ACCI, keyed by the RSI name.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("ARSI", "VTAdvancedCycleTrader110.CAdaptRelStrengthIndex", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function ARSI(ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(1) As Single

            fParams(0) = nMinPeriods
            fParams(1) = nMaxPeriods
            ARSI = PluginData("Adaptive RSI", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Four slots mix types: Integers in slots 0, 1 and 3, and the Single trend level in slot 2.
    ''' MMI(10, 50, 0.5, 3) sends {10.0, 50.0, 0.5, 3.0}. The smoothing count travels as a Single
    ''' like the rest.
    ''' </summary>
    <Editor.CProperty("MMI", "VTAdvancedCycleTrader110.CMarketMode", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MMI(ByVal nMinPeriods As Integer, ByVal nMaxPeriods As Integer, ByVal fTrendLevel As Single, ByVal nSmoothing As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(3) As Single

            fParams(0) = nMinPeriods
            fParams(1) = nMaxPeriods
            fParams(2) = fTrendLevel
            fParams(3) = nSmoothing
            MMI = PluginData("Market Mode", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' The period count goes in slot 0 and the maximum cycle count in slot 1; neither is
    ''' range-checked before the call.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("SPECTRUM", "VTAdvancedCycleTrader110.CSpectrumIndicator", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function SPECTRUM(ByVal nPeriods As Integer, ByVal nMaxCycles As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(1) As Single

            fParams(0) = nPeriods
            fParams(1) = nMaxCycles
            SPECTRUM = PluginData("Spectrum", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Single-argument request; the one-element array holds just the period count.
    ''' </summary>
    <Editor.CProperty("MFLO", "VTTopGunTraining110.CMFLO", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function MFLO(ByVal nPeriods As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(0) As Single

            fParams(0) = nPeriods
            MFLO = PluginData("MFLO", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Two-argument SRBreak; this overload and the one below share the same attribute token. VB
    ''' picks between them by argument count.
    ''' </summary>
    <Editor.CProperty("SRBreak", "VTOTUPatterns101110.COTUSRBreak", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function SRBreak(ByVal nPeriods As Integer, ByVal fDivisor As Single) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(1) As Single

            fParams(0) = nPeriods
            fParams(1) = fDivisor
            ' The divisor is passed through unchanged. A zero here is not rejected at this level.
            SRBreak = PluginData("SRBreak", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' One-argument overload that supplies a fixed divisor. SRBreak(20) and SRBreak(20, 4) build
    ''' the same request, {20.0, 4.0}.
    ''' </summary>
    <Editor.CProperty("SRBreak", "VTOTUPatterns101110.COTUSRBreak", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function SRBreak(ByVal nPeriods As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(1) As Single

            fParams(0) = nPeriods
            ' The literal 4 fills the divisor slot, so this overload sends the same two-slot
            ' layout PluginData gets from the two-argument form.
            fParams(1) = 4
            SRBreak = PluginData("SRBreak", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Parameterless gap request, but with the flag False, unlike the option-volume functions
    ''' above.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("GAP_DIST", "VTGapTrader110.CIndicatorGapDistance", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function GapDistance() As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            GapDistance = PluginData("Gap Distance", False, New Single() {})
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Same shape as GapDistance, keyed by the gap-size name and also using False.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("GAP_SIZE", "VTGapTrader110.CIndicatorGapSize", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function GapSize() As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            GapSize = PluginData("Gap Size", False, New Single() {})
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' One Single slot carrying the percentage as given. Whatever scale the caller uses, a fraction
    ''' or a whole-number percent, reaches PluginData unchanged.
    ''' </summary>
    <Editor.CProperty("GAP_FL", "VTGapTrader110.CIndicatorGapFillLevel", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    <Editor.COTLanguageFunctions()> _
    Public Function GapFillLevel(ByVal fPartialPercentage As Single) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(0) As Single

            fParams(0) = fPartialPercentage
            GapFillLevel = PluginData("Gap Fill Level", False, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Hour and minute travel as separate slots. GapOpenRangeLower(9, 30) sends {9.0, 30.0}. No
    ''' validation happens here, so values such as 25 or 75 reach PluginData as they are.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("GAP_RNG_DOWN", "VTGapTrader110.CIndicatorOpenRangeLower", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function GapOpenRangeLower(ByVal nAfterHour As Integer, ByVal nAfterMin As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(1) As Single

            fParams(0) = nAfterHour
            fParams(1) = nAfterMin
            GapOpenRangeLower = PluginData("Open Range Lower", False, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Same layout and False flag as GapOpenRangeLower; only the indicator name differs.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("GAP_RNG_UP", "VTGapTrader110.CIndicatorOpenRangeUpper", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function GapOpenRangeUpper(ByVal nAfterHour As Integer, ByVal nAfterMin As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(1) As Single

            fParams(0) = nAfterHour
            fParams(1) = nAfterMin
            GapOpenRangeUpper = PluginData("Open Range Upper", False, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' The center, lower and upper functions all send the name "Intrinsic Trend Line" with a
    ''' three-slot array. Center and upper both pass True, so what separates those two requests is
    ''' the value in slot 1.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("IT_CENTER", "VTIntrinsicTrend110.CIntrinsicTrendIndLine", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function IntrinsicTrend(ByVal fMajorPivotSense As Single, ByVal fBandwidth As Single) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(2) As Single

            ' The pivot sensitivity always sits in slot 0 for every intrinsic-trend request in
            ' this module, including the length and smoothness ones below.
            fParams(0) = fMajorPivotSense
            fParams(1) = 0.0
            fParams(2) = 0.0
            IntrinsicTrend = PluginData("Intrinsic Trend Line", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Slot 1 carries fBandwidth and the flag is False, which sets this request apart from
    ''' IntrinsicTrendUpper. Its attribute uses eLong1, where most functions here use eShort2.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("IT_LOWER", "VTIntrinsicTrend110.CIntrinsicTrendIndLine", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eLong1)> _
    Public Function IntrinsicTrendLower(ByVal fMajorPivotSense As Single, ByVal fBandwidth As Single) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(2) As Single

            fParams(0) = fMajorPivotSense
            fParams(1) = fBandwidth
            ' Slot 2 stays 0.0 in all three line requests, keeping the array at the three elements
            ' the shared indicator name is always given.
            fParams(2) = 0.0
            IntrinsicTrendLower = PluginData("Intrinsic Trend Line", False, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Identical array to IntrinsicTrendLower but with the flag True, and its attribute uses
    ''' eLong0. With 1.5 and 0.2 it sends {1.5, 0.2, 0.0}.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("IT_UPPER", "VTIntrinsicTrend110.CIntrinsicTrendIndLine", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eLong0)> _
    Public Function IntrinsicTrendUpper(ByVal fMajorPivotSense As Single, ByVal fBandwidth As Single) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(2) As Single

            fParams(0) = fMajorPivotSense
            fParams(1) = fBandwidth
            fParams(2) = 0.0
            IntrinsicTrendUpper = PluginData("Intrinsic Trend Line", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' A separate indicator name with a one-slot array, carrying only the pivot sensitivity.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("IT_LENGTH", "VTIntrinsicTrend110.CIntrinsicTrendIndLength", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function IntrinsicTrendLength(ByVal fMajorPivotSense As Single) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(0) As Single

            fParams(0) = fMajorPivotSense
            IntrinsicTrendLength = PluginData("Intrinsic Trend Length", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Same one-slot layout as IntrinsicTrendLength, keyed by the smoothness name and using the
    ''' flag True.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("IT_SMOOTH", "VTIntrinsicTrend110.CIntrinsicTrendIndSmoothness", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.eShort2)> _
    Public Function IntrinsicTrendSmooth(ByVal fMajorPivotSense As Single) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim fParams(0) As Single

            fParams(0) = fMajorPivotSense
            IntrinsicTrendSmooth = PluginData("Intrinsic Trend Smoothness", True, fParams)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

End Module

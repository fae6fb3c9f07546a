' Exposes plugin-backed indicators to the scripting language as functions that each return a
' Single array. Every function packs its arguments into a Single array in a fixed positional
' order, sometimes padded with constants. It passes that array, a plugin name string and a Boolean
' flag to PluginData, and returns PluginData's result unchanged. Shorter overloads send fixed
' defaults in the slots their longer counterparts take from the caller, so both overloads send
' arrays of the same length. Each call runs inside a Try whose filter collects native exception
' details; a caught exception is logged, and the function then returns Nothing.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError
Imports VTLanguage110.modCOT
Imports System.Runtime.InteropServices.Marshal
Imports System.Math
Imports ZenveLor
Imports Editor

Partial Public Module _modIndicators

#Region " Almost Shortcuts "

    ''' <summary>
    ''' Sends the ten confluence settings to the "Value Line Confluence" plugin with the flag False.
    ''' The two enum arguments, nUnit and nBoundary, travel as their numeric values converted to
    ''' Single.
    ''' </summary>
    <COTLanguageFunctions(),
    CProperty("VL_Conf_Lower", _
              "VTMoneyZoneThree110.CValueLineConfluence", _
              "Plugins", "", "Value Line Confluence", "", CProperty.enuLongsShorts.Short)> _
    Public Function ValueLine_Conf_Lower(ByVal fSize As Single, ByVal nUnit As ZenveLor.enuMoneyZoneUnit, ByVal nLookbackEOD As Integer, ByVal nLookbackRT As Integer, ByVal nBoundary As ZenveLor.enuMoneyZoneBoundaries, ByVal nATRPeriods As Integer, ByVal nConfluenceLookback As Integer, ByVal fConfluenceBuffer As Single, _
                                ByVal nMinConfluence As Integer, ByVal nLevelDuration As Integer) As Single()

        ' Declared before the Try so the same variable is in scope for both the When filter and
        ' the handler that logs it.
        Dim strNativeStack As String = String.Empty

        ' The When filter runs before the stack unwinds, which is why GetExceptionPointers is
        ' called there: the exception record is still current at that point. Only exceptions for
        ' which FilterNativeException returns True are caught here; any others propagate to the
        ' caller untouched.
        Try

            ' Position is the only key in this array, so slot order must be kept exactly: size,
            ' unit, EOD lookback, RT lookback, boundary, ATR periods, confluence lookback, buffer,
            ' minimum confluence, level duration. Integers above 16,777,216 lose exactness as
            ' Single; for example, 16,777,217 is stored as 16,777,216.
            Return PluginData("Value Line Confluence", False, New Single() {fSize, _
                                                                            nUnit, _
                                                                            nLookbackEOD, _
                                                                            nLookbackRT, _
                                                                            nBoundary, _
                                                                            nATRPeriods, _
                                                                            nConfluenceLookback, _
                                                                            fConfluenceBuffer, _
                                                                            nMinConfluence, _
                                                                            nLevelDuration})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            ' The logged detail is the managed stack trace, one blank line, a header line, then
            ' the native stack text. After logging, control reaches End Function with no Return,
            ' so the caller gets Nothing rather than an array.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same ten-slot layout as ValueLine_Conf_Lower, sent to the "Volume at Price
    ''' Confluence" plugin with the flag True. VolumeAtPrice_Conf_Lower differs only by passing
    ''' False.
    ''' </summary>
    <CProperty("VAP_Conf_Upper", _
               "VTMoneyZoneThree110.CVolumeAtPriceConfluence", _
               "Plugins", "", "Volume At Price Confluence", "", CProperty.enuLongsShorts.Long), COTLanguageFunctions()> _
    Public Function VolumeAtPrice_Conf_Upper(ByVal fSize As Single, ByVal nUnit As ZenveLor.enuMoneyZoneUnit, ByVal nLookbackEOD As Integer, ByVal nLookbackRT As Integer, ByVal nBoundary As ZenveLor.enuMoneyZoneBoundaries, ByVal nATRPeriods As Integer, ByVal nConfluenceLookback As Integer, ByVal fConfluenceBuffer As Single, _
                                              ByVal nMinConfluence As Integer, ByVal nLevelDuration As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("Volume at Price Confluence", True, New Single() {fSize, _
                                                                                nUnit, _
                                                                                nLookbackEOD, _
                                                                                nLookbackRT, _
                                                                                nBoundary, _
                                                                                nATRPeriods, _
                                                                                nConfluenceLookback, _
                                                                                fConfluenceBuffer, _
                                                                                nMinConfluence, _
                                                                                nLevelDuration})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            ' Err.Number and Err.Description come from the Visual Basic Err object, which is set
            ' from the caught exception when a Catch block is entered.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Mirrors VolumeAtPrice_Conf_Upper with the flag False. Both send the same slot positions
    ''' under one plugin name, so a change to the order must be made in both.
    ''' </summary>
    <CProperty("VAP_Conf_Lower", _
              "VTMoneyZoneThree110.CVolumeAtPriceConfluence", _
              "Plugins", "", "Volume At Price Confluence", "", CProperty.enuLongsShorts.Short), COTLanguageFunctions()> _
    Public Function VolumeAtPrice_Conf_Lower(ByVal fSize As Single, ByVal nUnit As ZenveLor.enuMoneyZoneUnit, ByVal nLookbackEOD As Integer, ByVal nLookbackRT As Integer, ByVal nBoundary As ZenveLor.enuMoneyZoneBoundaries, ByVal nATRPeriods As Integer, ByVal nConfluenceLookback As Integer, ByVal fConfluenceBuffer As Single, _
                                              ByVal nMinConfluence As Integer, ByVal nLevelDuration As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("Volume at Price Confluence", False, New Single() {fSize, _
                                                                                 nUnit, _
                                                                                 nLookbackEOD, _
                                                                                 nLookbackRT, _
                                                                                 nBoundary, _
                                                                                 nATRPeriods, _
                                                                                 nConfluenceLookback, _
                                                                                 fConfluenceBuffer, _
                                                                                 nMinConfluence, _
                                                                                 nLevelDuration})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' This single-argument overload fixes the second slot at 1. VolumeWeightedAveragePrice(3)
    ''' therefore sends {3, 1}, exactly what VolumeWeightedAveragePrice(3, 1) sends.
    ''' </summary>
    <CProperty("VWAP", _
           "VTProfitBands110.CVWAPIndicator", _
           "Plugins", "", "VWAP Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VolumeWeightedAveragePrice(ByVal nBoundary As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP", True, New Single() {nBoundary, 1})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Passes both values through unchanged. Its CProperty first argument, "VWAP", is the same as
    ''' the one-argument overload's.
    ''' </summary>
    <CProperty("VWAP", _
           "VTProfitBands110.CVWAPIndicator", _
           "Plugins", "", "VWAP Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VolumeWeightedAveragePrice(ByVal nBoundary As Integer, ByVal nBoundaryPeriods As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP", True, New Single() {nBoundary, nBoundaryPeriods})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Sends a seven-slot array: boundary, boundary periods, method, periods, deviation factor, a
    ''' sixth value and a trailing 5. This short form sets boundary periods, deviation factor and
    ''' the sixth slot to 1. VWAPPivot(2, 0, 14) sends {2, 1, 0, 14, 1, 1, 5}, the same as
    ''' VWAPPivot(2, 1, 0, 14, 1).
    ''' </summary>
    <CProperty("VWAPPivot", _
            "VTProfitBands110.CVWAPPivotsIndicator", _
            "Plugins", "", "VWAP Pivots Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPPivot(ByVal nBoundary As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Pivots", True, New Single() {nBoundary, 1, nMethod, nPeriods, 1, 1, 5})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' The caller supplies the first five slots. Slots six and seven stay at 1 and 5, as in the
    ''' three-argument form.
    ''' </summary>
    <CProperty("VWAPPivot", _
            "VTProfitBands110.CVWAPPivotsIndicator", _
            "Plugins", "", "VWAP Pivots Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPPivot(ByVal nBoundary As Integer, ByVal nBoundaryPeriods As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer, ByVal fDeviationFactor As Single) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Pivots", True, New Single() {nBoundary, nBoundaryPeriods, nMethod, nPeriods, fDeviationFactor, 1, 5})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Matches VWAPPivot except that the sixth slot is 3. The pivot functions send the same plugin
    ''' name and flag and differ only in that slot (1, 3 or 2), so it is the value that tells them
    ''' apart.
    ''' </summary>
    <CProperty("VWAPHighPivot", _
            "VTProfitBands110.CVWAPPivotsIndicator", _
            "Plugins", "", "VWAP Pivots Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPHighPivot(ByVal nBoundary As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Pivots", True, New Single() {nBoundary, 1, nMethod, nPeriods, 1, 3, 5})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' With (2, 4, 0, 14, 1.5) as arguments, this sends {2, 4, 0, 14, 1.5, 3, 5}.
    ''' </summary>
    <CProperty("VWAPHighPivot", _
          "VTProfitBands110.CVWAPPivotsIndicator", _
          "Plugins", "", "VWAP Pivots Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPHighPivot(ByVal nBoundary As Integer, ByVal nBoundaryPeriods As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer, ByVal fDeviationFactor As Single) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Pivots", True, New Single() {nBoundary, nBoundaryPeriods, nMethod, nPeriods, fDeviationFactor, 3, 5})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Same layout as VWAPPivot, with 2 in the sixth slot and 1 in the boundary-period and
    ''' deviation-factor slots.
    ''' </summary>
    <CProperty("VWAPLowPivot", _
       "VTProfitBands110.CVWAPPivotsIndicator", _
       "Plugins", "", "VWAP Pivots Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPLowPivot(ByVal nBoundary As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Pivots", True, New Single() {nBoundary, 1, nMethod, nPeriods, 1, 2, 5})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Full form of VWAPLowPivot. The sixth slot stays 2 and the seventh stays 5.
    ''' </summary>
    <CProperty("VWAPLowPivot", _
            "VTProfitBands110.CVWAPPivotsIndicator", _
            "Plugins", "", "VWAP Pivots Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPLowPivot(ByVal nBoundary As Integer, ByVal nBoundaryPeriods As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer, ByVal fDeviationFactor As Single) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Pivots", True, New Single() {nBoundary, nBoundaryPeriods, nMethod, nPeriods, fDeviationFactor, 2, 5})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Six-slot layout for the "VWAP Bands" plugin: the five VWAP parameters followed by nBand,
    ''' with no trailing constants. This short form sends 1 for boundary periods and deviation
    ''' factor, with the flag True.
    ''' </summary>
    <CProperty("VWAPLowBand", _
              "VTProfitBands110.CVWAPBandsIndicator", _
              "Plugins", "", "VWAP Bands Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPLowBand(ByVal nBoundary As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer, ByVal nBand As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Bands", True, New Single() {nBoundary, 1, nMethod, nPeriods, 1, nBand})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Passes all six values through. Given the same arguments, it differs from VWAPHighBand only
    ''' in the flag, True here and False there.
    ''' </summary>
    <CProperty("VWAPLowBand", _
            "VTProfitBands110.CVWAPBandsIndicator", _
            "Plugins", "", "VWAP Bands Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPLowBand(ByVal nBoundary As Integer, ByVal nBoundaryPeriods As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer, ByVal fDeviationFactor As Single, ByVal nBand As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Bands", True, New Single() {nBoundary, nBoundaryPeriods, nMethod, nPeriods, fDeviationFactor, nBand})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Sends the same array as VWAPLowBand but with the flag False. VWAPHighBand(1, 0, 20, 2) sends
    ''' {1, 1, 0, 20, 1, 2}.
    ''' </summary>
    <CProperty("VWAPHighBand", _
           "VTProfitBands110.CVWAPBandsIndicator", _
           "Plugins", "", "VWAP Bands Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPHighBand(ByVal nBoundary As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer, ByVal nBand As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Bands", False, New Single() {nBoundary, 1, nMethod, nPeriods, 1, nBand})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Full form with the flag False. nBand stays in the last slot, as in every band overload.
    ''' </summary>
    <CProperty("VWAPHighBand", _
           "VTProfitBands110.CVWAPBandsIndicator", _
           "Plugins", "", "VWAP Bands Indicator", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function VWAPHighBand(ByVal nBoundary As Integer, ByVal nBoundaryPeriods As Integer, ByVal nMethod As Integer, ByVal nPeriods As Integer, ByVal fDeviationFactor As Single, ByVal nBand As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("VWAP Bands", False, New Single() {nBoundary, nBoundaryPeriods, nMethod, nPeriods, fDeviationFactor, nBand})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

#End Region

#Region " Hurst Bands "

    ''' <summary>
    ''' Sends five caller values plus a constant -1 in the sixth slot to the "Shifted Moving Average
    ''' Envelope" plugin. fShift and fOffset are already Single, while nPeriods, nInterpolationBars
    ''' and nType widen from Integer.
    ''' </summary>
    <CProperty("HSMA_Upper", _
           "VTHurstCycleTrader110.CShiftedMA", "Plugins", "", "", "", CProperty.enuLongsShorts.Long), COTLanguageFunctions()> _
    Public Function HurstShiftedMA_Upper(ByVal nPeriods As Integer, ByVal fShift As Single, ByVal fOffset As Single, ByVal nInterpolationBars As Integer, ByVal nType As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("Shifted Moving Average Envelope", True, New Single() {nPeriods, fShift, fOffset, nInterpolationBars, nType, -1})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Sends the same array as HurstShiftedMA_Upper, including the -1 in the last slot; only the
    ''' flag, False, differs.
    ''' </summary>
    <CProperty("HSMA_Lower", _
                      "VTHurstCycleTrader110.CShiftedMA", "Plugins", "", "", "", CProperty.enuLongsShorts.Short), COTLanguageFunctions()> _
    Public Function HurstShiftedMA_Lower(ByVal nPeriods As Integer, ByVal fShift As Single, ByVal fOffset As Single, ByVal nInterpolationBars As Integer, ByVal nType As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("Shifted Moving Average Envelope", False, New Single() {nPeriods, fShift, fOffset, nInterpolationBars, nType, -1})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

#End Region

#Region " Adaptive Trader "

    ''' <summary>
    ''' Takes no settings, so it passes Nothing as the parameter argument instead of an array.
    ''' </summary>
    <COTLanguageFunctions(), _
    CProperty("MTI", _
              "VTARMSupport110.CMarketIndicator", _
              "Plugins", "", "", "", CProperty.enuLongsShorts.Both)> _
    Public Function MarketTimingIndicator() As Single()
        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("Market Timing Indicator", True, Nothing)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Sends five values in the order sensitivity, ATR periods, anchor, lookback, minimum hump,
    ''' with the flag True. HigherLow_Short sends the identical array with False.
    ''' </summary>
    <CProperty("HLLH_Long", _
           "VTARMSupport110.CHigherLow", _
           "Plugins", "", "", "", CProperty.enuLongsShorts.Long), COTLanguageFunctions()> _
    Public Function HigherLow_Long(ByVal fSensitivity As Single, ByVal nATRPeriods As Integer, ByVal fAnchor As Single, ByVal nLookback As Integer, ByVal fMinimumHump As Single) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("Higher Low Indicator", True, _
                              New Single() {fSensitivity, nATRPeriods, fAnchor, nLookback, fMinimumHump})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Same array and plugin name as HigherLow_Long; only the flag, False, differs.
    ''' </summary>
    <CProperty("HLLH_Short", _
          "VTARMSupport110.CHigherLow", _
          "Plugins", "", "", "", CProperty.enuLongsShorts.Short), COTLanguageFunctions()> _
    Public Function HigherLow_Short(ByVal fSensitivity As Single, ByVal nATRPeriods As Integer, ByVal fAnchor As Single, ByVal nLookback As Integer, ByVal fMinimumHump As Single) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            Return PluginData("Higher Low Indicator", False, _
                              New Single() {fSensitivity, nATRPeriods, fAnchor, nLookback, fMinimumHump})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Sends a one-element array holding nPeriods to the "R2V Ratio" plugin with the flag False.
    ''' </summary>
    <CProperty("R2VRatio", _
           "VTARMSupport110.CR2VRatio", _
           "Plugins", "", "", "", CProperty.enuLongsShorts.Both), COTLanguageFunctions()> _
    Public Function R2V(ByVal nPeriods As Integer) As Single()

        Dim strNativeStack As String = String.Empty

        Try

            ' The array is still built for a single value because PluginData takes its parameters
            ' as a Single array.
            Return PluginData("R2V Ratio", False, New Single() {nPeriods})

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeStack, False)
        End Try

    End Function

#End Region

End Module

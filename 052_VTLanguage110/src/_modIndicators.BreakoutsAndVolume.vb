' Exposes volume, volatility and weighted-price indicators to the scripting language, mostly as
' pairs of overloads. Each short overload reads the current symbol's series from SymbolData and
' passes them to its array overload. The array overload calls the matching moIndicators routine
' over the whole range, from index 0 to the array length, checks the output with
' CIndicatorLib.CleanData and returns the computed array. If the routine reports failure,
' _SetVBAFailure raises the failure flag and a zero-filled array the size of the input is returned
' instead. Each function catches only exceptions that FilterNativeException accepts, logs them
' with the native stack text, and then returns Nothing.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError
Imports ZenveLor.CStudyTemplate
Imports System.Runtime.InteropServices
Imports Editor.CEditorStudyTemplate
Imports Editor.CEditorSystems110

Partial Public Module _modIndicators

    ''' <summary>
    ''' Computes the VHF series for one caller-supplied array through indVerticalHorizontalFilter.
    ''' It is the only indicator here without a SymbolData overload, so scripts must pass the series
    ''' themselves.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("VHF", "VTIndi110.CVerticalHorizontalFilter", _
    "Indicator", "", "", "C", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    Function VerticalHorizontalFilter(ByVal afData() As Single, _
                                      ByVal nPeriods As Integer) As Single()

        ' strStack is declared outside the Try so that the When filter and the Catch body share
        ' it; FilterNativeException writes the native stack text into it before the Catch body
        ' logs it.
        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim VHFData() As Single

            intStartIdx = 0
            ' The end index is the element count, not the last index: for 250 bars the routine
            ' receives 0 and 250. A Nothing array throws here, before any indicator work, and
            ' whether that is caught depends on the filter.
            intEndIdx = afData.Length

            ' VHFData is still Nothing when the call starts and is returned afterwards, so the
            ' code relies on the routine filling it whenever it returns True.
            If moIndicators.indVerticalHorizontalFilter(intStartIdx, intEndIdx, afData, nPeriods, VHFData) = True Then
                ' A True result from the routine is not the only check: a False from CleanData
                ' also raises the failure flag, but the computed array is still returned as it
                ' stands.
                If VTIndi110.CIndicatorLib.CleanData(VHFData) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                'Error bit is set when the function returns False
                _SetVBAFailure(True)
                ' ReDim with upper bound Length - 1 gives one zero per input bar, so 250 bars
                ' yield 250 zeros. A failed call therefore still returns an array aligned with the
                ' input rather than Nothing.
                ReDim VHFData(afData.Length - 1)
            End If

            Return VHFData


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            ' The When clause runs FilterNativeException during the filter phase, while
            ' Marshal.GetExceptionPointers still describes the live exception. Exceptions it
            ' rejects are not caught and pass to the caller. After logging, the function ends
            ' without a Return, so VB hands back Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Takes only the two periods and reads open, high, low and close from SymbolData, the same
    ''' series named by the O,H,L,C field list in its CProperty tag.
    ''' </summary>
    <Editor.CProperty("VTY_BREAK", "VTIndi110.CVolatilityBreakout", _
    "Indicator", "", "", "O,H,L,C", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolatilityBreakout(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim strStack As String = String.Empty

        Try

            ' The result is assigned to the function name rather than returned. If the inner
            ' overload throws and the filter catches it here, the name is never set and the caller
            ' receives Nothing. Failures that the inner routine reports come back as its
            ' zero-filled array together with the failure flag.
            VolatilityBreakout = VolatilityBreakout(SymbolData.ArrOpen, SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods1, nPeriods2)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Runs indVolatilityBreakout over the four price series and returns its single output series,
    ''' with the same clean-check and zero-array fallback as the other array overloads.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("VTY_BREAK", "VTIndi110.CVolatilityBreakout", _
    "Indicator", "", "", "O,H,L,C", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    Function VolatilityBreakout(ByVal afOpen() As Single, _
                                ByVal afHigh() As Single, _
                                ByVal afLow() As Single, _
                                ByVal afClose() As Single, _
                                ByVal nPeriods1 As Integer, _
                                ByVal nPeriods2 As Integer) As Single()
        '*
        '* DESCRIPTION: Generates Volatility from an array of data.
        '*
        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim VtyBreakData() As Single

            intStartIdx = 0
            ' Only afOpen's length sets the range and the size of the fallback array. High, low
            ' and close are passed as given, so they are expected to match it in length.
            intEndIdx = afOpen.Length

            If moIndicators.indVolatilityBreakout(intStartIdx, intEndIdx, afOpen, afHigh, afLow, afClose, nPeriods1, nPeriods2, VtyBreakData) = True Then
                ' The flag is raised on a False from CleanData, but VtyBreakData is still returned
                ' to the caller.
                If VTIndi110.CIndicatorLib.CleanData(VtyBreakData) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' For 100 open values this returns 100 zeros, so the caller's bar alignment holds
                ' even when the routine fails.
                ReDim VtyBreakData(afOpen.Length - 1)
            End If

            Return VtyBreakData


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads high, low and close from SymbolData. The fPercent argument is passed unchanged into
    ''' the array overload's fRange parameter.
    ''' </summary>
    <Editor.CProperty("VTYB_LOWER", "VTIndi110.CVolatilityBreakoutBands", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlShortChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolatilityBreakoutLower(ByVal nPeriods As Integer, _
                                     ByVal fPercent As Single) As Single()

        Dim strStack As String = String.Empty

        Try

            ' The inner overload discards the upper band, so this wrapper only ever sees the lower
            ' one.
            VolatilityBreakoutLower = VolatilityBreakoutLower(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods, fPercent)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Lower band of the volatility breakout range. indVolatilityBreakoutRange fills both bands in
    ''' one call; this overload keeps only VtyBreakLower, and VolatilityBreakoutUpper repeats the
    ''' same computation to keep the other band.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("VTYB_LOWER", "VTIndi110.CVolatilityBreakoutBands", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlShortChart)> _
    Function VolatilityBreakoutLower(ByVal afHigh() As Single, _
                                        ByVal afLow() As Single, _
                                        ByVal afClose() As Single, _
                                        ByVal nPeriods As Integer, _
                                        ByVal fRange As Single) As Single()

        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim VtyBreakUpper() As Single
            ' Both output arrays are declared even though only the lower one is returned, because
            ' the routine takes an argument for each band.
            Dim VtyBreakLower() As Single

            intStartIdx = 0
            intEndIdx = afHigh.Length

            ' Both band overloads pass Nothing as the routine's final argument.
            If moIndicators.indVolatilityBreakoutRange(intStartIdx, intEndIdx, afHigh, afLow, afClose, _
                                                        nPeriods, fRange, VtyBreakUpper, VtyBreakLower, Nothing) = True Then
                ' Only the returned band goes through CleanData, so whatever happens in the
                ' discarded upper band never raises the failure flag here.
                If VTIndi110.CIndicatorLib.CleanData(VtyBreakLower) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' The zero-filled fallback follows afHigh's length, the same length that set the
                ' end index.
                ReDim VtyBreakLower(afHigh.Length - 1)
            End If

            Return VtyBreakLower


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Its CProperty tag uses nlNone, where the lower band's tag uses nlShortChart, though both
    ''' name the same CVolatilityBreakoutBands class and H,L,C fields.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("VTYB_UPPER", "VTIndi110.CVolatilityBreakoutBands", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlNone)> _
    Function VolatilityBreakoutUpper(ByVal nPeriods As Integer, _
                                     ByVal fRange As Single) As Single()

        Dim strStack As String = String.Empty

        Try

            ' Same pattern as the lower wrapper: if a caught exception occurs, the function name
            ' stays unset and Nothing is returned.
            VolatilityBreakoutUpper = VolatilityBreakoutUpper(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods, fRange)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Upper band of the same range computation. The call and its arguments match the lower
    ''' overload exactly; only the band that is cleaned and returned differs.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("VTYB_UPPER", "VTIndi110.CVolatilityBreakoutBands", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlNone)> _
    Function VolatilityBreakoutUpper(ByVal afHigh() As Single, _
                                     ByVal afLow() As Single, _
                                     ByVal afClose() As Single, _
                                     ByVal nPeriods As Integer, _
                                     ByVal fRange As Single) As Single()

        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim VtyBreakUpper() As Single
            Dim VtyBreakLower() As Single

            intStartIdx = 0
            intEndIdx = afHigh.Length

            If moIndicators.indVolatilityBreakoutRange(intStartIdx, intEndIdx, afHigh, afLow, afClose, _
                                                        nPeriods, fRange, VtyBreakUpper, VtyBreakLower, Nothing) = True Then
                ' Only VtyBreakUpper is checked. The lower array from the same call is discarded
                ' without being cleaned.
                If VTIndi110.CIndicatorLib.CleanData(VtyBreakUpper) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' On failure only the upper array is re-dimensioned, because it is the one
                ' returned; the lower array's state does not matter here.
                ReDim VtyBreakUpper(afHigh.Length - 1)
            End If

            Return VtyBreakUpper

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads high, low and close from SymbolData and forwards both periods in the same order,
    ''' nPeriods1 first.
    ''' </summary>
    <Editor.CProperty("VTY_PRICE", "VTIndi110.CVolatilityPriceRatio", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolatilityPriceRatio(ByVal nPeriods1 As Integer, _
                                  ByVal nPeriods2 As Integer) As Single()

        Dim strStack As String = String.Empty

        Try

            ' Any failure the routine reports comes back through the array overload as zeros plus
            ' the failure flag, not through this Catch.
            VolatilityPriceRatio = VolatilityPriceRatio(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods1, nPeriods2)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes the volatility price ratio with indVolatilityPriceRatio, using two period arguments
    ''' over three price series.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("VTY_PRICE", "VTIndi110.CVolatilityPriceRatio", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    Function VolatilityPriceRatio(ByVal afHigh() As Single, _
                                  ByVal afLow() As Single, _
                                  ByVal afClose() As Single, _
                                  ByVal nPeriods1 As Integer, _
                                  ByVal nPeriods2 As Integer) As Single()
        '*
        '* DESCRIPTION: Generates Volatility Price Ratio from an array of data.
        '*
        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim VolatilityPriceRat() As Single

            intStartIdx = 0
            ' afHigh's length sets both the end index and the fallback size, so a 60-bar high
            ' series gives the range 0 to 60 and, on failure, 60 zeros.
            intEndIdx = afHigh.Length

            If moIndicators.indVolatilityPriceRatio(intStartIdx, intEndIdx, afHigh, afLow, afClose, _
                                                    nPeriods1, nPeriods2, VolatilityPriceRat) = True Then
                ' CleanData runs only after a successful call; its False result raises the flag
                ' without replacing the returned array.
                If VTIndi110.CIndicatorLib.CleanData(VolatilityPriceRat) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' Returning zeros rather than Nothing keeps downstream per-bar indexing valid when
                ' the ratio cannot be computed.
                ReDim VolatilityPriceRat(afHigh.Length - 1)
            End If

            Return VolatilityPriceRat


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Single-period wrapper that reads high, low and close from SymbolData, matching the H,L,C
    ''' field list in its tag.
    ''' </summary>
    <Editor.CProperty("VTY_RATIO", "VTIndi110.CVolatilityRatio", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolatilityRatio(ByVal nPeriods As Integer) As Single()

        Dim strStack As String = String.Empty

        Try

            VolatilityRatio = VolatilityRatio(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes the volatility ratio with indVolatilityRatio over the three price series and one
    ''' period count.
    ''' </summary>
    <Editor.CProperty("VTY_RATIO", "VTIndi110.CVolatilityRatio", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolatilityRatio(ByVal afHigh() As Single, _
                             ByVal afLow() As Single, _
                             ByVal afClose() As Single, _
                             ByVal nPeriods As Integer) As Single()

        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim VolRatio() As Single

            intStartIdx = 0
            intEndIdx = afHigh.Length

            ' VolRatio is Nothing before this call and is returned afterwards, so the routine is
            ' relied on to allocate it when it returns True.
            If moIndicators.indVolatilityRatio(intStartIdx, intEndIdx, afHigh, afLow, afClose, _
                                                nPeriods, VolRatio) = True Then
                If VTIndi110.CIndicatorLib.CleanData(VolRatio) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' With 20 high values, ReDim to upper bound 19 returns 20 zeros.
                ReDim VolRatio(afHigh.Length - 1)
            End If

            Return VolRatio


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Uses five SymbolData series, the most of any indicator here, in the O,H,L,C,V order of its
    ''' field list.
    ''' </summary>
    <Editor.CProperty("VACC", "VTIndi110.CVolAccumulation", _
   "Indicator", "", "", "O,H,L,C,V", _
   Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolumeAccumulation(ByVal nPeriods As Integer) As Single()
        '*
        '* DESCRIPTION: Generates Volume Accumulation from an array of data.
        '*
        Dim strStack As String = String.Empty

        Try

            ' The series are passed in the order open, high, low, close, volume to match the array
            ' overload's parameter order; swapping any two would compile silently, since all are
            ' Single arrays.
            VolumeAccumulation = VolumeAccumulation(SymbolData.ArrOpen, SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, SymbolData.ArrVolume, nPeriods)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes volume accumulation with indVolAccumulation. Unlike the other routines here, it
    ''' takes an extra index argument between the period count and the output array.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("VACC", "VTIndi110.CVolAccumulation", _
  "Indicator", "", "", "O,H,L,C,V", _
  Editor.CProperty.enuLongsShorts.nlLongChart)> _
    Function VolumeAccumulation(ByVal afOpen() As Single, _
                                          ByVal afHigh() As Single, _
                                          ByVal afLow() As Single, _
                                          ByVal afClose() As Single, _
                                          ByVal afVolume() As Single, _
                                          ByVal nPeriods As Integer) As Single()
        '*
        '* DESCRIPTION: Generates Volume Accumulation function from an array of data.
        '*
        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            ' intBegIdx is a third index passed to the routine alongside the start and end
            ' indexes. It is set to 0 here and is not read again after the call.
            Dim intBegIdx As Integer
            Dim intStartIdx As Integer

            Dim VolAccum() As Single

            intBegIdx = 0
            intStartIdx = 0
            ' Only afOpen's length sets the range; volume and the other price series are expected
            ' to be at least as long.
            intEndIdx = afOpen.Length

            If moIndicators.indVolAccumulation(intStartIdx, intEndIdx, afOpen, afHigh, afLow, afClose, _
                                                afVolume, nPeriods, intBegIdx, VolAccum) = True Then
                ' The flag is raised on a False from CleanData, but VolAccum is still returned as
                ' computed.
                If VTIndi110.CIndicatorLib.CleanData(VolAccum) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' The fallback is sized by afOpen, the same array that set the end index.
                ReDim VolAccum(afOpen.Length - 1)
            End If

            Return VolAccum


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Needs only the volume series, read from SymbolData, plus a short and a long period passed
    ''' through in order.
    ''' </summary>
    <Editor.CProperty("VOSC", "VTIndi110.CVolOsc", _
    "Indicator", "", "", "V", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolumeOscillator(ByVal nPeriods1 As Integer, _
                              ByVal nPeriods2 As Integer) As Single()

        Dim strStack As String = String.Empty

        Try

            ' The two periods go to the array overload in the order received; no check here keeps
            ' nPeriods1 apart from or below nPeriods2.
            VolumeOscillator = VolumeOscillator(SymbolData.ArrVolume, nPeriods1, nPeriods2)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes the volume oscillator over one series with indVolOsc. The parameter is called
    ''' afData, so the same overload can be called on any Single array, not only volume.
    ''' </summary>
    <Editor.CProperty("VOSC", "VTIndi110.CVolOsc", _
      "Indicator", "", "", "V", _
      Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolumeOscillator(ByVal afData() As Single, _
                              ByVal nPeriods1 As Integer, _
                              ByVal nPeriods2 As Integer) As Single()

        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim VolOsc() As Single

            intStartIdx = 0
            intEndIdx = afData.Length

            ' The routine receives both periods together with the range 0 to afData.Length and is
            ' relied on to fill VolOsc when it returns True.
            If moIndicators.indVolOsc(intStartIdx, intEndIdx, afData, nPeriods1, nPeriods2, VolOsc) = True Then
                If VTIndi110.CIndicatorLib.CleanData(VolOsc) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' One zero per input bar keeps the output the same length as the volume series.
                ReDim VolOsc(afData.Length - 1)
            End If

            Return VolOsc


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads close and volume from SymbolData, the C,V fields named in its tag, and forwards one
    ''' period count.
    ''' </summary>
    <Editor.CProperty("VPTR", "VTIndi110.CVolPriceTrend", _
    "Indicator", "", "", "C,V", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolumePriceTrend(ByVal nPeriods As Integer) As Single()
        '*
        '* DESCRIPTION: Generates Volume Price Trend from an array of data.
        '*
        Dim strStack As String = String.Empty

        Try

            ' Close comes before volume in the argument list, matching the array overload.
            VolumePriceTrend = VolumePriceTrend(SymbolData.ArrClose, SymbolData.ArrVolume, nPeriods)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes the volume price trend with indVolumePriceTrend from closes and volumes.
    ''' </summary>
    <Editor.CProperty("VPTR", "VTIndi110.CVolPriceTrend", _
    "Indicator", "", "", "C,V", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function VolumePriceTrend(ByVal afClose() As Single, _
                              ByVal afVolume() As Single, _
                              ByVal nPeriods As Integer) As Single()
        '*
        '* DESCRIPTION: Generates Volume Price Trend from an array of data.
        '*
        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim VolPrTrend() As Single

            intStartIdx = 0
            ' afClose's length sets the range; afVolume is passed as given and is expected to
            ' match it.
            intEndIdx = afClose.Length

            If moIndicators.indVolumePriceTrend(intStartIdx, intEndIdx, afClose, _
                                                afVolume, nPeriods, VolPrTrend) = True Then
                If VTIndi110.CIndicatorLib.CleanData(VolPrTrend) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' Returns closes-length zeros, for example 30 zeros for 30 closes, alongside the
                ' failure flag.
                ReDim VolPrTrend(afClose.Length - 1)
            End If

            Return VolPrTrend


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Takes no arguments at all. It reads high, low and close from SymbolData and calls the
    ''' three-array overload.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("WCLOSE", "VTIndi110.CWeightedClose", _
    "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.nlLongChart)> _
    Function WeightedClose() As Single()
        '*
        '* DESCRIPTION: Generates Weighted Close from arrays of data.
        '*
        Dim strStack As String = String.Empty

        Try

            ' The function name stays unset, and so Nothing is returned, only when a caught
            ' exception interrupts this call.
            WeightedClose = WeightedClose(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes the weighted close bar by bar with indWeightedClose. No period argument is
    ''' involved.
    ''' </summary>
    <Editor.CProperty("WCLOSE", "VTIndi110.CWeightedClose", _
    "Indicator", "", "", "H,L,C", Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function WeightedClose(ByVal afHigh() As Single, _
             ByVal afLow() As Single, _
             ByVal afClose() As Single) As Single()
        '*
        '* DESCRIPTION: Generates Weighted Close from arrays of data.
        '*
        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim WtClose() As Single

            intStartIdx = 0
            ' afHigh's length sets the range, so low and close must cover at least that many bars.
            intEndIdx = afHigh.Length

            If moIndicators.indWeightedClose(intStartIdx, intEndIdx, afHigh, afLow, _
                                                afClose, WtClose) = True Then
                ' As elsewhere, a False from CleanData raises the flag but the computed array is
                ' still returned.
                If VTIndi110.CIndicatorLib.CleanData(WtClose) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' On failure the caller still receives one zero per high value.
                ReDim WtClose(afHigh.Length - 1)
            End If

            Return WtClose


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Tagged as ATR in its CProperty attribute. It reads high, low and close from SymbolData and
    ''' forwards a single period count.
    ''' </summary>
    <Editor.CProperty("ATR", "VTIndi110.CWildersVolatility", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    <Editor.COTLanguageFunctions()> _
    Function WildersVolatility(ByVal nPeriods As Integer) As Single()
        '*
        '* DESCRIPTION: Generates Welles Wilder's volatility using the Average True Range function.
        '*
        Dim strStack As String = String.Empty

        Try

            ' The array overload returns zeros with the failure flag when the routine fails, so
            ' callers see Nothing only if an exception is caught here.
            WildersVolatility = WildersVolatility(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods)


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes Wilder's volatility with indWildersVolatility over the three price series,
    ''' following the same clean-check and fallback pattern as the rest of the module.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <Editor.CProperty("ATR", "VTIndi110.CWildersVolatility", _
    "Indicator", "", "", "H,L,C", _
    Editor.CProperty.enuLongsShorts.nlLongChart)> _
    Function WildersVolatility(ByVal afHigh() As Single, _
                               ByVal afLow() As Single, _
                               ByVal afClose() As Single, _
                               ByVal nPeriods As Integer) As Single()
        '*
        '* DESCRIPTION: Generates Welles Wilder's volatility using the Average True Range function.
        '*
        Dim strStack As String = String.Empty

        Try

            ' Ensure the results are clean
            Dim intEndIdx As Integer
            Dim intStartIdx As Integer

            Dim WildVolatility() As Single

            intStartIdx = 0
            intEndIdx = afHigh.Length

            ' The output array is passed in uninitialised and is returned afterwards, so the
            ' routine is relied on to allocate it when it reports success.
            If moIndicators.indWildersVolatility(intStartIdx, intEndIdx, _
                        afHigh, afLow, afClose, nPeriods, WildVolatility) = True Then
                If VTIndi110.CIndicatorLib.CleanData(WildVolatility) = False Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' A failed call returns afHigh.Length zeros, so 14 bars give 14 zeros whatever
                ' nPeriods was.
                ReDim WildVolatility(afHigh.Length - 1)
            End If

            Return WildVolatility


        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
            vbCrLf & _
            vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & _
            vbCrLf & _
            strStack, False)
        End Try

    End Function

End Module

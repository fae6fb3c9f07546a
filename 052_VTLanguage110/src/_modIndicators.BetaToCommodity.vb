' Exposes technical-indicator calculations to the scripting language as functions that return one
' Single value per bar. Most indicators come as an overload pair: a short overload reads the
' current symbol's price series from SymbolData and forwards them to an overload that takes
' explicit arrays. The array overload runs the calculation through the shared moIndicators object
' from bar 0 to the end of the input. It then passes the result through CIndicatorLib.CleanData
' and raises the failure flag with _SetVBAFailure whenever either step reports failure. Exceptions
' accepted by FilterNativeException are logged instead of rethrown, and the function then returns
' Nothing.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndi110
Imports Editor


Partial Public Module _modIndicators

    ' the indicator lib object

#Region "visible and language compliant functions/properties"

    ''' <summary>
    ''' Beta measures afData against the closing prices of a second symbol named by sRefSymbol. It
    ''' has only this overload, so the caller always supplies the primary series. Its letter field
    ''' is empty, while the other attributes here list the SymbolData series their short overload
    ''' reads.
    ''' </summary>
    <CProperty("BETA", "VTIndi110.CBeta", "Indicator", "", "", "", CProperty.enuLongsShorts.SHORTS)> _
        <COTLanguageFunctions()> _
        Public Function Beta(ByVal afData() As Single, ByVal nPeriods As Integer, ByVal sRefSymbol As String) As Single()

        Const sPROCEDURE As String = "Beta"
        ' sLastAction is handed to FilterNativeException inside the Catch filter, and whatever it
        ' then holds is appended to the logged stack under the native-exception heading.
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        ' afOut is not allocated before the library call; it is expected to come back filled from
        ' indBeta and is only allocated here on the failure path.
        Dim afOut() As Single

        Try

            nBegIndex = 0
            ' The end argument is the array length, not the last index: for 250 bars the library
            ' receives a begin of 0 and an end of 250.
            nEndIndex = afData.Length()

            ' nPeriods precedes the two series in this call. The reference series comes from
            ' GetClose for sRefSymbol and is evaluated before indBeta runs.
            If moIndicators.indBeta(nBegIndex, nEndIndex, nPeriods, afData, _
                                    GetClose(sRefSymbol), afOut) Then

                ' A calculation the library accepted can still fail CleanData; the flag is then
                ' raised, but afOut is still returned to the script.
                If Not CIndicatorLib.CleanData(afOut) Then
                    _SetVBAFailure(True)
                End If

            Else
                ' Failure is reported only through the flag, never by an exception, so a caller
                ' must check the flag to tell a real zero from a failed run.
                _SetVBAFailure(True)
                ' ReDim of a Single array starts every element at 0, so 250 input bars give a
                ' 250-element zero array with indices 0 to 249, the same shape as a normal result.
                ReDim afOut(afData.Length() - 1)
            End If

            Return afOut

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            ' This block runs only when FilterNativeException returns True; any other exception
            ' propagates to the caller. After logging there is no Return, so the function yields
            ' Nothing instead of an array.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function

    ''' <summary>
    ''' Short overload for the lower band. It reads the close series, which matches the "C" in its
    ''' attribute, and forwards it with the same periods and deviations.
    ''' </summary>
    <CProperty("BOL_LOWER", "VTIndi110.CBollingerBands", "Indicator", "", "", "C", CProperty.enuLongsShorts.LONGS)> _
        <COTLanguageFunctions()> _
     Public Function BollingerBandLower(ByVal nPeriods As Integer, ByVal fDeviations As Single) As Single()

        Const sPROCEDURE As String = "BollingerBandLower"
        Dim sLastAction As String = String.Empty

        Try
            ' Passing an array as the first argument binds this call to the three-argument
            ' overload below, so there is no recursion into this one.
            Return BollingerBandLower(SymbolData.ArrClose, nPeriods, fDeviations)
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
            vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
            sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' All three band functions make the same indBollingerBands call and differ only in which
    ''' output buffer they clean and return. Each call computes every band, so asking for lower,
    ''' middle and upper on the same data runs the calculation three times.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("BOL_LOWER", "VTIndi110.CBollingerBands", "Indicator", "", "", "C", CProperty.enuLongsShorts.LONGS)> _
     Public Function BollingerBandLower(ByVal afData() As Single, ByVal nPeriods As Integer, _
                                        ByVal fDeviations As Single) As Single()

        Const sPROCEDURE As String = "BollingerBandLower"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single
        ' The output buffers that are not returned are filled by the library and discarded when
        ' the function exits.
        Dim afOutMiddle() As Single
        Dim afOutUpper() As Single
        Dim afOutLower() As Single

        Try

            nBegIndex = 0
            nEndIndex = afData.Length()

            ' The arguments run range, data, periods and deviations, followed by four output
            ' buffers: upper, middle, lower, then afOut.
            If moIndicators.indBollingerBands(nBegIndex, nEndIndex, _
                    afData, nPeriods, fDeviations, afOutUpper, afOutMiddle, _
                                afOutLower, afOut) Then
                If Not CIndicatorLib.CleanData(afOut) Then
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' The zero fallback is sized from afData, so its length matches the input series
                ' even when the library fails.
                ReDim afOut(afData.Length() - 1)
            End If

            Return afOut

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Short overload for the middle band. It forwards the close series with the caller's periods
    ''' and deviations.
    ''' </summary>
    <CProperty("BOL_MIDDLE", "VTIndi110.CBollingerBands", "Indicator", "", "", "C", CProperty.enuLongsShorts.NONE)> _
        <COTLanguageFunctions()> _
      Public Function BollingerBandMiddle(ByVal nPeriods As Integer, ByVal fDeviations As Single) As Single()

        Const sPROCEDURE As String = "BollingerBandMiddle"
        Dim sLastAction As String = String.Empty

        Try

            ' fDeviations is passed through even though only the middle band is wanted, because
            ' the shared library call takes every band parameter.
            Return BollingerBandMiddle(SymbolData.ArrClose, nPeriods, fDeviations)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' This overload has the same setup as BollingerBandLower. Any change to the indBollingerBands
    ''' call therefore has to be repeated in all three band functions.
    ''' </summary>
    <COTLanguageFunctions()> _
   <CProperty("BOL_MIDDLE", "VTIndi110.CBollingerBands", "Indicator", "", "", "C", CProperty.enuLongsShorts.NONE)> _
   Public Function BollingerBandMiddle(ByVal afData() As Single, ByVal nPeriods As Integer, _
       ByVal fDeviations As Single) As Single()

        Const sPROCEDURE As String = "BollingerBandMiddle"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single
        Dim afOutMiddle() As Single
        Dim afOutUpper() As Single
        Dim afOutLower() As Single

        Try

            nBegIndex = 0
            nEndIndex = afData.Length()

            If moIndicators.indBollingerBands(nBegIndex, nEndIndex, _
                    afData, nPeriods, fDeviations, afOutUpper, afOutMiddle, _
                                afOutLower, afOut) Then
                ' CleanData is applied only to the buffer that is returned; the other output
                ' buffers are left as the library produced them.
                If Not CIndicatorLib.CleanData(afOutLower) Then
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ReDim afOutLower(afData.Length() - 1)
            End If

            Return afOutLower

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function

    ''' <summary>
    ''' Short overload for the upper band. It forwards the close series with the caller's periods
    ''' and deviations.
    ''' </summary>
    <COTLanguageFunctions()> _
        <CProperty("BOL_UPPER", "VTIndi110.CBollingerBands", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH)> _
    Public Function BollingerBandUpper(ByVal nPeriods As Integer, ByVal fDeviations As Single) As Single()

        Const sPROCEDURE As String = "BollingerBandUpper"
        Dim sLastAction As String = String.Empty

        Try

            Return BollingerBandUpper(SymbolData.ArrClose, nPeriods, fDeviations)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    ''' <summary>
    ''' Upper-band overload with explicit data. It keeps afOutUpper and discards the middle, lower
    ''' and afOut buffers.
    ''' </summary>
    <COTLanguageFunctions()> _
   <CProperty("BOL_UPPER", "VTIndi110.CBollingerBands", "Indicator", "", "", "C", CProperty.enuLongsShorts.BOTH)> _
   Public Function BollingerBandUpper(ByVal afData() As Single, ByVal nPeriods As Integer, _
       ByVal fDeviations As Single) As Single()

        Const sPROCEDURE As String = "BollingerBandUpper"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single
        Dim afOutMiddle() As Single
        Dim afOutUpper() As Single
        Dim afOutLower() As Single

        Try

            nBegIndex = 0
            nEndIndex = afData.Length()

            If moIndicators.indBollingerBands(nBegIndex, nEndIndex, _
                    afData, nPeriods, fDeviations, afOutUpper, afOutMiddle, _
                                afOutLower, afOut) Then
                ' A CleanData failure raises the flag, but the upper band is still returned to the
                ' script.
                If Not CIndicatorLib.CleanData(afOutUpper) Then
                    _SetVBAFailure(True)
                End If

            Else
                _SetVBAFailure(True)
                ' The fallback replaces afOutUpper itself, because that is the variable returned
                ' below.
                ReDim afOutUpper(afData.Length() - 1)
            End If

            Return afOutUpper

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function

    ''' <summary>
    ''' Short overload that reads the high and close series, matching the "H,C" letters in its
    ''' attribute.
    ''' </summary>
    <CProperty("BULL", "VTIndi110.CBullPower", "Indicator", "", "", "H,C", CProperty.enuLongsShorts.SHORTS)> _
      <COTLanguageFunctions()> _
      Public Function BullPower(ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "BullPower"
        Dim sLastAction As String = String.Empty

        Try

            Return BullPower(SymbolData.ArrHigh(), SymbolData.ArrClose(), nPeriods)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Both the end index and the fallback size come from afHigh only, so afClose is expected to
    ''' have the same length; this function does not compare the two.
    ''' </summary>
    <CProperty("BULL", "VTIndi110.CBullPower", "Indicator", "", "", "H,C", CProperty.enuLongsShorts.SHORTS)> _
    <COTLanguageFunctions()> _
      Public Function BullPower(ByVal afHigh() As Single, ByVal afClose() As Single, _
          ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "BullPower"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single

        Try

            nBegIndex = 0
            nEndIndex = afHigh.Length()

            ' In this call nPeriods follows the two series, whereas in indBeta and
            ' indChaikinMoneyFlow it precedes them.
            If moIndicators.indBullPower(nBegIndex, nEndIndex, afHigh, afClose, _
                                         nPeriods, afOut) Then
                If Not CIndicatorLib.CleanData(afOut) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' For 250 high values the fallback is 250 zeros, whatever the length of afClose.
                ReDim afOut(afHigh.Length() - 1)
            End If

            Return afOut

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
      ''' <summary>
      ''' Short overload that reads all four series from SymbolData (high, low, close, volume),
      ''' matching "H,L,C,V".
      ''' </summary>
      <COTLanguageFunctions()> _
      <CProperty("CHMF", "VTIndi110.CChaikinMoneyFlow", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.SHORTS)> _
      Public Function ChaikinMoneyFlow(ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "ChaikinMoneyFlow"
        Dim sLastAction As String = String.Empty

        Try

            Return ChaikinMoneyFlow(SymbolData.ArrHigh(), SymbolData.ArrLow(), _
                                    SymbolData.ArrClose(), _
                                    SymbolData.ArrVolume(), nPeriods)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Array overload for money flow. afHigh sets both the range and the fallback size for all four
    ''' inputs.
    ''' </summary>
    <COTLanguageFunctions()> _
     <CProperty("CHMF", "VTIndi110.CChaikinMoneyFlow", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.SHORTS)> _
    Public Function ChaikinMoneyFlow(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
        ByVal afVolume() As Single, ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "ChaikinMoneyFlow"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single

        Try

            nBegIndex = 0
            nEndIndex = afHigh.Length()

            ' nPeriods comes right after the range here and before the four series, so the
            ' argument order must follow each library method.
            If moIndicators.indChaikinMoneyFlow(nBegIndex, nEndIndex, nPeriods, _
                                                afHigh, afLow, afClose, afVolume, _
                                                afOut) Then
                If Not CIndicatorLib.CleanData(afOut) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afOut(afHigh.Length() - 1)
            End If

            Return afOut

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
        ''' <summary>
        ''' ChaikinOscillator takes no period argument. The short overload only gathers the four
        ''' SymbolData series.
        ''' </summary>
        <CProperty("CHOSC", "VTIndi110.CChaikinOsc", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.SHORTS)> _
        <COTLanguageFunctions()> _
    Public Function ChaikinOscillator() As Single()

        Const sPROCEDURE As String = "ChaikinOscillator"
        Dim sLastAction As String = String.Empty

        Try

            Return ChaikinOscillator(SymbolData.ArrHigh(), _
                                  SymbolData.ArrLow(), _
                                  SymbolData.ArrClose(), _
                                  SymbolData.ArrVolume())

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    ''' <summary>
    ''' indChaikinOsc receives no period count, so nothing here sets any lookback length for the
    ''' oscillator.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("CHOSC", "VTIndi110.CChaikinOsc", "Indicator", "", "", "H,L,C,V", CProperty.enuLongsShorts.SHORTS)> _
   Public Function ChaikinOscillator(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
       ByVal afVolume() As Single) As Single()

        Const sPROCEDURE As String = "ChaikinOscillator"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single

        Try

            nBegIndex = 0
            nEndIndex = afHigh.Length()

            ' The four series go in the order high, low, close, volume. This is the same order as
            ' the money-flow call but without a period count.
            If moIndicators.indChaikinOsc(nBegIndex, nEndIndex, _
                                                afHigh, afLow, afClose, afVolume, _
                                                afOut) Then
                If Not CIndicatorLib.CleanData(afOut) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afOut(afHigh.Length() - 1)
            End If

            Return afOut

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Short overload that reads only the high and low series, matching "H,L".
    ''' </summary>
    <CProperty("CHVTY", "VTIndi110.CChaikinVolatility", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHORTS)> _
    <COTLanguageFunctions()> _
    Public Function ChaikinVolatility(ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "ChaikinVolatility"
        Dim sLastAction As String = String.Empty

        Try

            Return ChaikinVolatility(SymbolData.ArrHigh(), SymbolData.ArrLow(), nPeriods)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    ''' <summary>
    ''' Volatility overload with explicit data. afHigh sets the range and the fallback size, and
    ''' afLow is expected to match it.
    ''' </summary>
    <COTLanguageFunctions()> _
      <CProperty("CHVTY", "VTIndi110.CChaikinVolatility", "Indicator", "", "", "H,L", CProperty.enuLongsShorts.SHORTS)> _
    Public Function ChaikinVolatility(ByVal afHigh() As Single, ByVal afLow() As Single, _
                                      ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "ChaikinVolatility"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single

        Try

            nBegIndex = 0
            nEndIndex = afHigh.Length()

            ' nPeriods follows the two series in this call.
            If moIndicators.indChaikinVolatility(nBegIndex, nEndIndex, _
                                                 afHigh, afLow, nPeriods, _
                                                afOut) Then

                If Not CIndicatorLib.CleanData(afOut) Then
                    _SetVBAFailure(True)
                End If

            Else

                _SetVBAFailure(True)
                ReDim afOut(afHigh.Length() - 1)

            End If

            Return afOut

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Short overload that forwards the close series, matching "C".
    ''' </summary>
    <CProperty("CMO", "VTIndi110.CChandeMomentum", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHORTS)> _
          <COTLanguageFunctions()> _
    Public Function ChandeMomentumOscillator(ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "ChandeMomentumOscillator"
        Dim sLastAction As String = String.Empty

        Try

            Return ChandeMomentumOscillator(SymbolData.ArrClose(), nPeriods)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try
    End Function
    ''' <summary>
    ''' Momentum overload with explicit data. It differs from the other wrappers in how the end
    ''' index is formed.
    ''' </summary>
    <COTLanguageFunctions()> _
        <CProperty("CMO", "VTIndi110.CChandeMomentum", "Indicator", "", "", "C", CProperty.enuLongsShorts.SHORTS)> _
    Public Function ChandeMomentumOscillator(ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "ChandeMomentumOscillator"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single

        Try

            nBegIndex = 0
            ' This end index is the last valid index: for 250 bars the library receives 0 to 249,
            ' whereas the other wrappers in this module pass the length, 250.
            nEndIndex = afData.Length - 1

            If moIndicators.indChandeMomentumOscillator(nBegIndex, nEndIndex, _
                                                     nPeriods, afData, _
                                                     afOut) Then

                If Not CIndicatorLib.CleanData(afOut) Then
                    _SetVBAFailure(True)
                End If

            Else

                _SetVBAFailure(True)
                ' The fallback is still sized from the full length, so 250 input bars give 250
                ' zeros even though the end index passed was 249.
                ReDim afOut(afData.Length() - 1)

            End If

            Return afOut

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Short overload that reads the high, low and close series, matching "H,L,C".
    ''' </summary>
    <CProperty("CHP", "VTIndi110.CChoppiness", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHORTS)> _
    <COTLanguageFunctions()> _
    Public Function Choppiness(ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "Choppiness"
        Dim sLastAction As String = String.Empty

        Try

            Return Choppiness(SymbolData.ArrHigh(), SymbolData.ArrLow(), _
                              SymbolData.ArrClose(), nPeriods)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Choppiness overload with explicit data. afHigh sets the range and the fallback size for all
    ''' three series.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("CHP", "VTIndi110.CChoppiness", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHORTS)> _
    Public Function Choppiness(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
        ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "Choppiness"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single

        Try

            nBegIndex = 0
            nEndIndex = afHigh.Length()

            ' The three series go in the order high, low, close, and nPeriods comes last, before
            ' the output buffer.
            If moIndicators.indChoppiness(nBegIndex, nEndIndex, afHigh, _
                                            afLow, afClose, nPeriods, afOut) Then
                If Not CIndicatorLib.CleanData(afOut) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afOut(afHigh.Length() - 1)
            End If

            Return afOut

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Short overload for the commodity channel index. It forwards high, low and close, matching
    ''' "H,L,C".
    ''' </summary>
    <CProperty("CCI", "VTIndi110.CCCI", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHORTS)> _
    <COTLanguageFunctions()> _
     Public Function CommodityChannelIndex(ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "CommodityChannelIndex"
        Dim sLastAction As String = String.Empty

        Try

            Return CommodityChannelIndex(SymbolData.ArrHigh(), SymbolData.ArrLow(), _
                                         SymbolData.ArrClose(), nPeriods)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' CCI overload with explicit data. It uses the same range, cleaning and fallback rules as
    ''' Choppiness.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("CCI", "VTIndi110.CCCI", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHORTS)> _
    Public Function CommodityChannelIndex(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
        ByVal nPeriods As Integer) As Single()

        Const sPROCEDURE As String = "CommodityChannelIndex"
        Dim sLastAction As String = String.Empty
        Dim nBegIndex As Integer
        Dim nEndIndex As Integer
        Dim afOut() As Single

        Try

            nBegIndex = 0
            nEndIndex = afHigh.Length()

            ' The argument layout matches indChoppiness: range, then high, low and close, then
            ' nPeriods and the output.
            If moIndicators.indCCI(nBegIndex, nEndIndex, afHigh, _
                                            afLow, afClose, nPeriods, afOut) Then
                If Not CIndicatorLib.CleanData(afOut) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ReDim afOut(afHigh.Length() - 1)
            End If

            Return afOut

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Forwards high, low and close from SymbolData together with nPeriods and fCommission. The
    ''' commission value is passed through unchanged to the overload that takes explicit arrays.
    ''' </summary>
    <CProperty("CSI", "VTIndi110.CCommoditySelectionIndex", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.SHORTS)> _
    <COTLanguageFunctions()> _
    Public Function CommoditySelectionIndex(ByVal nPeriods As Integer, _
        ByVal fCommission As Single) As Single()

        Const sPROCEDURE As String = "CommoditySelectionIndex"
        Dim sLastAction As String = String.Empty

        Try

            Return CommoditySelectionIndex(SymbolData.ArrHigh(), _
                                           SymbolData.ArrLow(), SymbolData.ArrClose(), _
                                           nPeriods, fCommission)

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sLastAction)
            ' As in every wrapper, logging ends the function without a Return, so the script
            ' receives Nothing when a filtered exception occurs.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace + _
                vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + _
                sLastAction, False)
        End Try

    End Function
#End Region

End Module
'End of Module modIndicators

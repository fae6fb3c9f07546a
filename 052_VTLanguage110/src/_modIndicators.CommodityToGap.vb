' Exposes technical indicators to the scripting language as module functions, each a thin wrapper
' around a calculation routine on moIndicators. Every indicator except the commodity selection
' index comes as a pair: an overload taking only settings reads the current symbol's price series
' from SymbolData and forwards them to the overload taking explicit arrays, which does the work.
' The array overload passes a start of 0 and an end bound to the routine and receives the output
' through an array argument. It then runs CleanData on that output. A False result from either the
' routine or CleanData is reported through _SetVBAFailure rather than thrown, and a failed
' calculation still yields a zero-filled series as long as the input. Exceptions accepted by
' FilterNativeException are logged, and the function then returns Nothing.
#Region "Imports"
Imports ZenveLor.modOTError
Imports ZenveLor.modMain
Imports ZenveLor.modAddIn
Imports ZenveLor
Imports VelnoMex.modUtility
Imports VTIndi110
Imports VTIndi110.CIndicatorLib
Imports VTStudy110
Imports Editor
#End Region

Partial Public Module _modIndicators

#Region "Global Functions"
    '---------------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("CSI", "VTIndi110.CCommoditySelectionIndex", "Indicator", _
        , , "H,L,C", enuLongsShorts.Shorts)> _
    Public Function CommoditySelectionIndex(ByVal afHigh() As Single, ByVal afLow() As Single, _
        ByVal afClose() As Single, ByVal nPeriods As Integer, ByVal fCommission As Single) As Single()

        ' Declared outside the Try because variables declared inside a Try block are not in scope
        ' in its Catch clause. The Catch filter hands this variable to FilterNativeException, and
        ' whatever text it holds when the handler runs is appended to the logged stack trace.
        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart As Integer
            Dim nEnd As Integer
            Dim adata() As Single
            Dim sec As INSSymbol
            Dim otdp As IOTDP

            ' The calculation starts at the first bar of the input.
            nStart = 0
            ' nEnd is the bar count, not the last index: 250 bars give nStart 0 and nEnd 250. The
            ' Directional Index and Forecast Oscillator wrappers pass Length - 1 instead, so each
            ' routine gets the form its wrapper already uses.
            nEnd = afHigh.Length

            ' DirectCast throws InvalidCastException if SymbolData does not implement IOTDP, and
            ' that exception goes to the Catch filter like any other.
            otdp = DirectCast(SymbolData, IOTDP)

            ' The symbol object is fetched before the futures check, so it is obtained and later
            ' disposed for every symbol type. Its Margin and PriceFactor reach the calculation
            ' only when the symbol is a future.
            sec = otdp.GetSymbolObject()

            ' AndAlso means indCommoditySelectionIndex runs only for future symbols. Any other
            ' type skips the calculation and takes the failure branch, which returns a zero
            ' series.
            If SymbolData.SymbolType = enuSymbolType.enuSymbolTypeFuture AndAlso _
                moIndicators.indCommoditySelectionIndex(nStart, nEnd, afHigh, afLow, _
                    afClose, sec.Margin, sec.PriceFactor, nPeriods, fCommission, adata) Then

                ' The result is still returned when CleanData reports False; only the failure flag
                ' records the problem.
                If Not CleanData(adata) Then
                    _SetVBAFailure(True)
                End If
            Else
                ' The failure is flagged instead of thrown, so the caller still receives an array.
                _SetVBAFailure(True)
                ' ReDim with upper bound Length - 1 creates Length elements, all 0 because Single
                ' defaults to zero. For example, 100 bars give adata(0) to adata(99), which keeps
                ' the output aligned bar for bar with the input. Without this line, adata would be
                ' Nothing on this path.
                ReDim adata(afHigh.Length - 1)
            End If

            ' Dispose runs after both branches of the If, once Margin and PriceFactor have been
            ' read.
            sec.Dispose()

            Return (adata)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            ' Inside a Catch, Err.Number and Err.Description are taken from the caught exception.
            ' After logging, control falls through to End Function, so the function returns
            ' Nothing rather than an array.
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <CProperty("DPO", "VTIndi110.CDetrendedPriceOscillator", "Indicator", _
        , , "C", enuLongsShorts.Shorts)> <COTLanguageFunctions()> _
    Public Function DetrendedPriceOscillator(ByVal nPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' Forwards the current symbol's close series. The inner overload has its own handler,
            ' so this Try only sees exceptions that the inner overload's filter does not accept.
            Return (DetrendedPriceOscillator(SymbolData.ArrClose, nPeriods))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <COTLanguageFunctions> _
        <CProperty("DPO", "VTIndi110.CDetrendedPriceOscillator", "Indicator", _
         , , "C", enuLongsShorts.Shorts)> _
    Public Function DetrendedPriceOscillator(ByVal afData() As Single, _
        ByVal nPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart As Integer
            Dim nEnd As Integer
            Dim adata() As Single

            nStart = 0
            nEnd = afData.Length

            ' The routine reports success as a Boolean and delivers its series through the last
            ' argument. adata is never assigned before this call, so on a False result it may
            ' still be Nothing, and the ReDim below replaces it.
            If moIndicators.indDetrendedPriceOscillator(nStart, nEnd, afData, nPeriods, adata) Then

                If Not CleanData(adata) Then
                    ' The cleaned series is returned even when this flag is set.
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' A failed calculation returns one zero per input value; for example, 30 closes
                ' yield 30 zeros.
                ReDim adata(afData.Length - 1)
            End If

            Return (adata)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <CProperty("DI_MINUS", "VTIndi110.CDirectionalIndexMinus", "Indicator", _
        , , "H,L,C", enuLongsShorts.Shorts)> <COTLanguageFunctions()> _
    Public Function DirectionalIndexMinus(ByVal nPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' High, low and close are passed in the order the array overload declares them. All
            ' three are Single(), so a swapped order would still compile.
            Return (DirectionalIndexMinus(SymbolData.ArrHigh, _
                SymbolData.ArrLow, SymbolData.ArrClose, nPeriods))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <CProperty("DI_MINUS", "VTIndi110.CDirectionalIndexMinus", "Indicator", _
        , , "H,L,C", enuLongsShorts.Shorts)> <COTLanguageFunctions()> _
    Public Function DirectionalIndexMinus(ByVal afHigh() As Single, ByVal afLow() As Single, _
        ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart, nEnd As Integer
            Dim adata() As Single

            nStart = 0
            ' Here nEnd is the last index, not the count: 100 bars give nStart 0 and nEnd 99.
            nEnd = afHigh.Length - 1

            ' For this routine nPeriods comes before the input arrays, unlike
            ' indDetrendedPriceOscillator, where it follows afData.
            If moIndicators.indDirectionalIndexMinus(nStart, nEnd, nPeriods, _
                afHigh, afLow, afClose, adata) Then

                If Not CleanData(adata) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' The zero series takes the full length of afHigh even though nEnd above stops one
                ' short of it, so it stays aligned with the bars.
                ReDim adata(afHigh.Length - 1)
            End If

            Return (adata)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <CProperty("DI_PLUS", "VTIndi110.CDirectionalIndexPlus", "Indicator", _
        , , "H,L,C", enuLongsShorts.Shorts)> <COTLanguageFunctions()> _
    Public Function DirectionalIndexPlus(ByVal nPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' Same series and order as the Directional Index Minus wrapper; only the routine that
            ' is called differs.
            Return (DirectionalIndexPlus(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nPeriods))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <CProperty("DI_PLUS", "VTIndi110.CDirectionalIndexPlus", "Indicator", _
        , , "H,L,C", enuLongsShorts.Shorts)> <COTLanguageFunctions()> _
    Public Function DirectionalIndexPlus(ByVal afHigh() As Single, ByVal afLow() As Single, _
        ByVal afClose() As Single, ByVal nPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart, nEnd As Integer
            Dim adata() As Single

            nStart = 0
            ' The last index again, as in the Minus variant: 100 bars give nEnd 99.
            nEnd = afHigh.Length - 1

            ' Argument order matches indDirectionalIndexMinus, with nPeriods before the high, low
            ' and close arrays.
            If moIndicators.indDirectionalIndexPlus(nStart, nEnd, nPeriods, _
                afHigh, afLow, afClose, adata) Then

                If Not CleanData(adata) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' Sized from afHigh, so a failure yields one zero per bar.
                ReDim adata(afHigh.Length - 1)
            End If

            Return (adata)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("DC_UPPER", "VTIndi110.CDonchianChannels", "Indicator", _
        , , "H,L", enuLongsShorts.Neither)> _
    Public Function DonchianChannelUpper(ByVal nPeriods As Integer, ByVal nOffset As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' The upper and lower wrappers feed the same high and low series to the same routine;
            ' they differ only in which band they return.
            Return (DonchianChannelUpper(SymbolData.ArrHigh, SymbolData.ArrLow, nPeriods, nOffset))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <CProperty("DC_UPPER", "VTIndi110.CDonchianChannels", "Indicator", _
        , , "H,L", enuLongsShorts.Neither)> <COTLanguageFunctions()> _
    Public Function DonchianChannelUpper(ByVal afHigh() As Single, _
        ByVal afLow() As Single, ByVal nPeriods As Integer, ByVal nOffset As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart, nEnd As Integer
            Dim adataUpper() As Single
            ' adataLower is received only because indDonchianChannels fills both bands in one
            ' call. This wrapper discards it.
            Dim adataLower() As Single

            nStart = 0
            nEnd = afHigh.Length

            ' nPeriods and nOffset are passed straight through; how the offset shifts the channel
            ' is decided inside indDonchianChannels.
            If moIndicators.indDonchianChannels(nStart, nEnd, afHigh, afLow, nPeriods, nOffset, adataUpper, adataLower) Then

                ' Only the band being returned goes through CleanData.
                If Not CleanData(adataUpper) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' On failure only the returned band is zero-filled. adataLower is dropped whatever
                ' state it is in.
                ReDim adataUpper(afHigh.Length - 1)
            End If

            Return (adataUpper)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("DC_LOWER", "VTIndi110.CDonchianChannels", "Indicator", _
        , , "H,L", enuLongsShorts.Longs)> _
    Public Function DonchianChannelLower(ByVal nPeriods As Integer, ByVal nOffset As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' Mirrors the upper wrapper, including the order of high before low.
            Return (DonchianChannelLower(SymbolData.ArrHigh, SymbolData.ArrLow, nPeriods, nOffset))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("DC_LOWER", "VTIndi110.CDonchianChannels", "Indicator", _
        , , "H,L", enuLongsShorts.Longs)> _
    Public Function DonchianChannelLower(ByVal afHigh() As Single, _
        ByVal afLow() As Single, ByVal nPeriods As Integer, ByVal nOffset As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart, nEnd As Integer
            ' adataUpper is computed alongside and discarded, so calling both DonchianChannelUpper
            ' and DonchianChannelLower runs the channel calculation twice on the same data.
            Dim adataUpper() As Single
            Dim adataLower() As Single

            nStart = 0
            nEnd = afHigh.Length

            ' Same call as in DonchianChannelUpper; the two wrappers differ only in which output
            ' they clean and return.
            If moIndicators.indDonchianChannels(nStart, nEnd, afHigh, afLow, _
                nPeriods, nOffset, adataUpper, adataLower) Then

                If Not CleanData(adataLower) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' The zero-filled lower band has afHigh.Length elements, the same length the upper
                ' wrapper uses on failure.
                ReDim adataLower(afHigh.Length - 1)
            End If

            Return (adataLower)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <CProperty("EOM", "VTIndi110.CEaseofMovement", "Indicator", _
        , , "H,L,V", enuLongsShorts.Shorts)> <COTLanguageFunctions()> _
    Public Function EaseOfMovement(ByVal nPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' Volume is taken from SymbolData.ArrVolume alongside high and low; no close series is
            ' involved.
            Return (EaseOfMovement(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrVolume, nPeriods))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '---------------------------------------------------------------------------
    <COTLanguageFunctions> _
    <CProperty("EOM", "VTIndi110.CEaseofMovement", "Indicator", _
        , , "H,L,V", enuLongsShorts.Shorts)> _
    Public Function EaseOfMovement(ByVal afHigh() As Single, ByVal afLow() As Single _
        , ByVal afVolume() As Single, ByVal nPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart As Integer
            Dim nEnd As Integer
            Dim adata() As Single

            nStart = 0
            ' nStart and nEnd come from afHigh alone. afLow and afVolume are passed as they are,
            ' so any length check on them is left to the routine.
            nEnd = afHigh.Length

            ' nPeriods follows the three input arrays here, and the output comes back through
            ' adata.
            If moIndicators.indEaseOfMovement(nStart, nEnd, afHigh, afLow, afVolume, nPeriods, adata) Then

                If Not CleanData(adata) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' A failure yields afHigh.Length zeros.
                ReDim adata(afHigh.Length - 1)
            End If

            Return (adata)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '-------------------------------------------------------------------------------
    <COTLanguageFunctions> _
    <CProperty("FORCE", "VTIndi110.CForceIndex", "Indicator", _
        , , "C,V", enuLongsShorts.Shorts)> _
    Public Function ForceIndex() As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' Takes no settings at all; the result depends only on the current symbol's close and
            ' volume series.
            Return (ForceIndex(SymbolData.ArrClose, SymbolData.ArrVolume))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '-------------------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("FORCE", "VTIndi110.CForceIndex", "Indicator", _
        , , "C,V", enuLongsShorts.Shorts)> _
    Public Function ForceIndex(ByVal afClose() As Single, ByVal afVolume() As Single) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart As Integer
            Dim nEnd As Integer
            Dim adata() As Single

            nStart = 0
            ' The bounds come from afClose; nEnd is its count, so 60 closes give nEnd 60.
            nEnd = afClose.Length

            ' The routine receives no period argument, so any smoothing it applies is fixed inside
            ' it.
            If moIndicators.indForceIndex(nStart, nEnd, afClose, afVolume, adata) Then

                If Not CleanData(adata) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' Sized from afClose, so a failure yields one zero per close.
                ReDim adata(afClose.Length - 1)
            End If

            Return (adata)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '-------------------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("FOSC", "VTIndi110.CForecastOscillator", "Indicator", _
        , , "C", enuLongsShorts.Shorts)> _
    Public Function ForecastOscillator(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' Both period settings are forwarded unchanged, in the same order, to the array
            ' overload.
            Return (ForecastOscillator(SymbolData.ArrClose, nPeriods1, nPeriods2))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '-------------------------------------------------------------------------------
    <COTLanguageFunctions> _
    <CProperty("FOSC", "VTIndi110.CForecastOscillator", "Indicator", _
        , , "C", enuLongsShorts.Shorts)> _
    Public Function ForecastOscillator(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart, nEnd As Integer
            Dim adata() As Single
            ' atrigger is filled by the same call but discarded; ForecastOscillatorTrigger returns
            ' that series instead.
            Dim atrigger() As Single

            nStart = 0
            ' nEnd is the last index for this routine: 100 closes give nEnd 99.
            nEnd = afData.Length - 1

            ' Both period counts come before the input and output arrays. The main series arrives
            ' in adata and the trigger series in atrigger.
            If moIndicators.indForecastOscillator(nStart, nEnd, _
                    nPeriods1, nPeriods2, afData, adata, atrigger) Then

                ' Only the oscillator series is cleaned; the trigger series is dropped unchecked.
                If Not CleanData(adata) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' A failure yields one zero per value of afData.
                ReDim adata(afData.Length - 1)
            End If

            Return (adata)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '-------------------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("FOSC_TRIGGER", "VTIndi110.CForecastOscillator", "Indicator", _
        , , "C", enuLongsShorts.Both)> _
    Public Function ForecastOscillatorTrigger(ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' Same inputs as ForecastOscillator; only the returned series differs.
            Return (ForecastOscillatorTrigger(SymbolData.ArrClose, nPeriods1, nPeriods2))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '-------------------------------------------------------------------------------
    <COTLanguageFunctions> _
    <CProperty("FOSC_TRIGGER", "VTIndi110.CForecastOscillator", "Indicator", _
        , , "C", enuLongsShorts.Both)> _
    Public Function ForecastOscillatorTrigger(ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart, nEnd As Integer
            ' adata receives the main oscillator series and is discarded here.
            Dim adata() As Single
            Dim atrigger() As Single

            nStart = 0
            ' The last index again, matching ForecastOscillator, so both wrappers ask the routine
            ' for the same range.
            nEnd = afData.Length - 1

            ' This is the same call as in ForecastOscillator, so requesting both the oscillator
            ' and its trigger runs the calculation twice.
            If moIndicators.indForecastOscillator(nStart, nEnd, _
                    nPeriods1, nPeriods2, afData, adata, atrigger) Then

                ' Here the trigger series is cleaned and returned, and the main series is left
                ' aside.
                If Not CleanData(atrigger) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' On failure only atrigger is zero-filled, with afData.Length elements.
                ReDim atrigger(afData.Length - 1)
            End If

            Return (atrigger)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '-------------------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("GAP", , "Indicator", "50,2,3,14", , "O,H,L,C", enuLongsShorts.Shorts)> _
        Public Function GapCounter(ByVal nPeriods As Integer, _
        ByVal fValue As Single, ByVal enuUnits As enuPriceUnit, _
        ByVal nATRPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            ' All four price series of the current symbol are forwarded in open, high, low, close
            ' order, followed by the four settings in the order they were received.
            Return (GapCounter(SymbolData.ArrOpen, SymbolData.ArrHigh, _
                SymbolData.ArrLow, SymbolData.ArrClose, _
                nPeriods, fValue, enuUnits, nATRPeriods))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
    '-------------------------------------------------------------------------------
    <COTLanguageFunctions()> _
    <CProperty("GAP", , "Indicator", "50,2,3,14", , "O,H,L,C", enuLongsShorts.Shorts)> _
    Public Function GapCounter(ByVal afOpen() As Single, ByVal afHigh() As Single, _
        ByVal afLow() As Single, ByVal afClose() As Single, _
        ByVal nPeriods As Integer, ByVal fValue As Single, _
        ByVal enuUnits As enuPriceUnit, ByVal nATRPeriods As Integer) As Single()

        Dim sNatExceptionInfo As String = String.Empty

        Try
            Dim nStart, nEnd As Integer
            Dim adata() As Single
            ' These two switches are not parameters of either overload, so script callers cannot
            ' change them.
            Dim bPriceChangesRequireClose As Boolean
            Dim bExcludeGaps As Boolean

            nStart = 0
            ' The bounds come from afOpen, and nEnd is its count: 120 bars give nEnd 120.
            nEnd = afOpen.Length
            ' Both switches are fixed to True before every call.
            bPriceChangesRequireClose = True
            bExcludeGaps = True

            ' The four price series come first, then nPeriods, fValue, enuUnits and nATRPeriods,
            ' then the two fixed switches, with the result delivered through adata.
            If moIndicators.indGapCounter(nStart, nEnd, afOpen, afHigh, _
                afLow, afClose, nPeriods, fValue, enuUnits, _
                nATRPeriods, bPriceChangesRequireClose, bExcludeGaps, adata) Then

                If Not CleanData(adata) Then
                    _SetVBAFailure(True)
                End If
            Else
                _SetVBAFailure(True)
                ' Sized from afOpen, so a failed gap count yields one zero per bar.
                ReDim adata(afOpen.Length - 1)
            End If

            Return (adata)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNatExceptionInfo)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatExceptionInfo, False)
        End Try

    End Function
#End Region

End Module

' Exposes price and volume indicators as functions for the scripting language, with each indicator
' usually in two overloads. The shorter overload reads the current symbol's arrays from SymbolData
' and passes them, with its other arguments unchanged, to the overload that takes explicit arrays.
' That overload asks the moIndicators library to compute over the whole input, from index 0 to the
' array's Length. It then either cleans the output or raises the shared failure flag through
' _SetVBAFailure and returns a zero-filled array of the input's length. Exceptions that
' FilterNativeException accepts are logged, and the function then returns Nothing because its
' result was never assigned.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports ZenveLor.CVTCurve
Imports ZenveLor.modOTMath
Imports ZenveLor.modOTError
Imports VTIndicators110.modIndicatorConstants

Imports Editor

Partial Public Module _modIndicators

#Region " Indicator Library "

#End Region


#Region " Indicator Functions "

#Region " Volume Indicators "

    ''' <summary>
    ''' Computes the negative volume index from matching close and volume arrays. Only afClose sets
    ''' the range and the length of the fallback array, so afVolume is expected to cover at least as
    ''' many bars.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("NVI", "VTIndi110.CNegVolIndex", "Indicator", "", "", "C,V")> _
    Public Function NegativeVolumeIndex(ByVal afClose() As Single, ByVal afVolume() As Single) As Single()
        ' Starts empty and is appended to the logged stack trace under the native exception
        ' heading, so it carries whatever text FilterNativeException leaves in it while the filter
        ' runs.
        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            ' nLast is the element count, not the last index: 250 bars give nFirst 0 and nLast
            ' 250, not 249.
            Dim nFirst As Integer = 0
            Dim nLast As Integer = afClose.Length

            ' asngReturn is declared without a size, so the library call has to supply the output
            ' array through its last argument before CleanData or the return can use it.
            abOK = moIndicators.indNegVolumeIndex( _
                    nFirst, nLast, afClose, afVolume, asngReturn _
            )

            If abOK Then
                ' A False result from CleanData only raises the failure flag; the library's array
                ' is still returned to the caller.
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                ' The failure flag is raised before the placeholder array is built, so the caller
                ' sees the flag even though it gets an array back.
                _SetVBAFailure(True)
                ' ReDim to Length - 1 gives exactly Length zero elements. For example, 250 bars
                ' give indices 0 to 249, so the result lines up with the input bars. An empty
                ' afClose gives ReDim(-1), which is a valid zero-length array.
                ReDim asngReturn(afClose.Length - 1)
            End If

            NegativeVolumeIndex = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            ' Execution continues to End Function after logging without assigning
            ' NegativeVolumeIndex, so the caller receives Nothing instead of an array. The catch
            ' is entered only when FilterNativeException returns True; any other exception
            ' propagates.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function

    ''' <summary>
    ''' Uses the current symbol's close and volume from SymbolData. Failures inside the array
    ''' overload are handled there, so this handler mainly covers exceptions raised while SymbolData
    ''' is read.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("OBV", "VTIndi110.COnBalanceVolume", "Indicator", "", "", "C,V")> _
    Public Function OnBalanceVolume() As Single()
        Dim asLastError As String = String.Empty

        Try
            ' If an accepted exception is caught here, the Return is skipped and the function
            ' yields Nothing.
            Return OnBalanceVolume(SymbolData.ArrClose, SymbolData.ArrVolume)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function

    ''' <summary>
    ''' Computes on-balance volume from explicit close and volume arrays, following the same call,
    ''' clean or zero-fill sequence as the other array overloads.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("OBV", "VTIndi110.COnBalanceVolume", "Indicator", "", "", "C,V")> _
    Public Function OnBalanceVolume(ByVal afClose() As Single, ByVal afVolume() As Single) As Single()
        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            ' The range and the fallback size come from afClose only.
            Dim nLast As Integer = afClose.Length

            abOK = moIndicators.indOnBalanceVol( _
                    nFirst, nLast, afClose, afVolume, asngReturn _
            )

            ' On success the library's array is returned even when CleanData reports a problem;
            ' only the failure flag records it.
            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' Yields Length zeros aligned with the close bars, or an empty array for empty
                ' input.
                ReDim asngReturn(afClose.Length - 1)
            End If

            OnBalanceVolume = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function

    ''' <summary>
    ''' Parabolic SAR on the current symbol's high, low and close. fSARStep and fSARMax reach the
    ''' library unchanged.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("SAR", "VTIndi110.CParabolicSAR", "Indicator", "", "", "H,L,C")> _
    Public Function ParabolicSAR( _
        ByVal fSARStep As Single, ByVal fSARMax As Single) As Single()

        Dim asLastError As String = String.Empty

        Try
            ' The argument order must match the array overload: high, low and close first, then
            ' step, then maximum.
            Return ParabolicSAR(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, fSARStep, fSARMax)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function

    ''' <summary>
    ''' Parabolic SAR over explicit high, low and close arrays. The bar count is taken from afHigh,
    ''' so afLow and afClose are expected to be at least that long.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("SAR", "VTIndi110.CParabolicSAR", "Indicator", "", "", "H,L,C")> _
    Public Function ParabolicSAR( _
        ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
        ByVal fSARStep As Single, ByVal fSARMax As Single) As Single()

        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            Dim nLast As Integer = afHigh.Length

            ' fSARStep and fSARMax are not checked here, so any range handling for them happens
            ' inside indParabolicSAR.
            abOK = moIndicators.indParabolicSAR( _
                    nFirst, nLast, afHigh, afLow, afClose, fSARStep, fSARMax, asngReturn _
            )

            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' The zero-filled fallback is sized from afHigh, the same array that sets nLast.
                ReDim asngReturn(afHigh.Length - 1)
            End If

            ParabolicSAR = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function


    ''' <summary>
    ''' Percentage volume oscillator on the current symbol's volume. The two period counts are
    ''' forwarded in the same order.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("PCTVOL", "VTIndi110.CPercVolOscillator", "Indicator", "", "", "V")> _
    Public Function PercentageVolumeOscillator( _
        ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim asLastError As String = String.Empty

        Try
            Return PercentageVolumeOscillator(SymbolData.ArrVolume, nPeriods1, nPeriods2)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function

    ''' <summary>
    ''' Computes the oscillator over an explicit volume array. nPeriods1 and nPeriods2 are passed
    ''' unchanged, and this code does not check that they are positive or ordered.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("PCTVOL", "VTIndi110.CPercVolOscillator", "Indicator", "", "", "V")> _
    Public Function PercentageVolumeOscillator( _
        ByVal afVolume() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            Dim nLast As Integer = afVolume.Length

            ' Volume is the only input series, so afVolume alone sets both the range and the
            ' fallback length.
            abOK = moIndicators.indPercentageVolumeOscillator( _
                    nFirst, nLast, afVolume, nPeriods1, nPeriods2, asngReturn _
            )

            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' For example, 100 volume bars yield 100 zeros when the library reports failure.
                ReDim asngReturn(afVolume.Length - 1)
            End If

            PercentageVolumeOscillator = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function

    ''' <summary>
    ''' Positive volume index on the current symbol's close and volume.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("PVI", "VTIndi110.CPosVolIndex", "Indicator", "", "", "C,V")> _
    Public Function PositiveVolumeIndex() As Single()
        Dim asLastError As String = String.Empty

        Try
            Return PositiveVolumeIndex(SymbolData.ArrClose, SymbolData.ArrVolume)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function

    ''' <summary>
    ''' Computes the positive volume index over explicit arrays, calling indPosVolumeIndex with the
    ''' same arguments NegativeVolumeIndex gives indNegVolumeIndex.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("PVI", "VTIndi110.CPosVolIndex", "Indicator", "", "", "C,V")> _
    Public Function PositiveVolumeIndex( _
        ByVal afClose() As Single, ByVal afVolume() As Single) As Single()

        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            ' The range and the fallback array are again based on afClose, not afVolume.
            Dim nLast As Integer = afClose.Length

            abOK = moIndicators.indPosVolumeIndex( _
                    nFirst, nLast, afClose, afVolume, asngReturn _
            )

            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ReDim asngReturn(afClose.Length - 1)
            End If

            PositiveVolumeIndex = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function
#End Region

#Region " Price Indicators "

    ''' <summary>
    ''' Price oscillator on the current symbol's closes. The periods are forwarded in order.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("PRO", "VTIndi110.CPriceOscillator", "Indicator", "", "", "C")> _
    Public Function PriceOscillator( _
        ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()
        Dim asLastError As String = String.Empty

        Try
            Return PriceOscillator(SymbolData.ArrClose, nPeriods1, nPeriods2)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function

    ''' <summary>
    ''' Takes any single series in afData, so a caller can apply the oscillator to data other than
    ''' closes. The parameterless-data overload always supplies closes.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("PRO", "VTIndi110.CPriceOscillator", "Indicator", "", "", "C")> _
    Public Function PriceOscillator( _
        ByVal afData() As Single, ByVal nPeriods1 As Integer, ByVal nPeriods2 As Integer) As Single()

        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            Dim nLast As Integer = afData.Length

            ' The two periods are passed straight through, and the result has one element per
            ' element of afData on both the success and failure paths.
            abOK = moIndicators.indPriceOscillator( _
                    nFirst, nLast, afData, nPeriods1, nPeriods2, asngReturn _
            )

            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ReDim asngReturn(afData.Length - 1)
            End If

            PriceOscillator = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function

    ''' <summary>
    ''' Rate of change on the current symbol's closes over nPeriods bars.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("ROC", "VTIndi110.CPriceRateChange", "Indicator", "", "", "C")> _
    Public Function PriceRateOfChange(ByVal nPeriods As Integer) As Single()
        Dim asLastError As String = String.Empty

        Try
            Return PriceRateOfChange(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function

    ''' <summary>
    ''' Computes the rate of change over any explicit series, forwarding nPeriods without checking
    ''' it.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("ROC", "VTIndi110.CPriceRateChange", "Indicator", "", "", "C")> _
    Public Function PriceRateOfChange( _
        ByVal afData() As Single, ByVal nPeriods As Integer) As Single()

        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            Dim nLast As Integer = afData.Length

            abOK = moIndicators.indPriceRateOfChange( _
                    nFirst, nLast, afData, nPeriods, asngReturn _
            )

            ' On success the library output is returned even if CleanData fails; on failure the
            ' caller gets Length zeros.
            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ReDim asngReturn(afData.Length - 1)
            End If

            PriceRateOfChange = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function

    ''' <summary>
    ''' Exposes the first output of indRandomWalk for the current symbol. Its CProperty carries
    ''' ShortsOnly, while RandomWalkLow's carries LongsOnly.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("RWI_HIGH", "VTIndi110.CRandomWalk", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.ShortsOnly)> _
    Public Function RandomWalkHigh( _
        ByVal nLBMin As Integer, ByVal nLBMax As Integer) As Single()

        Dim asLastError As String = String.Empty

        Try
            ' nLBMin and nLBMax pass through in the same order to the array overload.
            Return RandomWalkHigh(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nLBMin, nLBMax)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first of the three output arrays that indRandomWalk fills. The other two are
    ''' received into local arrays and discarded.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("RWI_HIGH", "VTIndi110.CRandomWalk", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.ShortsOnly)> _
    Public Function RandomWalkHigh( _
        ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
        ByVal nLBMin As Integer, ByVal nLBMax As Integer) As Single()

        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            Dim nLast As Integer = afHigh.Length

            ' These locals only receive the library outputs this function does not return, and
            ' they go out of scope when the function ends.
            Dim asngDummy1() As Single
            Dim asngDummy2() As Single

            ' The output position decides which series is returned: the first output slot goes to
            ' asngReturn here, while RandomWalkLow puts it in the second slot. Swapping the
            ' arguments would swap the two indicators.
            abOK = moIndicators.indRandomWalk( _
                    nFirst, nLast, afHigh, afLow, afClose, nLBMin, nLBMax, _
                    asngReturn, asngDummy1, asngDummy2 _
            )

            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' The zero-filled fallback is sized from afHigh, matching nLast.
                ReDim asngReturn(afHigh.Length - 1)
            End If

            RandomWalkHigh = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function

    ''' <summary>
    ''' Exposes the second output of indRandomWalk for the current symbol, using the same lookback
    ''' bounds as RandomWalkHigh.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("RWI_LOW", "VTIndi110.CRandomWalk", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsOnly)> _
    Public Function RandomWalkLow( _
        ByVal nLBMin As Integer, ByVal nLBMax As Integer) As Single()

        Dim asLastError As String = String.Empty

        Try
            Return RandomWalkLow(SymbolData.ArrHigh, SymbolData.ArrLow, SymbolData.ArrClose, nLBMin, nLBMax)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function

    ''' <summary>
    ''' Runs the same library call as RandomWalkHigh but keeps the second output array. The first
    ''' and third outputs go to throwaway locals.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("RWI_LOW", "VTIndi110.CRandomWalk", "Indicator", "", "", "H,L,C", CProperty.enuLongsShorts.LongsOnly)> _
    Public Function RandomWalkLow( _
        ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, _
        ByVal nLBMin As Integer, ByVal nLBMax As Integer) As Single()

        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            Dim nLast As Integer = afHigh.Length

            Dim asngDummy1() As Single
            Dim asngDummy2() As Single

            ' asngReturn sits in the second output position here. That position is the only
            ' difference from the RandomWalkHigh call.
            abOK = moIndicators.indRandomWalk( _
                    nFirst, nLast, afHigh, afLow, afClose, nLBMin, nLBMax, _
                    asngDummy1, asngReturn, asngDummy2 _
            )

            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' A failed call still returns an array aligned with afHigh, or an empty array for
                ' empty input.
                ReDim asngReturn(afHigh.Length - 1)
            End If

            RandomWalkLow = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function

    ''' <summary>
    ''' Relative strength of the current symbol's closes against the closes of sRefSymbol, with the
    ''' unit fixed by the array overload.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("RS", "VTIndi110.CRelativeStrength", "Indicator", "", "", "")> _
    Public Function RelativeStrength( _
        ByVal nPeriods As Integer, _
        ByVal sRefSymbol As String) As Single()

        Dim asLastError As String = String.Empty

        Try
            Return RelativeStrength(SymbolData.ArrClose, nPeriods, sRefSymbol)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function

    ''' <summary>
    ''' Compares afData with the reference symbol's closes over nPeriods, always using
    ''' enuUnitType.enuUnitReturn as the unit.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("RS", "VTIndi110.CRelativeStrength", "Indicator", "", "", "")> _
    Public Function RelativeStrength( _
        ByVal afData() As Single, _
        ByVal nPeriods As Integer, _
        ByVal sRefSymbol As String) As Single()

        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            ' Only afData sets the range and the fallback length; the reference series from
            ' GetClose is not measured here.
            Dim nLast As Integer = afData.Length

            ' The argument order differs from the other indicators here: nPeriods and the unit
            ' come before the two data arrays. GetClose runs as an argument before the library
            ' call, so an exception it raises is handled by this function's catch.
            abOK = moIndicators.indRelativeStrength( _
                    nFirst, nLast, nPeriods, enuUnitType.enuUnitReturn, _
                    afData, GetClose(sRefSymbol), asngReturn _
            )

            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ReDim asngReturn(afData.Length - 1)
            End If

            RelativeStrength = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function

    ''' <summary>
    ''' Same comparison as the two-argument form, but the caller chooses the unit. Closes come from
    ''' SymbolData.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("RS", "VTIndi110.CRelativeStrength", "Indicator", """$SPX""", "", "")> _
    Public Function RelativeStrength( _
        ByVal nPeriods As Integer, _
        ByVal sRefSymbol As String, _
        ByVal nUnit As enuUnitType) As Single()

        Dim asLastError As String = String.Empty

        Try
            ' Forwards the caller's nUnit rather than a fixed value, so this overload and the
            ' array overload it calls are the only ones where the unit can vary.
            Return RelativeStrength(SymbolData.ArrClose, nPeriods, sRefSymbol, nUnit)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes relative strength over explicit data against sRefSymbol's closes, in the unit the
    ''' caller supplies.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("RS", "VTIndi110.CRelativeStrength", "Indicator", """$SPX""", "", "")> _
    Public Function RelativeStrength( _
        ByVal afData() As Single, _
        ByVal nPeriods As Integer, _
        ByVal sRefSymbol As String, _
        ByVal nUnit As enuUnitType) As Single()

        Dim asLastError As String = String.Empty

        Try
            Dim abOK As Boolean
            Dim asngReturn() As Single

            Dim nFirst As Integer = 0
            Dim nLast As Integer = afData.Length

            ' nUnit goes to the library unchanged. The shorter overload always passes
            ' enuUnitType.enuUnitReturn here.
            abOK = moIndicators.indRelativeStrength( _
                    nFirst, nLast, nPeriods, nUnit, _
                    afData, GetClose(sRefSymbol), asngReturn _
            )

            If abOK Then
                If Not VTIndi110.CIndicatorLib.CleanData(asngReturn) Then _SetVBAFailure(True)
            Else
                _SetVBAFailure(True)
                ' The fallback length follows afData, so the result aligns with the series being
                ' measured, not with the reference symbol.
                ReDim asngReturn(afData.Length - 1)
            End If

            RelativeStrength = asngReturn

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try

    End Function


    ''' <summary>
    ''' Relative strength index on the current symbol's closes over nPeriods bars.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("RSI", "VTIndi110.CRelStrengthIndex", "Indicator", "", "", "C")> _
    Public Function RelativeStrengthIndex(ByVal nPeriods As Integer) As Single()
        Dim asLastError As String = String.Empty

        Try
            ' Passes the closes and nPeriods to the overload that takes an explicit array; any
            ' output cleaning or failure handling happens in that overload.
            Return RelativeStrengthIndex(SymbolData.ArrClose, nPeriods)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), asLastError)
            ' If an accepted exception reaches this handler, the Return is skipped and the caller
            ' receives Nothing instead of an array.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & asLastError, False)
        End Try
    End Function


#End Region

#End Region


End Module

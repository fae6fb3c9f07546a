' Wraps an error-handling module behind a COM-visible class and defines four chart indicators
' (on-balance volume, opening price, parabolic SAR and a percentage volume oscillator) on a shared
' indicator base class. Each indicator's constructor registers its description, type, parameters
' and display lines. Plot and GetEntryFilterData both ask the indicator library for the series,
' from the data provider's arrays and the parameter values held in mafParamValue. Plot then draws
' that series; GetEntryFilterData hands it back. Every public member runs its work inside the same
' exception filter, which collects native exception details before LogError records them.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports System.Drawing


''' <summary>
''' The two GUIDs passed to ComClass fix the class and interface identities seen by COM clients, so
''' changing either breaks existing registrations.
''' </summary>
<ComClass("D02CA785-496E-4B39-AF6C-C0C35482CE3C", "E47AF934-9E2A-4182-BD65-FBDB9C032DF8")>
Public Class CNSIndicatorMain

    ''' <summary>
    ''' Forwards the log path and file name to the error module; it is meant to be the first call on
    ''' this class, before errors can be logged anywhere.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)

        Dim sExceptionInfo As String = String.Empty

        Try

            ZenveLor.modOTError.InitError(sPath, sLogFileName)

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            ' The When filter runs before the stack unwinds, so GetExceptionPointers still points
            ' at the exception in flight and FilterNativeException can fill sExceptionInfo from
            ' it. If the filter returns False, the exception is not caught here and passes to the
            ' caller.
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Reports the error module's flag; if the call throws and is caught, the function returns its
    ''' default value False.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try

            ErrorOccurred = ZenveLor.modOTError.ErrorOccurred()

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Function

    ''' <summary>
    ''' Clears the error module's state so that a later ErrorOccurred call reflects only new errors.
    ''' </summary>
    Public Sub ResetError()

        Dim sExceptionInfo As String = String.Empty

        Try

            ZenveLor.modOTError.ResetError()

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Raises a deliberate error so callers can check the whole filter and logging path end to end
    ''' without a real failure.
    ''' </summary>
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)

        Dim sExceptionInfo As String = String.Empty

        Try

            ' The raised number is -1 when bErrorHasBeenSolved is True and -2 otherwise. The
            ' resulting exception goes through the same filter and LogError as any real failure.
            Err.Raise(IIf(bErrorHasBeenSolved, -1, -2), "CNSIndicatorMain.TestErrorHandling", "Testing error handling")

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Passes an exception type name to the error module's filter list.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String)

        Dim sExceptionInfo As String = String.Empty

        Try

            ZenveLor.modOTError.AddFilterException(sExceptionTypeName)

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Overload that passes an error number along with the exception type name.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)

        Dim sExceptionInfo As String = String.Empty

        Try

            ZenveLor.modOTError.AddFilterException(sExceptionTypeName, nErrorNr)

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Sub

End Class

''' <summary>
''' On-balance volume: a single-line accumulation indicator with no parameters, computed from closes
''' and volumes.
''' </summary>
Public NotInheritable Class COnBalanceVolume

    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("On Balance Volume", "OBV", "The running sum of the volume of up closes less that of down closes.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeAccumulation)
        ' Declares one display line, so only slot 0 of manLineColor, manLineStyle and manLineWidth
        ' is read by Plot.
        InitializeDisplaySettings(1, New String() {"OBV"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sExceptionInfo As String = String.Empty
        Dim afIndicator() As Single

        Try
            With oDP
                ' The library fills afIndicator for records 0 to NumRec - 1 and returns True on
                ' success; on False nothing is drawn.
                If (oIndicators.indOnBalanceVol(0, .NumRec, .ArrClose(), .ArrVolume(), afIndicator) = True) Then
                    With oPlot
                        ' With only one line, the same array fills every array argument of the
                        ' full-pane plot and both arguments of the automatic scale.
                        .PlotFullIndicator(0, oDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                        .PlotFullScaleAuto(afIndicator, afIndicator)
                    End With
                End If
            End With
        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Sub

    ''' <summary>
    ''' There are no parameters to check, so this returns True and leaves sErrorDescription
    ''' unchanged.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try

            ValidParameters = True

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try

            With oDP
                ' The result of the library call becomes the return value, so a failed calculation
                ' reports False to the caller.
                GetEntryFilterData = oIndicators.indOnBalanceVol(0, .NumRec, .ArrClose(), .ArrVolume(), afLongIndicator)
                If (GetEntryFilterData = True) Then
                    ' Arrays are reference types, so long and short end up naming the same array.
                    ' bSeperateArrays = False tells the caller there is one series. On failure
                    ' afShortIndicator keeps whatever the caller passed in.
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Function

End Class

''' <summary>
''' Opening price drawn on the price pane; it needs no calculation, so it never calls the indicator
''' library.
''' </summary>
Public NotInheritable Class COpenPrice

    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Open", "OPEN", "The opening prices.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeDisplaySettings(1, New String() {"Open"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sExceptionInfo As String = String.Empty

        Try

            With oDP
                ' PlotPriceIndicator draws on the price pane, from index 0 to NumRec - 1, the
                ' array ArrOpen returns.
                oPlot.PlotPriceIndicator(0, .NumRec - 1, .ArrOpen, manLineColor(0), manLineStyle(0), manLineWidth(0))
            End With

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try

            ValidParameters = True

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try

            With oDP
                ' afLongIndicator receives the array ArrOpen returns, while afShortIndicator gets
                ' its own Clone of it. A change made through the short array therefore cannot
                ' alter the long one.
                afLongIndicator = oDP.ArrOpen
                afShortIndicator = DirectCast(afLongIndicator.Clone(), Single())
                bSeperateArrays = False
                GetEntryFilterData = True
            End With

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Function

End Class

''' <summary>
''' Wilder's parabolic SAR, drawn on the price pane as alternating long and short stretches in the
''' two display styles.
''' </summary>
Public NotInheritable Class CParabolicSAR

    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Parabolic SAR", "SAR", "Wilder's parabolic stop and reverse.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Parameter 0 is the acceleration step (default 0.02) and parameter 1 the maximum factor
        ' (default 0.2). The constants below index mafParamValue in that order.
        InitializeParameters(2, New String() {"Step", "Maximum"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {0.02, 0.2})
        ' Two display lines: slot 0 styles long stretches and slot 1 styles short stretches.
        InitializeDisplaySettings(2, New String() {"SAR Long", "SAR Short"})
    End Sub

    Const mnSAR_PARAM_STEP As Integer = 0
    Const mnSAR_PARAM_MAX As Integer = 1


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try

            ' A step of zero or less is rejected here. The function then returns its default
            ' False, with sErrorDescription telling the user why.
            If (mafParamValue(mnSAR_PARAM_STEP) <= 0) Then
                sErrorDescription = "Step must be greater than zero (0)."
                Exit Function
            End If

            ValidParameters = True

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sExceptionInfo As String = String.Empty
        Dim afIndicator() As Single

        Try

            ' Returns without drawing when there are no records, when NumRec is below the step
            ' value, or when the step is negative. Because Or does not short-circuit, all three
            ' tests are evaluated.
            If (oDP.NumRec <= 0) Or (oDP.NumRec < mafParamValue(mnSAR_PARAM_STEP)) Or (mafParamValue(mnSAR_PARAM_STEP) < 0) Then Exit Sub

            With oDP
                ' afIndicator receives the computed SAR values by reference but is not used after
                ' the call; only the drawing matters here.
                PlotStopAndReverse(0, .NumRec, .ArrHigh(), .ArrLow(), .ArrClose(), mafParamValue(mnSAR_PARAM_STEP), mafParamValue(mnSAR_PARAM_MAX), afIndicator, oPlot, oIndicators, True)
            End With

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try

            With oDP
                ' Computes the same series Plot uses, from highs, lows and closes with the step
                ' and maximum parameters, without drawing anything.
                GetEntryFilterData = oIndicators.indParabolicSAR(0, .NumRec, .ArrHigh(), .ArrLow(), .ArrClose() _
                                                                 , mafParamValue(mnSAR_PARAM_STEP), mafParamValue(mnSAR_PARAM_MAX), afLongIndicator)
                If (GetEntryFilterData = True) Then
                    ' As in the other indicators, long and short share one array and
                    ' bSeperateArrays stays False.
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Function

    ''' <summary>
    ''' Computes the SAR series and, when bShouldPlot is True, splits the records into runs between
    ''' trend switches, then draws each run in the style of its trend. It returns the library's
    ''' success flag whether or not anything was drawn.
    ''' </summary>
    Private Function PlotStopAndReverse(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afArrClose() As Single _
                                        , ByVal fSARStep As Single, ByVal fSARMax As Single, ByRef afParabolicSAR() As Single, ByVal oPlot As CSystemPlotBase _
                                        , ByVal oIndicators As CIndicatorLibBase, ByVal bShouldPlot As Boolean) As Boolean

        ' Each entry in the two collections is a two-element Integer array holding the first and
        ' last day of one run.
        Dim bCalculated As Boolean
        Dim aoLongSwitchRange As New Collection
        Dim aoShortSwitchRange As New Collection
        Dim bSwitchedStartConds As Boolean
        Dim nLastSwitchDay As Integer
        Dim nSwitchCounter As Integer
        Dim nDay As Integer
        Dim nCurLineStyle As Short

        ' If the calculation fails, nothing is drawn and False is returned.
        bCalculated = oIndicators.indParabolicSAR(nStartRec, nNumRec, afHigh, afLow, afArrClose, fSARStep, fSARMax, afParabolicSAR)

        If (bCalculated = True) And (bShouldPlot = True) Then

            'SAR indicator (parabolic) adds a value to all days during the requested timeframe.  If the value is on the
            'underside of price in an up-trend, it plots it in the manLineColor(0) and style.  If the value rises
            'above price, it switches to a downtrend.  If the underside of price in a down-trend, the color and
            'style changes to manLineColor(1) and style.  I the value crossed price and becomes a resistance level, 
            'it switches to an up-trend and colors swithc to manLineColor(0) and col.

            nCurLineStyle = 1
            ' The walk starts in the long state (nCurLineStyle = 1), with nLastSwitchDay = 0, so
            ' the first recorded run starts at day 1.
            For nDay = nStartRec To (nStartRec + nNumRec) - 1
                If (nCurLineStyle = 1) Then
                    ' In the long state, a low below the SAR value marks a switch to short. The
                    ' run that ends here, including the switch day, was long, so it goes into
                    ' aoShortSwitchRange and is later drawn with slot 0.
                    If (afLow(nDay) < afParabolicSAR(nDay)) Then
                        'bullish trend to bearish trend
                        nCurLineStyle = -1
                        If (bSwitchedStartConds = False) Then
                            ' Example with nStartRec 0 and nNumRec 10: a switch to short on day 3
                            ' records {1, 3}, and nLastSwitchDay becomes 3.
                            aoShortSwitchRange.Add(New Integer() {nLastSwitchDay + 1, nDay})
                            nLastSwitchDay = nDay
                        End If
                        bSwitchedStartConds = False
                    End If

                Else
                    ' In the short state, a high above the SAR value marks a switch back to long.
                    ' The short run just ended goes into aoLongSwitchRange and is drawn with slot
                    ' 1.
                    If (afHigh(nDay) > afParabolicSAR(nDay)) Then
                        'bearish trend to bullish trend
                        nCurLineStyle = 1
                        If (bSwitchedStartConds = False) Then
                            ' Continuing the example, a switch back to long on day 7 records {4,
                            ' 7}, and nLastSwitchDay becomes 7.
                            aoLongSwitchRange.Add(New Integer() {nLastSwitchDay + 1, nDay})
                            nLastSwitchDay = nDay
                        End If
                        bSwitchedStartConds = False
                    End If
                End If
            Next

            'plot last range
            If (nLastSwitchDay + 1 < (nStartRec + nNumRec) - 1) AndAlso ((nStartRec + nNumRec) - 1 - (nLastSwitchDay + 1) > 0) Then
                ' The final open run takes the style of the current state. In the example it is
                ' days 8 to 9 in slot 0. It is drawn only when at least two days follow the last
                ' switch, so a switch on day 8 leaves day 9 undrawn.
                If (nCurLineStyle = 1) Then
                    oPlot.PlotPriceIndicator(nLastSwitchDay + 1, (nStartRec + nNumRec) - 1, afParabolicSAR, manLineColor(0), manLineStyle(0), manLineWidth(0))
                Else
                    oPlot.PlotPriceIndicator(nLastSwitchDay + 1, (nStartRec + nNumRec) - 1, afParabolicSAR, manLineColor(1), manLineStyle(1), manLineWidth(1))
                End If
            End If

            'plot the rest
            For Each aanDayRange() As Integer In aoShortSwitchRange
                ' Runs stored here ended with a switch to short, so they were long runs and use
                ' the long style of slot 0.
                oPlot.PlotPriceIndicator(aanDayRange(0), aanDayRange(1), afParabolicSAR, manLineColor(0), manLineStyle(0), manLineWidth(0))
            Next

            For Each aanDayRange() As Integer In aoLongSwitchRange
                ' Runs stored here ended with a switch to long, so they were short runs and use
                ' the short style of slot 1.
                oPlot.PlotPriceIndicator(aanDayRange(0), aanDayRange(1), afParabolicSAR, manLineColor(1), manLineStyle(1), manLineWidth(1))
            Next
        End If

        Return bCalculated

    End Function


End Class

''' <summary>
''' Percentage volume oscillator: a zero-centred line computed from volume alone, using a short and
''' a long period.
''' </summary>
Public NotInheritable Class CPercVolOscillator

    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Percentage Volume Oscillator", "PCTVOL", "The short less the long moving average of the volume, as a percentage of the long.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        ' Parameter 0 is the short period (default 12) and parameter 1 the long period (default
        ' 26). Both are accessed by literal index in the methods below.
        InitializeParameters(2, New String() {"Short Periods", "Long Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {12, 26})
        InitializeDisplaySettings(1, New String() {"PVO"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sExceptionInfo As String = String.Empty
        Dim afPVO() As Single

        Try
            With oDP
                ' The library returns True once it has filled afPVO for records 0 to NumRec - 1;
                ' otherwise nothing is plotted.
                If (oIndicators.indPercentageVolumeOscillator(0, .NumRec, .ArrVolume(), mafParamValue(0), mafParamValue(1), afPVO) = True) Then
                    With oPlot
                        ' With one line, afPVO fills every array argument of the plot and both
                        ' arguments of the automatic scale.
                        .PlotFullIndicator(0, oDP.NumRec - 1, afPVO, manLineColor(0), manLineStyle(0), manLineWidth(0), afPVO, afPVO)
                        .PlotFullScaleAuto(afPVO, afPVO)
                    End With
                End If
            End With
        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try

            ' The checks run in order and stop at the first failure. Both periods must be at least
            ' 1, and the short period must be strictly less than the long one. The defaults 12 and
            ' 26 pass, while 26 and 26 fail the third check.
            If (mafParamValue(0) < 1) Then
                sErrorDescription = "Short Periods cannot be less than one (1)."
                Exit Function
            ElseIf (mafParamValue(1) < 1) Then
                sErrorDescription = "Long Periods cannot be less than one (1)."
                Exit Function
            ElseIf (mafParamValue(0) >= mafParamValue(1)) Then
                sErrorDescription = "Short Periods cannot equal or be greater than Long Periods."
                Exit Function
            End If

            ValidParameters = True

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try

            With oDP
                ' Same calculation as Plot. The success flag becomes the return value, and on
                ' success long and short share the one resulting array.
                GetEntryFilterData = oIndicators.indPercentageVolumeOscillator(0, .NumRec, .ArrVolume(), mafParamValue(0), mafParamValue(1), afLongIndicator)
                If (GetEntryFilterData = True) Then
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With

        Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sExceptionInfo)
        End Try

    End Function

End Class

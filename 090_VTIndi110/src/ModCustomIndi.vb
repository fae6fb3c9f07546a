' Defines six chart indicators. Each is a sealed subclass of CIndicatorBase that hands the
' calculation to the indicator library passed in, and only wires parameters, plotting and filter
' output around that call. Each constructor registers the names, short code, description,
' indicator type, parameter names, kinds and defaults, and line labels with the base class. Later
' calls read the current values back through mafParamValue or ParameterValue. Plot and
' GetEntryFilterData take the bar arrays from the data provider, call the same library routine
' over records 0 to NumRec, and act only when it returns True. ValidParameters rejects any period
' below two (Typical Price has none), and each Plot, ValidParameters and GetEntryFilterData logs
' exceptions that pass the native-exception filter rather than rethrowing them.
Imports ZenveLor

#Region "Standard Indicators"

Public NotInheritable Class CTrixMomentum
    Inherits CIndicatorBase

    ''' <summary>
    ''' Registers one period parameter with a default of 9 and one plotted line; the Plot and filter
    ''' code below read that single parameter at index 0.
    ''' </summary>
    Public Sub New()
        InitializeDescription("TRIX Momentum", "TRIX_MOM", "The one-bar change of the triple exponential average of the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {9})
        InitializeDisplaySettings(1, New String() {"TRIX Momentum"})
    End Sub

    ''' <summary>
    ''' Computes the series into a fresh local array on each call and draws it over record indices 0
    ''' to NumRec - 1, so 500 bars plot indices 0 to 499. Nothing is drawn, and no scale is set,
    ''' when the library call returns False.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        ' Passed to the exception filter and appended under the native-exception heading when an
        ' error is logged.
        Dim sProcedure As String = String.Empty

        Try

            Dim afIndicator() As Single

            With oDP
                ' Convert.ToInt32 rounds the stored Single to the nearest integer with ties to
                ' even, so a stored 9 stays 9 and 2.5 becomes 2.
                If oIndicators.indTrixMomentum(0, .NumRec, .ArrClose, System.Convert.ToInt32(mafParamValue(0)), afIndicator) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                    ' The plotter fits the scale to the values in the same array that was just
                    ' drawn.
                    oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
                End If
            End With

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            ' Only exceptions accepted by the native filter reach here. They are logged with the
            ' managed stack plus the filter text, and Plot then returns normally with whatever was
            ' drawn before the failure.
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try


    End Sub
    ''' <summary>
    ''' A Boolean function starts out False, so an early Exit Function and a caught exception both
    ''' report the parameters as invalid. Only reaching the final assignment returns True.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            ' The check is on the raw Single, so 1.5 is rejected, while 2.4 passes and later
            ' converts to 2.
            If mafParamValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two (2)."
                Exit Function
            End If

            ValidParameters = True

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try

    End Function
    ''' <summary>
    ''' Fills afLongIndicator through the same library call and arguments as Plot, and returns that
    ''' call's success. bSeperateArrays is set False on every path that reaches it, whether the call
    ''' succeeded or not.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            With oDP
                GetEntryFilterData = oIndicators.indTrixMomentum(0, .NumRec, .ArrClose, System.Convert.ToInt32(mafParamValue(0)), afLongIndicator)
                If GetEntryFilterData Then
                    ' Array assignment copies the reference, so afShortIndicator and
                    ' afLongIndicator become one array and a change through either shows in both.
                    ' On failure, afShortIndicator keeps whatever the caller passed in.
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try


    End Function
End Class


Public NotInheritable Class CVolatilityBreakout
    Inherits CIndicatorBase

    ''' <summary>
    ''' Two period parameters: index 0 feeds the average true range and index 1 the median window,
    ''' with defaults of 14 and 5. Both calls below pass them to the library in that order, after
    ''' the open, high, low and close arrays.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Volatility Breakout", "VTY_BREAK", "The median over the median periods of the close's run from the open in average true ranges.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(2, New String() {"ATR Periods", "Median Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {14, 5})
        InitializeDisplaySettings(1, New String() {"Volatility Breakout"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sProcedure As String = String.Empty

        Try

            Dim afIndicator() As Single
            ' Five scale entries: the series maximum, fixed levels at 0.5, 0 and -0.5, and the
            ' series minimum. They run in descending order whenever the maximum is at least 0.5
            ' and the minimum at most -0.5.
            Dim afScaleValues(4) As Single, asScaleText(4) As String
            Dim afMax As Single, afMin As Single

            With oDP
                If oIndicators.indVolatilityBreakout(0, .NumRec, .ArrOpen, .ArrHigh, .ArrLow, .ArrClose, System.Convert.ToInt32(mafParamValue(0)), System.Convert.ToInt32(mafParamValue(1)), afIndicator) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)

                    ' The extremes are taken over the same 0 to NumRec range the indicator was
                    ' computed on, so the outer scale lines follow the plotted data.
                    afMin = oIndicators.indMin(0, .NumRec, afIndicator)
                    afMax = oIndicators.indMax(0, .NumRec, afIndicator)


                    afScaleValues(0) = afMax
                    afScaleValues(1) = 0.5
                    afScaleValues(2) = 0
                    afScaleValues(3) = -0.5
                    afScaleValues(4) = afMin

                    ' Only entries 1 to 3 get text; entries 0 and 4, the maximum and minimum, stay
                    ' Nothing.
                    asScaleText(1) = CStr(0.5)
                    asScaleText(2) = CStr(0)
                    asScaleText(3) = CStr(-0.5)

                    ' The leading 5 is the number of entries filled above. The arrays and the
                    ' count must change together if a level is added or removed.
                    oPlot.PlotFullScaleCustom(5, afScaleValues, asScaleText, afIndicator, afIndicator, False, oPlot.Palette(enuPCDPalette.enuPalScale))

                End If
            End With

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try

    End Sub
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            ' The periods are checked in order and the first failure wins, so with both set to 1
            ' only the ATR message is returned.
            If mafParamValue(0) < 2 Then
                sErrorDescription = "ATR Periods cannot be less than two (2)."
                Exit Function
            End If

            If mafParamValue(1) < 2 Then
                sErrorDescription = "Median Periods cannot be less than two (2)."
                Exit Function
            End If

            ValidParameters = True

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try

    End Function
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            With oDP
                ' Same routine and argument order as Plot, so the filter receives exactly the
                ' series that is drawn.
                GetEntryFilterData = oIndicators.indVolatilityBreakout(0, .NumRec, .ArrOpen, .ArrHigh, .ArrLow, .ArrClose, System.Convert.ToInt32(mafParamValue(0)), System.Convert.ToInt32(mafParamValue(1)), afLongIndicator)
                If GetEntryFilterData Then
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With


        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try


    End Function
End Class


Public NotInheritable Class CTypicalPrice
    Inherits CIndicatorBase

    ''' <summary>
    ''' Makes no InitializeParameters call, so this indicator has no parameters, and ValidParameters
    ''' below has nothing to check.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Typical Price", "TYPICAL", "(high + low + close) / 3.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeDisplaySettings(1, New String() {"Typical Price"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sProcedure As String = String.Empty

        Try

            Dim afIndicator() As Single

            With oDP
                ' Needs only high, low and close. Per the formula in the description, a bar with
                ' 12, 10 and 11 gives (12 + 10 + 11) / 3 = 11.
                If oIndicators.indTypicalPrice(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, afIndicator) Then
                    ' Uses PlotPriceIndicator instead of PlotFullIndicator and makes no scale
                    ' call, which matches the price-based type set in the constructor.
                    oPlot.PlotPriceIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
                End If
            End With

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try

    End Sub
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            ' Always True, since nothing is validated; the Try only matters if this assignment
            ' could fail.
            ValidParameters = True

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try

    End Function
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            With oDP
                ' Same call as Plot; with no parameters, the result depends only on the bar data.
                GetEntryFilterData = oIndicators.indTypicalPrice(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, afLongIndicator)
                If GetEntryFilterData Then
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With


        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try


    End Function
End Class

Public NotInheritable Class CUltimateOscillator
    Inherits CIndicatorBase

    ''' <summary>
    ''' Three period parameters at indices 0, 1 and 2, with defaults of 7, 14 and 28. The code reads
    ''' them by index, so their order must match the short, medium and long arguments of the library
    ''' call.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Ultimate Oscillator", "ULT", "Williams' ultimate oscillator of the short, medium and long periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(3, New String() {"Short Periods", "Medium Periods", "Long Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {7, 14, 28})
        InitializeDisplaySettings(1, New String() {"Ultimate Oscillator"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sProcedure As String = String.Empty

        Try

            Dim afIndicator() As Single
            ' Single-entry scale arrays for one labelled reference line at 50.
            Dim asScaleText(0) As String, afScaleValues(0) As Single

            With oDP
                ' Passes the stored Single period values as they are, while the filter path below
                ' converts them with Convert.ToInt32 first.
                If oIndicators.indUltimateOscillator(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, mafParamValue(0), mafParamValue(1), mafParamValue(2), afIndicator) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                    asScaleText(0) = "50"
                    afScaleValues(0) = 50
                    ' The leading 1 is the number of scale entries set just above.
                    oPlot.PlotFullScaleCustom(1, afScaleValues, asScaleText, afIndicator, afIndicator, True, oPlot.Palette(enuPCDPalette.enuPalScale))
                End If
            End With

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try

    End Sub
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            ' Each period is checked on its own. Nothing here requires short < medium < long, so
            ' 28, 14 and 7 are accepted.
            If mafParamValue(0) < 2 Then
                sErrorDescription = "Short Periods cannot be less than two (2)."
                Exit Function
            End If

            If mafParamValue(1) < 2 Then
                sErrorDescription = "Medium Periods cannot be less than two (2)."
                Exit Function
            End If

            If mafParamValue(2) < 2 Then
                sErrorDescription = "Long Periods cannot be less than two (2)."
                Exit Function
            End If

            ValidParameters = True

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try

    End Function
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            With oDP
                ' Ties round to even here, so a stored 14.5 becomes 14 and 15.5 becomes 16.
                GetEntryFilterData = oIndicators.indUltimateOscillator(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, System.Convert.ToInt32(mafParamValue(0)), System.Convert.ToInt32(mafParamValue(1)), System.Convert.ToInt32(mafParamValue(2)), afLongIndicator)
                If GetEntryFilterData Then
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With


        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try


    End Function
End Class

Public NotInheritable Class CVerticalHorizontalFilter
    Inherits CIndicatorBase

    ''' <summary>
    ''' Level type with one period parameter, defaulting to 28.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Vertical Horizontal Filter", "VHF", "The period's high-low range over the sum of the closes' changes: high when trending.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {28})
        InitializeDisplaySettings(1, New String() {"VHF"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sProcedure As String = String.Empty

        Try

            Dim afIndicator() As Single

            With oDP
                ' Reads the period through ParameterValue rather than the mafParamValue array used
                ' by the classes above. Only closes go to the library.
                If oIndicators.indVerticalHorizontalFilter(0, .NumRec, .ArrClose, System.Convert.ToInt32(ParameterValue(0)), afIndicator) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                    oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
                End If
            End With

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try


    End Sub
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            ' Same two-period minimum as the other indicators, read through ParameterValue.
            If ParameterValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two (2)."
                Exit Function
            End If

            ValidParameters = True

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try

    End Function
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            With oDP
                ' Uses the same ParameterValue read and rounding as Plot, so both paths use the
                ' same period.
                GetEntryFilterData = oIndicators.indVerticalHorizontalFilter(0, .NumRec, .ArrClose, System.Convert.ToInt32(ParameterValue(0)), afLongIndicator)
                If GetEntryFilterData Then
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try


    End Function
End Class

Public NotInheritable Class CVolAccumulation
    Inherits CIndicatorBase

    ''' <summary>
    ''' Accumulation type with one period parameter, defaulting to 14.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Volume Accumulation", "VACC", "The volume weighted by where the close lies in each bar, summed over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeAccumulation)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"Volume Accumulation"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sProcedure As String = String.Empty

        Try
            Dim afIndicator() As Single

            With oDP
                ' Takes open, high, low, close and volume. A fixed 0 sits between the period and
                ' the output array in both Plot and GetEntryFilterData, so the two paths produce
                ' the same series.
                If oIndicators.indVolAccumulation(0, .NumRec, .ArrOpen, .ArrHigh, .ArrLow, .ArrClose, .ArrVolume, System.Convert.ToInt32(ParameterValue(0)), 0, afIndicator) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                    oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
                End If
            End With

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try


    End Sub
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            ' A period of 1, or any fraction below 2, is rejected before any library call is made.
            If ParameterValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two (2)."
                Exit Function
            End If

            ValidParameters = True

        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try

    End Function
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sProcedure As String = String.Empty

        Try

            With oDP
                ' Same arguments as Plot, including the fixed 0, so the filter series matches the
                ' plotted one.
                GetEntryFilterData = oIndicators.indVolAccumulation(0, .NumRec, .ArrOpen, .ArrHigh, .ArrLow, .ArrClose, .ArrVolume, System.Convert.ToInt32(ParameterValue(0)), 0, afLongIndicator)
                If GetEntryFilterData Then
                    afShortIndicator = afLongIndicator
                End If
                bSeperateArrays = False
            End With


        Catch e As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcedure)
            LogError(e, Err.Number, Err.Description, e.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sProcedure, False)
        End Try


    End Function

End Class

#End Region

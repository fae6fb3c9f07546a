' Exposes script-language functions that each return one Single per bar of the shared SymbolData
' series. The plug-in functions look up an indicator display name in CLanguageLib.mcolIndicators
' to get a ProgID and create the indicator through gdelCreatePlottable. They then fill its
' parameters, run GetEntryFilterData against SymbolData, pass the chosen long or short array
' through CleanData and return it. An unknown name or a failed run instead calls
' _SetVBAFailure(True) and returns a zero-filled array sized NumRec. The clock functions read
' SymbolData.ArrDate and emit a -1/0 flag, a date part or a bar count for each bar. Every public
' function wraps its work in a Try whose Catch filter is modOTError.FilterNativeException; when
' that filter accepts, the error is logged and the function reaches its end, returning Nothing.
Imports ZenveLor
Imports Editor

Partial Public Module _modIndicators

#Region "******** PLUG-IN INDICATORS ********"

    ''' <summary>
    ''' Asks for the short-side output (bLong False) of the indicator registered as "Double
    ''' Stochastic", passing the range and EMA period counts as its first two parameters in that
    ''' order.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("DSTrigger", "VTUltimateIndicatorSuite110.CIndicatorDoubleStochastic", "Plugins", "", "", "", CProperty.enuLongsShorts.enuShorts)> _
    Public Function DSTrigger(ByVal nRangePeriods As Integer, ByVal nEMAPeriods As Integer) As Single()
        ' Handed to the Catch filter and appended to the logged stack text under the native
        ' exception heading.
        Dim sNativeException As String = String.Empty

        Try
            Dim sIndicatorName As String = "Double Stochastic"
            Dim bLong As Boolean = False
            Dim afParam(1) As Single
            ' Integer periods widen to Single because every plug-in parameter travels through the
            ' same Single array; the order must match the indicator's parameter order, since
            ' IndicatorData assigns them by index.
            afParam(0) = nRangePeriods
            afParam(1) = nEMAPeriods
            ' An existing array passed to a ParamArray parameter is handed over as it is, so
            ' PluginData sees these two values rather than a one-element array wrapping them.
            Return PluginData(sIndicatorName, bLong, afParam)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            ' When the filter accepts, the error is only logged and control reaches End Function,
            ' so the caller receives Nothing instead of a per-bar array; exceptions the filter
            ' rejects keep propagating.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Same path as DSTrigger, but with one period parameter and the long-side output of "Hull
    ''' Moving Average".
    ''' </summary>
    <COTLanguageFunctions(), CProperty("HullMA", "VTUltimateIndicatorSuite110.CIndicatorHullMA", "Plugins", "", "", "", CProperty.enuLongsShorts.enuLongs)> _
    Public Function HullMA(ByVal nPeriods As Integer) As Single()
        Dim sNativeException As String = String.Empty

        Try
            Dim sIndicatorName As String = "Hull Moving Average"
            Dim bLong As Boolean = True
            Dim afParam(0) As Single
            afParam(0) = nPeriods
            Return PluginData(sIndicatorName, bLong, afParam)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Routed through PluginMRS rather than PluginData because this indicator also takes a
    ''' reference symbol string, which the Single-only parameter path cannot carry.
    ''' </summary>
    <CProperty("MRPS", "VTUltimateIndicatorSuite110.CIndicatorMansfieldRelPerf", "Plugins", "", "", "", CProperty.enuLongsShorts.enuLongs), COTLanguageFunctions()> _
    Public Function MRS(ByVal nPeriod As Integer, ByVal sRefSymbol As String) As Single()
        Dim sNativeException As String = String.Empty

        Try
            Return PluginMRS("Mansfield Relative Strength", nPeriod, sRefSymbol)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the named indicator from a numeric period, a data-period slot fixed at zero and a
    ''' reference symbol string, then returns its long output. Unlike IndicatorData, it also passes
    ''' the indicator through gdelLoadPlottableStrategyBlock before running it.
    ''' </summary>
    Private Function PluginMRS(ByVal sIndicatorName As String, _
                            ByVal nPeriod As Integer, _
                            ByVal sRefSymbol As String) As Single()

        ' Written into parameter slot 1 as a number before that slot is set again as a string from
        ' sRefSymbol.
        Const kDefaultDataPeriod As Integer = 0

        Dim adfOutput() As Single
        Dim adfStartParams() As Single
        Dim adfOutputShort() As Single
        Dim bReversed As Boolean

        ' Two slots: index 0 holds the period and index 1 the data period. The loop below reads
        ' one slot per reported parameter, so it relies on the indicator reporting no more than
        ' two.
        ReDim adfStartParams(1)
        adfStartParams(0) = nPeriod
        adfStartParams(1) = kDefaultDataPeriod

        If CLanguageLib.mcolIndicators.Contains(sIndicatorName) Then

            Dim indi As CIndicatorBase
            Dim sProgID As String
            Dim p As Integer

            ' The collection maps a display name to the ProgID string used to create the
            ' plottable; the Contains check above keeps unknown names from reaching this lookup.
            sProgID = CLanguageLib.mcolIndicators(sIndicatorName)
            indi = gdelCreatePlottable(sProgID)

            For p = 0 To indi.NumParameters - 1
                indi.ParameterValue(p) = adfStartParams(p)
            Next p

            ' Comes after the numeric loop, so the symbol string is the last value written to
            ' parameter 1.
            indi.ParameterValueString(1) = sRefSymbol
            ' The returned object replaces the original reference, so the run below uses whatever
            ' gdelLoadPlottableStrategyBlock hands back.
            indi = gdelLoadPlottableStrategyBlock(indi)

            'do this to load parameter default, load external data etc.
            If indi.GetEntryFilterData(SymbolData, _
                                        New VTIndi110.CIndicatorLib, adfOutput, adfOutputShort, bReversed) Then
                'clean the data
                VTIndi110.CIndicatorLib.CleanData(adfOutput)
                ' The long array is returned whichever side the script wanted, since this path
                ' takes no bLong argument.
                Return adfOutput
            End If
        End If

        ' Reached when the name is not registered or GetEntryFilterData returns False; the failure
        ' flag is raised before a placeholder array is built.
        _SetVBAFailure(True)

        'never get here but return something in-case it occurs
        ReDim adfOutput(SymbolData.NumRec - 1)
        ' ReDim with NumRec - 1 gives NumRec zeros, one per bar; with NumRec of 0 the bound is -1
        ' and the array is empty.
        Return adfOutput
    End Function
    
    ''' <summary>
    ''' Resolves a display name to its ProgID and delegates to IndicatorData, passing the bLong flag
    ''' and parameter array through unchanged.
    ''' </summary>
    Private Function PluginData(ByVal sIndicatorName As String, _
                                ByVal bLong As Boolean, _
                                ByVal ParamArray afParam() As Single) As Single()
        If CLanguageLib.mcolIndicators.Contains(sIndicatorName) Then
            Dim sProgID As String
            sProgID = CLanguageLib.mcolIndicators(sIndicatorName)
            Return IndicatorData(sProgID, bLong, afParam)
        End If

        ' Only an unknown name leads here; a failed run inside IndicatorData raises the flag and
        ' returns its own placeholder there.
        _SetVBAFailure(True)

        'never get here but return something in-case it occurs
        Dim afOutput() As Single
        ReDim afOutput(SymbolData.NumRec - 1)
        Return afOutput
    End Function

    ''' <summary>
    ''' Creates the plottable from a ProgID, copies the Single parameters into it by index, runs it
    ''' over SymbolData and returns the cleaned long or short array chosen by bLong.
    ''' </summary>
    Private Function IndicatorData(ByVal sProgID As String, ByVal bLong As Boolean, ByVal ParamArray afParam() As Single) As Single()
        Dim afOutputLong() As Single
        Dim afOutputShort() As Single
        Dim bReversed As Boolean
        Dim indi As CIndicatorBase
        Dim p As Integer

        '*****************************************************************************
        'create the indicator and set its parameters
        indi = gdelCreatePlottable(sProgID)
        ' A Nothing array leaves every parameter at whatever value the new indicator starts with.
        If Not afParam Is Nothing Then
            ' Values beyond NumParameters are ignored: three values passed to a two-parameter
            ' indicator set parameters 0 and 1 and drop the third.
            If indi.NumParameters <= afParam.Length Then
                For p = 0 To indi.NumParameters - 1
                    indi.ParameterValue(p) = afParam(p)
                Next p
            Else
                'This handles a problem with DB Indicators.  They swapped between ver 4 and ver 5.  The compiled code (plugin) had different values from what the list
                'of current indi's.
                If sProgID.IndexOf("VTMoneyZoneTwo") >= 0 Then
                    ' With fewer values than parameters, a VTMoneyZoneTwo ProgID gets all values
                    ' but the last at matching indexes, and the last value goes to the indicator's
                    ' last parameter. For example, with four parameters and three values,
                    ' parameters 0 and 1 get values 0 and 1, parameter 3 gets value 2, and
                    ' parameter 2 keeps its initial value. Any other ProgID with too few values
                    ' gets no parameters set at all.
                    For p = 0 To afParam.Length - 2
                        indi.ParameterValue(p) = afParam(p)
                    Next p
                    indi.ParameterValue(indi.NumParameters - 1) = afParam(afParam.Length - 1)
                End If
            End If
        End If

        '*****************************************************************************
        'then run the indicator and get the data
        If indi.GetEntryFilterData(SymbolData, New VTIndi110.CIndicatorLib, afOutputLong, afOutputShort, bReversed) Then
            'return long if that is what they want
            If bLong Then
                ' CleanData runs only on the side being returned, so the other array stays as
                ' GetEntryFilterData produced it.
                VTIndi110.CIndicatorLib.CleanData(afOutputLong)
                Return afOutputLong
            Else
                VTIndi110.CIndicatorLib.CleanData(afOutputShort)
                Return afOutputShort
            End If
        End If

        ' Reached only when GetEntryFilterData returns False.
        _SetVBAFailure(True)

        'never get here but return something in-case it occurs
        ReDim afOutputLong(SymbolData.NumRec - 1)
        ' ReDim without Preserve allocates a fresh array, so whatever the failed run left in
        ' afOutputLong is replaced by NumRec zeros.
        Return afOutputLong
    End Function

    'THIS FUNCTIONALITY IS FOR SDK VIEW ONLY!!! not be called by the runtime
    Public Function SDKData(ByVal sIndicatorName As String, _
                            ByVal bLong As Boolean, _
                            ByVal atParam() As ParameterInfo) As Single()
        ' Takes typed ParameterInfo entries instead of Singles, so string and enum parameters can
        ' be set as text; atParam must hold at least NumParameters entries because each index is
        ' read directly.
        Dim afOutputLong() As Single
        Dim afOutputShort() As Single
        Dim bReversed As Boolean
        Dim sNativeException As String = String.Empty

        Try
            'Note: If it doesn't contain the indicator, then _SetVBAFailure and avoid following call!
            If CLanguageLib.mcolIndicators.Contains(sIndicatorName) Then

                Dim p As Integer
                Dim indi As CIndicatorBase
                Dim sProgID As String

                sProgID = CLanguageLib.mcolIndicators(sIndicatorName)
                indi = gdelCreatePlottable(sProgID)

                ' Each parameter's declared type chooses the setter: string and enum parameters
                ' take sValue, and every other type takes nValue.
                For p = 0 To indi.NumParameters - 1
                    If indi.ParameterType(p) = enuParamType.enuParamTypeString Then
                        indi.ParameterValueString(p) = atParam(p).sValue
                    ElseIf indi.ParameterType(p) = enuParamType.enuParamTypeEnum Then
                        indi.ParameterValueEnum(p) = atParam(p).sValue
                    Else
                        indi.ParameterValue(p) = atParam(p).nValue
                    End If
                Next p

                If indi.GetEntryFilterData(SymbolData, New VTIndi110.CIndicatorLib, afOutputLong, afOutputShort, bReversed) Then
                    If bLong Then
                        VTIndi110.CIndicatorLib.CleanData(afOutputLong)
                        Return afOutputLong
                    Else
                        VTIndi110.CIndicatorLib.CleanData(afOutputShort)
                        Return afOutputShort
                    End If
                End If
            End If

            ' Covers both an unregistered name, which skips creation entirely, and a run that
            ' returns False.
            _SetVBAFailure(True)

            'never get here but return something in-case it occurs
            ReDim afOutputLong(SymbolData.NumRec - 1)
            Return afOutputLong

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            'MODIFIER_TAG: error handling
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

#End Region

#Region "CLOCK INDICATORS"

    ''' <summary>
    ''' Flags with -1 each bar whose clock time is at or after nHour:nMinutes and leaves the rest at
    ''' 0. The date part is ignored, so the same cutoff applies on every day; with 9 and 30, a bar
    ''' stamped 09:30 gets -1 and one stamped 09:29 gets 0.
    ''' </summary>
    <CProperty("AfterTime", "", "Time", "9, 30", "", "", CProperty.enuLongsShorts.enuLongs), COTLanguageFunctions()> _
    Public Function AfterTime(ByVal nHour As Integer, ByVal nMinutes As Integer) As Single()
        Dim sNativeException As String = String.Empty

        Try
            Dim atDate() As Date
            Dim afOutput() As Single
            Dim nIdx As Integer

            'create the time span
            Dim tsTradeTime As TimeSpan = New TimeSpan(nHour, nMinutes, 0)
            ' New Single arrays start at zero, so only the matching bars need writing.
            ReDim afOutput(SymbolData.NumRec - 1)
            atDate = SymbolData.ArrDate
            For nIdx = 0 To SymbolData.NumRec - 1
                ' TimeOfDay is always under one day, so an nHour of 24 or more makes the span a
                ' day or longer and no bar is flagged. Minutes above 59 roll into hours, so 9 and
                ' 90 means 10:30.
                If atDate(nIdx).TimeOfDay >= tsTradeTime Then afOutput(nIdx) = -1
            Next nIdx

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Mirror of AfterTime with a strict comparison: with 9 and 30, 09:29 gets -1 and 09:30 gets 0,
    ''' so AfterTime and BeforeTime with the same arguments flag complementary sets of bars.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("BeforeTime", "", "Time", "9, 30", "", "", CProperty.enuLongsShorts.enuLongs)> _
    Public Function BeforeTime(ByVal nHour As Integer, ByVal nMinutes As Integer) As Single()
        Dim sNativeException As String = String.Empty

        Try
            Dim atDate() As Date
            Dim afOutput() As Single
            Dim nIdx As Integer

            'create the time span
            Dim tsTradeTime As TimeSpan = New TimeSpan(nHour, nMinutes, 0)
            ReDim afOutput(SymbolData.NumRec - 1)
            atDate = SymbolData.ArrDate
            For nIdx = 0 To SymbolData.NumRec - 1
                If atDate(nIdx).TimeOfDay < tsTradeTime Then afOutput(nIdx) = -1
            Next nIdx

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Flags bars that fall between the daily trade date plus the offset and the daily close date,
    ''' both ends inclusive. Both bounds are computed per bar by the daily trade period.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("AfterSessionOpen", "", "Time", "0, 30", "", "", CProperty.enuLongsShorts.enuLongs)> _
    Public Function AfterSessionOpen(ByVal nHourAfter As Integer, ByVal nMinutesAfter As Integer) As Single()
        Dim sNativeException As String = String.Empty

        Try
            Dim atDate() As Date
            Dim afOutput() As Single
            Dim dtGood, dtCurrent As DateTime
            Dim i As Integer

            'intraday indicator, error if not
            Dim tp As INSTradePeriodPC = SymbolData.TradePeriod(enuPeriodicity.enuPeriodDaily, 1)

            'create the time span
            Dim tsAfter As TimeSpan = New TimeSpan(nHourAfter, nMinutesAfter, 0)

            ReDim afOutput(SymbolData.NumRec - 1)

            atDate = SymbolData.ArrDate
            For i = 0 To SymbolData.NumRec - 1
                ' The offset is added to the value MakeTradeDate gives for the bar. If that is
                ' 09:30 and the offset is 0 and 30, the window opens at 10:00, and a bar stamped
                ' exactly 10:00 is flagged.
                dtGood = tp.MakeTradeDate(atDate(i)).Add(tsAfter)
                ' The close bound is recomputed for every bar, so each bar is tested against its
                ' own session rather than one fixed time.
                dtCurrent = tp.MakeCloseDate(atDate(i))
                If atDate(i) >= dtGood AndAlso atDate(i) <= dtCurrent Then afOutput(i) = -1
            Next i

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Same window test as AfterSessionOpen, but the offset is taken off the close end, so the
    ''' window runs from the bar's trade date through its close date minus nHourPrior:nMinutePrior.
    ''' If the close is 16:00 and the offset is 0 and 30, bars up to and including 15:30 are
    ''' flagged.
    ''' </summary>
    <CProperty("BeforeSessionClose", "", "Time", "0, 30", "", "", CProperty.enuLongsShorts.enuLongs), COTLanguageFunctions()> _
    Public Function BeforeSessionClose(ByVal nHourPrior As Integer, ByVal nMinutePrior As Integer) As Single()
        Dim sNativeException As String = String.Empty

        Try
            Dim atDate() As Date
            Dim afOutput() As Single
            Dim dtGood, dtCurrent As DateTime
            Dim i As Integer

            'intraday indicator, error if not
            Dim tp As INSTradePeriodPC = SymbolData.TradePeriod(enuPeriodicity.enuPeriodDaily, 1)

            'create the time span
            Dim tsBefore As TimeSpan = New TimeSpan(nHourPrior, nMinutePrior, 0)

            ReDim afOutput(SymbolData.NumRec - 1)

            atDate = SymbolData.ArrDate
            For i = 0 To SymbolData.NumRec - 1
                dtGood = tp.MakeTradeDate(atDate(i))
                dtCurrent = tp.MakeCloseDate(atDate(i)).Subtract(tsBefore)
                If atDate(i) >= dtGood AndAlso atDate(i) <= dtCurrent Then afOutput(i) = -1
            Next i

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns each bar's calendar year as a Single; values of this size are held exactly.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("BarYear", "", "Time", "", "", "", CProperty.enuLongsShorts.enuLongs)> _
    Public Function BarYear() As Single()
        Dim sNativeException As String = String.Empty

        Try
            'get each the array of dates
            Dim atDate() As Date = SymbolData.ArrDate()
            ' An upper bound of NumRec - 1 gives one slot per bar, or an empty array when NumRec
            ' is 0, in which case the loop does not run.
            Dim afOutput(SymbolData.NumRec - 1) As Single

            'get year for each bar
            For nBar As Integer = 0 To SymbolData.NumRec - 1
                afOutput(nBar) = atDate(nBar).Year
            Next nBar

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Month per bar, 1 through 12.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("BarMonth", "", "Time", "", "", "", CProperty.enuLongsShorts.enuLongs)> _
    Public Function BarMonth() As Single()
        Dim sNativeException As String = String.Empty

        Try
            'get each the array of dates
            Dim atDate() As Date = SymbolData.ArrDate()
            Dim afOutput(SymbolData.NumRec - 1) As Single

            'get month for each bar
            For nBar As Integer = 0 To SymbolData.NumRec - 1
                afOutput(nBar) = atDate(nBar).Month
            Next nBar

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Day of the month per bar, 1 through 31.
    ''' </summary>
    <CProperty("BarDayOfMonth", "", "Time", "", "", "", CProperty.enuLongsShorts.enuLongs), COTLanguageFunctions()> _
    Public Function BarDayOfMonth() As Single()
        Dim sNativeException As String = String.Empty

        Try
            'get each the array of dates
            Dim atDate() As Date = SymbolData.ArrDate()
            Dim afOutput(SymbolData.NumRec - 1) As Single

            'get day of month for each bar
            For nBar As Integer = 0 To SymbolData.NumRec - 1
                afOutput(nBar) = atDate(nBar).Day
            Next nBar

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    <CProperty("BarDayOfWeek", "", "Time", "", "", "", CProperty.enuLongsShorts.enuLongs), COTLanguageFunctions()> _
    Public Function BarDayOfWeek() As Single()
        'NOTE: Sunday = 0, Monday = 1, ..., Saturday = 6
        Dim sNativeException As String = String.Empty

        Try
            'get each the array of dates
            Dim atDate() As Date = SymbolData.ArrDate()
            Dim afOutput(SymbolData.NumRec - 1) As Single

            'get day of week for each bar
            For nBar As Integer = 0 To SymbolData.NumRec - 1
                ' The DayOfWeek enum converts to its integer value when stored in the Single.
                afOutput(nBar) = atDate(nBar).DayOfWeek
            Next nBar

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Day of the year per bar, 1 through 366 in leap years.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("BarDayOfYear", "", "Time", "", "", "", CProperty.enuLongsShorts.enuLongs)> _
    Public Function BarDayOfYear() As Single()
        Dim sNativeException As String = String.Empty

        Try
            'get each the array of dates
            Dim atDate() As Date = SymbolData.ArrDate()
            Dim afOutput(SymbolData.NumRec - 1) As Single

            'get day of year for each bar
            For nBar As Integer = 0 To SymbolData.NumRec - 1
                afOutput(nBar) = atDate(nBar).DayOfYear
            Next nBar

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Hour per bar on a 24-hour clock, 0 through 23, so bars stamped at midnight give 0.
    ''' </summary>
    <CProperty("BarHour", "", "Time", "", "", "", CProperty.enuLongsShorts.enuLongs), COTLanguageFunctions()> _
    Public Function BarHour() As Single()
        Dim sNativeException As String = String.Empty

        Try
            'get each the array of dates
            Dim atDate() As Date = SymbolData.ArrDate()
            Dim afOutput(SymbolData.NumRec - 1) As Single

            'get hour for each bar
            For nBar As Integer = 0 To SymbolData.NumRec - 1
                afOutput(nBar) = atDate(nBar).Hour
            Next nBar

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Minute per bar, 0 through 59; seconds are dropped.
    ''' </summary>
    <CProperty("BarMinute", "", "Time", "", "", "", CProperty.enuLongsShorts.enuLongs), COTLanguageFunctions()> _
    Public Function BarMinute() As Single()
        Dim sNativeException As String = String.Empty

        Try
            'get each the array of dates
            Dim atDate() As Date = SymbolData.ArrDate()
            Dim afOutput(SymbolData.NumRec - 1) As Single

            'get minute for each bar
            For nBar As Integer = 0 To SymbolData.NumRec - 1
                afOutput(nBar) = atDate(nBar).Minute
            Next nBar

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Counts, for each bar, how many bars have passed since the start of that bar's trade day, so
    ''' the bar at the open gives 0.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("NumBarsSinceOpen", "", "Time", "", "", "", CProperty.enuLongsShorts.enuLongs)> _
    Public Function NumBarsSinceOpen() As Single()
        Dim sNativeException As String = String.Empty

        Try
            Dim atDate() As Date
            Dim afOutput() As Single
            Dim dtOpen As DateTime
            Dim nBar, nStartBar As Integer

            With SymbolData
                ' Trade period matching the series' own periodicity and compression; used only on
                ' the fallback path to convert the open date into the same TBO units as the bar.
                Dim tpIntraDay As INSTradePeriodPC = .TradePeriod(.Periodicity, .Compression)
                'intraday indicator, error if not
                Dim tpDaily As INSTradePeriodPC = .TradePeriod(enuPeriodicity.enuPeriodDaily, 1)

                'init
                atDate = .ArrDate
                ReDim afOutput(.NumRec - 1)

                'get the count increment for each bar
                For nBar = 0 To .NumRec - 1
                    ' The daily period maps the bar's timestamp to the start of its trade day,
                    ' which is then looked up in the series.
                    dtOpen = tpDaily.MakeTradeDate(atDate(nBar))

                    'get the index of the open of THIS trade day
                    nStartBar = .FindRecordByDate(dtOpen)

                    ' The index difference is the count: if the day's first found record is index
                    ' 100, bar 103 gives 3. When the open date is not found, the count comes from
                    ' TBO values instead, which requires SymbolData to be a COTDPBase; a failed
                    ' cast goes to the Catch filter.
                    If nStartBar >= 0 Then
                        'case: we can find records on the trade day or immediate prior!
                        afOutput(nBar) = nBar - nStartBar
                    Else
                        'we are dealing with daily data...
                        afOutput(nBar) = CType(SymbolData, COTDPBase).TBO(nBar) - tpIntraDay.ConvertDateToTBO(dtOpen)
                    End If
                Next nBar
            End With

            Return afOutput

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Runs the registered "Fundamental" indicator with its single parameter set to 1 and returns
    ''' the long output; the attribute carries "Basic EPS" alongside it.
    ''' </summary>
    <COTLanguageFunctions(), CProperty("EPS", "VTIndi110.CFundamental", "Fundamentals", "", "Basic EPS", "", CProperty.enuLongsShorts.enuLongs)> _
    Public Function BasicEPS() As Single()
        Dim sNativeException As String = String.Empty

        Try
            Dim sIndicatorName As String = "Fundamental"
            Dim bLong As Boolean = True
            Dim afParam(0) As Single
            afParam(0) = 1
            Return PluginData(sIndicatorName, bLong, afParam)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Function

End Module

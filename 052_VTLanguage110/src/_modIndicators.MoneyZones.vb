' Exposes seasonal-correlation and money-zone indicators to the scripting language by wrapping
' plug-in indicators. Each public function carries CProperty and COTLanguageFunctions attributes.
' It packs its arguments into a Single array and passes them, with an indicator display name, to a
' shared helper: PluginData, or the seasonal helper defined here. The helpers look the name up in
' CLanguageLib.mcolIndicators, create the indicator through gdelCreatePlottable, copy the
' parameters by index, and request data over the current SymbolData. If that fails, they flag the
' symbol with _SetVBAFailure and return a zero-filled array sized to the record count. Each public
' wrapper logs only the exceptions that modOTError.FilterNativeException accepts, then returns
' Nothing.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndi110
Imports Editor

Partial Public Module _modIndicators

    ''' <summary>
    ''' Forwards the three seasonal settings to PluginDataSeasonalCorrelationTwo under the lookup
    ''' name "Seasonal Correlation 2". That string must exist as a key in
    ''' CLanguageLib.mcolIndicators. Otherwise the caller gets a zero array and the symbol is
    ''' flagged as failed, rather than an exception.
    ''' </summary>
    <CProperty("SEACOR2", "VTSeasonalityModuleTwo110.CSeasonalCorrelationTwo", "Plugins", "", "Seasonal Correlation Indicator 2", "", CProperty.enuLongsShorts.Hide)> _
    <COTLanguageFunctions()> _
    Public Function SeasonalityCorrelationTwo(ByVal nSeasonality As enuSeasonalityFloatingPeriod, _
                                              ByVal nSeasonalLookback As Integer, _
                                              ByVal nCorrelationPeriods As Integer _
                                              ) As Single()

        ' Starts empty and is handed to the exception filter below. Its contents are appended
        ' after the managed stack trace in the logged text.
        Dim sNativeExceptionInfo As String = String.Empty

        ' The When filter runs before the stack unwinds. At that moment
        ' Marshal.GetExceptionPointers can still describe the in-flight exception, which would no
        ' longer be possible inside the Catch body.
        Try
            ' The helper's result comes back unchanged. A failed lookup or a failed data request
            ' yields a zero-filled array of SymbolData.NumRec elements, not an error.
            Return PluginDataSeasonalCorrelationTwo("Seasonal Correlation 2", nSeasonality, nSeasonalLookback, nCorrelationPeriods)
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            ' Runs only when FilterNativeException returns True. An exception it rejects skips
            ' this block and propagates to the caller unlogged. After logging, control reaches End
            ' Function with no Return, so the caller receives Nothing instead of an array.
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function



    ''' <summary>
    ''' Builds a seasonality plug-in, configures it, and asks it for output over the current symbol.
    ''' Index 3 first receives a numeric 0 from the parameter loop. The reference symbol is then
    ''' written as a string parameter at that same index. On success the output goes through
    ''' CleanData and is returned. Otherwise the symbol is flagged and a zero array comes back.
    ''' </summary>
    Private Function PluginDataSeasonalityTwo(ByVal sIndicatorName As String, _
                                              ByVal nSeasonality As Single, _
                                              ByVal nSeasonalLookback As Integer, _
                                              ByVal bMarketRelative As Boolean, _
                                              ByVal sRefSymbol As String _
                                              ) As Single()


        ' Receives the plug-in's output from GetEntryFilterData. On the failure path it is
        ' replaced by a freshly dimensioned zero array.
        Dim afOutput() As Single

        ' Passed to GetEntryFilterData next to afOutput. Nothing in this method reads it
        ' afterwards.
        Dim afReqData() As Single
        Dim nParamIndex As Integer
        Dim objIndicator As ZenveLor.CIndicatorBase
        Dim sKey As String
        Dim afParameters() As Single
        Dim bAddTo As Boolean

        ' CSng of a Boolean gives -1 for True and 0 for False, so bMarketRelative reaches the
        ' plug-in as -1 or 0, never 1. The trailing 0 fills index 3, so the loop has a value there
        ' if the plug-in reports four parameters.
        afParameters = New Single() {nSeasonality, nSeasonalLookback, CSng(bMarketRelative), 0}
        ' Passed as True on every call from this method. How the flag is interpreted is up to
        ' GetEntryFilterData.
        bAddTo = True

        ' An unregistered name skips directly to the failure path below. No exception is raised
        ' and the symbol is marked as failed.
        If CLanguageLib.mcolIndicators.Contains(sIndicatorName) Then
            ' The collection maps the display name to a key string. That key, not the display
            ' name, is what the creation delegate receives.
            sKey = CStr(CLanguageLib.mcolIndicators(sIndicatorName))
            ' Configuration and the data request below all act on the object this delegate
            ' returns.
            objIndicator = gdelCreatePlottable.Invoke(sKey)

            ' Populate Params
            For nParamIndex = 0 To objIndicator.NumParameters - 1
                ' Copies by position and trusts NumParameters. If the plug-in reports more than
                ' four parameters, the index runs past afParameters and throws
                ' IndexOutOfRangeException. If it reports fewer, the extra values are ignored.
                objIndicator.ParameterValue(nParamIndex) = afParameters(nParamIndex)
            Next nParamIndex

            ' add ref symbol
            objIndicator.ParameterValueString(3) = sRefSymbol

            ' Request data from Indicator
            If objIndicator.GetEntryFilterData(SymbolData, New CIndicatorLib, _
                               afOutput, afReqData, bAddTo) Then

                ' Only the success path goes through CleanData. The array built on the failure
                ' path is returned as it is.
                CIndicatorLib.CleanData(afOutput)

                Return afOutput

            End If

        End If

        ' Mark symbol as failure
        Call _SetVBAFailure(True)

        ' ReDim without Preserve allocates a new array of NumRec elements, all 0. For example,
        ' NumRec 250 gives indices 0 to 249. NumRec 0 gives ReDim afOutput(-1), which is an empty
        ' array.
        ReDim afOutput(SymbolData.NumRec - 1)
        ' The failure result therefore still has one element per record of the current symbol,
        ' with the failure flag already set.
        Return afOutput

    End Function


    ''' <summary>
    ''' Follows the same lookup, create, populate and request sequence as PluginDataSeasonalityTwo.
    ''' It sends three numeric parameters and sets no string reference symbol.
    ''' SeasonalityCorrelationTwo calls it with the name "Seasonal Correlation 2".
    ''' </summary>
    Private Function PluginDataSeasonalCorrelationTwo(ByVal sIndicatorName As String, _
                                            ByVal nSeasonality As enuSeasonalityFloatingPeriod, _
                                            ByVal nSeasonalLookback As Integer, _
                                            ByVal nCorrelationPeriods As Integer _
                                           ) As Single()


        Dim afOutput() As Single

        Dim afReqData() As Single
        Dim nParamIndex As Integer
        Dim objIndicator As ZenveLor.CIndicatorBase
        Dim sKey As String
        Dim afParameters() As Single
        Dim bAddTo As Boolean

        ' Set the # of Params and type here
        '------------------------------------
        afParameters = New Single() {nSeasonality, nSeasonalLookback, nCorrelationPeriods}
        ' In the array above, the enum and both Integers are widened to Single. Whole numbers
        ' above 16,777,216 can lose precision, so 16,777,217 is stored as 16,777,216.
        bAddTo = True

        ' A missing name falls through to the zero-array failure path without touching any
        ' indicator.
        If CLanguageLib.mcolIndicators.Contains(sIndicatorName) Then
            sKey = CStr(CLanguageLib.mcolIndicators(sIndicatorName))
            ' The key read from mcolIndicators selects which plug-in class the delegate builds for
            ' this name.
            objIndicator = gdelCreatePlottable.Invoke(sKey)

            ' Populate Params
            For nParamIndex = 0 To objIndicator.NumParameters - 1
                ' Requires NumParameters to be at most 3 here. A fourth reported parameter would
                ' index past afParameters and throw.
                objIndicator.ParameterValue(nParamIndex) = afParameters(nParamIndex)
            Next nParamIndex

            ' Request data from Indicator
            If objIndicator.GetEntryFilterData(SymbolData, New CIndicatorLib, _
                               afOutput, afReqData, bAddTo) Then

                ' Cleaning happens through the array reference passed in, since CleanData's return
                ' is not captured.
                CIndicatorLib.CleanData(afOutput)

                Return afOutput

            End If

        End If

        ' Mark symbol as failure
        Call _SetVBAFailure(True)

        ' As in PluginDataSeasonalityTwo, the fallback holds SymbolData.NumRec zeros, and the
        ' symbol was already flagged by _SetVBAFailure.
        ReDim afOutput(SymbolData.NumRec - 1)
        Return afOutput

    End Function
#Region " Money Zones "

    ''' <summary>
    ''' Passes four numeric settings to PluginData with True as the second argument. nUnit's enum
    ''' value and both lookbacks become Singles in the array. DevelopingValueLine2 uses the same
    ''' lookup name "Developing Value Line".
    ''' </summary>
    <CProperty("DVL", "VTMoneyZone110.CDevelopingValueLine", "Plugins", "", "Developing Value Line Indicator", "", CProperty.enuLongsShorts.Hide)> _
<COTLanguageFunctions()> _
    Public Function DevelopingValueLine(ByVal fSize As Single, _
                                        ByVal nUnit As enuMoneyZoneUnit, _
                                        ByVal nLookbackEOD As Integer, _
                                        ByVal nLookbackRT As Integer _
                                       ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Array positions are significant: slot 0 is fSize, slot 1 nUnit, then the EOD and RT
            ' lookbacks. Reordering changes which setting each slot carries.
            Return PluginData("Developing Value Line", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            ' Err.Number and Err.Description describe the exception caught here, because Visual
            ' Basic sets the Err object on entry to a Catch block.
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Differs from DevelopingValueLine in its lookup name, "Value Line". It also appends a fixed
    ''' fifth value of 1 that callers cannot change.
    ''' </summary>
    <CProperty("VL", "VTMoneyZone110.CValueLine", "Plugins", "", "Value Line", "", CProperty.enuLongsShorts.Hide)> _
    <COTLanguageFunctions()> _
    Public Function ValueLine(ByVal fSize As Single, _
                              ByVal nUnit As enuMoneyZoneUnit, _
                              ByVal nLookbackEOD As Integer, _
                              ByVal nLookbackRT As Integer _
                             ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The constant 1 always occupies slot 4, after the two lookbacks.
            Return PluginData("Value Line", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT, 1})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try

    End Function


    ''' <summary>
    ''' Upper and Lower share the lookup name "Developing Money Zone" and an identical four-value
    ''' array. The only differences are True versus False passed to PluginData, and Show versus
    ''' Shorts in the CProperty attribute.
    ''' </summary>
    <CProperty("DMZ_Upper", "VTMoneyZone110.CDevelopingMoneyZone", "Plugins", "", "Developing Money Zone", "", CProperty.enuLongsShorts.Show)> _
<COTLanguageFunctions()> _
    Public Function DevelopingMoneyZone_Upper(ByVal fSize As Single, _
                                              ByVal nUnit As enuMoneyZoneUnit, _
                                              ByVal nLookbackEOD As Integer, _
                                              ByVal nLookbackRT As Integer _
                                              ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' No trailing constant here, unlike MoneyZone_Upper, so the array length is four.
            Return PluginData("Developing Money Zone", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Lower counterpart of DevelopingMoneyZone_Upper. The False passed to PluginData is its sole
    ''' runtime difference.
    ''' </summary>
    <CProperty("DMZ_Lower", "VTMoneyZone110.CDevelopingMoneyZone", "Plugins", "", "Developing Money Zone", "", CProperty.enuLongsShorts.Shorts)> _
<COTLanguageFunctions()> _
    Public Function DevelopingMoneyZone_Lower(ByVal fSize As Single, _
                                              ByVal nUnit As enuMoneyZoneUnit, _
                                              ByVal nLookbackEOD As Integer, _
                                              ByVal nLookbackRT As Integer _
                                              ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Developing Money Zone", False, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Sends five values ending in the constant 1 under the name "Money Zone". MoneyZone_Lower
    ''' sends exactly the same array with False instead of True.
    ''' </summary>
    <CProperty("MZ_Upper", "VTMoneyZone110.CMoneyZone", "Plugins", "", "Money Zone", "", CProperty.enuLongsShorts.Show)> _
<COTLanguageFunctions()> _
    Public Function MoneyZone_Upper(ByVal fSize As Single, _
                                    ByVal nUnit As enuMoneyZoneUnit, _
                                    ByVal nLookbackEOD As Integer, _
                                    ByVal nLookbackRT As Integer _
                                   ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Money Zone", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT, 1})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors MoneyZone_Upper, with False as PluginData's second argument and Shorts in the
    ''' attribute.
    ''' </summary>
    <CProperty("MZ_Lower", "VTMoneyZone110.CMoneyZone", "Plugins", "", "Money Zone", "", CProperty.enuLongsShorts.Shorts)> _
<COTLanguageFunctions()> _
    Public Function MoneyZone_Lower(ByVal fSize As Single, _
                                    ByVal nUnit As enuMoneyZoneUnit, _
                                    ByVal nLookbackEOD As Integer, _
                                    ByVal nLookbackRT As Integer _
                                   ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Money Zone", False, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT, 1})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Four values, no trailing constant, and True for PluginData. It has the same shape as
    ''' DevelopingValueLine apart from the lookup name.
    ''' </summary>
    <CProperty("DVAP", "VTMoneyZone110.CDevelopingVolumeAtPrice", "Plugins", "", "Developing Volume At Price", "", CProperty.enuLongsShorts.Hide)> _
<COTLanguageFunctions()> _
    Public Function DevelopingVolumeAtPrice(ByVal fSize As Single, _
                                            ByVal nUnit As enuMoneyZoneUnit, _
                                            ByVal nLookbackEOD As Integer, _
                                            ByVal nLookbackRT As Integer _
                                            ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Developing Volume At Price", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Like DevelopingVolumeAtPrice but with the fixed fifth value 1 and the lookup name "Volume At
    ''' Price".
    ''' </summary>
    <CProperty("VAP", "VTMoneyZone110.CVolumeAtPrice", "Plugins", "", "Volume At Price", "", CProperty.enuLongsShorts.Hide)> _
<COTLanguageFunctions()> _
    Public Function VolumeAtPrice(ByVal fSize As Single, _
                                  ByVal nUnit As enuMoneyZoneUnit, _
                                  ByVal nLookbackEOD As Integer, _
                                  ByVal nLookbackRT As Integer _
                                  ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Volume At Price", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT, 1})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Arguments and lookup name are identical to DevelopingValueLine. Only the attribute strings
    ''' differ, so at run time both calls reach PluginData with "Developing Value Line".
    ''' </summary>
    <CProperty("DVL2", "VTMoneyZoneTwo110.CDevelopingValueLine", "Plugins", "", "Developing Value Line Indicator", "", CProperty.enuLongsShorts.Hide)> _
<COTLanguageFunctions()> _
    Public Function DevelopingValueLine2(ByVal fSize As Single, _
                                         ByVal nUnit As enuMoneyZoneUnit, _
                                         ByVal nLookbackEOD As Integer, _
                                         ByVal nLookbackRT As Integer _
                                        ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Developing Value Line", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Inserts nBoundary as the fifth value, which pushes the constant 1 to slot 5. The lookup name
    ''' stays "Value Line", the same as ValueLine, which sends only five values.
    ''' </summary>
    <CProperty("VL2", "VTMoneyZoneTwo110.CValueLine", "Plugins", "", "Value Line 2", "", CProperty.enuLongsShorts.Hide)> _
<COTLanguageFunctions()> _
    Public Function ValueLine2(ByVal fSize As Single, _
                               ByVal nUnit As enuMoneyZoneUnit, _
                               ByVal nLookbackEOD As Integer, _
                               ByVal nLookbackRT As Integer, _
                               ByVal nBoundary As enuMoneyZoneBoundaries _
                              ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' nBoundary's enum value is stored as a Single in slot 4.
            Return PluginData("Value Line", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT, nBoundary, 1})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Same lookup name and four-value array as DevelopingMoneyZone_Upper. The two functions differ
    ''' only in their attribute strings.
    ''' </summary>
    <CProperty("DMZ_Upper2", "VTMoneyZoneTwo110.CDevelopingMoneyZone", "Plugins", "", "Developing Money Zone 2", "", CProperty.enuLongsShorts.Show)> _
<COTLanguageFunctions()> _
    Public Function DevelopingMoneyZone_Upper2(ByVal fSize As Single, _
                                               ByVal nUnit As enuMoneyZoneUnit, _
                                               ByVal nLookbackEOD As Integer, _
                                               ByVal nLookbackRT As Integer _
                                               ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Developing Money Zone", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Same call as DevelopingMoneyZone_Lower, with False for PluginData, and distinguished only by
    ''' its attribute strings.
    ''' </summary>
    <CProperty("DMZ_Lower2", "VTMoneyZoneTwo110.CDevelopingMoneyZone", "Plugins", "", "Developing Money Zone 2", "", CProperty.enuLongsShorts.Shorts)> _
<COTLanguageFunctions()> _
    Public Function DevelopingMoneyZone_Lower2(ByVal fSize As Single, _
                                               ByVal nUnit As enuMoneyZoneUnit, _
                                               ByVal nLookbackEOD As Integer, _
                                               ByVal nLookbackRT As Integer _
                                               ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Developing Money Zone", False, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Six values: the four common settings, nBoundary in slot 4 and the constant 1 in slot 5, all
    ''' under "Money Zone". MoneyZone_Lower2 passes the same array with False.
    ''' </summary>
    <CProperty("MZ_Upper2", "VTMoneyZoneTwo110.CMoneyZone", "Plugins", "", "Money Zone 2", "", CProperty.enuLongsShorts.Show)> _
<COTLanguageFunctions()> _
    Public Function MoneyZone_Upper2(ByVal fSize As Single, _
                                     ByVal nUnit As enuMoneyZoneUnit, _
                                     ByVal nLookbackEOD As Integer, _
                                     ByVal nLookbackRT As Integer, _
                                     ByVal nBoundary As enuMoneyZoneBoundaries _
                                    ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Money Zone", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT, nBoundary, 1})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Lower counterpart of MoneyZone_Upper2, identical except for the False argument and the
    ''' Shorts attribute value.
    ''' </summary>
    <CProperty("MZ_Lower2", "VTMoneyZoneTwo110.CMoneyZone", "Plugins", "", "Money Zone 2", "", CProperty.enuLongsShorts.Shorts)> _
<COTLanguageFunctions()> _
    Public Function MoneyZone_Lower2(ByVal fSize As Single, _
                                     ByVal nUnit As enuMoneyZoneUnit, _
                                     ByVal nLookbackEOD As Integer, _
                                     ByVal nLookbackRT As Integer, _
                                     ByVal nBoundary As enuMoneyZoneBoundaries _
                                    ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Money Zone", False, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT, nBoundary, 1})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Takes no boundary argument, unlike VolumeAtPrice2, and sends the same four values as
    ''' DevelopingVolumeAtPrice.
    ''' </summary>
    <CProperty("DVAP2", "VTMoneyZoneTwo110.CDevelopingVolumeAtPrice", "Plugins", "", "Developing Volume At Price 2", "", CProperty.enuLongsShorts.Hide)> _
<COTLanguageFunctions()> _
    Public Function DevelopingVolumeAtPrice2(ByVal fSize As Single, _
                                             ByVal nUnit As enuMoneyZoneUnit, _
                                             ByVal nLookbackEOD As Integer, _
                                             ByVal nLookbackRT As Integer _
                                             ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Developing Volume At Price", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds nBoundary in slot 4 with the constant 1 after it, under the same lookup name as
    ''' VolumeAtPrice.
    ''' </summary>
    <CProperty("VAP2", "VTMoneyZoneTwo110.CVolumeAtPrice", "Plugins", "", "Volume At Price 2", "", CProperty.enuLongsShorts.Hide)> _
<COTLanguageFunctions()> _
    Public Function VolumeAtPrice2(ByVal fSize As Single, _
                                   ByVal nUnit As enuMoneyZoneUnit, _
                                   ByVal nLookbackEOD As Integer, _
                                   ByVal nLookbackRT As Integer, _
                                   ByVal nBoundary As enuMoneyZoneBoundaries _
                                  ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Return PluginData("Volume At Price", True, New Single() {fSize, nUnit, nLookbackEOD, nLookbackRT, nBoundary, 1})
        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Sends ten values in a fixed order with no trailing constant, and passes True to PluginData.
    ''' fConfluenceBuffer is the only fractional setting. The integer periods, counts and the
    ''' boundary enum are widened to Single.
    ''' </summary>
    <CProperty("VL_Conf_Upper", "VTMoneyZoneThree110.CValueLineConfluence", "Plugins", "", "Value Line Confluence", "", CProperty.enuLongsShorts.Show)> _
    <COTLanguageFunctions()> _
    Public Function ValueLine_Conf_Upper(ByVal fSize As Single, _
                                         ByVal nUnit As enuMoneyZoneUnit, _
                                         ByVal nLookbackEOD As Integer, _
                                         ByVal nLookbackRT As Integer, _
                                         ByVal nBoundary As enuMoneyZoneBoundaries, _
                                         ByVal nATRPeriods As Integer, _
                                         ByVal nConfluenceLookback As Integer, _
                                         ByVal fConfluenceBuffer As Single, _
                                         ByVal nMinConfluence As Integer, _
                                         ByVal nLevelDuration As Integer _
                                        ) As Single()

        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Each argument's place in this array is its parameter slot: fSize at 0 through
            ' nLevelDuration at 9. Inserting or reordering entries shifts every later slot.
            Return PluginData("Value Line Confluence", True, New Single() {fSize, _
                                                                           nUnit, _
                                                                           nLookbackEOD, _
                                                                           nLookbackRT, _
                                                                           nBoundary, _
                                                                           nATRPeriods, _
                                                                           nConfluenceLookback, _
                                                                           fConfluenceBuffer, _
                                                                           nMinConfluence, _
                                                                           nLevelDuration})

        Catch exError As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            ' As with the other wrappers, a logged exception ends in a Nothing return, and
            ' unfiltered exceptions propagate to the caller.
            Call modOTError.LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbNewLine & vbNewLine & _
                              "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function


#End Region

End Module

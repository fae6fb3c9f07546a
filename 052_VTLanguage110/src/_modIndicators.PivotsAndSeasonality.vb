Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports ZenveLor.CPlottableBase
Imports ZenveLor.CParameterBase.enuParameterTypes
Imports ZenveLor.modFileIO
Imports ZenveLor.modMath
Imports ZenveLor.modString
Imports ZenveLor.CParameterBase.enuRecentColors
Imports ZenveLor.modParser
Imports ZenveLor.modConstants
Imports ZenveLor.CPlottableBase.enuPlotOptions
Imports ZenveLor.modRegistry
Imports ZenveLor.modMain
Imports Color = System.Drawing.Color
Imports PlotQuadrant = ZenveLor.CIndicatorBase.enuPlotQuadrant
Imports ZenveLor.modTrading
Imports VTIndicators110
Imports ZenveLor.CIndicatorBase

Partial Public Module _modIndicators
#Region " Declarations "

#End Region
#Region " GMMAOscillator "
    ''' <summary>
    ''' Returns the GMMA Oscilator Indicator.
    ''' </summary>
    ''' <param name="nPeriod">GMMA Short period.</param>
    ''' <returns>An array of float representing the GMMA Oscillator Indicator</returns>
    ''' <remarks>
    ''' The function returns the GMMA Oscillator (GMMAOsc) indicator.
    ''' </remarks>
    ''' <example>
    ''' The example below retruns the GMMA Oscillator for a nPeriod of 28.
    ''' <code>
    ''' Return GMMAOsc(Per := 28)
    ''' </code> 
    ''' </example>
    <Editor.CProperty("GMMAOsc", "VTGMMA110.CGMMAOscilattor", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function GMMAOscillator(ByVal nPeriod As Integer) As Single()
        ' Every wrapper in this module uses this pattern. The exception filter runs before the
        ' stack unwinds, so Marshal.GetExceptionPointers still sees the native exception record at
        ' that point. sAdditionalError is declared outside Try so the filter and the Catch block
        ' share it. If the filter returns False, the exception passes on to the caller. If it
        ' catches, the function ends without a Return and yields Nothing.
        Dim sAdditionalError As String = String.Empty

        Try
            Return PluginData("GMMA Oscillator", True, nPeriod)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            ' Inside a Catch block VB sets the Err object from ex, so Err.Number and
            ' Err.Description describe this same exception. The native details gathered by the
            ' filter are appended after the managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " GMMA "
    ''' <summary>
    ''' Returns the GMMA Indicator.
    ''' </summary>
    ''' <returns>An array of float representing the GMMA Indicator</returns>
    ''' <remarks>
    ''' The function returns the GMMA (GMMA) indicator.
    ''' </remarks>
    ''' <example>
    ''' The example below returns the GMMA Indicator.
    ''' <code>
    ''' Return GMMA()
    ''' </code> 
    ''' </example>
    <Editor.CProperty("GMMA", "VTGMMA110.CGMMAInd", "", "", "", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function GMMA() As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            Return PluginData("GMMA", True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " DarvasDalriza "
    ''' <summary>
    ''' Returns the Darvas Box Dalriza Indicator. 
    ''' </summary>
    ''' <param name="fWarningLinePercent">Offset value for the alert line using a percentage of price.</param>
    ''' <returns>An array of float representing the Darvas Box Dalriza Indicator.</returns>
    ''' <remarks>
    ''' The function returns the DarvasDalriza (DarvasDalriza) indicator.
    ''' </remarks>
    ''' <example>
    ''' The example below returns the Darvas Box Dalriza Indicator.
    ''' <code>
    ''' Return DarvasDalriza(WarningPct := 10)
    ''' </code> 
    ''' </example>
    <Editor.CProperty("DarvasDalriza", "VTDBox110.CDANInd", "", "", "", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function DarvasDalriza(ByVal fWarningLinePercent As Single) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            Return PluginData("Darvas Box Dalriza", True, fWarningLinePercent)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " Darvas "
    ''' <summary>
    ''' Returns the Darvas Box Classic Indicator.
    ''' </summary>
    ''' <param name="fWarningLinePercent">Offset value for the alert line using a percentage of price</param>
    ''' <returns>An array of float representing the Darvas Box Classic Indicator.</returns>
    ''' <remarks>
    ''' The function returns the Darvas Box Classic (DarvasClassic) indicator.
    ''' </remarks>
    ''' <example>
    ''' The example below retruns the Darvas Box Classic Indicator.
    ''' <code>
    ''' Return DarvasClassic(WarningPct := 10)
    ''' </code> 
    ''' </example>
    <Editor.CProperty("DarvasClassic", "VTDBox110.CDARInd", "", "", "", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function DarvasClassic(ByVal fWarningLinePercent As Single) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            Return PluginData("Darvas Box Classic", True, fWarningLinePercent)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function

    'V11.02.0008
    ''' <summary>
    ''' Returns the Darvas Box Classic Support/Resistance, which can be shared on other charts/periods/portfolios in ProSuite.
    ''' </summary>
    ''' <param name="fWarningLinePercent">Offset value for the alert line using a percentage of price.</param>
    ''' <returns>An array of float representing the Darvas Box Classic Support/Resistance Indicator.</returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' The example below returns the Darvas Box Classic Support/Resistance Indicator.
    ''' <code>
    ''' Return DBCSR (WarningPct := 10)
    ''' </code> 
    ''' </example>
    <Editor.CProperty("DBCSR", "VTDBox110.CDSRInd", "", "", "", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function DarvasClassicSR(ByVal fWarningLinePercent As Single) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            ' VB string literals have no escape sequences, so the backslash here is a literal
            ' character and part of the name.
            Return PluginData("Darvas Box Classic Support\Resistance", True, fWarningLinePercent)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Darvas Box Classic Resistance, which can be shared on other charts/periods/portfolios in ProSuite.
    ''' </summary>
    ''' <param name="fWarningLinePercent">Offset value for the alert line using a percentage of price.</param>
    ''' <returns>An array of float representing the Darvas Box Classic Resistance Indicator.</returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' The example below returns the Darvas Box Classic Resistance Indicator.
    ''' <code>
    ''' Return DBCR (WarningPct := 10)
    ''' </code> 
    ''' </example>
    <Editor.COTLanguageFunctions(),
     Editor.CProperty("DBCR", "VTDBox110.CDSRIndResistance", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function DarvasBoxClassicResistance(ByVal fWarningLinePercent As Single) As Single()

        Dim sAdditionalError As String = String.Empty

        Try
            Return PluginData("Darvas Box Classic Resistance", False, fWarningLinePercent)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)

        End Try

    End Function

    ''' <summary>
    ''' Returns the Darvas Box Classic Support, which can be shared on other charts/periods/portfolios in ProSuite.
    ''' </summary>
    ''' <param name="fWarningLinePercent">Offset value for the alert line using a percentage of price.</param>
    ''' <returns>An array of float representing the Darvas Box Classic Support Indicator.</returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' The example below returns the Darvas Box Classic Support Indicator.
    ''' <code>
    ''' Return DBCS(WarningPct := 10)
    ''' </code> 
    ''' </example>
    <Editor.COTLanguageFunctions(),
     Editor.CProperty("DBCS", "VTDBox110.CDSRIndSupport", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function DarvasBoxClassicSupport(ByVal fWarningLinePercent As Single) As Single()

        Dim sAdditionalError As String = String.Empty

        Try
            Return PluginData("Darvas Box Classic Support", False, fWarningLinePercent)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)

        End Try

    End Function
#End Region
#Region " FVEOscillator "
    ''' <summary>
    ''' Returns the FVE Oscillator Indicator.
    ''' </summary>
    ''' <param name="nPeriods">Number of Periods to average.</param>
    ''' <returns>An array of float representing the FVE Oscillator Indicator.</returns>
    ''' <remarks>
    ''' The function returns the FVEOscillator (FVEO) indicator.
    ''' </remarks>
    ''' <example>
    ''' The example below returns the FVPOscillator based on an nPeriods value of 26.
    ''' <code>
    ''' Return FVEOscillator( Per := 26)
    ''' </code> 
    ''' </example>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("FVEO", "VTFVE110.CFVEOscillator", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function FVEOscillator(ByVal nPeriods As Integer) As Single()

        Dim sAdditionalError As String = String.Empty

        Try
            Return PluginData("FVE Oscillator", False, nPeriods)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try

    End Function
#End Region
#Region " SelretiaCCI "
    ''' <summary>
    ''' Returns the Selretia CCI Trend indicator.
    ''' </summary>
    ''' <param name="nCCIPeriods">Number of CCI Periods.</param>
    ''' <param name="nTrendPeriods">Number of Trend Periods.</param>
    ''' <param name="nLSMAPeriods">Number of LSMA Periods.</param>
    ''' <param name="nTCCIPeriods">Number of TCCI Periods.</param>
    ''' <returns>An array of float representing the Selretia CCI Trend Indicator.</returns>
    ''' <remarks>
    ''' The function returns the SelretiaCCI (WCCI) indicator.
    ''' </remarks>
    ''' <example>
    ''' The example below returns the Selretia CCI Trend indicator for an nCCIPeriods value of 5, a nTrendPeriods value of 20, a nLSMAPeriods value of 5, and a nTCCIPeriods value of 21.
    ''' <code>
    ''' Return SelretiaCCI(CCIPer := 5, TrendPer := 20, LSMAPer := 5, TCCIPer := 21)
    ''' </code> 
    ''' </example>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("SelretiaCCI", "VTSelretiaCCI110.CSelretiaCCI", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function SelretiaCCI(ByVal nCCIPeriods As Integer, ByVal nTrendPeriods As Integer, ByVal nLSMAPeriods As Integer, ByVal nTCCIPeriods As Integer) As Single()

        Dim sAdditionalError As String = String.Empty

        Try
            ' Values are passed positionally in the order CCI, Trend, LSMA, TCCI. Keep this order
            ' in step with the signature when editing either.
            Return PluginData("Selretia CCI", False, nCCIPeriods, nTrendPeriods, nLSMAPeriods, nTCCIPeriods)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " FloorPivot "
    ''' <summary>
    ''' Returns the Floor Pivot indicator line.
    ''' </summary>
    ''' <param name="nLevel">1) Breakout Level 0<br/>
    ''' 2) Breakout Level 1<br/>
    ''' 3) Turning Level<br/>
    ''' 4) Support Level 0<br/>
    ''' 5) Resistence Level 1</param>
    ''' <returns>An array of Single containing the indicator data.</returns>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("FLOOR_PIV", "", "Indicator", "0", "", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function FloorPivot(ByVal nLevel As Integer) As Single()

        ' Unlike the plugin wrappers, this one calls IndicatorData with a class name rather than
        ' PluginData with a display name.
        Dim sAdditionalError As String = String.Empty

        Try
            ' Level 6 is passed on as 0. Every other value goes through unchanged, including
            ' values outside the listed 1 to 5.
            If nLevel = 6 Then nLevel = 0
            Return IndicatorData("VTIndi110.CFloorPivot", False, nLevel, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " FloorPivotDaily "
    ''' <summary>
    ''' Returns the Floor Pivot indicator line for the Daily period.
    ''' </summary>
    ''' <param name="nLevel">1) Breakout Level 0<br/>
    ''' 2) Breakout Level 1<br/>
    ''' 3) Turning Level<br/>
    ''' 4) Support Level 0<br/>
    ''' 5) Resistence Level 1</param>
    ''' <returns>An array of Single containing the indicator data.</returns>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("FLOOR_PIVD", "", "Indicator", "0", "", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function FloorPivotDaily(ByVal nLevel As Integer) As Single()

        Dim sAdditionalError As String = String.Empty

        Try
            ' This uses the same mapping as FloorPivot, with 6 becoming 0 and everything else
            ' passed through.
            If nLevel = 6 Then nLevel = 0
            Return IndicatorData("VTIndi110.CFloorPivotDaily", False, nLevel, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " CamPivot "
    ''' <summary>
    ''' Returns the Camarilla Pivot indicator line.
    ''' </summary>
    ''' <param name="nLevel">Camarilla Pivot Line
    ''' <list><item>S3:          0</item>
    ''' <item>S4:          1</item>
    ''' <item>R3:          2</item>
    ''' <item>R4:          3</item>
    ''' <item>H3:          4</item>
    ''' <item>H4:          5</item>
    ''' <item>L3:          6</item>
    ''' <item>L4:          7</item></list></param>    
    ''' <returns>An array of Single containing the indicator data.</returns>
    ''' <remarks>The CamPivot function returns the indicator line.</remarks>
    ''' <example>The example below returns the R3 line of the Camarilla Pivot indicator based on an nLevel value of 2.
    ''' <code>
    ''' Return CamPivot(Level := 2)
    ''' </code></example>    
    <Editor.CProperty("CamPivot", "VTCamPivot110.CindCamPivot", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function CamPivot(ByVal nLevel As Integer) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            ' This overload sets both display options to off. If the inner overload catches an
            ' exception, it returns Nothing and so does this call. An exception that the inner
            ' filter declines reaches this filter as well, so FilterNativeException can run twice
            ' for it.
            Return CamPivot(nLevel, False, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns the Camarilla Pivot indicator line.
    ''' </summary>
    ''' <param name="nLevel">Camarilla Pivot Line
    ''' <list><item>S3:          0</item>
    ''' <item>S4:          1</item>
    ''' <item>R3:          2</item>
    ''' <item>R4:          3</item>
    ''' <item>H3:          4</item>
    ''' <item>H4:          5</item>
    ''' <item>L3:          6</item>
    ''' <item>L4:          7</item></list>
    ''' </param>
    ''' <param name="bShowCurrent">Display a horizontal line for the Current Days prices</param>
    ''' <param name="bShowFirstSecond">Display a horizontal dashed line for the 1st and 2nd line</param>
    ''' <returns>An array of Single containing the indicator data.</returns>
    ''' <remarks>The CamPivot function returns the indicator line.</remarks>
    ''' <example>The example below returns the R3 line of the Camarilla Pivot indicator based on an nLevel value of 2, and the display the Current and 1st and 2nd lines.
    ''' <code>
    ''' Return CamPivot(Level := 2, Current := True, FirstSecond := True)
    ''' </code></example>    
    <Editor.CProperty("CamPivot", "VTCamPivot110.CindCamPivot", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function CamPivot(ByVal nLevel As Integer, ByVal bShowCurrent As Boolean, ByVal bShowFirstSecond As Boolean) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            ' CInt(True) is -1 in VB, so the plugin receives -1 or 0 for each flag, not 1 or 0.
            ' PluginDataSeasonality, by contrast, negates its flag to get 1.
            Dim fshowCur As Int32 = CInt(bShowCurrent)
            Dim fShowFirstSecond As Int32 = CInt(bShowFirstSecond)
            Return PluginData("CamPivot", False, nLevel, fshowCur, fShowFirstSecond)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " TurtleLong "
    ''' <summary>
    ''' Returns the Turtle Long indicator line.
    ''' </summary>
    ''' <param name="nEntryPeriods">The Number of periods to compare for High/Low.</param>
    ''' <param name="nExitPeriods">The Number of periods to compare for Take Profit.</param>
    ''' <param name="fStopLevel">The Level to place a stop.</param>
    ''' <param name="nATRPeriods">The number of period to use for the Average True Range indicator.</param>
    ''' <returns>An array of Single containing the Turtle Long indicator data.</returns>
    ''' <remarks></remarks>
    <Editor.CProperty("TTLong", "VTTurtle110.CLongTurtleInd", "Plugins", "", "Turtle Trade Long Indicator", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function LongTurtleProfit(ByVal nEntryPeriods As Integer, ByVal nExitPeriods As Integer, ByVal fStopLevel As Single, ByVal nATRPeriods As Integer) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            ' Arguments are passed positionally, with the Single fStopLevel sitting between
            ' integer arguments. Keep this order matching the parameter list.
            Return PluginData("Turtle Trade Long Indicator", False, nEntryPeriods, nExitPeriods, fStopLevel, nATRPeriods)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " TurtleShort "
    ''' <summary>
    ''' Returns the Turtle Short indicator line.
    ''' </summary>
    ''' <param name="nEntryPeriods">The Number of periods to compare for High/Low.</param>
    ''' <param name="nExitPeriods">The Number of periods to compare for Take Profit.</param>
    ''' <param name="fStopLevel">The Level to place a stop.</param>
    ''' <param name="nATRPeriods">The number of period to use for the Average True Range indicator.</param>
    ''' <returns>An array of Single containing the Turtle Short indicator data.</returns>
    ''' <remarks></remarks>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("TTShort", "VTTurtle110.CShortTurtleInd", "Plugins", "", "Turtle Trade Short Indicator", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function ShortTurtleProfit(ByVal nEntryPeriods As Integer, ByVal nExitPeriods As Integer, ByVal fStopLevel As Single, ByVal nATRPeriods As Integer) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            ' This mirrors LongTurtleProfit; only the name differs, and the argument order must
            ' stay the same.
            Return PluginData("Turtle Trade Short Indicator", False, nEntryPeriods, nExitPeriods, fStopLevel, nATRPeriods)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " Seasonality "
#Region " Directional "
    ''' <summary>
    ''' The Directional Seasonality Indicator
    ''' </summary>
    ''' <param name="nYearStart">Year to start evaluation</param>
    ''' <param name="nYearEnd">Year to end evaluation</param>
    ''' <param name="bMarketRelative">Indicates whether or not to display results relative to a reference index.</param>
    ''' <returns>An array of single containing the Directional Seasonality IND data.</returns>
    ''' <remarks></remarks>
    <Editor.CProperty("SEAD", "VTSeasonalityModule110.CDirectionalSeasonality", "Plugins", "", "Directional Seasonality Indicator", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function SeasonalityDirection(ByVal nYearStart As Integer, ByVal nYearEnd As Integer, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String) As Single()
        Dim sAdditionalError As String = String.Empty
        Try
            ' The year range, relative flag and reference symbol become the indicator's parameters
            ' inside PluginDataSeasonality.
            Return PluginDataSeasonality("Seasonality Direction", nYearStart, nYearEnd, bMarketRelative, sRefSymbol)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " Monthly "
    ''' <summary>
    ''' The Monthly Seasonality Indicator
    ''' </summary>
    ''' <param name="nYearStart">Year to start evaluation</param>
    ''' <param name="nYearEnd">Year to end evaluation</param>
    ''' <param name="bMarketRelative">Indicates whether or not to display results relative to a reference index.</param>
    ''' <returns>An array of single containing the Monthly Seasonality IND data.</returns>
    ''' <remarks></remarks>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("SEAM", "VTSeasonalityModule110.CMonthlyYield", "Plugins", "", "Monthly Seasonality Indicator", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function SeasonalityMonthly(ByVal nYearStart As Integer, ByVal nYearEnd As Integer, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String) As Single()
        Dim sAdditionalError As String = String.Empty
        Try
            Return PluginDataSeasonality("Seasonality Monthly", nYearStart, nYearEnd, bMarketRelative, sRefSymbol)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " Quarterly "
    ''' <summary>
    ''' The Quarterly Seasonality Indicator
    ''' </summary>
    ''' <param name="nYearStart">Year to start evaluation</param>
    ''' <param name="nYearEnd">Year to end evaluation</param>
    ''' <param name="bMarketRelative">Indicates whether or not to display results relative to a reference index.</param>
    ''' <returns>An array of single containing the Quarterly Seasonality Ind data</returns>
    ''' <remarks></remarks>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("SEAQ", "VTSeasonalityModule110.CQuarterlyYield", "Plugins", "", "Quarterly Seasonality Indicator", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function SeasonalityQuarterly(ByVal nYearStart As Integer, ByVal nYearEnd As Integer, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String) As Single()
        Dim sAdditionalError As String = String.Empty
        Try
            Return PluginDataSeasonality("Seasonality Quarterly", nYearStart, nYearEnd, bMarketRelative, sRefSymbol)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " Market "
    ''' <summary>
    ''' The Market Seasonality Indicator
    ''' </summary>
    ''' <param name="nYearStart">Year to start evalueation</param>
    ''' <param name="nYearEnd">Year to end evaluation</param>
    ''' <param name="bMarketRelative">Indicates whether or not to display results relative to a reference index.</param>
    ''' <returns>An array of single containing the Market Seasonality IND data.</returns>
    ''' <remarks></remarks>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("SEA", "VTSeasonalityModule110.CMarketSeasonality", "Plugins", "", "Seasonality", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function Seasonality(ByVal nYearStart As Integer, ByVal nYearEnd As Integer, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String) As Single()
        Dim sAdditionalError As String = String.Empty
        Try
            Return PluginDataSeasonality("Seasonality", nYearStart, nYearEnd, bMarketRelative, sRefSymbol)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " Seasonal Correlation "
    ''' <summary>
    ''' The Seasonal Correlation Inidcator. 
    ''' </summary>
    ''' <param name="nPeriods">Period data to average over.</param>
    ''' <param name="nYearStart">Year to start evaluation</param>
    ''' <param name="nYearEnd">Year to end evaluation</param>
    ''' <returns>An array of single containing the Seasonal Correlation data.</returns>
    ''' <remarks></remarks>
    ''' <example>
    ''' The example below returns the Seasonal Correlation.
    ''' <code>
    ''' Return SeasonalityCorrelation(nPeriods := 10, nYearStart := 1998, nYearEnd := 2005)
    ''' </code></example>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("SEACOR", "VTSeasonalityModule110.CSeasonalCorrelation", "Plugins", "", "Seasonal Correlation", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function SeasonalityCorrelation(ByVal nPeriods As Integer, ByVal nYearStart As Integer, ByVal nYearEnd As Integer) As Single()
        Dim sAdditionalError As String = String.Empty
        Try

            ' This goes through PluginData rather than PluginDataSeasonality, so no reference
            ' symbol or relative flag is set.
            Return PluginData("Seasonal Correlation", True, nPeriods, nYearStart, nYearEnd)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " PluginDataSeasonality "
    ''' <summary>
    ''' Shared by the first-generation seasonality functions. Each caller passes the key it is
    ''' registered under in CLanguageLib.mcolIndicators. On success it returns the plugin data.
    ''' Otherwise it flags a failure and returns a zero-filled series.
    ''' </summary>
    Private Function PluginDataSeasonality(ByVal sIndicatorName As String, ByVal nYearStart As Integer, ByVal nYearEnd As Integer, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String) As Single()

        'Create a Seasonality object..
        Dim fPluginData() As Single, fParamData() As Single, bIsLong As Boolean, nErrorNumber As Int32
        Dim nIndex As Integer
        ' There are four slots: start year, end year, the relative flag, and a placeholder for the
        ' reference symbol. CType(True, Single) is -1, so the flag arrives as 1 when
        ' bMarketRelative is True and 0 when False. The loop below reads one slot per indicator
        ' parameter, so the indicator must report no more than four.
        fParamData = {nYearStart, nYearEnd, CType(bMarketRelative, Single) * -1, 0}
        bIsLong = True

        Dim objIndicator As ZenveLor.CIndicatorBase, sProjectedObject As String
        ' An indicator name missing from mcolIndicators goes straight to the failure path without
        ' raising an exception.
        If CLanguageLib.mcolIndicators.Contains(sIndicatorName) Then
            sProjectedObject = CLanguageLib.mcolIndicators(sIndicatorName)
            objIndicator = gdelCreatePlottable(sProjectedObject)
            ' Parameters are copied by position, so the order in fParamData must match the
            ' indicator's parameter order.
            For nIndex = 0 To objIndicator.NumParameters - 1
                objIndicator.ParameterValue(nIndex) = fParamData(nIndex)
            Next
            ' This is written after the loop, so it follows the numeric 0 already placed at index
            ' 3.
            objIndicator.ParameterValueString(3) = sRefSymbol

            ' The same fParamData is handed on here as well as being copied into the parameters
            ' above. Only a True result returns plugin data. False, like an unknown name, drops to
            ' the failure path below.
            If objIndicator.GetEntryFilterData(SymbolData, New VTIndi110.CIndicatorLib, fPluginData, fParamData, bIsLong) Then
                ' CleanData runs on the plugin output before the array goes back to the script.
                VTIndi110.CIndicatorLib.CleanData(fPluginData)
                Return fPluginData
            End If
        End If

        'If we make it here, failure!
        _SetVBAFailure(True)
        ' Failure still yields one value per bar, all zero, after the failure flag is set. With
        ' NumRec = 250 the array runs from 0 to 249. With NumRec = 0, ReDim to -1 gives an empty
        ' array.
        ReDim fPluginData(SymbolData.NumRec - 1)
        Return fPluginData
    End Function
#End Region
#End Region
#Region " SeasonalSummary "
    ''' <summary>
    ''' The seasonal summary indicator
    ''' </summary>
    ''' <param name="nSeasonality">Periodicity</param>
    ''' <param name="nSeasonalLookback">Number of seasons to lookback</param>
    ''' <param name="bMarketRelative">Indicates whether or not to display results relative to a reference index.</param>
    ''' <param name="sRefSymbol">Relative symbol to evaluate</param>
    ''' <returns>An array of single containing the Seasonality data.</returns>
    ''' <remarks>
    ''' The Seasonal Summary indicator values are in percent change to the current bar. <br/><br/>
    ''' </remarks>
    ''' <seealso cref="enuSeasonalityPeriodicity">enuSeasonalityPeriodicity</seealso>
    <Editor.CProperty("SEASUM", "VTSeasonalityModuleTwo110.CSeasonalSummary", "Plugins", "", "Seasonal Summary 2", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function SeasonalSummary(ByVal nSeasonality As ZenveLor.enuSeasonalityPeriodicity, ByVal nSeasonalLookback As Integer, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            Return PluginDataSeasonalityTwo("Seasonal Summary", nSeasonality, nSeasonalLookback, bMarketRelative, sRefSymbol)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " SeasonalityDirectionTwo "
    ''' <summary>
    ''' The directional seasonality indicator version 2.
    ''' </summary>
    ''' <param name="nSeasonality">Periodicity</param>
    ''' <param name="nSeasonalLookback">Number of seasons to lookback</param>
    ''' <param name="bMarketRelative">Indicates whether or not to display results relative to a reference index.</param>
    ''' <param name="sRefSymbol">Relative symbol to evaluate.</param>
    ''' <returns>An array of single containing the Seasonality data.</returns>
    ''' <remarks>
    ''' Values are calculated as follows: <br/>
    ''' VolitilityLine = Sum(((High - Low) / Low) * 0.33) + Sum(Absolute(Close - PreviousClose / PreviousClose) * 0.33) + Sum(((Upper Bollinger Band - Lower Bollinger Band) / Lower Bollinger Band) * 0.33)<br/><br/>
    ''' DirectionalLine = Sum((Close - Open) / Open)<br/><br/>
    ''' <b>The Directional Seasonality Indicator</b><br/>
    ''' 1) An increase in the line indiciates a positivly directional past seasonality<br/>
    ''' 2) A decrease in the line indiciates a negative directional past seasonality.<br/><br/>
    ''' Values are relative to 0.<br/><br/>
    ''' </remarks>
    ''' <seealso cref="enuSeasonalityPeriodicity">enuSeasonalityPeriodicity</seealso>
    <Editor.CProperty("SEAD2", "VTSeasonalityModuleTwo110.CDirectionalSeasonalityTwo", "Plugins", "", "Directional Seasonality Indicator 2", "", Editor.CProperty.enuLongsShorts.Default),
    Editor.COTLanguageFunctions()>
    Public Function SeasonalityDirectionTwo(ByVal nSeasonality As ZenveLor.enuSeasonalityPeriodicity, ByVal nSeasonalLookback As Integer, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            Return PluginDataSeasonalityTwo("Seasonality Direction 2", nSeasonality, nSeasonalLookback, bMarketRelative, sRefSymbol)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
#Region " SeasonalityTwo "
    ''' <summary>
    ''' The seasonality indicator version 2.
    ''' </summary>
    ''' <param name="nSeasonality">Periodicity</param>
    ''' <param name="nSeasonalLookback">Number of seasons to lookback</param>
    ''' <param name="bMarketRelative">Indicates whether or not to display results relative to a reference index.</param>
    ''' <param name="sRefSymbol">Relative symbol to evaluate.</param>
    ''' <returns>An array of single containing the SeasonalityTwo data.</returns>
    ''' <remarks>
    ''' Values are calculated as follows: <br/>
    ''' VolitilityLine = Sum(((High - Low) / Low) * 0.33) + Sum(Absolute(Close - PreviousClose / PreviousClose) * 0.33) + Sum(((Upper Bollinger Band - Lower Bollinger Band) / Lower Bollinger Band) * 0.33)<br/>
    ''' DirectionalLine = Sum((Close - Open) / Open)<br/><br/>
    ''' <b>The Seasonality Direction/Volatility Indicator</b><br/>
    ''' 1) Volatility/Direction gauge, VolitilityLine, Red<br/>
    ''' 2) An increase in the RedLine indiciates a positivly directional past seasonality<br/>
    ''' 3) A decrease in the line indiciates a negative directional past seasonality.<br/><br/>
    ''' <b>Thresholds:</b><br/>
    ''' Green: Strong up direction, GreenLine > 0 and white histogram increasing<br/>
    ''' Green: Fading up direction, GreenLine > 0 and white histogram decreasing<br/>
    ''' Red: Weak trend/consolidation, RedLine less than .04<br/>
    ''' Red: Strong uptrend , RedLine > 0.16<br/>
    ''' Red: Strong downtrend , RedLine between  0 and -.16<br/>
    ''' Yellow  : Strong downtrend , GreenLine  &lt; 0, increasing histogram <br/>
    ''' Yellow  : Fading downtrend, GreenLine &lt; 0 and  decreasing histogram <br/><br/>
    ''' Values are relative to 0.<br/><br/>
    ''' </remarks>
    ''' <seealso cref="enuSeasonalityPeriodicity">enuSeasonalityPeriodicity</seealso>
    <Editor.COTLanguageFunctions(),
    Editor.CProperty("SEA2", "VTSeasonalityModuleTwo110.CMarketSeasonalityTwo", "Plugins", "", "Seasonality Indicator 2", "", Editor.CProperty.enuLongsShorts.Default)>
    Public Function SeasonalityTwo(ByVal nSeasonality As ZenveLor.enuSeasonalityFloatingPeriod, ByVal nSeasonalLookback As Integer, ByVal bMarketRelative As Boolean, ByVal sRefSymbol As String) As Single()
        Dim sAdditionalError As String = String.Empty

        Try
            ' nSeasonality here is enuSeasonalityFloatingPeriod, while SeasonalSummary and
            ' SeasonalityDirectionTwo pass enuSeasonalityPeriodicity to the same helper.
            Return PluginDataSeasonalityTwo("Seasonality 2", nSeasonality, nSeasonalLookback, bMarketRelative, sRefSymbol)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sAdditionalError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sAdditionalError, False)
        End Try
    End Function
#End Region
End Module

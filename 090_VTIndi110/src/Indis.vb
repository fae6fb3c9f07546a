Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' CCommoditySelectionIndex
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class CCommoditySelectionIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Commodity Selection Index", "CSI", "Wilder's commodity selection index: ADX times average true range, scaled by margin and commission.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeParameters(2, New String() {"Periods", "Commission"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, _
                             New Single() {14, 0})
        InitializeDisplaySettings(1, New String() {"CSI"})
    End Sub

    '*********************************************************************************************************************************
    '   Indicator Factors
    '*********************************************************************************************************************************
    Private Const mnPARAM_PERIODS As Integer = 0
    Private Const mnPARAM_COMMISSION As Integer = 1

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Validate Parameters
    ''' </summary>
    ''' <returns>
    ''' True    : Parameters are valid
    ''' False   : Parameter(s) missing or invalid
    ''' </returns>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------------
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        ' The exception filter fills this with native exception details for the log.
        Dim sTheseParmFuncErrorDesc As String = String.Empty

        Try

            '-------------------------------------------------------------
            ' Make sure the parameters are within range.
            '-------------------------------------------------------------
            If mafParamValue(mnPARAM_PERIODS) < 1 Then
                sErrorDescription = "Periods must be greater than or equal to one (1)."
                Exit Try
            ElseIf mafParamValue(mnPARAM_COMMISSION) < 0 Then
                sErrorDescription = "Commisison must be greater than or equal to zero (0)."
                Exit Try
            End If

            ' This is reached only when both checks pass; any Exit Try leaves the default False.
            ValidParameters = True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTheseParmFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTheseParmFuncErrorDesc, False)

        End Try

    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Plot indicator study for tradebuilder
    ''' </summary>
    ''' <param name="oDP">Pointer to data object</param>
    ''' <param name="oIndicators">pointer to the indicator library object</param>
    ''' <param name="oPlot">pointer to plot object that will be used to plot study</param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------------
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sThisFuncErrorDesc As String = String.Empty

        Dim afIndicator() As Single

        Try

            ' The result is ignored, so a failed calculation leaves the chart without a line and
            ' without a message.
            PlotIndicator(oDP, afIndicator, oIndicators, oPlot, True)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisFuncErrorDesc, False)

        End Try

    End Sub

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Returns two arrays of data, one for long entries, and one for short entries.
    ''' </summary>
    ''' <param name="oDP">The datapoint object to use</param>
    ''' <param name="oIndicators">The compinged indicators to do the selling and buying with</param>
    ''' <param name="afLongIndicator">The output array of long entries</param>
    ''' <param name="afShortIndicator">The output array of short entries</param>
    ''' <param name="bSeperateArrays">Output whether or not we are passing out two arrays both filled or just one filled</param>
    ''' <returns>Boolean indicating success or failure</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sThisFuncErrorDesc As String = String.Empty


        Try

            ' One array serves both long and short filters.
            bSeperateArrays = False
            If PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) = False Then Return False
            ' The short output shares the long array object rather than holding a separate copy.
            afShortIndicator = afLongIndicator

            Return True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisFuncErrorDesc, False)

        End Try

    End Function

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This function handles the plotting or output data retrieval for the indicator. It has one function
    ''' to handle both functions so the code is not duplicated.
    ''' </summary>
    ''' <param name="oDP">The datapoint object to work with for the calculations.</param>
    ''' <param name="afIndicator">OUTPUT: The array of indicator data</param>
    ''' <param name="oIndicators">The comping indicators object to pass data back and forth.</param>
    ''' <param name="oPlot">The plotting object to plot the line, or histogram.</param>
    ''' <param name="bShouldPlot">Tell the function whether or not to actually fill te plotting object.</param>
    ''' <returns>Boolean indicating success or failure of the function</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, _
                                   ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, _
                                   ByVal bShouldPlot As Boolean) As Boolean
        ' Make sure the symbol type is a Future, Forex or Index
        Dim bValid As Boolean = (oDP.SymbolType = enuSymbolType.enuSymbolTypeFuture) Or (oDP.SymbolType = enuSymbolType.enuSymbolTypeForex) Or (oDP.SymbolType = enuSymbolType.enuSymbolTypeIndex)
        ' Only Future, Forex and Index symbols are accepted; anything else returns False and draws
        ' nothing. The parameter checks below repeat ValidParameters because GetEntryFilterData
        ' reaches this method directly. Periods equal to the bar count pass, and more than that
        ' fail.
        If bValid = False Then Return False
        ' Check on periods parameter
        If (mafParamValue(0) < 1) Then Return False
        ' Check on commision parameter
        If (mafParamValue(1) < 0) Then Return False
        ' Check on period length
        If oDP.NumRec < 1 Then Return False
        ' Check parameters
        If mafParamValue(0) > oDP.NumRec Then Return False

        ' This conversion throws if the data object is not a COTDPBase.
        Dim oFutureDP As COTDPBase = oDP
        Dim oSymbol As INSSymbol = oFutureDP.GetSymbolObject

        If IsNothing(oSymbol) = True Then
            Return False
        Else
            ' Margin and price factor are read before the symbol is disposed below; they must not
            ' be read after the Dispose call.
            Dim dMargin As Double = oSymbol.Margin
            Dim dStockMultiplier As Double = oSymbol.PriceFactor
            oSymbol.Dispose()

            ' Call the indicator to make the calculations.
            Dim bSuccess As Boolean
            ' The calculation covers all NumRec bars from index 0. Periods are rounded by CInt,
            ' and commission passes through unrounded.
            bSuccess = oIndicators.indCommoditySelectionIndex(0, _
                                                              oDP.NumRec, _
                                                              oDP.ArrHigh, _
                                                              oDP.ArrLow, _
                                                              oDP.ArrClose, _
                                                              dMargin, _
                                                              dStockMultiplier, _
                                                              CInt(mafParamValue(mnPARAM_PERIODS)), _
                                                              mafParamValue(mnPARAM_COMMISSION), _
                                                              afIndicator)

            ' A True bShouldPlot requires a non-null oPlot. GetEntryFilterData passes Nothing
            ' together with False.
            If bSuccess = True And bShouldPlot = True Then
                ' Passing the indicator as its own bounds lets the auto scale fit its data.
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
            End If

            Return bSuccess
        End If
    End Function


End Class
''' <summary>
''' CCorrelation
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class CCorrelation
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Correlation", "CORR", "Correlation of the closes with the closes of a reference symbol over the period.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(2, New String() {"Period", "Reference Symbol"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeString}, _
                             New Single() {20, 0})
        InitializeParametersString(1, New Integer() {1}, New String() {"$SPX"})
        InitializeDisplaySettings(1, New String() {"Correlation"})
    End Sub

    ''' <summary>
    ''' Validate Parameters
    ''' </summary>
    ''' <returns>
    ''' True    : Parameters are valid. 
    ''' False   : Parameter(s) missing or invalid. sErrorDescription can optionally be set
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sTheseParmFuncErrorDesc As String = String.Empty

        Try

            '-------------------------------------------------------------
            ' Make sure the parameters are within range.
            '-------------------------------------------------------------
            If Me.ParameterValue(0) < 2 Then
                sErrorDescription = "Period must be greater than one (1)."
                Exit Try
            End If

            ValidParameters = True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTheseParmFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTheseParmFuncErrorDesc, False)

        End Try

    End Function

    ''' <summary>
    ''' Plot indicator study for tradebuilder
    ''' </summary>
    ''' <param name="oDP">Pointer to data object</param>
    ''' <param name="oIndicators">pointer to the indicator library object</param>
    ''' <param name="oPlot">pointer to plot object that will be used to plot study</param>
    ''' <remarks></remarks>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        ' Sends the information to the plotting function, which in turn populates the global array.
        Dim sThisFuncErrorDesc As String = String.Empty

        Dim afIndicator() As Single

        Try

            PlotIndicator(oDP, afIndicator, oIndicators, oPlot, True)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisFuncErrorDesc, False)

        End Try

    End Sub


    ''' <summary>
    ''' Returns two arrays of data, one for long entries, and one for short entries.
    ''' </summary>
    ''' <param name="oDP">The datapoint object to use</param>
    ''' <param name="oIndicators">The compinged indicators to do the selling and buying with</param>
    ''' <param name="afLongIndicator">The output array of long entries</param>
    ''' <param name="afShortIndicator">The output array of short entries</param>
    ''' <param name="bSeperateArrays">Output whether or not we are passing out two arrays both filled or just one filled</param>
    ''' <returns>Boolean indicating success or failure</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sThisFuncErrorDesc As String = String.Empty

        Try

            bSeperateArrays = False
            If PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) = False Then Return False
            ' The short output shares the long array object, so a write through one shows in the
            ' other.
            afShortIndicator = afLongIndicator

            Return True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisFuncErrorDesc, False)

        End Try

    End Function

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This function handles the plotting or output data retrieval for the indicator. It has one function
    ''' to handle both functions so the code is not duplicated.
    ''' </summary>
    ''' <param name="oDP">The datapoint object to work with for the calculations.</param>
    ''' <param name="afIndicator">OUTPUT: The array of indicator data</param>
    ''' <param name="oIndicators">The comping indicators object to pass data back and forth.</param>
    ''' <param name="oPlot">The plotting object to plot the line, or histogram.</param>
    ''' <param name="bShouldPlot">Tell the function whether or not to actually fill te plotting object.</param>
    ''' <returns>Boolean indicating success or failure of the function</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, _
                                   ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, _
                                   ByVal bShouldPlot As Boolean) As Boolean

        ' Sanity check
        If oDP.NumRec <= 0 Then Return False

        ' Get the period to use.
        Dim nPeriods As Integer = CInt(Me.ParameterValue(0))
        ' Check on period length
        If nPeriods >= oDP.NumRec OrElse nPeriods < 2 Then
            ' Periods must lie from 2 to NumRec - 1. This is stricter than ValidParameters, which
            ' cannot see the bar count.
            Return False
        End If

        ' Get the symbol of the other datapoint to compare. Create the datapoint.
        Dim sSymbol As String = Me.ParameterValueString(1)
        ' The second symbol comes from text parameter 1 and is loaded with the same periodicity
        ' and compression as the primary series, so the bars are comparable.
        Dim oSecondDP As CNSDPBase = oDP.GetDPEx(sSymbol, "", "", -1, oDP.Periodicity, oDP.Compression)
        ' A missing or empty second series returns False.
        If IsNothing(oSecondDP) = True OrElse oSecondDP.NumRec <= 0 Then Return False

        ' Make sure the second datapoint is the same date range.
        Dim afSecondDPClose() As Single
        Dim nSecondOffset As Integer
        ' nLength starts as the full bar count. GetCloseArrays receives nSecondOffset and nLength,
        ' and the calculation, padding and plot use their values afterwards.
        Dim nLength As Integer = oDP.NumRec
        ' If the close arrays cannot be matched, control falls to the end and returns the default
        ' False.
        If CIndicatorLib.GetCloseArrays(oDP, oSecondDP, afSecondDPClose, nSecondOffset, nLength) = True Then
            ' The correlation is computed over nLength bars starting at nSecondOffset.
            Dim bSuccess As Boolean = oIndicators.indCorrelation(nSecondOffset, nLength, oDP.ArrClose, afSecondDPClose, nPeriods, afIndicator)
            ' Pad the array with empty data so it always includes all dates.
            If afIndicator.Length < oDP.NumRec Then
                ' The array is extended to NumRec so the output lines up bar-for-bar with the
                ' primary series; Preserve keeps the computed values.
                ReDim Preserve afIndicator(oDP.NumRec - 1)
                ' Pad the trailing points with empty data.
                For nIndex As Integer = nSecondOffset + nLength To oDP.NumRec - 1
                    ' Single.MinValue marks bars that have no correlation value.
                    afIndicator(nIndex) = Single.MinValue
                    ' The final bar takes the value of the bar before it. Example: with NumRec
                    ' 100, offset 0 and length 99, bar 99 repeats bar 98. With a longer gap, the
                    ' copied value is itself Single.MinValue.
                    If nIndex > 0 AndAlso nIndex + 1 = oDP.NumRec Then
                        afIndicator(nIndex) = afIndicator(nIndex - 1)
                    End If
                Next
            End If
            ' Plot it.
            If bSuccess = True And bShouldPlot = True AndAlso (Not oPlot Is Nothing) Then
                ' empty array for full scale
                Dim afHalfThresh() As Single = New Single(oDP.NumRec - 1) {}
                ' The constant plus one and minus one arrays serve as scale bounds, which pins the
                ' scale to the correlation range of -1 to 1 instead of auto-scaling to the data.
                Dim afOneThresh() As Single = New Single(oDP.NumRec - 1) {}
                ' initialize array to values
                For i As Integer = 0 To oDP.NumRec - 1
                    afHalfThresh(i) = -1
                    afOneThresh(i) = 1
                Next
                ' Plotting starts nPeriods bars after the offset, which skips the warm-up bars
                ' that lack a full window. It ends at the last shared bar.
                oPlot.PlotFullIndicator(nSecondOffset + nPeriods, _
                                        nLength + nSecondOffset - 1, _
                                        afIndicator, _
                                        manLineColor(0), _
                                        manLineStyle(0), _
                                        manLineWidth(0), _
                                        afOneThresh, _
                                        afHalfThresh)
                oPlot.PlotFullScaleAuto(afOneThresh, afHalfThresh)
            End If
            ' bSuccess is returned even when the padding ran.
            Return bSuccess
        End If
    End Function

End Class
''' <summary>
''' CCorrelationNormalized
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class CCorrelationNormalized
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Correlation Normalized", "CORRNORM", "Correlation of the normalized closes with those of a reference symbol over the period.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(2, New String() {"Period", "Reference Symbol"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeString}, _
                             New Single() {20, 0})
        InitializeParametersString(1, New Integer() {1}, New String() {"$SPX"})
        InitializeDisplaySettings(1, New String() {"Correlation"})
    End Sub

    ''' <summary>
    ''' Validate Parameters
    ''' </summary>
    ''' <returns>
    ''' True    : Parameters are valid. 
    ''' False   : Parameter(s) missing or invalid. sErrorDescription can optionally be set
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sThisFuncErrorDesc As String = String.Empty

        Try

            '-------------------------------------------------------------
            ' Make sure the parameters are within range.
            '-------------------------------------------------------------
            If Me.ParameterValue(0) < 2 Then
                sErrorDescription = "Period must be greater than one (1)."
                Exit Try
            End If

            ValidParameters = True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisFuncErrorDesc, False)

        End Try

    End Function

    ''' <summary>
    ''' Plot indicator study for tradebuilder
    ''' </summary>
    ''' <param name="oDP">Pointer to data object</param>
    ''' <param name="oIndicators">pointer to the indicator library object</param>
    ''' <param name="oPlot">pointer to plot object that will be used to plot study</param>
    ''' <remarks></remarks>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        ' Sends the information to the plotting function, which in turn populates the global array.
        Dim sThisFuncErrorDesc As String = String.Empty

        Dim afIndicator() As Single

        Try

            PlotIndicator(oDP, afIndicator, oIndicators, oPlot, True)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisFuncErrorDesc, False)

        End Try

    End Sub


    ''' <summary>
    ''' Returns two arrays of data, one for long entries, and one for short entries.
    ''' </summary>
    ''' <param name="oDP">The datapoint object to use</param>
    ''' <param name="oIndicators">The compinged indicators to do the selling and buying with</param>
    ''' <param name="afLongIndicator">The output array of long entries</param>
    ''' <param name="afShortIndicator">The output array of short entries</param>
    ''' <param name="bSeperateArrays">Output whether or not we are passing out two arrays both filled or just one filled</param>
    ''' <returns>Boolean indicating success or failure</returns>
    ''' <remarks></remarks>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sThisFuncErrorDesc As String = String.Empty

        Try

            bSeperateArrays = False
            If PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) = False Then Return False
            ' The short output shares the long array object.
            afShortIndicator = afLongIndicator

            Return True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sThisFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sThisFuncErrorDesc, False)

        End Try

    End Function

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This function handles the plotting or output data retrieval for the indicator. It has one function
    ''' to handle both functions so the code is not duplicated.
    ''' </summary>
    ''' <param name="oDP">The datapoint object to work with for the calculations.</param>
    ''' <param name="afIndicator">OUTPUT: The array of indicator data</param>
    ''' <param name="oIndicators">The comping indicators object to pass data back and forth.</param>
    ''' <param name="oPlot">The plotting object to plot the line, or histogram.</param>
    ''' <param name="bShouldPlot">Tell the function whether or not to actually fill te plotting object.</param>
    ''' <returns>Boolean indicating success or failure of the function</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afIndicator() As Single, _
                                   ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, _
                                   ByVal bShouldPlot As Boolean) As Boolean

        ' Sanity check
        If oDP.NumRec <= 0 Then Return False

        ' Get the period to use.
        Dim nPeriods As Integer = CInt(Me.ParameterValue(0))
        ' Check on period length
        If nPeriods >= oDP.NumRec OrElse nPeriods < 2 Then
            ' Periods must lie from 2 to NumRec - 1, a bound ValidParameters cannot check without
            ' the data.
            Return False
        End If

        ' Get the symbol of the other datapoint to compare. Create the datapoint.
        Dim sSymbol As String = Me.ParameterValueString(1)
        Dim oSecondDP As CNSDPBase = oDP.GetDPEx(sSymbol, "", "", -1, oDP.Periodicity, oDP.Compression)
        If IsNothing(oSecondDP) = True OrElse oSecondDP.NumRec <= 0 Then Return False

        ' Make sure the second datapoint is the same date range.
        Dim afSecondDPClose() As Single
        Dim nSecondOffset As Integer
        Dim nLength As Integer = oDP.NumRec
        ' If the close arrays cannot be matched, the function returns the default False.
        If CIndicatorLib.GetCloseArrays(oDP, oSecondDP, afSecondDPClose, nSecondOffset, nLength) = True Then
            ' The flow matches CCorrelation and only the library call differs, so alignment,
            ' padding and plotting changes should be kept in step between the two classes.
            Dim bSuccess As Boolean = oIndicators.indCorrelationNormalized(nSecondOffset, nLength, oDP.ArrClose, afSecondDPClose, nPeriods, afIndicator)
            ' Pad the array with empty data so it always includes all dates.
            If afIndicator.Length < oDP.NumRec Then
                ReDim Preserve afIndicator(oDP.NumRec - 1)
                ' Pad the trailing points with empty data.
                For nIndex As Integer = nSecondOffset + nLength To oDP.NumRec - 1
                    ' Single.MinValue marks bars that have no value. The last bar copies the one
                    ' before it, as in CCorrelation.
                    afIndicator(nIndex) = Single.MinValue
                    If nIndex > 0 AndAlso nIndex + 1 = oDP.NumRec Then
                        afIndicator(nIndex) = afIndicator(nIndex - 1)
                    End If
                Next
            End If
            ' Plot it.
            If bSuccess = True And bShouldPlot = True AndAlso (Not oPlot Is Nothing) Then
                ' empty array for full scale
                Dim afHalfThresh() As Single = New Single(oDP.NumRec - 1) {}
                ' The scale is pinned to the range -1 to 1 by these constant arrays, as in
                ' CCorrelation.
                Dim afOneThresh() As Single = New Single(oDP.NumRec - 1) {}
                ' initialize array to values
                For i As Integer = 0 To oDP.NumRec - 1
                    afHalfThresh(i) = -1
                    afOneThresh(i) = 1
                Next
                ' Plotting skips the first nPeriods bars after the offset, which lack a full
                ' window.
                oPlot.PlotFullIndicator(nSecondOffset + nPeriods, _
                                        nLength + nSecondOffset - 1, _
                                        afIndicator, _
                                        manLineColor(0), _
                                        manLineStyle(0), _
                                        manLineWidth(0), _
                                        afOneThresh, _
                                        afHalfThresh)
                oPlot.PlotFullScaleAuto(afOneThresh, afHalfThresh)
            End If
            Return bSuccess
        End If
    End Function

End Class
''' <summary>
''' CCOTIndex
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class CCOTIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("COT Index", "COT_INDEX", "Where the commercials' net long position lies in its range over the periods, from 0 to 100.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {26})
        InitializeDisplaySettings(1, New String() {"COT Index"})
    End Sub

#Region "Class Constants"

    '
    ' Constants
    '
    Public Const FLT_FLOOR As Single = -10 ^ 38
    ''' <summary>
    ''' These are the starting values for the running minimum and maximum, so the first net value
    ''' replaces both. Plus and minus 10^38 fit within the Single range of about 3.4e38.
    ''' </summary>
    Public Const FLT_CEILING As Single = +10 ^ 38

#End Region

#Region "Public Methods"

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Returns two arrays of data, one for long entries, and one for short entries.
    ''' </summary>
    ''' <param name="oDP">The datapoint object to use</param>
    ''' <param name="oIndicators">The compinged indicators to do the selling and buying with</param>
    ''' <param name="afLongIndicator">The output array of long entries</param>
    ''' <param name="afShortIndicator">The output array of short entries</param>
    ''' <param name="bSeperateArrays">Output whether or not we are passing out two arrays both filled or just one filled</param>
    ''' <returns>Boolean indicating success or failure</returns>
    ''' <remarks></remarks>
    ''' ----------------------------------------------------------------------------------------------------
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sErrorDescription As String = String.Empty

        Try

            Dim bReturnVal As Boolean
            Dim nLenRecs As Integer

            ' CInt rounds to the nearest even number on halves, so 2.5 becomes 2 and 3.5 becomes
            ' 4.
            bReturnVal = indCalcCOTIndex(oDP, CInt(Me.ParameterValue(0)), afLongIndicator, nLenRecs)

            ' Both outputs refer to the same array object, so a write through one shows in the
            ' other.
            If bReturnVal Then
                ' If successfully calculated sync short array to long array
                afShortIndicator = afLongIndicator
            End If

            ' This is set whether or not the calculation succeeded.
            bSeperateArrays = False
            Return (bReturnVal)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrorDescription)

            ' When the filter accepts the exception, it is logged and the function returns its
            ' default, False.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)

        End Try


    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' <summary>
    ''' Plot indicator study for tradebuilder
    ''' </summary>
    ''' <param name="oDP">Pointer to data object</param>
    ''' <param name="oIndicators">pointer to the indicator library object</param>
    ''' <param name="oPlot">pointer to plot object that will be used to plot study</param>
    ''' <remarks></remarks>
    ''' ---------------------------------------------------------------------------------------
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sErrorDescription As String = String.Empty

        Try

            Dim afIndicator() As Single
            Dim afScaleValues() As Single
            Dim asScaleDisplay() As String
            Dim nRecs As Integer

            If indCalcCOTIndex(oDP, CInt(Me.ParameterValue(0)), afIndicator, nRecs) Then
                ' Three slots are allocated but only the first is filled; the count of 1 passed
                ' below limits the custom scale to that one entry.
                ReDim afScaleValues(2), asScaleDisplay(2)
                afScaleValues(0) = 50
                asScaleDisplay(0) = "50%"

                ' The indicator array doubles as its own scale bounds. nRecs - 1 covers every bar,
                ' including the trailing zeros.
                oPlot.PlotFullIndicator(0, nRecs - 1, afIndicator, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0), afIndicator, afIndicator)
                ' A single reference line at 50% is drawn in red.
                oPlot.PlotFullScaleCustom(CShort(1), afScaleValues, asScaleDisplay, afIndicator, afIndicator, False, ColorTranslator.ToWin32(Color.Red))
            End If

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sErrorDescription)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorDescription, False)

        End Try

    End Sub

    ''' <summary>
    ''' Validate Parameters
    ''' </summary>
    ''' <returns>
    ''' True    : Parameters are valid. 
    ''' False   : Parameter(s) missing or invalid. sErrorDescription can optionally be set
    ''' </returns>
    ''' <remarks></remarks>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sTheseParmFuncErrorDesc As String = String.Empty

        Try

            '-------------------------------------------------------------
            ' Make sure the parameters are within range.
            '-------------------------------------------------------------
            If Me.ParameterValue(0) < 1 Then
                sErrorDescription = "Periods cannot be less than one (1)."
                Exit Try
            End If

            ' This is reached only when the check passes; Exit Try and a logged exception both
            ' leave the default False.
            ValidParameters = True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTheseParmFuncErrorDesc)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTheseParmFuncErrorDesc, False)

        End Try

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds a Commitment-of-Traders index scaled from 0 to 100. For each report, the net value is
    ''' long minus short minus change in open interest, placed within the minimum and maximum of the
    ''' last nPeriods reports. anDate holds the bar index of each report, and those bar indices
    ''' address both the report arrays and afIndicator. Callers pass a CNSDPBase, which the call
    ''' converts to COTDPBase; a data object of another type makes that conversion throw.
    ''' </summary>
    Private Shared Function indCalcCOTIndex(ByVal oDP As COTDPBase, ByVal nPeriods As Integer, ByRef afIndicator() As Single, ByRef nRecs As Integer) As Boolean

        Dim oCalc As CCalculationsBase

        oCalc = oDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeCOTNetLongData, enuTerm.enuTermLong, New Single() {0.0F})

        ' A Nothing result means no COT calculation is available, and the index reports failure.
        If oCalc Is Nothing Then Return False

        ' nRecs is the bar count and sizes the output; nLength is the number of report dates in
        ' anDate.
        nRecs = oCalc.ArrayNumRec(0)
        Dim nLength As Integer = oCalc.ArrayNumRec(5)
        Dim afLong() As Single = modMain.CopyArray(oCalc.ArraySingleData(0))
        Dim afShort() As Single = modMain.CopyArray(oCalc.ArraySingleData(1))
        Dim afChangeOI() As Single = modMain.CopyArray(oCalc.ArraySingleData(2))
        Dim anDate() As Integer = modMain.CopyArray(oCalc.ArrayIntegerData(5))

        ' With no reports, anDate(0) and anDate(nLength - 1) below would be out of range.
        If nRecs = 0 Then Return False
        If nLength = 0 Then Return False

        '
        ' Calculate indicator
        '
        ReDim afIndicator(nRecs - 1)

        Dim fCOI As Single
        Dim fRangeHi As Single
        Dim fRangeLo As Single
        Dim fValue As Single
        Dim fDiff As Single
        Dim fOldValue As Single
        Dim dateCurBar As Integer
        Dim nToday As Integer
        Dim nRefDate As Integer
        Dim nAnchor As Integer

        fRangeLo = FLT_CEILING
        fRangeHi = FLT_FLOOR

        ' nAnchor is the bar of the next report to process, and nToday is that report's position
        ' in anDate.
        nAnchor = anDate(0)
        nToday = 0

        ' The loop runs only to the last report bar, so that bar must be below nRecs. Bars after
        ' it are never written and keep the 0 from the ReDim. Bars before the first report also
        ' hold 0, the starting value of fCOI.
        For dateCurBar = 0 To anDate(nLength - 1)

            If dateCurBar = nAnchor Then

                ' Today
                fCOI = afLong(nAnchor) - afShort(nAnchor) - afChangeOI(nAnchor)
                ' The first nPeriods reports only widen the range.
                If nToday < nPeriods Then

                    ' Lookback period still incomplete
                    fRangeLo = Math.Min(fRangeLo, fCOI)
                    fRangeHi = Math.Max(fRangeHi, fCOI)

                Else

                    ' At least one full lookback cycle completed
                    nRefDate = anDate(nToday - nPeriods)
                    ' nRefDate is the bar of the report nPeriods back, the one leaving the window.
                    fOldValue = afLong(nRefDate) - afShort(nRefDate) - afChangeOI(nRefDate)

                    ' Did we just pass a high or low?
                    If (fOldValue = fRangeLo) Or (fOldValue = fRangeHi) Then
                        ' Yes, recompute range extremes
                        fRangeLo = FLT_CEILING
                        ' The range is rebuilt only when the departing value was one of the
                        ' extremes. The rebuild scans the bars from the report after nRefDate up
                        ' to the bar before today, then adds today's value.
                        fRangeHi = FLT_FLOOR
                        For nIdx As Integer = anDate(nToday - nPeriods + 1) To nAnchor - 1
                            fValue = afLong(nIdx) - afShort(nIdx) - afChangeOI(nIdx)
                            fRangeLo = Math.Min(fRangeLo, fValue) : fRangeHi = Math.Max(fRangeHi, fValue)
                        Next
                    End If
                    ' Throw in today's value for good measure
                    fRangeLo = Math.Min(fRangeLo, fCOI) : fRangeHi = Math.Max(fRangeHi, fCOI)

                End If

                ' Example: with a range of -200 to 300 and a net value of 50, the result is (50 +
                ' 200) / 500 * 100 = 50. A flat range gives 0 instead of dividing by zero.
                fDiff = fRangeHi - fRangeLo
                If fDiff <> 0.0F Then
                    fCOI = ((fCOI - fRangeLo) / fDiff) * 100.0F
                Else
                    fCOI = 0.0F
                End If

                ' After the last report, nToday and nAnchor stay on it. dateCurBar has already
                ' passed that bar, so it is not matched again.
                If nToday < CInt(nLength - 1) Then
                    nToday += 1
                    nAnchor = anDate(nToday)
                End If

            End If

            ' On bars without a report, fCOI still holds the scaled value of the previous report,
            ' so the line steps and holds between reports.
            afIndicator(dateCurBar) = fCOI

        Next dateCurBar

        Return True

    End Function

#End Region

End Class

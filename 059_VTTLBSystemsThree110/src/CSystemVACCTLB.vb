' Builds a trading system that runs a volume accumulation indicator together with a trendline
' pattern object and turns their combined results into buy and sell signals. The constructor joins
' the indicator's parameters and lines, the trendlines' user parameters and lines, and the
' system's own Short Above and Long Below parameters and lines into one list for the host.
' CreateSignals and CreatePlot both copy the host's current parameter values back into the
' indicator and trendlines, compute the indicator series, then run, filter and record signals in
' that order. CreatePlot also draws the indicator and the signals.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndi110

Public Class CSystemVACCTLB
    Inherits ZenveLor.CSystemBase

    ''' <summary>
    ''' Count of parameters owned by the indicator plus the trendlines, and so the index of the
    ''' system's first own parameter: Short Above is at mnSystemParms + 0 and Long Below at
    ''' mnSystemParms + 1.
    ''' </summary>
    Private mnSystemParms As Integer
    ''' <summary>
    ''' Count of lines owned by the indicator plus the trendlines; the system's own lines start at
    ''' this index.
    ''' </summary>
    Private mnSystemLines As Integer
    ''' <summary>
    ''' Set by PrepTALNERIAParms as its output, giving the number of parameters and lines the system
    ''' appends after the indicator's and trendlines' ones.
    ''' </summary>
    Private mnNumSystemParms As Integer
    Private mnNumSystemLines As Integer
    ''' <summary>
    ''' These four values are handed to PrepTALNERIAParms as its center, lowest, highest and
    ''' increment arguments.
    ''' </summary>
    Private Const mfLOWEST_VALUE As Single = -2
    Private Const mfCENTER_VALUE As Single = 0
    Private Const mfHIGHEST_VALUE As Single = 2
    Private Const mfINCREMENT_VALUE As Single = 1
    ''' <summary>
    ''' Both default filter levels are handed to PrepTALNERIAParms as zero.
    ''' </summary>
    Private Const mfSHORT_ABOVE As Single = 0
    Private Const mfLONG_BELOW As Single = 0

    Private moInd As CVolAccumulation
    Private moTrendlines As CPatternTrendlines

    ''' <summary>
    ''' The parameters are the indicator's, the trendlines' editable ones, then Short Above and Long
    ''' Below; the lines the indicator's, the trendlines' and the pivots'.
    ''' </summary>
    Public Sub New()
        Dim tSysParms As structParms, tSysLines As structLines
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing, afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

        moInd = New CVolAccumulation
        moTrendlines = New CPatternTrendlines
        ' Fills tSysParms and tSysLines and the two counts, which LoadParms, LoadLines and the
        ' array sizes below depend on.
        PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
        mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
        mnSystemLines = moInd.NumLines + moTrendlines.NumLines

        InitializeDescription("Volume Accumulation Trendline Break", "VACCTLB", "Trendline breaks of the volume accumulation: buys when it breaks up through a falling trendline drawn through its pivots, sells when it breaks down through a rising one; the breaks are filtered by Short Above and Long Below.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' LoadParms fills the name, type, value, range and enum arrays from the indicator, the
        ' trendlines and tSysParms; its result is passed as the first argument to
        ' InitializeParameters.
        InitializeParameters(LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
        InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' One slot for every line; for example, with 1 indicator line, 2 trendline lines and 1
        ' system line, each array holds 4 entries, indices 0 to 3.
        Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
        LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
        InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
    End Sub

    ''' <summary>
    ''' Records signals for nStartRec to nEndRec without drawing anything: no plot object is passed
    ''' and confirmation is off.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal nStartRec As Integer,
                                       ByVal nEndRec As Integer,
                                       ByVal oDP As ZenveLor.CNSDPBase,
                                       ByVal oSignals As ZenveLor.CSignalsBase,
                                       ByVal oIndicators As ZenveLor.CIndicatorLibBase)
        Dim sErrNative As String
        Dim SignalResults() As CPatternBase.TypePatternResult
        Dim bReverseSignals As Boolean
        Dim bFiltered As Boolean
        Dim bOptionFiltering As Boolean
        Dim fShortAboveParm As Single
        Dim fLongBelowParm As Single
        Dim nVolumeType As Integer
        Dim lConf() As Single
        Dim oPlot As CSystemPlotBase
        Dim bRunConfirmation As Boolean

        bFiltered = False
        bOptionFiltering = True
        oPlot = Nothing
        bRunConfirmation = False
        sErrNative = String.Empty
        Try

            ' load latest parameter values back into indicators and patterns so that signals generation code
            ' uses the most up to date values for the system.
            WriteParametersBack(Me, moInd, moTrendlines)
            ' The indicator's first parameter is read as the volume type passed to the indicator
            ' call.
            nVolumeType = CInt(moInd.ParameterValue(0))

            ' set the filter levels...
            fShortAboveParm = ParameterValue(mnSystemParms + 0)
            fLongBelowParm = ParameterValue(mnSystemParms + 1)
            ' The indicator is always computed over the whole series, from 0 to NumRec, into
            ' lConf, whatever the start and end records are; if the call returns False, no signals
            ' are run or recorded.
            If oIndicators.indVolAccumulation(0, oDP.NumRec, oDP.ArrOpen, oDP.ArrHigh,
                                              oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume,
                                              nVolumeType, 0, lConf) Then
                ' The order matters: raw results come from RunSignals, FilterSignals applies the
                ' Short Above and Long Below levels to them, and only the filtered set reaches
                ' RecordSignals.
                SignalResults = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, oPlot, bRunConfirmation, moTrendlines, moInd, lConf)
                SignalResults = FilterSignals(nStartRec, nEndRec, fShortAboveParm, fLongBelowParm,
                  0, bOptionFiltering, oDP, lConf, SignalResults)
                RecordSignals(SignalResults, oDP, oSignals, lConf)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNative, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same pipeline as CreateSignals, but over every record (0 to NumRec - 1) and with
    ''' confirmation on, then draws the indicator and the signals on oPlot.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sErrNative As String
        Dim SignalResults() As CPatternBase.TypePatternResult
        Dim bReverseSignals As Boolean
        Dim bFiltered As Boolean
        Dim bOptionFiltering As Boolean
        Dim nEndRec As Integer
        Dim fShortAboveParm As Single
        Dim fLongBelowParm As Single
        Dim nStartRec As Integer
        Dim bRunConfirmation As Boolean
        Dim lConf() As Single
        Dim vPivotPrice() As Single
        Dim vPivotBar() As Single
        Dim fOrigClosePrice As Single
        Dim fOrigOpenPrice As Single
        Dim fOrigLowPrice As Single
        Dim fOrigHighPrice As Single
        Dim fFlipClosePrice As Single
        Dim fFlipOpenPrice As Single
        Dim fFlipLowPrice As Single
        Dim fFlipHighPrice As Single
        Dim nFlipRec As Integer
        Dim bPlotFlippedBars As Boolean
        Dim nVolumeType As Integer

        sErrNative = String.Empty
        Try
            bOptionFiltering = True
            bFiltered = False
            nStartRec = 0
            nEndRec = oDP.NumRec - 1
            bRunConfirmation = True

            ' load latest parameter values back into indicators and patterns so that signals generation code
            ' uses the most up to date values for the system.
            WriteParametersBack(Me, moInd, moTrendlines)
            ' Line settings are copied back as well, so the drawing uses the current colors and
            ' styles.
            WriteLinesBack(Me, moInd, moTrendlines)
            nVolumeType = CInt(moInd.ParameterValue(0))
            fShortAboveParm = ParameterValue(mnSystemParms + 0)
            fLongBelowParm = ParameterValue(mnSystemParms + 1)

            ' Nothing is computed or drawn unless the indicator's first parameter lies between 1
            ' and NumRec and at least one record exists.
            If (moInd.ParameterValue(0) <= 0) Or (moInd.ParameterValue(0) > oDP.NumRec) Then Exit Try
            If (oDP.NumRec <= 0) Then Exit Try

            bPlotFlippedBars = True
            If (Not bPlotFlippedBars) Then
                oDP.ArrHigh()(nFlipRec) = fOrigHighPrice
                oDP.ArrLow()(nFlipRec) = fOrigLowPrice
                oDP.ArrOpen()(nFlipRec) = fOrigOpenPrice
                oDP.ArrClose()(nFlipRec) = fOrigClosePrice
                If (Not bPlotFlippedBars) Then
                    oDP.ArrHigh()(nFlipRec) = fFlipHighPrice
                    oDP.ArrLow()(nFlipRec) = fFlipLowPrice
                    oDP.ArrOpen()(nFlipRec) = fFlipOpenPrice
                    oDP.ArrClose()(nFlipRec) = fFlipClosePrice
                End If
            End If
            ' The indicator call matches the one in CreateSignals, so both paths filter against
            ' the same lConf series.
            If oIndicators.indVolAccumulation(0, oDP.NumRec, oDP.ArrOpen, oDP.ArrHigh,
              oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume,
              nVolumeType, 0, lConf) Then
                ' only want to filter signals if the option is enabled that does so
                vPivotPrice = lConf
                vPivotBar = lConf
                SignalResults = RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, oPlot,
                  bRunConfirmation, moTrendlines, moInd, lConf)
                SignalResults = FilterSignals(nStartRec, nEndRec, fShortAboveParm, fLongBelowParm,
                  0, bOptionFiltering, oDP, lConf, SignalResults)
                ' record the signal on the datapoint object for the most recent bar
                RecordSignals(SignalResults, oDP, oSignals, lConf)

                ' PLOT stuff
                moInd.Plot(oDP, oIndicators, CType(oPlot, CSystemPlotExBase), Nothing)
                PlotSignals(SignalResults, oDP, oSignals, oIndicators, oPlot, True, _
                  moTrendlines, moInd, lConf, vPivotPrice, vPivotBar, False)

                If bFiltered = True Then
                    ' The pivot lines start at index mnSystemLines, directly after the indicator
                    ' and trendline lines.
                    PlotPivots(lConf, CType(moTrendlines.ParameterValue(0), CTrendline.enuPivotTerms), mnSystemLines,
                       mnSystemLines, oPlot, oDP, manLineColor, manLineStyle, manLineWidth,
                       vPivotPrice, vPivotBar, oIndicators)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNative, False)
        End Try
    End Sub

End Class

' Computes a volume-weighted average of the typical price (high + low + close) / 3 that restarts
' each time a bar's trade date in a chosen timeframe moves forward, and draws it as separate
' segments so the line breaks at each restart. indVWAP does the arithmetic and also fills a
' per-bar boundary counter that numbers the periods. Plot runs indVWAP and then hands the VWAP and
' boundary arrays to PlotBand, which uses the counter to find where segments start and end.
' GetEntryFilterData exposes the same VWAP array as both the long and the short filter. The shared
' methods keep no state between calls; only the two parameters stored on the instance feed them.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' ParamArray(0) = Periodicity
''' ParamArray(1) = number of periods
''' </summary>
Public Class CVWAPIndicator
    Inherits CIndicatorBase

    Private Const MODULE_NAME As String = "CVWAPIndicator."

    Public Sub New()
        ' Parameter 0 is stored zero-based and is turned into a periodicity by adding 1 wherever
        ' it is read; parameter 1 is the compression of that boundary timeframe.
        InitializeDescription("VWAP", "VWAP", "Volume weighted average price of the typical price, restarted at each new boundary period.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        InitializeParameters(2, New String() {"Boundary", "Boundary Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, 1})
        InitializeDisplaySettings(1, New String() {"VWAP"})
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' Function:   WarmupPeriod
    ''' 
    ''' <summary>
    '''   Gets the warmup period available to the indicator.
    ''' </summary>
    ''' 
    ''' <returns>
    '''   The warmup period for the indicator.
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Const sPROC_NAME As String = MODULE_NAME & "WarmupPeriod"
        Dim sNativeStackInfo As String = String.Empty

        Try

            ' The warmup is 1 bar whatever afMaxParam holds.
            WarmupPeriod = 1

        Catch ex As Exception
            ' An exception is logged only when FilterNativeException returns True. Either way it
            ' is swallowed, so a Boolean function here then returns False and a Sub just ends.
            If modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo) Then
                modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackInfo))
            End If
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function:   ValidParameters
    ''' 
    ''' <summary>
    '''   Validates the parameters for the indicator.
    ''' </summary>
    ''' 
    ''' <returns>
    '''   Boolean
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC_NAME As String = MODULE_NAME & "ValidParameters"
        Dim sNativeStackInfo As String = String.Empty

        Try

            ' No checks of its own; the base class decides whether the parameters are valid.
            ValidParameters = MyBase.ValidParameters(sErrorDescription)

        Catch ex As Exception
            If modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo) Then
                modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackInfo))
            End If
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Event:   		Plot
    ''' 
    ''' <summary>
    '''   Draws an indicator on a chart.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                              ByVal oIndicators As CIndicatorLibBase, _
                              ByVal oPlot As CSystemPlotExBase, _
                              ByVal oSignals As CVoteLineBase)
        Const sPROC_NAME As String = MODULE_NAME & "Plot"
        Dim sNativeStackInfo As String = String.Empty

        Try

            Dim afVWAP() As Single = Nothing
            Dim anBoundary() As Integer = Nothing
            ' For example, a stored value of 0 becomes periodicity 1.
            Dim ePeriod As enuPeriodicity = CType(mafParamValue(0) + 1, enuPeriodicity)

            ' Get the VWAP
            If Not indVWAP(oDP, _
                           0, _
                           oDP.NumRec, _
                           oDP.ArrDate, _
                           oDP.ArrHigh, _
                           oDP.ArrLow, _
                           oDP.ArrClose, _
                           oDP.ArrVolume, _
                           ePeriod, _
                           CInt(mafParamValue(1)), _
                           afVWAP, _
                           anBoundary) _
                Then

                ' Nothing is drawn when indVWAP fails: non-time-based data, zero or negative
                ' periods, a close array too short, or no bar with positive running volume.
                Exit Sub

            End If

            ' Plot the lines
            PlotBand(oPlot, _
                     oDP.Periodicity, _
                     ePeriod, _
                     oDP.NumRec, _
                     afVWAP, _
                     anBoundary, _
                     manLineColor(0), _
                     manLineStyle(0), _
                     manLineWidth(0))

        Catch ex As Exception
            If modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo) Then
                modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackInfo))
            End If
        End Try

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' Function:   PlotBand
    ''' 
    ''' <summary>
    '''   Plots a band indicator to the chart.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub PlotBand(ByVal oPlot As CSystemPlotBase, _
                               ByVal nDataPeriod As enuPeriodicity, _
                               ByVal nBoundaryUsed As enuPeriodicity, _
                               ByVal nNumRec As Integer, _
                               ByVal afData() As Single, _
                               ByVal anBoundary() As Integer, _
                               ByVal nLineColor As Integer, _
                               ByVal nLineStyle As enuLineStyle, _
                               ByVal nLineWidth As Short)
        Const sPROC_NAME As String = MODULE_NAME & "PlotBand"
        Dim sNativeStackInfo As String = String.Empty

        Try

            Dim nBar As Integer
            ' -1 means no boundary change has been found yet.
            Dim nFrom As Integer = -1

            ' No data- exit
            If nNumRec = 0 Then Exit Sub

            ' Find the first boundary value that is valid.            
            For nBar = 1 To nNumRec - 1
                ' A change counts only where the counter is nonzero. This skips the leading bars
                ' that indVWAP leaves at boundary 0 (the first, possibly partial, period).
                If anBoundary(nBar) <> 0 AndAlso anBoundary(nBar) <> anBoundary(nBar - 1) Then
                    If nFrom < 0 Then
                        nFrom = nBar

                        ' Check if this is the second boundary and if so then we need to project the first boundary
                    ElseIf nBar - nFrom = 1 Then
                        ' Changes on two consecutive bars mean each bar starts its own period, so
                        ' the whole array is drawn as one continuous line from bar 0 instead of as
                        ' one-bar segments. Only the first two changes are examined to decide
                        ' this.
                        oPlot.PlotPriceIndicator(0, nNumRec - 1, afData, nLineColor, nLineStyle, nLineWidth)
                        Exit Sub

                    Else : Exit For
                    End If
                End If
            Next

            ' Start from the first valid boundary, or from bar 1 if none was found
            If nFrom < 0 Then nFrom = 1

            ' Now plot each line segmemt
            For nBar = 1 To nNumRec - 1
                ' This is false up to and including bar nFrom, so no change before nFrom opens a
                ' segment. After that, nFrom is at most nBar - 1.
                If nBar - 1 >= nFrom Then

                    ' Check for boundary change.
                    If anBoundary(nBar) <> anBoundary(nBar - 1) Then
                        ' Example: boundaries 0,0,0,1,1,1,2,2 give nFrom = 3 from the first loop.
                        ' At bar 6 the counter goes from 1 to 2, so bars 3..5 are drawn and bar 6
                        ' opens the next segment.
                        oPlot.PlotPriceIndicator(nFrom, nBar - 1, afData, nLineColor, nLineStyle, nLineWidth)
                        ' The boundary change starts with the current bar.
                        nFrom = nBar
                    End If
                End If
            Next

            ' draw last segment if it has not been plotted yet
            If nBar - 1 >= nFrom Then
                ' When the For loop ends, nBar equals nNumRec, so this draws nFrom..nNumRec-1
                ' (bars 6..7 in the example above). With nNumRec = 1 the condition is 0 >= 1, and
                ' nothing is drawn.
                oPlot.PlotPriceIndicator(nFrom, nBar - 1, afData, nLineColor, nLineStyle, nLineWidth)
            End If

        Catch ex As Exception
            If modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo) Then
                modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackInfo))
            End If
        End Try

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' Function:   GetEntryFilterData
    ''' 
    ''' <summary>
    '''   Get the indicator values that will be used as filters.
    ''' </summary>
    ''' <param name="afLongIndicator">An array that represents the data ond which
    ''' to filter a long position</param>
    ''' <param name="afShortIndicator">An array that represents the data ond which
    ''' to filter a short position</param>
    ''' <returns>
    '''   Boolean
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                                                 ByVal oIndicators As CIndicatorLibBase, _
                                                 ByRef afLongIndicator() As Single, _
                                                 ByRef afShortIndicator() As Single, _
                                                 ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC_NAME As String = MODULE_NAME & "GetEntryFilterData"
        Dim sNativeStackInfo As String = String.Empty

        Try

            Dim anBoundary() As Integer = Nothing

            ' indVWAP receives this array ByRef and re-dimensions it itself to nStartRec + nNumRec
            ' entries.
            ReDim afLongIndicator(oDP.NumRec - 1)

            ' Get the VWAP
            If Not indVWAP(oDP, _
                           0, _
                           oDP.NumRec, _
                           oDP.ArrDate, _
                           oDP.ArrHigh, _
                           oDP.ArrLow, _
                           oDP.ArrClose, _
                           oDP.ArrVolume, _
                           CType(mafParamValue(0) + 1, enuPeriodicity), _
                           CInt(mafParamValue(1)), _
                           afLongIndicator, _
                           anBoundary) _
                Then

                Return False

            End If

            ' Arrays are reference types, so both outputs now refer to one array. bSeperateArrays
            ' = False tells the caller that the same data serves long and short.
            afShortIndicator = afLongIndicator
            bSeperateArrays = False

            Return True

        Catch ex As Exception
            If modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo) Then
                modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackInfo))
            End If
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' Function:   indVWAP
    ''' 
    ''' <summary>
    '''   Calculates the VWAP
    ''' </summary>
    ''' <param name="anBoundary">Timeframe boundary which can be used to draw the
    ''' indicator</param>
    ''' <returns>
    '''   Boolean
    ''' </returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function indVWAP(ByVal oDP As CNSDPBase, _
                                   ByVal nStartRec As Integer, _
                                   ByVal nNumRec As Integer, _
                                   ByVal adDate() As Date, _
                                   ByVal afHigh() As Single, _
                                   ByVal afLow() As Single, _
                                   ByVal afClose() As Single, _
                                   ByVal afVolume() As Single, _
                                   ByVal nTimeframe As enuPeriodicity, _
                                   ByVal nPeriods As Integer, _
                                   ByRef afVWAP() As Single, _
                                   ByRef anBoundary() As Integer) As Boolean
        Const sPROC_NAME As String = MODULE_NAME & "indVWAP"
        Dim sNativeStackInfo As String = String.Empty

        Try

            Dim bNoZeroVolume As Boolean = False
            Dim dLastDateIn As Date = Nothing
            Dim dDateIn As Date = Nothing
            Dim oTP As INSTradePeriodPC

            ' We only work with time bases values
            If Not oDP.Period.TimeBased Then Return False

            ' Invalid length
            If nPeriods <= 0 Then Return False

            ' Must have data
            If afClose Is Nothing OrElse afClose.Length < nStartRec + nNumRec Then Return False

#Region " Get the 'current' timeframe "

            ' Get the 'current' timeframe
            If oDP.Periodicity <> nTimeframe OrElse oDP.Compression <> nPeriods Then
                ' A different timeframe or compression from the chart's own needs a separate
                ' trade-period object, which supplies the period-start dates.
                oTP = oDP.TradePeriod(nTimeframe, CShort(nPeriods))
            Else
                ' When they match, the data's own trade period is used; the DirectCast needs oDP
                ' to actually be a COTDPBase.
                oTP = DirectCast(oDP, COTDPBase).TradePeriodPC
            End If

#End Region

#Region " Init To 1st Value "

            ' Entries before nStartRec stay at 0. Bar nStartRec always gets VWAP 0 and boundary 0
            ' because it has no previous bar to compare with.
            ReDim afVWAP(nStartRec + nNumRec - 1)
            ReDim anBoundary(nStartRec + nNumRec - 1)
            afVWAP(nStartRec) = 0
            anBoundary(nStartRec) = 0

            ' The trade date of the first bar; later bars start a new period only when their trade
            ' date is strictly greater than this.
            dLastDateIn = oTP.MakeTradeDate(adDate(nStartRec))

#End Region

#Region " Calculate Rest "

            ' nSPV numbers the periods: 0 for the one the first bar falls in, then 1, 2, and so on
            ' at each restart.
            Dim nSPV As Integer = 0
            Dim Numerator As Single
            ' Both sums start at 0, so bars in the leading period still accumulate. Their results
            ' are discarded below because nSPV is still 0.
            Dim Denominator As Single

            For i = nStartRec + 1 To nStartRec + nNumRec - 1
                dDateIn = oTP.MakeTradeDate(adDate(i))

                ' 2.1. Is a new length and then compute from the start:
                If dDateIn > dLastDateIn Then
                    ' A new period replaces the running sums with this bar's values instead of
                    ' adding to them. A trade date that goes backward does not restart; it keeps
                    ' accumulating.
                    nSPV = nSPV + 1
                    ' ([Low:1]+[High:1]+[Close:1])/3*[Volume:1];
                    Dim dHLC As Single = (afHigh(i) + afLow(i) + afClose(i)) / 3
                    ' Example: a restart bar with H=11, L=9, C=10, V=100 gives typical 10,
                    ' numerator 1000 and denominator 100, so VWAP 10. A next bar with H=13, L=11,
                    ' C=12, V=300 gives 1000 + 3600 = 4600 over 400, so VWAP 11.5.
                    Dim dHLCxVol As Single = dHLC * afVolume(i)
                    Numerator = dHLCxVol
                    Denominator = afVolume(i)
                    dLastDateIn = dDateIn
                Else
                    Dim dHLC As Single = (afHigh(i) + afLow(i) + afClose(i)) / 3
                    Dim dHLCxVol As Single = dHLC * afVolume(i)
                    ' Continue to cumulate the price-volumes:
                    Numerator = Numerator + dHLCxVol
                    ' Continue to cumulate the volumes:
                    Denominator = Denominator + afVolume(i)
                End If
                Dim fVWAP As Single
                ' A running volume of zero would divide by zero, so that bar's VWAP is written as
                ' 0 instead.
                If Denominator > 0 Then
                    fVWAP = Numerator / Denominator
                    ' Set for any bar with positive running volume, including bars in the leading
                    ' period whose values are later zeroed.
                    bNoZeroVolume = True
                Else
                    fVWAP = 0
                End If
                ' Bars in the first period keep VWAP 0 and boundary 0, which PlotBand reads as the
                ' part not to draw.
                If nSPV > 0 Then
                    afVWAP(i) = fVWAP
                    anBoundary(i) = nSPV
                Else
                    afVWAP(i) = 0
                End If

            Next

#End Region

            ' True only if at least one bar after nStartRec had positive running volume. If an
            ' exception is swallowed, the function returns its default of False.
            indVWAP = bNoZeroVolume

        Catch ex As Exception
            If modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo) Then
                modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackInfo))
            End If
        End Try

    End Function

End Class

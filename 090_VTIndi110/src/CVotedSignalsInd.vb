' Marks the strategy's voted long and short signals on the price chart instead of computing a
' numeric series. Plot asks indVotedSignals to pull the voted signals from the CVoteLineBase for
' the data's periodicity and compression and load them into a fresh CSignals collection. Only
' after that succeeds does Plot hand the collection to the plot object. No entry filter data is
' offered and there are no parameters to validate.
Imports ZenveLor
Imports VelnoMex

Public NotInheritable Class CVotedSignalsInd
    Inherits CIndicatorBase

    Public Sub New()
        ' No parameters or display lines are registered, so there is nothing to configure or
        ' style.
        InitializeDescription("Voted Signals", "VOTED", "The strategy's voted long and short signals on the price chart.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
    End Sub

    ''' <summary>
    ''' Returns False on every call and never touches the output arrays, so this indicator cannot
    ''' serve as an entry filter.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                                ByVal oIndicators As CIndicatorLibBase, _
                                ByRef afLongIndicator() As Single, _
                                ByRef afShortIndicator() As Single, _
                                ByRef bSeperateArrays As Boolean) As Boolean
        Dim sDetail As String = String.Empty

        Try

            'can't do anything with it, return false
            GetEntryFilterData = False

        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                         ByVal oIndicators As CIndicatorLibBase, _
                         ByVal oPlot As CSystemPlotExBase, _
                         ByVal oSignals As CVoteLineBase)
        Dim sDetail As String = String.Empty

        ' plot the signals voted
        Try
            ' if we aren't analyzing the signals, skip this indicator
            If oSignals Is Nothing Then Exit Sub
            ' Either exit leaves the chart unchanged: no vote line object was supplied, or the
            ' global mode is SIGNALS_MODE.
            If goGlobals.Mode = enuMode.SIGNALS_MODE Then Exit Sub
            ' A new collection is built on every call, so no markers carry over from earlier
            ' plots; it is drawn only if indVotedSignals returns True, which needs at least one
            ' signal.
            Dim goPlotSignals As New CSignals()

            'FILL THE OUR signals object with the signals to be plotted
            If indVotedSignals(oDP, oSignals, _
                          goPlotSignals) Then
                ' Call the plot
                Call oPlot.PlotPriceSignals(goPlotSignals)
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
                    Runtime.InteropServices.Marshal.GetExceptionPointers, _
                    sDetail)
            ' Logged only when the filter accepts the exception; any markers collected before it
            ' are not drawn.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                          vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & _
                          vbCrLf & sDetail, False)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing to check, so the result is True.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sDetail As String = String.Empty
        Try
            ' no checks to make
            ValidParameters = True
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sDetail)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sDetail, False)
        End Try
    End Function
    ''' <summary>
    ''' Adds one marker to oPlotSignals for each voted long or short signal and returns True; it
    ''' returns False when there are no signals or an exception is caught. oDP is declared as
    ''' COTDPBase, but every use casts it to CNSDPBase, so the object passed must be one.
    ''' </summary>
    Public Function indVotedSignals(ByVal oDP As COTDPBase, _
        ByVal oSignals As CVoteLineBase, _
        ByVal oPlotSignals As CSignalsBase) As Boolean
        Dim alData() As Integer = Nothing
        Dim alSignalNums() As Integer = Nothing
        Dim sDetail As String = String.Empty
        Try
            Dim lSignalNum As Integer
            Dim anSignalDirs() As Short = Nothing
            Dim anSignalVotes() As Short = Nothing
            ' Returns the count and fills arrays read with the same index i: alSignalNums(i) is
            ' mapped through SignalEnum, and alData(i) is used as the bar index. The direction and
            ' vote arrays are filled but not read here.
            Dim lSignalCnt As Integer = oSignals.VotedSignals(CType(oDP, CNSDPBase).Periodicity, _
                    CType(oDP, CNSDPBase).Compression, _
                    alSignalNums, alData, anSignalDirs, anSignalVotes)
            ' With zero signals the result stays False, so Plot draws nothing.
            If lSignalCnt = 0 Then Exit Function
            '------------------------------------------------------------
            ' now proccess the signals
            Dim afLow As Single() = CType(oDP, CNSDPBase).ArrLow
            Dim afHigh As Single() = CType(oDP, CNSDPBase).ArrHigh
            Dim enuSignal As enuSignals
            ' Example: a long signal whose alData value is 57 gets a marker at afLow(57), and a
            ' short at bar 60 goes at afHigh(60). Any other enuSignals value falls through the
            ' Select and adds nothing.
            For lSignalNum = 0 To lSignalCnt - 1
                enuSignal = SignalEnum(alSignalNums(lSignalNum))
                Select Case enuSignal
                    Case enuSignals.enuSignalsLong
                        Call oPlotSignals.AddSignalToPlot(enuSignals.enuSignalsLong, _
                                alData(lSignalNum), afLow(alData(lSignalNum)), _
                                enuPCDChartZone.enuChartZonePricePlot)
                    Case enuSignals.enuSignalsShort
                        Call oPlotSignals.AddSignalToPlot(enuSignals.enuSignalsShort, _
                                alData(lSignalNum), afHigh(alData(lSignalNum)), _
                                enuPCDChartZone.enuChartZonePricePlot)
                End Select
            Next
            '------------------------------------------------------------
            indVotedSignals = True
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sDetail)
            ' An exception the filter accepts ends the loop early; markers already added stay in
            ' oPlotSignals, but the function returns False.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
            & vbCrLf & sDetail, False)
        End Try
    End Function
End Class

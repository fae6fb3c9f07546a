' Computes a developing money zone. For every bar, the indicator library is asked for a record
' range ending at that bar, a price scale is built over that range, and the zone's low and high
' are stored as two per-bar price lines. GetEntryFilterData does all the work, Plot only calls it
' and draws the two arrays, and ValidParameters checks the four parameters set in the constructor.
Option Strict On
Option Explicit On

Public Class CDevelopingMoneyZone
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Developing Money Zone", "DMZ", "The money zone recomputed on every bar over the period so far, or over the lookback when it is set.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' Slots are read by index: 0 is Size, 1 is Unit, 2 is the lookback for end-of-day data and
        ' 3 is the lookback for intraday data. Both lookbacks default to 0, which makes each bar
        ' use the current-period range.
        InitializeParameters(4, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 0, 0})
        ' Slot 0 styles the low line and slot 1 the high line, matching the order in which Plot
        ' draws the arrays.
        InitializeDisplaySettings(2, New String() {"Zone Low", "Zone High"})
    End Sub

#Region "GetEntryFilterData"
    '-------------------------------------------------------------------
    '   GetEntryFilterData
    '-------------------------------------------------------------------
    Public Overrides Function GetEntryFilterData( _
        ByVal oDP As ZenveLor.CNSDPBase, _
        ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
        ByRef afLongIndicator() As Single, _
        ByRef afShortIndicator() As Single, _
        ByRef bSeperateArrays As Boolean _
    ) As Boolean
        Dim sHeader As String = ""
        Dim fSize As Single
        Dim anUnit As ZenveLor.enuMoneyZoneUnit
        Dim fValue As Single
        Dim nAvgRange As Integer
        Dim afScale() As Single
        Dim afMid() As Single
        ' These are declared outside the loop, so they hold the last successful bar's bounds,
        ' which the midnight carry-forward below reuses; before any success they are 0.
        Dim fZoneMax As Single
        Dim fZoneMin As Single
        Dim nEndRec As Integer
        Dim nStartIndex As Integer
        Dim nPoleStartIndex As Integer
        Dim nScaleOffset As Integer
        Dim nMid10PcntOffset As Integer
        Dim nRec As Integer
        Dim nLastRec As Integer

        Try
            ' With NumRec = 0 this is -1, so the arrays come out empty and the loop never runs;
            ' with NumRec = 1 only index 0 exists and it stays 0.
            nLastRec = oDP.NumRec - 1

            fSize = ParameterValue(0)
            anUnit = CType(ParameterValue(1), ZenveLor.enuMoneyZoneUnit)

            ReDim afScale(nLastRec)
            ReDim afMid(nLastRec)

            ' The ByRef outputs are reallocated, replacing any arrays the caller sized, so every
            ' entry starts at 0.
            ReDim afLongIndicator(nLastRec)
            ReDim afShortIndicator(nLastRec)

            ' Periodicities up to enuPeriodMinutes use the RT lookback (slot 3) and the rest use
            ' the EOD one (slot 2); for example, a 5-minute chart with Lookback RT = 3 gives
            ' nAvgRange = 3.
            If oDP.Periodicity <= ZenveLor.enuPeriodicity.enuPeriodMinutes Then
                nAvgRange = CInt(ParameterValue(3))
            Else
                nAvgRange = CInt(ParameterValue(2))
            End If

            ' The loop starts at 1, so index 0 is never written. Each pass fills nStartIndex and
            ' nEndRec for the bar; a lookback of 0 requests enuCurrent and any positive lookback
            ' requests enuAll.
            For nRec = 1 To nLastRec
                ' Determine the range in the price history over which the Money Zone is averaged
                oIndicators.indDetermineMoneyZoneRecordRange(CType(oDP, ZenveLor.COTDPBase), nAvgRange, _
                                        CType(IIf(nAvgRange = 0, ZenveLor.enuMoneyZoneHistorical.enuCurrent, ZenveLor.enuMoneyZoneHistorical.enuAll), ZenveLor.enuMoneyZoneHistorical), nRec + 1, _
                                        nStartIndex, nEndRec)

                ' Make sure start index and end record are valid for the current security
                If nStartIndex <= nEndRec AndAlso nStartIndex >= 0 AndAlso nEndRec >= 0 Then
                    ' If the scale step or the zone data step reports failure, this bar stays 0
                    ' and the kept bounds are not changed.
                    If oIndicators.indMoneyZoneScale(oDP, nStartIndex, nEndRec, fSize, anUnit, afScale) Then
                        If oIndicators.indMoneyZoneData(oDP, nStartIndex, nEndRec, afScale, _
                                    afMid, fZoneMax, fValue, fZoneMin, nScaleOffset, nMid10PcntOffset, nPoleStartIndex) Then
                            ' Update developing money zone values
                            afLongIndicator(nRec) = fZoneMin
                            ' The low goes in the long array and the high in the short array; Plot
                            ' depends on this order.
                            afShortIndicator(nRec) = fZoneMax
                        End If
                    End If
                Else
                    ' With no valid range, only intraday bars stamped exactly at midnight repeat
                    ' the last computed zone; every other such bar stays 0.
                    If oDP.Periodicity < ZenveLor.enuPeriodicity.enuPeriodDaily Then
                        If oDP.Date(nRec).TimeOfDay.TotalMilliseconds = 0 Then
                            afLongIndicator(nRec) = fZoneMin
                            afShortIndicator(nRec) = fZoneMax
                        End If
                    End If
                End If
            Next nRec

            bSeperateArrays = True

            ' This is reached only without an exception; a logged exception leaves the default
            ' False.
            GetEntryFilterData = True
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Function
#End Region

#Region "Plot"
    '-------------------------------------------------------------------
    '   Plot
    '-------------------------------------------------------------------
    Public Overrides Sub Plot( _
        ByVal oDP As ZenveLor.CNSDPBase, _
        ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
        ByVal oPlot As ZenveLor.CSystemPlotExBase, _
        ByVal oSignals As ZenveLor.CVoteLineBase _
    )
        Dim sHeader As String = ""
        Dim afZoneMax() As Single
        Dim afZoneMin() As Single
        Dim bSeparateArrays As Boolean

        Try
            ReDim afZoneMin(oDP.NumRec - 1)
            ReDim afZoneMax(oDP.NumRec - 1)

            ' afZoneMin is passed as the long array, so it receives the low; on False nothing is
            ' drawn.
            If GetEntryFilterData(oDP, oIndicators, afZoneMin, afZoneMax, bSeparateArrays) = False Then
                Exit Sub
            End If

            ' Plot the Developing Money Zone
            oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afZoneMin, _
                                        ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0))
            oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afZoneMax, _
                                        ArrLineColor(1), ArrLineStyle(1), ArrLineWidth(1))
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Sub
#End Region

#Region "ValidParameters"
    '-------------------------------------------------------------------
    '   ValidParameters
    '-------------------------------------------------------------------
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sHeader As String = ""

        Try
            ' Size must be above 0; a lookback of 0 passes because GetEntryFilterData treats it as
            ' the current-period mode.
            If ParameterValue(0) <= 0 Then
                sErrorDescription = "Size must be positive."
                ValidParameters = False
                Exit Function
            End If

            If ParameterValue(2) < 0 OrElse ParameterValue(3) < 0 Then
                sErrorDescription = "Lookback cannot be negative."
                ValidParameters = False
                Exit Function
            End If

            ValidParameters = True
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Function
#End Region
End Class

' Computes a developing value line. For every bar, the indicator library supplies a record range
' ending at that bar, a price scale over it and the zone data, of which the single value output
' fValue is kept. GetEntryFilterData writes that value into both output arrays and Plot draws the
' first of them, while ValidParameters checks the four parameters from the constructor.
Option Strict On
Option Explicit On

Public Class CDevelopingValueLine
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Developing Value Line", "DVL", "The value line recomputed on every bar over the period so far, or over the lookback when it is set.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Slots are read by index: 0 is Size, 1 is Unit, 2 is the EOD lookback and 3 is the RT
        ' lookback; both lookbacks default to 0, the current-period mode.
        InitializeParameters(4, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 0, 0})
        ' There is one display slot because both output arrays carry the same value.
        InitializeDisplaySettings(1, New String() {"Value Line"})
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
        ' This is declared outside the loop, so it keeps the last successful bar's value for the
        ' midnight carry-forward; it is 0 until the first success.
        Dim fValue As Single
        Dim nAvgRange As Integer
        Dim afScale() As Single
        Dim afMid() As Single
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
            ' NumRec = 0 gives -1, empty arrays and no loop passes; NumRec = 1 leaves just index
            ' 0, at 0.
            nLastRec = oDP.NumRec - 1

            ' Size and Unit go unchanged to indMoneyZoneScale on every bar.
            fSize = ParameterValue(0)
            anUnit = CType(ParameterValue(1), ZenveLor.enuMoneyZoneUnit)

            ReDim afScale(nLastRec)
            ReDim afMid(nLastRec)

            ' Reallocating the ByRef outputs discards the caller's arrays and zeroes every entry.
            ReDim afLongIndicator(nLastRec)
            ReDim afShortIndicator(nLastRec)

            ' Periodicities up to enuPeriodMinutes use Lookback RT and coarser ones use Lookback
            ' EOD; for example, a daily chart with Lookback EOD = 10 gives nAvgRange = 10 and the
            ' enuAll mode below.
            If oDP.Periodicity <= ZenveLor.enuPeriodicity.enuPeriodMinutes Then
                nAvgRange = CInt(ParameterValue(3))
            Else
                nAvgRange = CInt(ParameterValue(2))
            End If

            ' Index 0 is never written. A lookback of 0 asks the range lookup for enuCurrent and
            ' any other value asks for enuAll; the lookup fills nStartIndex and nEndRec for bar
            ' nRec.
            For nRec = 1 To nLastRec
                ' Determine the range in the price history over which the Money Zone is averaged
                oIndicators.indDetermineMoneyZoneRecordRange(CType(oDP, ZenveLor.COTDPBase), nAvgRange, _
                                        CType(IIf(nAvgRange = 0, ZenveLor.enuMoneyZoneHistorical.enuCurrent, ZenveLor.enuMoneyZoneHistorical.enuAll), ZenveLor.enuMoneyZoneHistorical), nRec + 1, _
                                        nStartIndex, nEndRec)

                ' Make sure start index and end record are valid for the current security
                If nStartIndex <= nEndRec AndAlso nStartIndex >= 0 AndAlso nEndRec >= 0 Then
                    ' A failed scale or data step leaves this bar at 0 without changing fValue.
                    If oIndicators.indMoneyZoneScale(oDP, nStartIndex, nEndRec, fSize, anUnit, afScale) Then
                        If oIndicators.indMoneyZoneData(oDP, nStartIndex, nEndRec, afScale, _
                                    afMid, fZoneMax, fValue, fZoneMin, nScaleOffset, nMid10PcntOffset, nPoleStartIndex) Then
                            ' Update developing value line values
                            afLongIndicator(nRec) = fValue
                            ' The same value goes into both arrays, so either one can be read as
                            ' the line.
                            afShortIndicator(nRec) = fValue
                        End If
                    End If
                Else
                    ' Without a valid range, intraday bars timestamped at exactly midnight repeat
                    ' the last fValue; other bars stay 0.
                    If oDP.Periodicity < ZenveLor.enuPeriodicity.enuPeriodDaily Then
                        If oDP.Date(nRec).TimeOfDay.TotalMilliseconds = 0 Then
                            afLongIndicator(nRec) = fValue
                            afShortIndicator(nRec) = fValue
                        End If
                    End If
                End If
            Next nRec

            ' False tells the caller that both arrays hold one line.
            bSeperateArrays = False

            ' This is reached only without an exception; a logged exception returns the default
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
        Dim afValue() As Single
        Dim afDummy() As Single
        Dim bSeparateArrays As Boolean

        Try
            ReDim afValue(oDP.NumRec - 1)
            ReDim afDummy(oDP.NumRec - 1)

            ' afValue receives the line that is drawn and afDummy the second, identical copy; on
            ' False, including after a logged exception, nothing is plotted.
            If GetEntryFilterData(oDP, oIndicators, afValue, afDummy, bSeparateArrays) = False Then
                Exit Sub
            End If

            ' Plot the Developing Value Line
            oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afValue, _
                                        ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0))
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
            If ParameterValue(0) <= 0 Then
                sErrorDescription = "Size must be positive."
                ValidParameters = False
                Exit Function
            End If

            ' Negative lookbacks are rejected; 0 stays valid as the current-period mode.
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

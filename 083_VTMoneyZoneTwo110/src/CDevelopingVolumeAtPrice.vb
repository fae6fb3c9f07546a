' Computes a developing volume-at-price line and draws a volume profile beside it. For every bar
' of a time-based series, the indicator library supplies a record range ending at that bar, a
' price scale over it and volume data, whose fZoneVolume output becomes the line value. Plot runs
' GetEntryFilterData first, then passes the same size, unit and lookback to
' modCommon.PlotVolumeProfile, so both drawings rest on one reading of the parameters.
Option Strict On
Option Explicit On

Public Class CDevelopingVolumeAtPrice
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Developing Volume At Price", "DVAP", "The price that traded the most volume, recomputed on every bar over the period so far, with its volume profile.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Slots are read by index: 0 is Size, 1 is Unit, 2 is the EOD lookback and 3 is the RT
        ' lookback; Plot reads them again by the same indexes for the profile.
        InitializeParameters(4, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 0, 0})
        ' Slot 0 styles the line and slot 1 the volume profile.
        InitializeDisplaySettings(2, New String() {"Volume at Price", "Volume Profile"})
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
        Dim afScale() As Single
        Dim afVolume() As Single
        ' This is declared outside the loop, so it keeps the last successful bar's value for the
        ' midnight carry-forward; it is 0 before any success.
        Dim fZoneVolume As Single
        Dim nMid10TickOffset As Integer
        Dim fMid10 As Single
        Dim nRec As Integer
        Dim nLastRec As Integer
        Dim nAvgRange As Integer
        Dim nStartIndex As Integer
        Dim nEndRec As Integer

        Try
            ' NumRec = 0 gives -1, which means empty arrays and no loop passes.
            nLastRec = oDP.NumRec - 1

            fSize = ParameterValue(0)
            anUnit = CType(ParameterValue(1), ZenveLor.enuMoneyZoneUnit)

            ReDim afScale(nLastRec)
            ReDim afVolume(nLastRec)

            ' The ByRef outputs are reallocated before the time-based check, so a non-time-based
            ' series still returns zero-filled arrays of full length along with False.
            ReDim afLongIndicator(nLastRec)
            ReDim afShortIndicator(nLastRec)

            ' Series not built on time periods are not handled; returning False makes Plot draw
            ' neither the line nor the profile.
            If Not oDP.Period.TimeBased Then
                GetEntryFilterData = False
                Exit Function
            End If

            ' Determine length (i.e. number of bars) the Money Zone calculation is based on
            If oDP.Periodicity <= ZenveLor.enuPeriodicity.enuPeriodMinutes Then
                nAvgRange = CInt(ParameterValue(3))
            Else
                nAvgRange = CInt(ParameterValue(2))
            End If

            ' Index 0 is never written and stays 0.
            For nRec = 1 To nLastRec
                ' Determine Money Zone start and end record based on length value
                oIndicators.indDetermineMoneyZoneRecordRange(CType(oDP, ZenveLor.COTDPBase), nAvgRange, _
                                        CType(IIf(nAvgRange = 0, ZenveLor.enuMoneyZoneHistorical.enuCurrent, ZenveLor.enuMoneyZoneHistorical.enuAll), ZenveLor.enuMoneyZoneHistorical), nRec + 1, _
                                        nStartIndex, nEndRec)

                ' Validate Money Zone start and end record indexes
                If nStartIndex <= nEndRec AndAlso nStartIndex >= 0 AndAlso nEndRec >= 0 Then
                    ' If the volume data step fails after a successful scale, the bar stays 0 with
                    ' no carry-forward.
                    If oIndicators.indMoneyZoneScale(oDP, nStartIndex, nEndRec, fSize, anUnit, afScale) Then
                        If oIndicators.indMoneyZoneVolumeData(oDP, nStartIndex, nEndRec, afScale, _
                                    afVolume, fZoneVolume, nMid10TickOffset, fMid10) Then
                            ' Update developing volume at price value
                            afLongIndicator(nRec) = fZoneVolume
                            ' Both arrays get the same value, so either can be read as the line.
                            afShortIndicator(nRec) = fZoneVolume
                        End If
                    Else
                        ' The carry-forward sits under the scale check: when indMoneyZoneScale
                        ' fails, intraday bars stamped exactly at midnight repeat the last
                        ' fZoneVolume, while bars with an invalid range always stay 0.
                        If oDP.Periodicity < ZenveLor.enuPeriodicity.enuPeriodDaily Then
                            If oDP.Date(nRec).TimeOfDay.TotalMilliseconds = 0 Then
                                afLongIndicator(nRec) = fZoneVolume
                                afShortIndicator(nRec) = fZoneVolume
                            End If
                        End If
                    End If
                End If
            Next nRec

            ' False marks the two arrays as one line.
            bSeperateArrays = False

            ' This is reached only when no exception occurred; a logged exception leaves the
            ' default False.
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
        Dim afVolume() As Single
        Dim afDummy() As Single
        Dim bSeparateArrays As Boolean
        Dim fSize As Single
        Dim anUnit As ZenveLor.enuMoneyZoneUnit
        Dim nLength As Integer

        Try
            ReDim afVolume(oDP.NumRec - 1)
            ReDim afDummy(oDP.NumRec - 1)

            ' Determine input parameter values used to calculate the developing volume at price
            fSize = ParameterValue(0)
            anUnit = CType(ParameterValue(1), ZenveLor.enuMoneyZoneUnit)
            ' This is the same lookback choice as in GetEntryFilterData, so the profile and the
            ' line get the same lookback value.
            If oDP.Periodicity <= ZenveLor.enuPeriodicity.enuPeriodMinutes Then
                nLength = CInt(ParameterValue(3))
            Else
                nLength = CInt(ParameterValue(2))
            End If

            ' afVolume receives the drawn line and afDummy the identical copy; a False return,
            ' including the non-time-based case, skips both drawings.
            If GetEntryFilterData(oDP, oIndicators, afVolume, afDummy, bSeparateArrays) = False Then
                Exit Sub
            End If

            ' Plot the developing volume at price
            oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afVolume, _
                                        ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0))

            ' The profile is drawn after the line, with display slot 1; the boundary mode is fixed
            ' at enuDefault here rather than taken from a parameter.
            modCommon.PlotVolumeProfile(oDP, oPlot, oIndicators, fSize, anUnit, nLength, 1, ArrLineColor(1), _
                                  ArrLineStyle(1), ArrLineWidth(1), True, ZenveLor.enuMoneyZoneBoundaries.enuDefault)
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

            ' A value of 0 is accepted for either lookback and selects the current-period mode.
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

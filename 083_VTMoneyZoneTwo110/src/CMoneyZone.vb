' Computes a money zone over a fixed lookback with six parameters, handing all calculation and
' drawing to modCommon.RunMZIndicator. The three public entry points differ only in the arguments
' they pass. GetEntryFilterData passes no plot object and start record 0,
' GetEntryFilterDataWithStartRec forwards a caller's entry record with the following flag set to
' True, and Plot passes the plot object with its drawing flag set. Parameters, colours, styles and
' widths reach the shared routine through mafParamValue and the line-setting arrays.
Option Strict On
Option Explicit On

Public Class CMoneyZone
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Money Zone", "MZ", "The money zone of each period between the chosen boundaries: the high and low of the price range that traded the most volume.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' Slots are read by index: 0 is Size, 1 is Unit, 2 is the EOD lookback (default 20), 3 is
        ' the RT lookback (default 2), 4 is Boundary (default enuDefault) and 5 is Number of Lines
        ' (default 10). The lookbacks default to positive values, as ValidParameters requires.
        InitializeParameters(6, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Boundary", "Number of Lines"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, enuMoneyZoneBoundaries.enuDefault, 10})
        ' Display slot 0 is named for the high and slot 1 for the low; their colours, styles and
        ' widths are handed to RunMZIndicator in the line-setting arrays.
        InitializeDisplaySettings(2, New String() {"Zone High", "Zone Low"})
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
        Try
            ' No plot object is passed and the plot flag is False, and the start record is 0 with
            ' its flag False. The routine's result is returned directly, and a logged exception
            ' leaves False.
            GetEntryFilterData = modCommon.RunMZIndicator(oDP, oIndicators, Nothing, False, 0, False, _
                                  afLongIndicator, afShortIndicator, _
                                  bSeperateArrays, mafParamValue, manLineColor, manLineStyle, manLineWidth, _
                                  True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sHeader)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHeader, False)
        End Try
    End Function
    ''' <summary>
    ''' This differs from GetEntryFilterData only in forwarding nEntryRec with the following flag
    ''' set to True; the remaining arguments are identical.
    ''' </summary>
    Public Function GetEntryFilterDataWithStartRec( _
        ByVal oDP As ZenveLor.CNSDPBase, _
        ByVal nEntryRec As Integer, _
        ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
        ByRef afLongIndicator() As Single, _
        ByRef afShortIndicator() As Single, _
        ByRef bSeperateArrays As Boolean _
    ) As Boolean
        Dim sHeader As String = ""
        Try
            GetEntryFilterDataWithStartRec = modCommon.RunMZIndicator(oDP, oIndicators, Nothing, False, nEntryRec, True, _
                                  afLongIndicator, afShortIndicator, _
                                  bSeperateArrays, mafParamValue, manLineColor, manLineStyle, manLineWidth, _
                                  True)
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
            ' The arrays are sized to the series before the call; afZoneMin goes in the long-array
            ' position and afZoneMax in the short one.
            ReDim afZoneMin(oDP.NumRec - 1)
            ReDim afZoneMax(oDP.NumRec - 1)
            ' The Boolean result is not checked here; the plot object and a True plot flag are
            ' passed, with start record 0.
            modCommon.RunMZIndicator(oDP, oIndicators, oPlot, True, 0, False, afZoneMin, _
                                afZoneMax, bSeparateArrays, mafParamValue, manLineColor, _
                                manLineStyle, manLineWidth, True)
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

            ' Unlike the developing indicators, a lookback of 0 is rejected here because both must
            ' be above 0, so the RT default of 2 passes and 0 fails.
            If ParameterValue(2) <= 0 OrElse ParameterValue(3) <= 0 Then
                sErrorDescription = "Lookback must be positive."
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

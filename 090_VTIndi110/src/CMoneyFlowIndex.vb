' Wraps the library's money flow index, computed from high, low, close and volume, as an
' oscillator with one Periods parameter, default 14. ValidParameters refuses periods below 2. Plot
' draws the series with fixed scale marks at 0, 20, 80 and 100, and GetEntryFilterData returns it
' as both long and short data.
Imports ZenveLor

Public NotInheritable Class CMoneyFlowIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Money Flow Index", "MFI", "The share of the money flow on rising bars over the periods, from 0 to 100.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' Periods sits in slot 0; CInt rounds it half to even, so 14.5 becomes 14.
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"MFI"})
    End Sub

    '=========================================================================
    ' Methods
    '=========================================================================

    Public Overrides Sub Plot(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotExBase, oSignals As ZenveLor.CVoteLineBase)
        Const sPROC As String = "Plot"
        Dim sEM As String = String.Empty
        Dim afIndicator() As Single

        Try

            Dim afCustomAmt(3) As Single
            Dim asCustomLabel(3) As String

            With oDP

                ' The arrays go in high, low, close, volume order; on False nothing is drawn or
                ' scaled.
                If (oIndicators.indMoneyFlowIndex(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, .ArrVolume, CInt(mafParamValue(0)), afIndicator)) Then

                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)

                    '================
                    ' Scale Control
                    '================

                    afCustomAmt(3) = 100
                    ' Each index pairs an amount with its label, from 0 at index 0 up to 100 at
                    ' index 3. The count 4 passed below covers all four slots.
                    afCustomAmt(2) = 80
                    afCustomAmt(1) = 20
                    afCustomAmt(0) = 0
                    asCustomLabel(3) = "100"
                    asCustomLabel(2) = "80"
                    asCustomLabel(1) = "20"
                    asCustomLabel(0) = "0"

                    ' The indicator array fills both array arguments, and the marks take the
                    ' plot's scale palette colour.
                    oPlot.PlotFullScaleCustom(4, afCustomAmt, asCustomLabel, afIndicator, afIndicator, False, oPlot.Palette(enuPCDPalette.enuPalScale))

                End If

            End With

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            ' An exception is caught only when FilterNativeException accepts it; the log gets the
            ' stack trace followed by the sEM text.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "ValidParameters"
        Dim sEM As String = String.Empty

        Try

            '===============
            ' Validation Code
            '===============

            If (mafParamValue(0) < 2) Then
                ' Compared as a Single, so 1.9 is refused though CInt would give 2. Exit Try
                ' bypasses Return True, and the default False is returned.
                sErrorDescription = "Periods cannot be less than two (2)."
                Exit Try
            End If

            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Function

    Public Overrides Function GetEntryFilterData(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "GetEntryFilterData"
        Dim sEM As String = String.Empty

        Try

            With oDP

                ' If this call throws and is caught, the function value stays False and
                ' bSeperateArrays is not set.
                GetEntryFilterData = oIndicators.indMoneyFlowIndex(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, .ArrVolume, CInt(mafParamValue(0)), afLongIndicator)

                If (GetEntryFilterData = True) Then
                    ' The short array is the same object as the long one, not a copy, so both
                    ' names see any change.
                    afShortIndicator = afLongIndicator
                End If

                bSeperateArrays = False

            End With

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Function

End Class

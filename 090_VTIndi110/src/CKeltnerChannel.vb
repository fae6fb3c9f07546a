' Draws a Keltner channel as two price-overlay bands computed by the indicator library from high,
' low and close, and offers the same bands as an entry filter. Plot and GetEntryFilterData make
' the same indKeltnerChannel call with the single Periods parameter, which ValidParameters
' requires to be at least 1.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CKeltnerChannel
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Keltner Channel", "KLT", "Bands around the average typical price, the average range above and below it.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {10})
        InitializeDisplaySettings(2, New String() {"Upper Band", "Lower Band"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sPROC As String = "CKeltnerChannel.Plot"
        Dim sERROR_DESC As String = String.Empty
        Dim afUpperBand() As Single
        Dim afLowerBand() As Single

        Try
            With oDP
                ' The bands are drawn only when the library call succeeds; the upper band uses
                ' line setting 0 and the lower band line setting 1, in the order of the display
                ' names.
                If oIndicators.indKeltnerChannel(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, mafParamValue(0), afUpperBand, afLowerBand) = True Then

                    oPlot.PlotPriceIndicator(0, .NumRec - 1, afUpperBand, manLineColor(0), manLineStyle(0), manLineWidth(0))
                    oPlot.PlotPriceIndicator(0, .NumRec - 1, afLowerBand, manLineColor(1), manLineStyle(1), manLineWidth(1))

                End If
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' An invalid period sets the message and exits, so the function returns its default of False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "CKeltnerChannel.ValidParameters"
        Dim sERROR_DESC As String = String.Empty

        Try
            If mafParamValue(0) < 1 Then
                sErrorDescription = "Periods cannot be less than one (1)."
                Exit Function
            End If

            ValidParameters = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
            Exit Function
        End Try
    End Function


    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "CKeltnerChannel.GetEntryFilterData"
        Dim sERROR_DESC As String = String.Empty

        ' bVal is declared outside the Try so the return below still runs after a caught
        ' exception, giving False when the library call throws.
        Dim bVal As Boolean
        Try
            With oDP
                ' The upper band becomes the long filter and the lower band the short filter, so
                ' the arrays are flagged as separate; the flag is set even when the call returns
                ' False.
                bVal = oIndicators.indKeltnerChannel(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, mafParamValue(0), afLongIndicator, afShortIndicator)
                bSeperateArrays = True
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sERROR_DESC)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sERROR_DESC, False)
        End Try

        Return bVal
    End Function
End Class

' Exposes the raw closing prices as an indicator, with no library computation and no parameters.
' Plot draws them with PlotPriceIndicator rather than on an indicator scale. GetEntryFilterData
' hands the data provider's close array to entry filters whenever there is at least one bar.
Option Explicit On
Imports System
Imports ZenveLor
Imports VelnoMex

Public NotInheritable Class CClosePrice
    Inherits CIndicatorBase

    Public Sub New()
        ' The indicator is price-based, with one display line, and no parameter slots are
        ' registered.
        InitializeDescription("Close", "CLOSE", "The closing prices.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeDisplaySettings(1, New String() {"Close"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sInnerStackTrace As String = String.Empty

        Try
            With oDP
                ' PlotPriceIndicator is used in place of PlotFullIndicator, and no scale call
                ' follows.
                oPlot.PlotPriceIndicator(0, .NumRec - 1, oDP.ArrClose, manLineColor(0), manLineStyle(0), manLineWidth(0))
            End With

        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sInnerStackTrace As String = String.Empty

        Try
            ' With no bars the block is skipped. The function then returns the default False and
            ' leaves the outputs unchanged.
            If oDP.NumRec > 0 Then
                ' No Clone is made here; whatever oDP.ArrClose returns is handed to both outputs.
                afLongIndicator = oDP.ArrClose
                afShortIndicator = oDP.ArrClose
                bSeperateArrays = False
                Return True
            End If
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try
    End Function
End Class

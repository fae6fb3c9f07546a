' Wraps the library's volatility breakout range computation as a price-envelope indicator that
' yields an upper and a lower band from high, low and close. It uses an ATR period count (default
' 20) and a range value (default 2). Plot overlays both bands on the price chart, starting after
' the first ATR window. GetEntryFilterData returns the upper band as the long array and the lower
' band as the short one. ValidParameters sets the floor for both parameters.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CVolatilityBreakoutBands
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Volatility Breakout Bands", "VOBB", "Bands above and below the price at the given share of the average true range.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' The range is a float-typed parameter and, unlike the period, is passed through without
        ' CInt, so fractional values such as 1.5 reach the computation unchanged.
        InitializeParameters(2, New String() {"ATR Periods", "Range (0 to 100)"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat}, _
                             New Single() {20, 2})
        InitializeDisplaySettings(2, New String() {"Upper Band", "Lower Band"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sBuf As String = String.Empty

        Dim nStart As Integer
        Dim afTop() As Single, afBottom() As Single

        Try

            ' Bars before nStart are left undrawn; with the default 20 periods, plotting begins at
            ' bar 21 and runs to NumRec - 1.
            nStart = CInt(Me.mafParamValue(0)) + 1

            With oDP

                If oIndicators.indVolatilityBreakoutRange(0, .NumRec, .ArrHigh(), .ArrLow(), .ArrClose(), CInt(Me.mafParamValue(0)), Me.mafParamValue(1), afTop, afBottom, Nothing) = True Then
                    ' Each band uses its own display slot: index 0 styles the upper band and index
                    ' 1 the lower, matching the two names given to InitializeDisplaySettings.
                    oPlot.PlotPriceIndicator(nStart, .NumRec - 1, afTop, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0))
                    oPlot.PlotPriceIndicator(nStart, .NumRec - 1, afBottom, Me.manLineColor(1), Me.manLineStyle(1), Me.manLineWidth(1))
                End If

            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Sub


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sBuf As String = String.Empty

        Try

            ' Example: ATR periods 20 with range 2 pass; a range of 0 is accepted; a negative
            ' range or periods of 1.5 return False with the message set.
            If mafParamValue(0) < 2 Then
                sErrorDescription = "ATR Periods cannot be less than two (2)." : Exit Function
            End If

            If mafParamValue(1) < 0 Then
                sErrorDescription = "Range cannot be less than zero (0)." : Exit Function
            End If

            Return True

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try
    End Function


    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sBuf As String = String.Empty

        Try

            With oDP

                ' The caller's long and short arrays receive the two bands directly, so the two
                ' directions get different data and the flag is True; the final argument is
                ' Nothing here as in Plot.
                GetEntryFilterData = oIndicators.indVolatilityBreakoutRange(0, .NumRec, .ArrHigh(), .ArrLow(), .ArrClose(), CInt(Me.mafParamValue(0)), Me.mafParamValue(1), afLongIndicator, afShortIndicator, Nothing)
                bSeperateArrays = True

            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Function

End Class

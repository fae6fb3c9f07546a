' Draws the Donchian upper and lower channels over price and supplies them to the entry filter.
' Plot and GetEntryFilterData both go through the private PlotIndicator. It rejects too few
' records or periods, then calls indDonchianChannels with the Periods and Offset parameters, and
' draws the two lines only when asked to. The entry filter receives the upper channel as its long
' array and the lower channel as its short array, and the two are flagged as separate.
Imports System.Runtime.InteropServices
Imports VelnoMex, ZenveLor, System.Drawing

' Purpose: This class is responsible for plotting the donchian channels indicator
'          on graphs

Public NotInheritable Class CDonchianChannels
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Donchian Channels", "DC", "The highest high and the lowest low of the periods, shifted by the offset.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' Periods is slot 0 and Offset is slot 1. The constants mnPARAM_PERIODS and mnPARAM_OFFSET
        ' must keep matching this order.
        InitializeParameters(2, New String() {"Periods", "Offset"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger}, _
                             New Single() {20, 0})
        ' Display slot 0 colours the upper channel and slot 1 the lower, as PlotIndicator uses
        ' them.
        InitializeDisplaySettings(2, New String() {"Upper Channel", "Lower Channel"})
    End Sub

    ''' <summary>
    ''' These indexes select values from mafParamValue in the order the constructor declared them.
    ''' </summary>
    Private Const mnPARAM_PERIODS As Integer = 0
    Private Const mnPARAM_OFFSET As Integer = 1

    ' Purpose: Verify parameters
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROCEDURE As String = "CDonchianChannels.ValidParameters"
        Dim sNativeStackInfo As String = [String].Empty

        Try

            ' A period of 1 sets the message; the function then reaches its end without a Return
            ' and yields False. The default of 20 passes.
            If mafParamValue(mnPARAM_PERIODS) < 2 Then
                sErrorDescription = "Periods Must be greater than one (1)"
            Else
                Return True
            End If

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Function

    ' Purpose: Call indicator calculation procedures and plot results
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sPROCEDURE As String = "CDonchianChannels.Plot"
        Dim sNativeStackInfo As String = [String].Empty

        Try
            Dim afHighIndicator() As Single
            Dim afLowIndicator() As Single


            ' Plot does not use the computed arrays afterwards; it only needs the drawing step.
            PlotIndicator(oDP, afHighIndicator, afLowIndicator, oIndicators, oPlot, True)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Sub

    ' Purpose: Return indicator values
    ''' <summary>
    ''' GetEntryFilterData
    ''' </summary>
    ''' <param name="oDP"></param>
    ''' <param name="oIndicators"></param>
    ''' <param name="afLongIndicator"></param>
    ''' <param name="afShortIndicator"></param>
    ''' <param name="bSeperateArrays"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' Used to populate indicator arrays that will participate in an
    ''' EntryFilter formula. If TRUE then the indicator values populated
    ''' in the aflongIndicator and afShortIndicator arrays will be used to
    ''' populate Value1..3 fields of EntryFilter records.
    ''' </remarks>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROCEDURE As String = "CDonchianChannels.GetEntryFilterData"
        Dim sNativeStackInfo As String = [String].Empty

        Try

            ' Unlike the single-line indicators, the long and short outputs hold different data,
            ' so separate arrays are reported.
            bSeperateArrays = True

            ' Passing Nothing for the plot together with False means the plot object is never
            ' touched on this path.
            Return Me.PlotIndicator(oDP, afLongIndicator, afShortIndicator, oIndicators, Nothing, False)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Function


    ''' <summary>
    ''' Calculates both channels into the ByRef arrays and, when bShouldPlot is True, draws them on
    ''' oPlot. It returns True only if the guards pass and the library call succeeds.
    ''' </summary>
    Private Function PlotIndicator(ByVal oDP As CNSDPBase, ByRef afHighIndicator() As Single, ByRef afLowIndicator() As Single, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean

        'Return False if part of the system isn't initialized yet
        If oDP.NumRec <= 0 Or oDP.NumRec < mafParamValue(mnPARAM_PERIODS) Or mafParamValue(mnPARAM_PERIODS) < 1 Then
            ' For example, NumRec 15 with Periods 20 returns False without calling the library,
            ' and the output arrays stay as the caller passed them.
            Return False
        End If


        'Call indicator calculation routine
        Dim bIndCalced As Boolean = oIndicators.indDonchianChannels(0, _
                                                                    oDP.NumRec, _
                                                                    oDP.ArrHigh, _
                                                                    oDP.ArrLow, _
                                                                    CInt(mafParamValue(mnPARAM_PERIODS)), _
                                                                    CInt(mafParamValue(mnPARAM_OFFSET)), _
                                                                    afHighIndicator, _
                                                                    afLowIndicator)


        'Return False if the indicator failed to calculate
        If Not bIndCalced Then
            ' A failed calculation returns before any drawing.
            Return False
        End If

        'Plot results in passed chart
        If bShouldPlot Then
            ' Both channels span every record, 0 to NumRec - 1, and are drawn as price indicators
            ' so they share the price scale.
            oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afHighIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
            oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afLowIndicator, manLineColor(1), manLineStyle(1), manLineWidth(1))
        End If

        ' Success is returned whether or not anything was drawn.
        Return True
    End Function

End Class

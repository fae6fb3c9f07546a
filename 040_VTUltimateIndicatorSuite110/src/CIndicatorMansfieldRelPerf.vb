' Measures a symbol's strength against a reference symbol as the percent deviation of their price
' ratio from that ratio's simple moving average. GetEntryFilterData loads the reference series at
' the same periodicity and compression and aligns it bar by bar by date. It then forms the ratio,
' averages it and returns the deviation. It returns False when the reference series cannot be
' loaded or the average fails. Plot calls GetEntryFilterData and draws the line on an auto-fitted
' scale.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CIndicatorMansfieldRelPerf
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Mansfield Relative Strength", "MRPS", "The close relative to a reference symbol, as the percent deviation of that ratio from its own moving average.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(2, New String() {"Periods", "Reference Symbol"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeString}, New Single() {52, 0})
        ' Marks parameter index 1 as string-valued and gives it a default symbol, which
        ' GetEntryFilterData reads back through ParameterValueString(1).
        InitializeParametersString(1, New Integer() {1}, New String() {"$SPX"})
        InitializeDisplaySettings(1, New String() {"Mansfield RS"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sCallStack As String = String.Empty

        Try
            ' Only the period is checked here; a bad reference symbol is not caught at this point
            ' but makes GetEntryFilterData return False.
            If mafParamValue(0) < 1 Then
                sErrorDescription = String.Format("Parameter must be greater than zero")
                ValidParameters = False
                Exit Function

            End If

            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

        Dim sCallStack As String = String.Empty

        Try
            Dim n As Integer
            Dim afIndicator() As Single
            Dim afLowBand() As Single
            Dim bSeperateArrays As Boolean

            n = oDP.NumRec
            ReDim afIndicator(n - 1)
            ReDim afLowBand(n - 1)
            ' afLowBand receives the short series, which is the same array as the long one.
            If Not (GetEntryFilterData(oDP, oIndicators, afIndicator, afLowBand, bSeperateArrays)) Then Exit Sub


            ' The indicator array serves as its own low and high band, and drawing begins at
            ' period - 1, the first bar with a full average.
            oPlot.PlotFullIndicator(CInt(ParameterValue(0)) - 1, oDP.NumRec - 1, afIndicator, ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0), afIndicator, afIndicator)

            oPlot.PlotFullScaleAuto(afIndicator, afIndicator)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As System.Single, ByRef afShortIndicator() As System.Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim oDPComapred As ZenveLor.CNSDPBase = Nothing
        Dim sCallStack As String = String.Empty

        Try
            Dim j As Integer
            Dim lRecord As Integer
            Dim afClose() As Single
            Dim afCompClose() As Single
            Dim afClose2() As Single
            Dim afMovingAvg() As Single
            Dim ex As Exception


            ' Any exception from loading the reference series is caught here, which leaves
            ' oDPComapred as Nothing so that the check below returns False.
            Try
                oDPComapred = oDP.GetDPEx(Me.ParameterValueString(1), "US", "", ZenveLor.enuSymbolType.enuSymbolTypeStock, oDP.Periodicity, oDP.Compression)
            Catch ex
                'Input string is not a valid ticker. Error handeling below
            End Try

            bSeperateArrays = False
            ' The outputs are sized before the Nothing check, so a failed load still hands back
            ' zero-filled arrays of the right length.
            ReDim afLongIndicator(oDP.NumRec - 1)
            ReDim afShortIndicator(oDP.NumRec - 1)
            ReDim afClose2(oDP.NumRec - 1)
            ReDim afMovingAvg(oDP.NumRec - 1)
            If oDPComapred Is Nothing Then

                GetEntryFilterData = False
                Exit Function
            End If


            afClose = oDP.ArrClose
            afCompClose = oDPComapred.ArrClose

            For lRecord = 0 To oDP.NumRec - 1

                ' Bars are matched by date rather than by index, so the two series may differ in
                ' length or have gaps. A date missing from the reference (a negative index) or a
                ' zero reference close leaves the ratio at 0 for that bar.
                j = oDPComapred.FindRecordByDate(oDP.Date(lRecord))

                If j >= 0 Then

                    If afCompClose(j) <> 0 Then
                        ' Example: a close of 50 against a reference close of 2000 gives
                        ' 50/2000*100 = 2.5.
                        afClose2(lRecord) = (afClose(lRecord) / afCompClose(j)) * 100
                    End If
                End If

            Next lRecord

            If Not oIndicators.indSimpleMovAvg(0, oDP.NumRec, afClose2, CInt(ParameterValue(0)), afMovingAvg) Then
                GetEntryFilterData = False
                Exit Function

            End If

            ' Example: a ratio of 2.75 against an average of 2.5 gives (2.75/2.5 - 1)*100 = 10,
            ' meaning 10 percent above its average relative level. A zero average leaves the bar
            ' at 0.
            For lRecord = CInt(ParameterValue(0)) - 1 To oDP.NumRec - 1

                If afMovingAvg(lRecord) <> 0 Then
                    afLongIndicator(lRecord) = ((afClose2(lRecord) / afMovingAvg(lRecord)) - 1) * 100
                End If

            Next lRecord

            ' After this line both outputs refer to one array.
            afShortIndicator = afLongIndicator


            GetEntryFilterData = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCallStack, False)
        End Try

    End Function


End Class

' Wraps the library's adaptive moving average of one selected price field as a price-based
' indicator with four parameters. ValidParameters checks the field and the three periods for the
' user. Plot and GetEntryFilterData both go through PlotIndicator, which repeats the period
' checks, requires enough records, picks the price array, calls the library and draws only when
' asked. The filter path passes no plot object and hands the one series back as both long and
' short data.
Imports ZenveLor

Public NotInheritable Class CMovingAverageAdaptive
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Adaptive Moving Average", "AMA", "Kaufman's adaptive moving average of the chosen price field (0 open, 1 high, 2 low, 3 close).")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Defaults are field 3 (Close), efficiency 10, fast 2 and slow 30; the slot order must
        ' match the mnPARAM_ constants below.
        InitializeParameters(4, New String() {"Price Field", "Efficiency Periods", "Fast Periods", "Slow Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {3, 10, 2, 30})
        InitializeDisplaySettings(1, New String() {"Adaptive MA"})
    End Sub

    Private Const mnPARAM_PRICEFIELD As Integer = 0
    Private Const mnPARAM_EFF_PERIOD As Integer = 1
    Private Const mnPARAM_F_PERIODS As Integer = 2
    Private Const mnPARAM_S_PERIODS As Integer = 3

    ''' <summary>
    ''' Members are 0 to 3 in order, the values that the price field parameter and PlotIndicator's
    ''' Select Case rely on.
    ''' </summary>
    Public Enum enuPriceField
        Open
        High
        Low
        Close
    End Enum

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "ValidParameters"
        Dim sEM As String = String.Empty

        Try

            '===============
            ' Validation Code
            '===============

            If (mafParamValue(mnPARAM_PRICEFIELD) < 0 Or mafParamValue(mnPARAM_PRICEFIELD) >= 4) Then
                ' Checked on the unrounded Single, so 3.7 passes here, but CInt makes it 4 and
                ' PlotIndicator then returns False at Case Else.
                sErrorDescription = "Price Field must be (0=Open, 1=High, 2=Low, 3=Close)"
                Exit Try
            End If

            If (mafParamValue(mnPARAM_EFF_PERIOD) < 2) Then
                sErrorDescription = "Efficiency Periods must be greater than one (1)"
                Exit Try
            End If

            If (mafParamValue(mnPARAM_F_PERIODS) < 2) Then
                sErrorDescription = "Fast Periods must be greater than one (1)"
                Exit Try
            End If

            If (mafParamValue(mnPARAM_S_PERIODS) < 2) Then
                sErrorDescription = "Slow Periods must be greater than one (1)"
                Exit Try
            End If

            ' Reached only when every check passes; a failed check sets the message and leaves by
            ' Exit Try with the default False.
            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Function

    Public Overrides Sub Plot(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotExBase, oSignals As ZenveLor.CVoteLineBase)
        Const sPROC As String = "Plot"
        Dim sEM As String = String.Empty
        Dim afIndicator() As Single

        Try

            ' The Boolean result is ignored; False just means nothing was drawn.
            PlotIndicator(oDP, afIndicator, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "GetEntryFilterData"
        Dim sEM As String = String.Empty

        Try
            bSeperateArrays = False

            ' Nothing goes in as the plot object with bShouldPlot False, so PlotIndicator never
            ' uses it.
            If (PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) = False) Then Exit Try
            afShortIndicator = afLongIndicator

            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Function

    Private Function PlotIndicator(oDP As ZenveLor.CNSDPBase, ByRef afIndicator() As Single, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotBase, bShouldPlot As Boolean) As Boolean
        Const sPROC As String = "PlotIndicator"
        Dim afData() As Single
        Dim bRetVal As Boolean

        With oDP

            '===============
            ' Validation Code
            '===============

            If (mafParamValue(mnPARAM_S_PERIODS) < 2) Then Return False
            If (mafParamValue(mnPARAM_F_PERIODS) < 2) Then Return False
            If (mafParamValue(mnPARAM_EFF_PERIOD) < 2) Then Return False
            If (.NumRec < 1) Then Return False
            ' The longest period must not exceed the record count: slow 30 with 25 records returns
            ' False before any calculation.
            If (Math.Max(Math.Max(mafParamValue(mnPARAM_S_PERIODS), mafParamValue(mnPARAM_F_PERIODS)), mafParamValue(mnPARAM_EFF_PERIOD)) > .NumRec) Then Return False

            ' CInt rounds half to even, so 2.5 selects Low and 3.5 becomes 4, which falls to Case
            ' Else.
            Select Case CInt(mafParamValue(mnPARAM_PRICEFIELD))
                Case enuPriceField.Open : afData = .ArrOpen
                Case enuPriceField.High : afData = .ArrHigh
                Case enuPriceField.Low : afData = .ArrLow
                Case enuPriceField.Close : afData = .ArrClose
                Case Else : Return False
            End Select

            ' Periods go in fast, slow, efficiency order, unlike the slot order of efficiency,
            ' fast, slow. afIndicator is filled through ByRef.
            bRetVal = oIndicators.indMovingAverageAdaptive(0, .NumRec, afData, CInt(mafParamValue(mnPARAM_F_PERIODS)), CInt(mafParamValue(mnPARAM_S_PERIODS)), CInt(mafParamValue(mnPARAM_EFF_PERIOD)), afIndicator)

            If (bRetVal And bShouldPlot) Then
                oPlot.PlotPriceIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
            End If

            Return bRetVal

        End With
    End Function

End Class

' Builds a moving average envelope from two selected price fields. The library gets both source
' arrays, one period count, an integer offset and the percentages above and below, and fills two
' output series. ValidParameters checks both fields, the periods and an offset from -22 to 22.
' Plot and GetEntryFilterData share PlotIndicator. The filter path returns the first series as
' long data and the second as short data in separate arrays, and it refuses a negative offset.
Imports ZenveLor

Public NotInheritable Class CMovingAverageEnvelope
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Moving Average Envelope", "MAENV", "Moving averages of two price fields shifted by percentages above and below and by an offset.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        ' Defaults are high field 1 (High), low field 2 (Low), 20 periods, 2 percent above and
        ' below, and offset 0, in the slot order of the mnPARAM_ constants.
        InitializeParameters(6, New String() {"High Field", "Low Field", "Periods", "Percent Above", "Percent Below", "Offset"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, 2, 20, 2, 2, 0})
        InitializeDisplaySettings(2, New String() {"Upper Envelope", "Lower Envelope"})
    End Sub

    Private Const mnPARAM_PRICEH As Integer = 0
    Private Const mnPARAM_PRICEL As Integer = 1
    Private Const mnPARAM_MA_PERIODS As Integer = 2
    Private Const mnPARAM_PCT_ABOVE As Integer = 3
    Private Const mnPARAM_PCT_BELOW As Integer = 4
    Private Const mnPARAM_OFFSET As Integer = 5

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

            If (mafParamValue(mnPARAM_PRICEH) < 0 Or mafParamValue(mnPARAM_PRICEH) > 3) Then
                ' Fields 0 to 3 pass inclusively on the unrounded Single, so 3.2 passes and CInt
                ' gives 3, while 3.6 is refused.
                sErrorDescription = "High Field must be (0=Open, 1=High, 2=Low, 3=Close)"
                Exit Try
            End If

            If (mafParamValue(mnPARAM_PRICEL) < 0 Or mafParamValue(mnPARAM_PRICEL) > 3) Then
                sErrorDescription = "Low Field must be (0=Open, 1=High, 2=Low, 3=Close)"
                Exit Try
            End If

            If (mafParamValue(mnPARAM_MA_PERIODS) < 2) Then
                sErrorDescription = "Periods must be greater than one (1)"
                Exit Try
            End If

            If (mafParamValue(mnPARAM_OFFSET) < -22) Then
                ' Both bounds are inclusive: -22 and 22 pass, while -23 and 23 are refused.
                sErrorDescription = "Offset must be greater than negative twenty two (-22)"
                Exit Try
            End If

            If (mafParamValue(mnPARAM_OFFSET) > 22) Then
                sErrorDescription = "Offset must be less than twenty two (22)"
                Exit Try
            End If

            ' Each failed check leaves by Exit Try, so the default False is returned with the
            ' message set.
            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Function

    Public Overrides Sub Plot(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotExBase, oSignals As ZenveLor.CVoteLineBase)
        Const sPROC As String = "Plot"
        Dim sEM As String = String.Empty
        Dim afIndicatorA() As Single
        Dim afIndicatorB() As Single

        Try

            ' The result is ignored; on False nothing is drawn.
            PlotIndicator(oDP, afIndicatorA, afIndicatorB, oIndicators, oPlot, True)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "GetEntryFilterData"
        Dim sEM As String = String.Empty

        Try

            ' A negative offset ends the filter path at once: Exit Try returns False before
            ' bSeperateArrays is set or anything is computed.
            If (mafParamValue(mnPARAM_OFFSET) < 0) Then Exit Try

            ' True because long and short come back through two separate ByRef outputs of the
            ' library call.
            bSeperateArrays = True

            ' With no plot object and bShouldPlot False, PlotIndicator only computes and never
            ' dereferences Nothing.
            Return PlotIndicator(oDP, afLongIndicator, afShortIndicator, oIndicators, Nothing, False)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Function

    Private Function PlotIndicator(oDP As ZenveLor.CNSDPBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotBase, bShouldPlot As Boolean) As Boolean
        Const sPROC As String = "PlotIndicator"
        Dim afDataA() As Single
        Dim afDataB() As Single
        Dim bRetVal As Boolean
        Dim nEndRec As Integer

        With oDP

            ' Last plotted index, pulled back later when the offset is negative.
            nEndRec = .NumRec - 1

            '===============
            ' Validation Code
            '===============

            If (mafParamValue(mnPARAM_MA_PERIODS) < 2) Then Return False
            If (.NumRec < 1) Then Return False

            ' Fields map through the enum values 0 to 3. CInt rounds half to even, so 2.5 selects
            ' Low, while 3.5 becomes 4 and returns False.
            Select Case CInt(mafParamValue(mnPARAM_PRICEH))
                Case enuPriceField.Open : afDataA = .ArrOpen
                Case enuPriceField.High : afDataA = .ArrHigh
                Case enuPriceField.Low : afDataA = .ArrLow
                Case enuPriceField.Close : afDataA = .ArrClose
                Case Else : Return False
            End Select

            Select Case CInt(mafParamValue(mnPARAM_PRICEL))
                Case enuPriceField.Open : afDataB = .ArrOpen
                Case enuPriceField.High : afDataB = .ArrHigh
                Case enuPriceField.Low : afDataB = .ArrLow
                Case enuPriceField.Close : afDataB = .ArrClose
                Case Else : Return False
            End Select

            ' The offset is rounded to a whole number while both percentages pass as Singles; the
            ' two output arrays are filled through ByRef.
            bRetVal = oIndicators.indMovingAverageEnvelope(0, .NumRec, afDataA, afDataB, CInt(mafParamValue(mnPARAM_MA_PERIODS)), CInt(mafParamValue(mnPARAM_OFFSET)), mafParamValue(mnPARAM_PCT_ABOVE), mafParamValue(mnPARAM_PCT_BELOW), afLongIndicator, afShortIndicator)

            If (bRetVal And bShouldPlot) Then
                ' A negative offset ends the plot that many records earlier: 100 records with
                ' offset -5 give nEndRec 99 - 5 = 94, so both lines cover indices 0 to 94.
                If (ParameterValue(mnPARAM_OFFSET) < 0) Then nEndRec = nEndRec + CInt(ParameterValue(mnPARAM_OFFSET))
                oPlot.PlotPriceIndicator(0, nEndRec, afLongIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
                oPlot.PlotPriceIndicator(0, nEndRec, afShortIndicator, manLineColor(1), manLineStyle(1), manLineWidth(1))
            End If

            Return bRetVal

        End With
    End Function

End Class

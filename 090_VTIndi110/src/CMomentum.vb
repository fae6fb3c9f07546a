' Wraps the library's momentum calculation on closing prices as an oscillator with one Periods
' parameter, default 10. ValidParameters refuses periods below 2. Plot and GetEntryFilterData each
' call indMomentum over all records. Plot draws the result with a custom scale mark at 100, and
' GetEntryFilterData returns it as both long and short data.
Imports ZenveLor

Public NotInheritable Class CMomentum
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Momentum", "MOM", "The close as a percentage of the close the periods before.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' Periods lives in slot 0. CInt later turns its Single into a whole number with
        ' half-to-even rounding, so 10.5 gives 10.
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {10})
        InitializeDisplaySettings(1, New String() {"Momentum"})
    End Sub

    '=========================================================================
    ' Methods
    '=========================================================================

    Public Overrides Sub Plot(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotExBase, oSignals As ZenveLor.CVoteLineBase)
        Const sPROC As String = "Plot"
        Dim sEM As String = String.Empty
        Dim afIndicator() As Single

        Try

            Dim afCustomAmt(0) As Single
            Dim asCustomLabel(0) As String

            With oDP

                ' The library call is given 0 and NumRec, while the plot takes 0 and the last
                ' index NumRec - 1, so 100 records plot indices 0 to 99. On False nothing is
                ' drawn.
                If (oIndicators.indMomentum(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afIndicator)) Then

                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)

                    '================
                    ' Scale Control
                    '================

                    afCustomAmt(0) = 100
                    ' One scale mark at 100; the count 1 passed below matches the one-element
                    ' arrays.
                    asCustomLabel(0) = "100"

                    oPlot.PlotFullScaleCustom(1, afCustomAmt, asCustomLabel, afIndicator, afIndicator, True, oPlot.Palette(enuPCDPalette.enuPalScale))

                End If

            End With

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            ' Only exceptions accepted by FilterNativeException are caught; they are logged with
            ' the stack trace and the sEM text and are not rethrown.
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
                ' The test is on the raw Single, so 1.6 is refused though CInt would give 2. Exit
                ' Try skips Return True and leaves the default False.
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

                GetEntryFilterData = oIndicators.indMomentum(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afLongIndicator)

                If (GetEntryFilterData = True) Then
                    ' Array assignment copies the reference, so long and short name one array,
                    ' which is why bSeperateArrays is False.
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

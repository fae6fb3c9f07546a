' Builds a fixed-parameter oscillator system by running two QuareRo.CSystemRSIP instances into the
' same signal collection. CreateSignals and CreatePlot both hand off to RunSignals, which
' configures the components and runs them over the record range. CreatePlot always covers every
' record and also marks each signal at its bar's close on the price chart. Exceptions that
' modOTError.FilterNativeException accepts are logged together with the native text it supplies
' and are not rethrown; any others propagate.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports QuareRo

Public Class CSystemRTX3A
    Inherits CSystemBase

    Public Sub New()
        InitializeDescription("RTX-3 A", "RTX3A", "Two RSI peak systems, a 6-period one with levels 20 and 80 and a 4-period one with levels 5 and 95, signalling together.")
        InitializeSystem(enuSystemClass.enuSystemClassOscillator)
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
    End Sub

    ''' <summary>
    ''' Returns a fixed 6 whatever afMaxParm holds; 6 is the larger of the two first parameters that
    ''' RunSignals sets (6 and 4).
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Dim NativeCodeErrorText As String = String.Empty

        Try
            WarmupPeriod = 6
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), NativeCodeErrorText)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & NativeCodeErrorText, False)
        End Try

    End Function

    ''' <summary>
    ''' Passes the caller's range with no plot target, so only the component systems' own signal
    ''' additions happen.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)

        Dim NativeCodeErrorText As String = String.Empty

        Try
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), NativeCodeErrorText)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & NativeCodeErrorText, False)
        End Try

    End Sub

    ''' <summary>
    ''' Always spans the whole data set, from record 0 to NumRec - 1, and turns on the price-plot
    ''' pass.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Dim NativeCodeErrorText As String = String.Empty

        Try
            Call RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), NativeCodeErrorText)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & NativeCodeErrorText, False)
        End Try

    End Sub

    Private Sub RunSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal bPlot As Boolean)

        Dim fPrice As Single
        Dim lRecordNumber As Integer
        Dim i As Integer

        Dim oSignalsEx As ZenveLor.CSignalsExBase

        Dim oSRSIX As New QuareRo.CSystemRSIP 'enterer
        Dim oSRSIC As New QuareRo.CSystemRSIP 'confirmer

        ' An empty or reversed range returns before any component runs, so nothing is added or
        ' plotted.
        If lEndRec < lStartRec Then Exit Sub

        'extract the params:
        oSRSIX.ParameterValue(0) = 6
        oSRSIX.ParameterValue(1) = 20
        oSRSIX.ParameterValue(2) = 80

        oSRSIC.ParameterValue(0) = 4
        oSRSIC.ParameterValue(1) = 5
        oSRSIC.ParameterValue(2) = 95

        ' Both components append to the same oSignals, enterer first and confirmer second, and
        ' nothing here filters or pairs their output.
        Call oSRSIX.CreateSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators)
        Call oSRSIC.CreateSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators)

        If bPlot Then
            ' The assignment narrows CSignalsBase to CSignalsExBase, so the collection passed in
            ' must really be a CSignalsExBase or the cast fails at run time.
            oSignalsEx = oSignals

            ' Walks every signal now in the collection, including any added before this call, and
            ' marks each one at the close of its record in the price zone.
            For i = 0 To oSignalsEx.NumberOfSignals - 1
                lRecordNumber = oSignalsEx.ArrRecordNumbers(i)
                fPrice = oDP.Close(lRecordNumber)
                Call oSignalsEx.AddSignalToPlot(oSignalsEx.ArrSignals(i), lRecordNumber, fPrice, enuPCDChartZone.enuChartZonePricePlot)
            Next i

        End If

    End Sub

End Class

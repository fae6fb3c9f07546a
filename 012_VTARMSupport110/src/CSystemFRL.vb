' Builds a trading system that adds a long signal for each record in a range, with no parameters
' and no warm-up. CreateSignals and CreatePlot both hand off to the shared RunSignals routine.
' CreateSignals covers only the caller's record range and never plots. CreatePlot covers every
' record of the data provider and then passes the filled signal set to the plot. Each public
' method wraps its work in a Try block whose filter gathers native exception details into a local
' string before the error is logged.
Imports System.Runtime.InteropServices

Imports ZenveLor

''' <summary>
''' Adds a buy setup on every bar and uses no parameters.
''' </summary>
Public Class CSystemFRL : Inherits CSystemBase

    Public Sub New()
        InitializeDescription("FRL", "FRL", "A long signal on every bar.")
        InitializeSystem(enuSystemClass.enuSystemClassTrend)
        ' The parameter count is zero and all three arrays are empty, which fits WarmupPeriod
        ' ignoring afMaxParm.
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
    End Sub

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const THIS_PROC As String = "FRL.WarmupPeriod"
        Dim sError As String = String.Empty

        Try
            ' There is no look-back, so signals can start at the first record.
            WarmupPeriod = 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
            ' The Catch filter runs first and fills sError, so the log entry holds both the
            ' managed stack trace and the native detail text.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
        End Try
    End Function

    '*------------------------------------------------------------------------------
    '* CSystemFRL.CreateSignals [
    '*------------------------------------------------------------------------------
    Public Overrides Sub CreateSignals( _
        ByVal lStartRec As Integer, _
        ByVal lEndRec As Integer, _
        ByVal oDP As CNSDPBase, _
        ByVal oSignals As CSignalsBase, _
        ByVal oIndicators As CIndicatorLibBase _
    )
        Const THIS_PROC As String = "CSystemFRL.CreateSignals"
        Dim sError As String = String.Empty

        Try
            ' No plot object is passed here, which works only because bPlot is False, so
            ' RunSignals never uses it.
            RunSignals(lStartRec, lEndRec, oSignals, Nothing, False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
        End Try
    End Sub

    '*------------------------------------------------------------------------------
    '* CSystemFRL.CreatePlot [
    '*------------------------------------------------------------------------------
    Public Overrides Sub CreatePlot( _
        ByVal oDP As CNSDPBase, _
        ByVal oSignals As CSignalsBase, _
        ByVal oIndicators As CIndicatorLibBase, _
        ByVal oPlot As CSystemPlotBase _
    )
        Const THIS_PROC As String = "CSystemFRL.CreatePlot"
        Dim sError As String = String.Empty

        Try
            ' This covers the whole series. With NumRec = 5, records 0 to 4 each get a long
            ' signal. With NumRec = 0 the end is -1, so RunSignals returns before adding or
            ' plotting anything.
            RunSignals(0, oDP.NumRec - 1, oSignals, oPlot, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError)
        End Try
    End Sub

    '*------------------------------------------------------------------------------
    '* CSystemFRL.RunSignals [
    '*------------------------------------------------------------------------------
    Private Shared Sub RunSignals( _
      ByVal nStartRec As Integer, _
      ByVal nEndRec As Integer, _
      ByVal oSignals As CSignalsBase, _
      ByVal oPlot As IOTSystemPlot, _
      ByVal bPlot As Boolean _
    )
        ' A reversed range adds nothing.
        If nEndRec < nStartRec Then Exit Sub


        Dim lRec As Integer

        For lRec = nStartRec To nEndRec
            ' One BuySetup per bar, from nStartRec to nEndRec inclusive.
            oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
        Next lRec

        ' Plotting runs once, after every signal in the range has been added.
        If bPlot Then oPlot.PlotFullSignals(oSignals, Nothing, Nothing)
    End Sub

End Class

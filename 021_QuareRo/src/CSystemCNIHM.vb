' Finds a one-record candle shape in the price data and adds long or short signals, depending on
' the sign of fAvgBodyPct and on the previous close. CreateSignals passes the caller's range to
' the shared RunSignals routine, and CreatePlot passes every record from 0 to NumRec - 1. For each
' record, RunSignals calls CandleMeasurements and then applies four shape limits and a comparison
' with the prior close. Only exceptions accepted by FilterNativeException are caught and logged.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemCNIHM

    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Inverted Hammer Candle Pattern", "CNIHM", "Signals on an inverted hammer.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Declares no named display settings.
        InitializeDisplaySettings(0)
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : AdvisorText
    '---------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property AdvisorText() As String
        Get

            Dim sNativeInfo As String = String.Empty

            Try

                AdvisorText = "an Inverted Hammer Candle Pattern"

            Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : WarmupPeriod
    '---------------------------------------------------------------------------------------
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Dim sNativeInfo As String = String.Empty

        Try

            ' Four matches the lStartRec + 4 loop offset in RunSignals.
            WarmupPeriod = 4

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CreateSignals
    '---------------------------------------------------------------------------------------
    Public Overrides Sub CreateSignals( _
        ByVal lStartRec As Integer, _
        ByVal lEndRec As Integer, _
        ByVal oDP As ZenveLor.CNSDPBase, _
        ByVal oSignals As ZenveLor.CSignalsBase, _
        ByVal oIndicators As CIndicatorLibBase)

        Dim sNativeInfo As String = String.Empty

        Try

            RunSignals(lStartRec, lEndRec, oDP, oSignals)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty

        Try

            ' Rebuilds signals across the entire series, from record 0.
            RunSignals(0, oDP.NumRec - 1, oDP, oSignals)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : RunSignals
    '---------------------------------------------------------------------------------------
    Private Shared Sub RunSignals( _
        ByVal lStartRec As Integer, _
        ByVal lEndRec As Integer, _
        ByVal oDP As ZenveLor.CNSDPBase, _
        ByVal oSignals As ZenveLor.CSignalsBase)

        Dim fClose() As Single
        Dim fOpen() As Single
        Dim fHigh() As Single
        Dim fLow() As Single
        Dim fRange As Single
        Dim fBody As Single
        Dim fUpBody As Single
        Dim fLoBody As Single
        Dim fUpTail As Single
        Dim fLoTail As Single
        Dim fAvgRange As Single
        Dim fAvgBodyPct As Single
        Dim fAvgUpTail As Single
        Dim fAvgLoTail As Single
        Dim fAvgGap As Single
        Dim lRec As Integer

        ' A reversed range exits before the arrays are read.
        If lEndRec < lStartRec Then Exit Sub

        fClose = oDP.ArrClose
        fOpen = oDP.ArrOpen
        fHigh = oDP.ArrHigh
        fLow = oDP.ArrLow

        ' The four-record offset keeps the lRec - 1 read in bounds when lStartRec is 0. It also
        ' means a range of five records or fewer is tested on at most one record.
        For lRec = lStartRec + 4 To lEndRec

            ' The conditions read only the variables passed here, plus fClose and fOpen at lRec
            ' and lRec - 1.
            CandleMeasurements(fOpen, fClose, fHigh, fLow, _
                fBody, fAvgBodyPct, fAvgGap, fAvgUpTail, _
                fAvgLoTail, fUpBody, fLoBody, fRange, _
                fUpTail, fLoTail, fAvgRange, lRec)

            ' Example for the long branch: fAvgBodyPct = -4, fBody = 1, fUpBody = 3.5 and fUpTail
            ' = 0.4. Then 3.5 > 3, 0.4 < 0.5 and 1 < 4 / 2 = 2. With fBody positive, the prior
            ' close of 110 is compared against fClose(lRec) of 108, and since 110 > 108 a long
            ' signal is added. When fBody is zero the tail limit becomes 0, and the strict test
            ' then passes only for a negative fUpTail.
            If fAvgBodyPct < 0 _
                AndAlso fUpBody > 3 * Math.Abs(fBody) _
                AndAlso fUpTail < Math.Abs(fBody) / 2 _
                AndAlso Math.Abs(fBody) < Math.Abs(fAvgBodyPct) / 2 _
                AndAlso fClose(lRec - 1) > CSng(IIf(fBody > 0, fClose(lRec), fOpen(lRec))) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
            ElseIf fAvgBodyPct > 0 _
                AndAlso fUpBody > 3 * Math.Abs(fBody) _
                AndAlso fUpTail < Math.Abs(fBody) / 2 _
                AndAlso Math.Abs(fBody) < Math.Abs(fAvgBodyPct) / 2 _
                AndAlso fClose(lRec - 1) < CSng(IIf(fBody < 0, fClose(lRec), fOpen(lRec))) Then
                ' The short branch uses the same three shape limits as the long branch but needs a
                ' positive fAvgBodyPct. The prior close must also lie below the current edge,
                ' which is picked by whether fBody is negative.
                oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            End If

        Next lRec

    End Sub

End Class

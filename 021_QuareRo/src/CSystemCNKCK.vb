' Finds a one-record candle pattern in the price data and signals long or short, depending on
' fAvgBodyPct and on which way the open moved from the previous record. CreateSignals passes the
' caller's range to the shared RunSignals routine, and CreatePlot passes records 0 to NumRec - 1.
' For each record, RunSignals calls CandleMeasurements and tests the results against fixed limits.
' Only exceptions that FilterNativeException accepts are caught and logged.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemCNKCK

    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Kicking Candle Pattern", "CNKCK", "Long on a bullish kicking pattern, short on a bearish one.")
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

                AdvisorText = "a Kicking Candle Pattern"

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

            ' Four matches the lStartRec + 4 start of the RunSignals loop.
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

            ' Recomputes signals over every record, whatever range CreateSignals was given.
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

        ' A reversed range returns before any array is read.
        If lEndRec < lStartRec Then Exit Sub

        fClose = oDP.ArrClose
        fOpen = oDP.ArrOpen
        fHigh = oDP.ArrHigh
        fLow = oDP.ArrLow

        ' The offset of four keeps fOpen(lRec - 1) in bounds when lStartRec is 0. No record in the
        ' first four of the range is ever tested.
        For lRec = lStartRec + 4 To lEndRec

            ' The conditions below read only the variables passed here, plus fOpen at lRec and
            ' lRec - 1.
            CandleMeasurements(fOpen, fClose, fHigh, fLow, _
                fBody, fAvgBodyPct, fAvgGap, fAvgUpTail, _
                fAvgLoTail, fUpBody, fLoBody, fRange, _
                fUpTail, fLoTail, fAvgRange, lRec)

            ' Example for the long branch: fAvgBodyPct = -3, fBody = 4, fUpBody = 1, fUpTail =
            ' 0.5, an open of 101 after a prior open of 100, fLoBody = 2 and fLoTail = 1. Every
            ' test passes, since 1 < 4, 0.5 < 4, 1 > 0, 2 < 3 and 1 < 3, so a long signal is
            ' added. An open equal to the prior open fails the strict > 0 test.
            If fAvgBodyPct < 0 _
                AndAlso fBody > 0 _
                AndAlso fUpBody < fBody _
                AndAlso fUpTail < fBody _
                AndAlso fOpen(lRec) - fOpen(lRec - 1) > 0 _
                AndAlso fLoBody < Math.Abs(fAvgBodyPct) _
                AndAlso fLoTail < Math.Abs(fAvgBodyPct) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
            ElseIf fAvgBodyPct > 0 _
                AndAlso fBody < 0 _
                AndAlso fLoBody < fAvgBodyPct _
                AndAlso fLoTail < fAvgBodyPct _
                AndAlso fOpen(lRec) - fOpen(lRec - 1) < 0 _
                AndAlso fUpBody < Math.Abs(fBody) _
                AndAlso fUpTail < Math.Abs(fBody) Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            End If

        Next lRec

    End Sub

End Class

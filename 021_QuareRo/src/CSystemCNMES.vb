' Finds a three-record candle pattern and signals long or short, depending on the sign of fAvgGap
' and on where the current close lands relative to the close two records back. CreateSignals
' passes the caller's range to the shared RunSignals routine, and CreatePlot passes records 0 to
' NumRec - 1. For each record, RunSignals calls CandleMeasurements and then compares the results
' with the raw open and close at lRec, lRec - 1 and lRec - 2. Only exceptions accepted by
' FilterNativeException are caught and logged.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemCNMES

    Inherits ZenveLor.CSystemBase
    Public Sub New()
        InitializeDescription("Morning/Evening Star Candle Pattern", "CNMES", "Long on a morning star, short on an evening star.")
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

                AdvisorText = "a Morning/Evening Star Candle Pattern"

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

            ' Four covers the deepest look-back in RunSignals, which is lRec - 2.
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

            RunSignals( _
                lStartRec, _
                lEndRec, _
                oDP, _
                oSignals)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)

        Dim sNativeInfo As String = String.Empty

        Try

            ' Recomputes signals over every record, starting from record 0.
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

        ' A reversed range returns before the arrays are read.
        If lEndRec < lStartRec Then Exit Sub

        fClose = oDP.ArrClose
        fOpen = oDP.ArrOpen
        fHigh = oDP.ArrHigh
        fLow = oDP.ArrLow

        ' Starting four records in keeps both the lRec - 1 and lRec - 2 reads in bounds when
        ' lStartRec is 0.
        For lRec = lStartRec + 4 To lEndRec

            ' The tests read only the variables passed here, plus fClose and fOpen at lRec, lRec -
            ' 1 and lRec - 2.
            CandleMeasurements(fOpen, fClose, fHigh, fLow, _
                fBody, fAvgBodyPct, fAvgGap, fAvgUpTail, _
                fAvgLoTail, fUpBody, fLoBody, fRange, _
                fUpTail, fLoTail, fAvgRange, lRec)

            ' IIf evaluates both arguments and returns Object, hence the CSng. Example: fAvgGap =
            ' -9, fBody = 2 and fAvgBodyPct = 1, so the middle value is fClose(lRec - 1) = 95, and
            ' fClose(lRec - 2) = 100 exceeds it. The size test gives 1 < 9 / 3 = 3. The current
            ' close of 105 is above 100 + 9 / 2 = 104.5, so a long signal is added.
            If fAvgGap < 0 _
                AndAlso fBody > 0 _
                AndAlso fClose(lRec - 2) > CSng(IIf(fAvgBodyPct > 0, fClose(lRec - 1), fOpen(lRec - 1))) _
                AndAlso Math.Abs(fAvgBodyPct) < Math.Abs(fAvgGap) / 3 _
                AndAlso fClose(lRec) > fClose(lRec - 2) + Math.Abs(fAvgGap) / 2 Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
            ElseIf fAvgGap > 0 _
                AndAlso fBody < 0 _
                AndAlso fClose(lRec - 2) < CSng(IIf(fAvgBodyPct < 0, fClose(lRec - 1), fOpen(lRec - 1))) _
                AndAlso Math.Abs(fAvgBodyPct) < Math.Abs(fAvgGap) / 3 _
                AndAlso fClose(lRec) < fClose(lRec - 2) - Math.Abs(fAvgGap) / 2 Then
                oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            End If

        Next lRec

    End Sub

End Class

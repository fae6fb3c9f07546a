' Finds a two-record candle pattern in the price data and adds long or short signals to the
' supplied signal collection. CreateSignals and CreatePlot both call the shared RunSignals
' routine. CreateSignals passes the caller's record range, and CreatePlot passes every record from
' 0 to NumRec - 1. RunSignals takes the open, close, high and low arrays from the data provider
' and calls CandleMeasurements for each record. It then compares the results with the previous
' record's open and close. Each public member wraps its work in a Catch with a When filter, so it
' logs and absorbs only the exceptions that FilterNativeException accepts.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemCNHAM

    Inherits ZenveLor.CSystemBase
    Public Sub New()
        ' Registers the name, short code and description, marks the system as a pattern system,
        ' and declares no named display settings.
        InitializeDescription("Harami Candle Pattern", "CNHAM", "Long on a bullish harami, short on a bearish harami.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeDisplaySettings(0)
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : AdvisorText
    '---------------------------------------------------------------------------------------
    Public Overrides ReadOnly Property AdvisorText() As String
        Get

            Dim sNativeInfo As String = String.Empty

            Try

                AdvisorText = "a Harami Candle Pattern"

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

            ' Four matches the lStartRec + 4 offset in RunSignals, which leaves room for the lRec
            ' - 1 reads.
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

            ' Covers the whole series whatever range CreateSignals was last given, so signals are
            ' rebuilt from record 0 on each call.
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

        ' A reversed range returns before any array is fetched or any signal is added.
        If lEndRec < lStartRec Then Exit Sub

        fClose = oDP.ArrClose
        fOpen = oDP.ArrOpen
        fHigh = oDP.ArrHigh
        fLow = oDP.ArrLow

        ' The first tested record is four past lStartRec, so a range shorter than five records
        ' adds no signal at all.
        For lRec = lStartRec + 4 To lEndRec

            ' The tests below read only the variables passed to this call and the raw arrays at
            ' lRec and lRec - 1.
            CandleMeasurements(fOpen, fClose, fHigh, fLow, _
                fBody, fAvgBodyPct, fAvgGap, fAvgUpTail, _
                fAvgLoTail, fUpBody, fLoBody, fRange, _
                fUpTail, fLoTail, fAvgRange, lRec)

            ' IIf evaluates both branches and returns Object, which is why CSng is needed. The
            ' sign of fBody decides which of the current close and open each prior value is
            ' compared against. Example: fAvgBodyPct = -8 and fBody = 0.5 give 0.5 < 8 / 8 = 1. A
            ' prior open of 105 and a prior close of 100 are then tested against a current close
            ' of 102.5 and open of 102. Since 105 > 102.5 and 100 < 102, a long signal is added.
            If fAvgBodyPct < 0 _
                AndAlso Math.Abs(fBody) < Math.Abs(fAvgBodyPct) / 8 _
                AndAlso fOpen(lRec - 1) > CSng(IIf(fBody > 0, fClose(lRec), fOpen(lRec))) _
                AndAlso fClose(lRec - 1) < CSng(IIf(fBody > 0, fOpen(lRec), fClose(lRec))) Then
                oSignals.AddSignal(enuSignals.enuSignalsLong, lRec)
            ElseIf fAvgBodyPct > 0 _
                AndAlso Math.Abs(fBody) < Math.Abs(fAvgBodyPct) / 8 _
                AndAlso fOpen(lRec - 1) < CSng(IIf(fBody < 0, fClose(lRec), fOpen(lRec))) _
                AndAlso fClose(lRec - 1) > CSng(IIf(fBody < 0, fOpen(lRec), fClose(lRec))) Then
                ' This mirrors the long test. It needs a positive fAvgBodyPct, the same limit of
                ' one eighth on fBody, and the prior open below and prior close above the current
                ' record's edges. The edges are chosen by whether fBody is negative.
                oSignals.AddSignal(enuSignals.enuSignalsShort, lRec)
            End If

        Next lRec

    End Sub

End Class

' Holds the summary figures of one money-management run and writes them to or reads them from a
' binary stream. ToBinary and FromBinary must walk the fields in the same order with the same
' widths, because the stream carries no field names or tags. The nested tOptimizedParams block
' sits between the header and the figures, and the per-period returns come last as a counted list
' of value and label pairs. Both methods catch only what FilterNativeException accepts and log it
' through LogError instead of rethrowing.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Summary statistics of one simulation method's run: equity, drawdown, trade, position size and
''' return figures, plus the method's name and optimized parameters. Percent figures are
''' fractions (0.25 is 25%).
''' </summary>
Public Class CEquityStatistics
    Public sMethodName As String
    Public dRunDate As Date
    Public nPositionUnits As enuPositionUnit
    ''' <summary>
    ''' Serialized by its own ToBinary and FromBinary right after the header, so any change to its
    ''' layout shifts every figure that follows it in the stream.
    ''' </summary>
    Public tOptimizedParams As TypeSimulationParams

    'Equity
    Public dblStartingEquity As Double
    Public dblEndingEquity As Double
    Public dblEquityHigh As Double
    Public dblEquityLow As Double

    'Equity analysis
    Public dblNetProfit As Double
    Public fROI As Single
    Public dblMaxDrawDownDollar As Double
    Public fMaxDrawDownPercent As Single
    Public dMaxDrawDownDate As Date
    Public fLargestLossOnEquity As Single
    Public fProfitFactor As Single
    Public fReturnDrawDownRatio As Single
    Public fSharpeRatioModified As Single
    Public fAvgYealryROI As Single
    Public fAvgYearlyDrawdownPercent As Single
    Public fAvgQuarterlyDrawdownPercent As Single
    Public fAvgMonthlyDrawdownPercent As Single
    Public fCalmarRatio As Single

    'Position size
    Public dblMaxSizeShares As Double
    Public dblMaxSizeDollar As Double
    Public dblMinSizeShares As Double
    Public dblMinSizeDollar As Double
    Public dblAvgSizeShares As Double
    Public dblAvgSizeDollar As Double

    'Trades
    Public nNumberOfTrades As Integer
    Public dblHR As Double
    Public fWinLossRatio As Single
    Public dblLargestWin As Double
    Public fLargestWinPercent As Single
    Public dblAvgWinDollar As Double
    Public dblAvgWinPercent As Double
    Public nMaxConsecutiveWins As Integer
    Public dblLargestLoss As Double
    Public fLargestLossPercent As Single
    Public dblAveLossDollar As Double
    Public dblAvgLossPercent As Double
    Public nMaxConsecutiveLosses As Integer
    Public dblAvgGainDollar As Double
    Public fAvgGainPercent As Single
    Public fGainStandardDeviation As Single
    Public fAvgInvestedPercent As Single
    Public fAvgDaysInTrade As Single

    ''' <summary>
    ''' Returns by period (year, quarter or month); asReturnLabel names each period.
    ''' </summary>
    Public nNumReturn As Integer
    Public afReturn() As Single
    Public asReturnLabel() As String

    ''' <summary>
    ''' Writes every figure in a fixed order that FromBinary reads back. Strings are length-prefixed,
    ''' dates OADate doubles, and the return arrays hold nNumReturn entries.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As BinaryWriter)
        Dim i As Integer
        Dim sNativeStackTrace As String = String.Empty
        ' The When filter runs FilterNativeException before the stack unwinds. When it returns
        ' False the exception is not caught here and reaches the caller; when it returns True the
        ' error is logged and the stream is left partly written.
        Try
            ' BinaryWriter.Write(String) throws on Nothing, so a missing name is written as an
            ' empty string and reads back as empty, not as Nothing.
            oBin.Write(If(sMethodName, String.Empty))
            ' OADate doubles keep time to about a millisecond, so finer ticks are lost on the
            ' round trip.
            oBin.Write(dRunDate.ToOADate)
            oBin.Write(CInt(nPositionUnits))
            tOptimizedParams.ToBinary(oBin)

            ' Each field's declared type sets its width in the stream: Double writes 8 bytes,
            ' Single and Integer write 4. Changing a field's type here without the same change in
            ' FromBinary misaligns every later read.
            oBin.Write(dblStartingEquity)
            oBin.Write(dblEndingEquity)
            oBin.Write(dblEquityHigh)
            oBin.Write(dblEquityLow)

            oBin.Write(dblNetProfit)
            oBin.Write(fROI)
            oBin.Write(dblMaxDrawDownDollar)
            oBin.Write(fMaxDrawDownPercent)
            oBin.Write(dMaxDrawDownDate.ToOADate)
            oBin.Write(fLargestLossOnEquity)
            oBin.Write(fProfitFactor)
            oBin.Write(fReturnDrawDownRatio)
            oBin.Write(fSharpeRatioModified)
            oBin.Write(fAvgYealryROI)
            oBin.Write(fAvgYearlyDrawdownPercent)
            oBin.Write(fAvgQuarterlyDrawdownPercent)
            oBin.Write(fAvgMonthlyDrawdownPercent)
            oBin.Write(fCalmarRatio)

            oBin.Write(dblMaxSizeShares)
            oBin.Write(dblMaxSizeDollar)
            oBin.Write(dblMinSizeShares)
            oBin.Write(dblMinSizeDollar)
            oBin.Write(dblAvgSizeShares)
            oBin.Write(dblAvgSizeDollar)

            oBin.Write(nNumberOfTrades)
            oBin.Write(dblHR)
            oBin.Write(fWinLossRatio)
            oBin.Write(dblLargestWin)
            oBin.Write(fLargestWinPercent)
            oBin.Write(dblAvgWinDollar)
            oBin.Write(dblAvgWinPercent)
            oBin.Write(nMaxConsecutiveWins)
            oBin.Write(dblLargestLoss)
            oBin.Write(fLargestLossPercent)
            oBin.Write(dblAveLossDollar)
            oBin.Write(dblAvgLossPercent)
            oBin.Write(nMaxConsecutiveLosses)
            oBin.Write(dblAvgGainDollar)
            oBin.Write(fAvgGainPercent)
            oBin.Write(fGainStandardDeviation)
            oBin.Write(fAvgInvestedPercent)
            oBin.Write(fAvgDaysInTrade)

            ' The loop runs to nNumReturn rather than to the arrays' lengths, so afReturn and
            ' asReturnLabel must hold at least nNumReturn entries, and with a count of 0 nothing
            ' follows it. Each period is written as its value and then its label; for example, 2
            ' periods give count, value, label, value, label.
            oBin.Write(nNumReturn)
            For i = 0 To nNumReturn - 1
                oBin.Write(afReturn(i))
                oBin.Write(If(asReturnLabel(i), String.Empty))
            Next i
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads exactly the sequence ToBinary writes, starting at the stream's current position. A
    ''' reader placed anywhere else, or a block written with a different field layout, yields
    ''' shifted values or a read error.
    ''' </summary>
    Public Sub FromBinary(ByVal oBin As BinaryReader)
        Dim i As Integer
        Dim sNativeStackTrace As String = String.Empty
        Try
            sMethodName = oBin.ReadString()
            dRunDate = Date.FromOADate(oBin.ReadDouble())
            ' The Int32 is cast to enuPositionUnit without a check, so an unknown number is kept
            ' as it is.
            nPositionUnits = CType(oBin.ReadInt32(), enuPositionUnit)
            tOptimizedParams.FromBinary(oBin)

            dblStartingEquity = oBin.ReadDouble()
            dblEndingEquity = oBin.ReadDouble()
            dblEquityHigh = oBin.ReadDouble()
            dblEquityLow = oBin.ReadDouble()

            dblNetProfit = oBin.ReadDouble()
            fROI = oBin.ReadSingle()
            dblMaxDrawDownDollar = oBin.ReadDouble()
            fMaxDrawDownPercent = oBin.ReadSingle()
            dMaxDrawDownDate = Date.FromOADate(oBin.ReadDouble())
            fLargestLossOnEquity = oBin.ReadSingle()
            fProfitFactor = oBin.ReadSingle()
            fReturnDrawDownRatio = oBin.ReadSingle()
            fSharpeRatioModified = oBin.ReadSingle()
            fAvgYealryROI = oBin.ReadSingle()
            fAvgYearlyDrawdownPercent = oBin.ReadSingle()
            fAvgQuarterlyDrawdownPercent = oBin.ReadSingle()
            fAvgMonthlyDrawdownPercent = oBin.ReadSingle()
            fCalmarRatio = oBin.ReadSingle()

            dblMaxSizeShares = oBin.ReadDouble()
            dblMaxSizeDollar = oBin.ReadDouble()
            dblMinSizeShares = oBin.ReadDouble()
            dblMinSizeDollar = oBin.ReadDouble()
            dblAvgSizeShares = oBin.ReadDouble()
            dblAvgSizeDollar = oBin.ReadDouble()

            nNumberOfTrades = oBin.ReadInt32()
            dblHR = oBin.ReadDouble()
            fWinLossRatio = oBin.ReadSingle()
            dblLargestWin = oBin.ReadDouble()
            fLargestWinPercent = oBin.ReadSingle()
            dblAvgWinDollar = oBin.ReadDouble()
            dblAvgWinPercent = oBin.ReadDouble()
            nMaxConsecutiveWins = oBin.ReadInt32()
            dblLargestLoss = oBin.ReadDouble()
            fLargestLossPercent = oBin.ReadSingle()
            dblAveLossDollar = oBin.ReadDouble()
            dblAvgLossPercent = oBin.ReadDouble()
            nMaxConsecutiveLosses = oBin.ReadInt32()
            dblAvgGainDollar = oBin.ReadDouble()
            fAvgGainPercent = oBin.ReadSingle()
            fGainStandardDeviation = oBin.ReadSingle()
            fAvgInvestedPercent = oBin.ReadSingle()
            fAvgDaysInTrade = oBin.ReadSingle()

            nNumReturn = oBin.ReadInt32()
            ' ReDim to nNumReturn - 1 gives arrays of exactly nNumReturn entries. A count of 0
            ' gives ReDim (-1), which makes empty arrays rather than Nothing, so Length reads 0.
            ReDim afReturn(nNumReturn - 1)
            ReDim asReturnLabel(nNumReturn - 1)
            For i = 0 To nNumReturn - 1
                afReturn(i) = oBin.ReadSingle()
                asReturnLabel(i) = oBin.ReadString()
            Next i
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            ' If a read fails and the filter accepts it, the fields read before the failure
            ' already hold new values while the rest keep their old ones.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Class

Option Strict On
Option Explicit On

Imports ZenveLor

Module modGapTraderUtils

    ''' <summary>
    ''' Close of the prior trading day, or 0 when nRec or the found record is out of range. The gap
    ''' tests treat that 0 as a real price.
    ''' </summary>
    Friend Function PrevClose(ByVal oDP As ZenveLor.CNSDPBase, ByVal nRec As Integer) As Single
        Dim dtCloseDate As Date
        Dim nRecFound As Integer

        If nRec < 0 OrElse nRec >= oDP.NumRec Then Return 0

        If oDP.Periodicity = enuPeriodicity.Daily Then
            ' On daily bars this is the previous record, so nRec must be at least 1 here.
            Return oDP.Close(nRec - 1)
        Else
            With oDP.TradePeriod(enuPeriodicity.Daily, 1)
                dtCloseDate = .MakeCloseDate(.PrevTradeDate(oDP.Date(nRec)))

                nRecFound = oDP.FindRecordByDate(dtCloseDate)

                If nRecFound < 0 OrElse nRecFound >= oDP.NumRec Then Return 0
                Return oDP.Close(nRecFound)
            End With
        End If
    End Function

    ''' <summary>
    ''' Open of the trading day containing nRec, or 0 when nRec or the found record is out of range.
    ''' </summary>
    Friend Function DailyOpen(ByVal oDP As ZenveLor.CNSDPBase, ByVal nRec As Integer) As Single
        Dim dtTradeDate As Date
        Dim nRecFound As Integer

        If nRec < 0 OrElse nRec >= oDP.NumRec Then Return 0

        If oDP.Periodicity = enuPeriodicity.Daily Then
            ' Each daily record is a whole day, so its own open is the daily open.
            Return oDP.Open(nRec)
        Else
            With oDP.TradePeriod(enuPeriodicity.Daily, 1)
                dtTradeDate = .MakeTradeDate(oDP.Date(nRec))

                nRecFound = oDP.FindRecordByDate(dtTradeDate)

                If nRecFound < 0 OrElse nRecFound >= oDP.NumRec Then Return 0
                Return oDP.Open(nRecFound)
            End With
        End If
    End Function
End Module

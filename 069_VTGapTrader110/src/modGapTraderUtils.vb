' Supplies daily reference prices for bars of any periodicity. On daily data, PrevClose and
' DailyOpen read records directly. Otherwise they use a one-day trade period to map a bar's
' timestamp to a date, look up the record at that date and read its price. They return 0 when the
' index is out of range or the lookup misses. AfterSessionOpen flags bars by time since each day's
' first bar, and GapFillLevel blends the two prices.
Option Strict On
Option Explicit On

Imports ZenveLor

Module modGapTraderUtils

    Friend Function PrevClose(ByVal oDP As ZenveLor.CNSDPBase, ByVal nRec As Integer) As Single
        Dim dtCloseDate As Date
        Dim nRecFound As Integer

        If nRec < 0 OrElse nRec >= oDP.NumRec Then Return 0

        If oDP.Periodicity = enuPeriodicity.enuPeriodDaily Then
            ' On daily bars the previous record is the previous day.
            Return oDP.Close(nRec - 1)
        Else
            With oDP.TradePeriod(enuPeriodicity.enuPeriodDaily, 1)
                ' Builds the close date of the trade date before the bar's own; the close of the
                ' record found at that date is returned.
                dtCloseDate = .MakeCloseDate(.PrevTradeDate(oDP.Date(nRec)))

                nRecFound = oDP.FindRecordByDate(dtCloseDate)

                If nRecFound < 0 OrElse nRecFound >= oDP.NumRec Then Return 0
                Return oDP.Close(nRecFound)
            End With
        End If
    End Function

    Friend Function DailyOpen(ByVal oDP As ZenveLor.CNSDPBase, ByVal nRec As Integer) As Single
        Dim dtTradeDate As Date
        Dim nRecFound As Integer

        If nRec < 0 OrElse nRec >= oDP.NumRec Then Return 0

        If oDP.Periodicity = enuPeriodicity.enuPeriodDaily Then
            Return oDP.Open(nRec)
        Else
            With oDP.TradePeriod(enuPeriodicity.enuPeriodDaily, 1)
                ' Maps the bar's own trade date back to a record, whose open is returned as the
                ' day's open.
                dtTradeDate = .MakeTradeDate(oDP.Date(nRec))

                nRecFound = oDP.FindRecordByDate(dtTradeDate)

                If nRecFound < 0 OrElse nRecFound >= oDP.NumRec Then Return 0
                Return oDP.Open(nRecFound)
            End With
        End If
    End Function

    ''' <summary>
    ''' One value a bar: 0 while the bar lies less than nHours:nMinutes after the first bar of its
    ''' trading day (the first bar itself always counts as inside), 1 from then on.
    ''' </summary>
    Friend Function AfterSessionOpen(ByVal oDP As ZenveLor.CNSDPBase, ByVal nHours As Integer, ByVal nMinutes As Integer) As Single()
        Dim afAfter(oDP.NumRec - 1) As Single
        Dim dtTradeDate As Date
        Dim dtSessionStart As Date
        Dim nRec As Integer

        With oDP.TradePeriod(enuPeriodicity.enuPeriodDaily, 1)
            For nRec = 0 To oDP.NumRec - 1
                ' A new day starts at record 0 or when the trade date changes; that bar sets the
                ' session start. Example with 0 hours, 30 minutes and a first bar at 9:30: bars up
                ' to 9:55 stay 0 and bars from 10:00 get 1.
                If nRec = 0 OrElse .MakeTradeDate(oDP.Date(nRec)) <> dtTradeDate Then
                    dtTradeDate = .MakeTradeDate(oDP.Date(nRec))
                    dtSessionStart = oDP.Date(nRec)
                ElseIf oDP.Date(nRec) >= dtSessionStart.AddMinutes(nHours * 60 + nMinutes) Then
                    afAfter(nRec) = 1
                End If
            Next nRec
        End With

        Return afAfter
    End Function

    ''' <summary>
    ''' The price at fPercent of the day's opening gap filled: 100 gives the previous daily close,
    ''' 0 the daily open.
    ''' </summary>
    Friend Function GapFillLevel(ByVal oDP As ZenveLor.CNSDPBase, ByVal nRec As Integer, ByVal fPercent As Single) As Single
        ' Example: previous close 100, daily open 104 and fPercent 50 give 50 + 52 = 102. A lookup
        ' that returns 0 enters the blend as 0.
        Return fPercent * PrevClose(oDP, nRec) / 100 + (100 - fPercent) * DailyOpen(oDP, nRec) / 100
    End Function
End Module

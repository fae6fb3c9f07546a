Option Explicit On
Option Strict On

Imports ZenveLor

''' <summary>
''' Session bounds for the intraday indicators of this library. mnPrevOpenBar is the open bar of
''' the session before the one being processed, -1 while none is known; GetRange reads it.
''' </summary>
Friend Module SessionInfo

    Friend mnPrevOpenBar As Integer = -1

    ''' <summary>
    ''' The first bar of the session after the one holding nStartRec, 0 when there is none.
    ''' </summary>
    Friend Function FindSessionOpen(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        Dim dt As Date
        Dim dtOpen As Date
        Dim nPos As Integer

        If oDP.NumRec <= 1 Then Return 0
        If nStartRec < 0 Then
            nStartRec = 0
        ElseIf nStartRec >= oDP.NumRec Then
            Return oDP.NumRec - 1
        End If

        dt = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeCloseDate(oDP.Date(nStartRec))
        dtOpen = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).NextTradeDate(dt)
        nPos = oDP.FindRecordByDate(dtOpen)
        If nPos < 0 Then Return 0
        If oDP.Date(nPos) < dtOpen Then
            If nPos = oDP.NumRec - 1 Then Return 0
            nPos += 1
        End If
        Return nPos
    End Function

    ''' <summary>
    ''' The first bar of the session holding nStartRec, 0 for bar 0 or less.
    ''' </summary>
    Friend Function FindLastOpen(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        Dim dtOpen As Date
        Dim nPos As Integer

        If oDP.NumRec <= 1 OrElse nStartRec <= 0 Then Return 0
        If nStartRec >= oDP.NumRec Then nStartRec = oDP.NumRec - 1

        dtOpen = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).MakeOpenDate(oDP.Date(nStartRec))
        nPos = oDP.FindRecordByDate(dtOpen)
        If nPos < 0 OrElse dtOpen > oDP.Date(nPos) Then nPos += 1
        Return nPos
    End Function

    ''' <summary>
    ''' The last bar before the next session opens, or the last bar when no session follows.
    ''' </summary>
    Friend Function FindSessionEnd(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer) As Integer
        Dim nPos As Integer = FindSessionOpen(oDP, nStartRec)
        If nPos = 0 Then Return oDP.NumRec - 1
        Return nPos - 1
    End Function

    ''' <summary>
    ''' The open of the session starting at nStartBar, and the highest high and lowest low of the
    ''' session before it (bars mnPrevOpenBar to nStartBar - 1). False when that session is unknown.
    ''' </summary>
    Friend Function GetRange(ByVal oDP As CNSDPBase, ByVal nStartBar As Integer, ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single) As Boolean
        If nStartBar < 1 OrElse mnPrevOpenBar < 0 OrElse mnPrevOpenBar >= nStartBar Then Return False

        fOpen = oDP.Open(nStartBar)
        fHigh = oDP.High(mnPrevOpenBar)
        fLow = oDP.Low(mnPrevOpenBar)
        For nRec As Integer = mnPrevOpenBar + 1 To nStartBar - 1
            fHigh = Math.Max(fHigh, oDP.High(nRec))
            fLow = Math.Min(fLow, oDP.Low(nRec))
        Next nRec
        Return True
    End Function

End Module

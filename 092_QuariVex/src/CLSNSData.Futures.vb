' Builds the grid data for a country's futures list. It asks the symbols database for its future
' symbols and keeps either the continuous or the monthly contracts. It then fills the caption,
' type and value arrays with six columns per symbol. The ByRef arrays are only resized and filled
' when at least one symbol matches.
Option Strict Off
Option Explicit On

Imports ZenveLor

Partial Public Class CLSNSData

    ''' <summary>
    ''' The futures lists: the continuous contracts (bContinuous) or the monthly contracts, with
    ''' the columns of the other lists but the fund and option ones.
    ''' </summary>
    Private Sub GetFutureSymbols(ByVal sCountry As String, ByVal bContinuous As Boolean, ByRef nNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As enuFieldType, ByRef avInfo(,) As Object)
        Dim atAll() As TypeHistoryInfo = Nothing, nNumAll As Integer
        Dim oSymbols As New List(Of TypeHistoryInfo)

        goDBCD.GetFilteredSymbolList(sCountry, enuSymbolType.enuSymbolTypeFuture, False, 0, 0, atAll, nNumAll)
        For nIndex As Integer = 0 To nNumAll - 1
            ' The continuous-contract test is compared with bContinuous, so True keeps only
            ' continuous contracts and False keeps only the monthly ones.
            If modPrilaVikStorage.IsDalrizaContinuousContract(atAll(nIndex).tSymbol) = bContinuous Then oSymbols.Add(atAll(nIndex))
        Next
        nNumSymbols = oSymbols.Count
        ' With no match, nNumFields and the arrays stay as the caller passed them, so callers must
        ' check nNumSymbols before reading them.
        If nNumSymbols = 0 Then Exit Sub

        nNumFields = 6
        ReDim asCaption(nNumFields - 1), anType(nNumFields - 1)
        asCaption(0) = "Symbol" : anType(0) = enuFieldType.enuFieldTypeString
        asCaption(1) = "Name" : anType(1) = enuFieldType.enuFieldTypeString
        asCaption(2) = "Start Date" : anType(2) = enuFieldType.enuFieldTypeDate
        asCaption(3) = "End Date" : anType(3) = enuFieldType.enuFieldTypeDate
        asCaption(4) = "Last Price" : anType(4) = enuFieldType.enuFieldTypeSingle
        asCaption(5) = "Volume" : anType(5) = enuFieldType.enuFieldTypeSingle

        ' Rows follow the order of the filtered list and columns follow the caption order above.
        ' Column 0 holds the symbol as converted by SymbolPrimateToDalriza rather than the stored
        ' one.
        ReDim avInfo(0 To nNumSymbols - 1, 0 To nNumFields - 1)
        For nIndex As Integer = 0 To nNumSymbols - 1
            Dim tInfo As TypeHistoryInfo = oSymbols(nIndex)
            avInfo(nIndex, 0) = SymbolPrimateToDalriza(tInfo.tSymbol.sSymbol, tInfo.tSymbol.nType)
            avInfo(nIndex, 1) = tInfo.tSymbol.sName
            avInfo(nIndex, 2) = tInfo.dStartDate
            avInfo(nIndex, 3) = tInfo.dEndDate
            avInfo(nIndex, 4) = tInfo.tLastBar.fClose
            avInfo(nIndex, 5) = tInfo.tLastBar.fVolume
        Next
    End Sub

End Class

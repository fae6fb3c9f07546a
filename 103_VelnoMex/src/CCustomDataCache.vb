Imports System.Collections.Generic

''' <summary>
''' One price field of another symbol lined up with the bars of a main series, as the relative
''' indicators and measures read it (090 GetClose and CIndRelativeMomentum, 071). The other symbol
''' is read through the main series' data provider at the main series' periodicity; each main bar
''' takes the other symbol's bar of the same date, or the latest one before it. Bars before the
''' other symbol's first bar stay 0, and a symbol the provider does not know gives all zeros. The
''' arrays are kept by symbol and by the main series' date range, so a chart that asks again before
''' a new bar arrives reads the provider once.
''' </summary>
Public Class CCustomDataCache

    Public Enum enuField
        Close
    End Enum

    Private Const MAX_ENTRIES As Integer = 100
    Private ReadOnly mcolData As New Dictionary(Of String, Single())

    Public Function GetData(ByVal oMainDP As CNSDPBase, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nField As enuField) As Single()
        Dim afData() As Single = Nothing
        Dim nNumRec As Integer = oMainDP.NumRec
        If nNumRec <= 0 Then Return New Single() {}

        Dim sKey As String = String.Join("|", sSymbol, sCountry, sExchange, CStr(nSymbolType), CStr(nField), CStr(oMainDP.Periodicity), CStr(oMainDP.Compression),
                                         CStr(nNumRec), CStr(oMainDP.Date(0).Ticks), CStr(oMainDP.Date(nNumRec - 1).Ticks))
        SyncLock mcolData
            If mcolData.TryGetValue(sKey, afData) Then Return afData
        End SyncLock

        ReDim afData(nNumRec - 1)
        Dim oDP As CNSDPBase = oMainDP.GetDPEx(sSymbol, sCountry, sExchange, nSymbolType, oMainDP.Periodicity, oMainDP.Compression)
        If oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then
            Dim afField() As Single = oDP.ArrClose()
            Dim adDates() As Date = oDP.ArrDate()
            Dim nRec As Integer = -1
            For nMainRec As Integer = 0 To nNumRec - 1
                Dim dDate As Date = oMainDP.Date(nMainRec)
                Do While nRec + 1 < oDP.NumRec AndAlso adDates(nRec + 1) <= dDate
                    nRec += 1
                Loop
                If nRec >= 0 Then afData(nMainRec) = afField(nRec)
            Next
        End If

        SyncLock mcolData
            If mcolData.Count >= MAX_ENTRIES Then mcolData.Clear()
            mcolData(sKey) = afData
        End SyncLock
        Return afData
    End Function
End Class

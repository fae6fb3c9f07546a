Imports System.Threading

''' <summary>
''' An account read back from the text its CreateMsg writes (the Xb and Xd account messages): the
''' ';'-separated header (ACCOUNT, office, rep, correspondent, account, two empty fields,
''' currency, position value, cash, ..., buying powers, multipliers, realized values, cost basis),
''' then ChrW(2) and the positions, ChrW(3) between them.
''' </summary>
Partial Public Class CGXTAccount
    Public Sub New(ByVal sAccountData As String, ByVal nDataSource As CFixServer.enuCreationSource)
        Dim asParts() As String = sAccountData.Split(ChrW(2))

        masFields = asParts(0).Split(";"c)
        msOfficeCode = masFields(1)
        msRepCode = masFields(2)
        msCorrespondentCode = masFields(3)
        msAccountNumber = masFields(4)
        msCurrencyCode = masFields(7)
        mdCurrentCash = Double.Parse(masFields(9), goUSCulture)
        mdBuyingPowerOvernightBeginning = Double.Parse(masFields(15), goUSCulture)
        mdTotalEquity = Double.Parse(masFields(16), goUSCulture)
        mdBuyingPowerDayTradingBeginning = Double.Parse(masFields(21), goUSCulture)
        mdBuyingPowerOvernightCurrent = Double.Parse(masFields(22), goUSCulture)
        mdBuyingPowerDayTradingCurrent = Double.Parse(masFields(23), goUSCulture)
        mnDayTradeMultiplier = CInt(masFields(24))
        mnOvernightMultiplier = CInt(masFields(25))
        mdRealizedProfitLoss = Double.Parse(masFields(26), goUSCulture)
        mdRealizedDeltaEquity = Double.Parse(masFields(27), goUSCulture)
        msCostBasis = masFields(28)
        mdDateLoaded = Now
        moLockPositions = New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)
        mcolPositions = New SortedList(Of String, CGXTPosition)
        If asParts.Length > 1 Then
            For Each sPosition As String In asParts(1).Split(ChrW(3))
                If sPosition.Length > 0 Then AddPosition(New CGXTPosition(sPosition, nDataSource, Nothing))
            Next
        End If
    End Sub
End Class

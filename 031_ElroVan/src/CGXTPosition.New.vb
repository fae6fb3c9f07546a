''' <summary>
''' A position made for an account (CFixServer.FindPosition), or read back from the text its
''' CreateMsg writes (the Xc position message, an account's positions): "POSITION", office, 00,
''' correspondent, account, account type, currency, symbol, security type, mark, quantity,
''' historical ID, an empty field, the fill count and 3 fields a fill, the delayed mark, whether
''' the mark was real-time, then Chr(4) and the orders, Chr(4) between them.
''' </summary>
Partial Public Class CGXTPosition
    Public Sub New(ByVal sOfficeCode As String, ByVal sCorrespondentCode As String, ByVal sAccountNumber As String, ByVal sAccountType As String, ByVal sCurrencyCode As String,
                   ByVal sSymbol As String, ByVal sSecurityType As String, ByVal sHistoricalID As String, ByVal colFuturesSymbols As Dictionary(Of String, CFixFuturesSymbol))
        msOfficeCode = sOfficeCode
        msCorrespondentCode = sCorrespondentCode
        msAccountNumber = sAccountNumber
        msAccountType = sAccountType
        msCurrencyCode = sCurrencyCode
        msSymbol = sSymbol
        msSecurityType = sSecurityType
        msHistoricalID = sHistoricalID
        mcolFuturesSymbols = colFuturesSymbols
        moLockOrders = New System.Threading.ReaderWriterLockSlim(System.Threading.LockRecursionPolicy.SupportsRecursion)
        mcolOrders = New SortedList(Of String, CGXTOrder)
        ResetExecutionReports()
    End Sub

    Public Sub New(ByVal sPositionData As String, ByVal nDataSource As CFixServer.enuCreationSource, ByVal colFuturesSymbols As Dictionary(Of String, CFixFuturesSymbol))
        Me.New(Field(sPositionData, 1), Field(sPositionData, 3), Field(sPositionData, 4), Field(sPositionData, 5), Field(sPositionData, 6),
               Field(sPositionData, 7), Field(sPositionData, 8), Field(sPositionData, 11), colFuturesSymbols)
        Dim asParts() As String = sPositionData.Split(Chr(4))
        Dim asFields() As String = asParts(0).Split(";"c)
        Dim nIndex As Integer = 14

        mdQuantity = Double.Parse(asFields(10), goUSCulture)
        For nFill As Integer = 1 To CInt(asFields(13))
            AddExecutionReport(CInt(asFields(nIndex)), Double.Parse(asFields(nIndex + 1), goUSCulture), asFields(nIndex + 2))
            nIndex += 3
        Next nFill
        mdLastPriceDelayed = Double.Parse(asFields(nIndex), goUSCulture)
        If CBool(asFields(nIndex + 1)) Then
            mdLastPriceRT = Double.Parse(asFields(9), goUSCulture)
        Else
            mdLastPriceDelayed = Double.Parse(asFields(9), goUSCulture)
        End If
        For nPart As Integer = 1 To asParts.Length - 1
            If asParts(nPart).Length > 0 Then AddOrder(New CGXTOrder(asParts(nPart)), False)
        Next nPart
    End Sub

    Private Shared Function Field(ByVal sPositionData As String, ByVal nField As Integer) As String
        Return sPositionData.Split(Chr(4))(0).Split(";"c)(nField)
    End Function
End Class

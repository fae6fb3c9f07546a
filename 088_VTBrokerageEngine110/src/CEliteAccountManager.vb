' Caches trade-forwarding settings per broker and account in a two-level case-insensitive sorted
' list, backed by an INI table in the brokerage database. Only the default property's getter reads
' from storage, loading an entry the first time it is asked for, so the two check functions return
' False for anything not yet loaded. The setter writes all four settings to storage and then
' replaces the cached entry. Every path prefixes the broker with "EliteTrader_" so keys match.
Imports VelnoMex
Imports VTBrokerageEngine110.COTUtility

Friend Class CEliteAccountManager

  ''' <summary>
  ''' Outer key is the prefixed broker name, inner key the account name; both ignore case under the
  ''' current culture.
  ''' </summary>
  Private mcolSend As Generic.SortedList(Of String, Generic.SortedList(Of String, EliteAccount))

  Sub New()
    mcolSend = New Generic.SortedList(Of String, Generic.SortedList(Of String, EliteAccount))(StringComparer.CurrentCultureIgnoreCase)
  End Sub

  ''' <summary>
  ''' Reads the cache only; call the default property first to get a stored value.
  ''' </summary>
  Friend Function CheckSendTrades(ByVal sBroker As String, ByVal sAccountName As String) As Boolean
    sBroker = "EliteTrader_" & sBroker
    If Not mcolSend.ContainsKey(sBroker) Then Return False
    Dim colBroker As Generic.SortedList(Of String, EliteAccount) = mcolSend(sBroker)
    Dim account As EliteAccount
    If Not colBroker.TryGetValue(sAccountName, account) Then Return False
    Return account.bSendTrades
  End Function

  Friend Function IsTradeViewAccount(ByVal sBroker As String, ByVal sAccountName As String) As Boolean
    sBroker = "EliteTrader_" & sBroker
    If Not mcolSend.ContainsKey(sBroker) Then Return False
    Dim colBroker As Generic.SortedList(Of String, EliteAccount) = mcolSend(sBroker)
    Dim account As EliteAccount
    If Not colBroker.TryGetValue(sAccountName, account) Then Return False
    Return account.bTradeView
  End Function

  Friend Default Property SendTrades(ByVal sBroker As String, ByVal sAccountName As String) As EliteAccount
    Get
      sBroker = "EliteTrader_" & sBroker
      ' Even a plain read adds an empty broker list here.
      If Not mcolSend.ContainsKey(sBroker) Then mcolSend.Add(sBroker, New Generic.SortedList(Of String, EliteAccount)(StringComparer.CurrentCultureIgnoreCase))
      Dim colBroker As Generic.SortedList(Of String, EliteAccount) = mcolSend(sBroker)
      If Not colBroker.ContainsKey(sAccountName) Then
        Dim account As New EliteAccount()
        Dim ini As New CIni(CDBUtils.BrokerageDBPath(), CDBUtils.INITableName)
        ' For broker "X" and account "A", the section is "TradeProcessor_EliteTrader_X" and the
        ' keys are "A", "A_EliteAccount", "A_EliteAccountID" and "A_TradeView".
        account.bSendTrades = ini.LoadData("TradeProcessor_" & sBroker, sAccountName, False)
        account.sEliteAccount = ini.LoadData("TradeProcessor_" & sBroker, sAccountName & "_EliteAccount", "")
        account.nAccountID = ini.LoadData("TradeProcessor_" & sBroker, sAccountName & "_EliteAccountID", -1)
        ' With no saved key, TradeView is true only when the stored Elite account name starts with
        ' "TradeView_".
        account.bTradeView = ini.LoadData("TradeProcessor_" & sBroker, sAccountName & "_TradeView", account.sEliteAccount.StartsWith("TradeView_"))
        colBroker.Add(sAccountName, account)
        ini.Dispose()
      End If
      Return colBroker(sAccountName)
    End Get
    Set(ByVal value As EliteAccount)
      sBroker = "EliteTrader_" & sBroker
      Dim ini As New CIni(CDBUtils.BrokerageDBPath(), CDBUtils.INITableName)
      ini.SaveData("TradeProcessor_" & sBroker, sAccountName & "_TradeView", value.bTradeView)
      ini.SaveData("TradeProcessor_" & sBroker, sAccountName, value.bSendTrades)
      ini.SaveData("TradeProcessor_" & sBroker, sAccountName & "_EliteAccount", value.sEliteAccount)
      ini.SaveData("TradeProcessor_" & sBroker, sAccountName & "_EliteAccountID", value.nAccountID)
      ini.Dispose()

      Dim colBroker As Generic.SortedList(Of String, EliteAccount)
      If Not mcolSend.ContainsKey(sBroker) Then mcolSend.Add(sBroker, New Generic.SortedList(Of String, EliteAccount)(StringComparer.CurrentCultureIgnoreCase))
      colBroker = mcolSend(sBroker)
      ' Assigning through the indexer replaces an existing entry, where Add would throw on a
      ' duplicate key.
      colBroker(sAccountName) = value
    End Set
  End Property

End Class

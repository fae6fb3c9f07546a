' Database schema and data migrations for the brokerage store, plus readers and writers for the
' binary layouts that older builds saved. Each UpdateTo routine converts tables or stored blobs
' with DAO, then writes its version string into the Version table and clears the progress text in
' goProcess. Account migration decodes every account blob with the old reader and re-encodes it
' with the newer writer. Trade plans are decoded as a tree: the plan holds steps, each step holds
' conditions, and each condition holds orders and an optional stop. Every reader has to consume
' exactly the bytes its writer produced, in the same order.
Imports System.IO

Imports ZenveLor
Imports SyvaNo
Imports VTTradePlanEngine110
Imports VelnoMex

Partial Module modDBUpdates

	''' <summary>
	''' Writes the counts before the items so the reader below knows how many entries to read.
	''' SearchObjective goes through CInt, so it takes four bytes, which matches the ReadInt32 in
	''' the reader.
	''' </summary>
	Public Sub OptionSearchSettingsToBinary2011PR3X(ByVal oWriter As BinaryWriter, ByVal oSearchSettings As IOptionSearchSettings)
		oWriter.Write(oSearchSettings.SearchOptionSpace)
		oWriter.Write(CInt(oSearchSettings.SearchObjective))
		oWriter.Write(oSearchSettings.Highest)
		oWriter.Write(oSearchSettings.StrikeMinOffset)
		oWriter.Write(oSearchSettings.StrikeMaxOffset)
		oWriter.Write(oSearchSettings.ExpMinOffset)
		oWriter.Write(oSearchSettings.ExpMaxOffset)
		oWriter.Write(oSearchSettings.AllowCrossATM)
		oWriter.Write(oSearchSettings.AllowExpiration)

		' An empty collection still writes a count of 0, so the reader's loop reads no items and
		' stays aligned.
		oWriter.Write(oSearchSettings.Equivalencies.Count)
		For I As Integer = 0 To oSearchSettings.Equivalencies.Count - 1
			oSearchSettings.Equivalencies(I).ToBinary(oWriter)
		Next
		oWriter.Write(oSearchSettings.Distances.Count)
		For I As Integer = 0 To oSearchSettings.Distances.Count - 1
			oSearchSettings.Distances(I).ToBinary(oWriter)
		Next
	End Sub

	''' <summary>
	''' The version row is written only after all five brokerage groups have converted, so an
	''' exception during account conversion leaves the stored version unchanged.
	''' </summary>
	Private Sub UpdateTo2011PR3Y(ByVal oDatabase As dao.Database, ByRef sVersion As String)
		sVersion = "2011 PR3Y"

		UpdateAccounts2011PR3Y(oDatabase, "Paper")
		UpdateAccounts2011PR3Y(oDatabase, "Paper-GameMode")
		UpdateAccounts2011PR3Y(oDatabase, "Paper-LabMode")
		UpdateAccounts2011PR3Y(oDatabase, "Simulation")
		UpdateAccounts2011PR3Y(oDatabase, "SimulationMode")

		Dim sSQL As String
		sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
		oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub

	''' <summary>
	''' Works in two passes. The forward-only recordset is read-only and is used just to decode all
	''' accounts into memory. Each account is then reopened through an updatable dynaset and
	''' rewritten in the newer layout.
	''' </summary>
	Private Sub UpdateAccounts2011PR3Y(ByVal oDatabase As dao.Database, ByVal sBroker As String)
		Dim oAccounts As IAccountCollection = New CAccountCollection
		Dim oAcc As IAccount

		Dim sSQL As String
		sSQL = "Select * From Accounts Where [Brokerage] = '" & SQLFixup(sBroker) & "'"
		Dim oRecordset As dao.Recordset = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenForwardOnly)
		Dim oReader As BinaryReader
		Dim oStream As IO.MemoryStream
		Dim oWriter As BinaryWriter

		' Each AccountData blob is decoded with the older layout, and the reader is closed before
		' the next row is read.
		While Not oRecordset.EOF
			oReader = CDBUtils.ReadBinaryData(oRecordset.Fields("AccountData"))

			oAcc = AccountFromBinary2011PR3Y(oReader)
			oReader.Close()
			oReader = Nothing

			' Accounts are keyed by AccountName, and the second pass looks each one up again by
			' that name together with the brokerage.
			oAccounts.AddAccount(oAcc.AccountName, oAcc)
			oRecordset.MoveNext()
		End While
		oRecordset.Close()
		oRecordset = Nothing

		For Each oAcc In oAccounts.Accounts

			sSQL = "Select * From Accounts Where [AccountName] = '" & SQLFixup(oAcc.AccountName) & "' AND [Brokerage] = '" & SQLFixup(sBroker) & "'"
			oRecordset = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

			' If the row no longer matches, no write is done for that account.
			If Not oRecordset.EOF Then
				oStream = New IO.MemoryStream
				oWriter = New BinaryWriter(oStream)

				' Edit must come before the field changes, and Update commits the new blob to the
				' row.
				oRecordset.Edit()
				AccountToBinary2011PR3Y(oWriter, oAcc)
				CDBUtils.AppendBinaryData(oStream, oRecordset.Fields("AccountData"))
				oRecordset.Update()
				oWriter.Close()
				oStream.Close()
				oWriter = Nothing
				oStream = Nothing

				oRecordset.MoveNext()
			End If
			oRecordset.Close()
			oRecordset = Nothing
		Next
	End Sub

	''' <summary>
	''' Reads fields strictly in their stored order, so inserting or removing any read here shifts
	''' every field after it.
	''' </summary>
	Private Function AccountFromBinary2011PR3Y(ByVal oReader As BinaryReader) As IAccount
		Dim oAcct As IAccount
		Dim nNum As Integer
		Dim uItm As IAccount.TypeAccountTransaction
		Dim I As Integer

		oAcct = New CAccount

		oAcct.AccountName = CBinaryUtils.StringFromBinary(oReader)
		oAcct.AccountNumber = CBinaryUtils.StringFromBinary(oReader)
		oAcct.Bank = CBinaryUtils.StringFromBinary(oReader)
		oAcct.Branch = CBinaryUtils.StringFromBinary(oReader)
		oAcct.CustomerInfo = CBinaryUtils.StringFromBinary(oReader)
		oAcct.AccountType = CType(oReader.ReadInt16(), IAccount.enuAccountType)
		oAcct.DefaultAccount = oReader.ReadBoolean

		'2006R1
		oAcct.Commissions.CommissionStocks = oReader.ReadDouble
		oAcct.Commissions.CommissionTypeStocks = oReader.ReadInt16
		oAcct.Commissions.CommissionReferenceStocks = oReader.ReadInt16
		oAcct.Commissions.IncrementalCommissionEnabled = oReader.ReadBoolean
		oAcct.Commissions.IncrementalCommission = oReader.ReadDouble
		oAcct.Commissions.IncrementalCommissionType = oReader.ReadInt16
		oAcct.Commissions.IncrementalCommissionLimit = oReader.ReadInt32
		oAcct.Commissions.MaxCommissionEnabled = oReader.ReadBoolean
		oAcct.Commissions.MaxCommission = oReader.ReadDouble
		oAcct.Commissions.MaxCommissionType = oReader.ReadInt16
		oAcct.Commissions.MinCommissionEnabled = oReader.ReadBoolean
		oAcct.Commissions.MinCommission = oReader.ReadDouble
		oAcct.Commissions.CommissionFunds = oReader.ReadDouble
		oAcct.Commissions.CommissionTypeFunds = CType(oReader.ReadInt16(), enuCalculationMethod)

		'2008R1
		oReader.ReadDouble()
		oReader.ReadInt16()

		oAcct.Commissions.CommissionFutures = oReader.ReadDouble
		oAcct.Commissions.CommissionTypeFutures = CType(oReader.ReadInt16(), enuCalculationMethod)
		oAcct.Commissions.CommissionReferenceFutures = CType(oReader.ReadInt16(), enuCommissionReference)

		oAcct.Credit = oReader.ReadDouble

		'2006R1
		oAcct.CurrentCash = oReader.ReadDouble
		'2011
		oAcct.CurrentBP = oReader.ReadDouble

		oAcct.CurrentEquity = oReader.ReadDouble

		'2006R1
		oAcct.LongPositionsValue = oReader.ReadDouble()
		oAcct.ShortPositionsValue = oReader.ReadDouble()
		' The total is not stored but derived from the two values. For example, long 5000 and
		' short -2000 give 5000 + 2000 = 7000.
		oAcct.TotalPositionsValue = Math.Abs(oAcct.LongPositionsValue) + Math.Abs(oAcct.ShortPositionsValue)
		oAcct.CurrentExcess = oReader.ReadDouble

		oAcct.RealizedPL = oReader.ReadDouble

		'2006R1
		oAcct.Margin = oReader.ReadDouble
		oAcct.MorningBP = oReader.ReadDouble
		oAcct.MorningCash = oReader.ReadDouble
		oAcct.MorningEquity = oReader.ReadDouble
		oAcct.MorningExcess = oReader.ReadDouble

		'2011R1
		oAcct.MorningOvernightBP = oReader.ReadDouble

		oAcct.OpeningBalance = oReader.ReadDouble
		oAcct.QuantityToday = oReader.ReadSingle

		'2006R1
		oAcct.TaxType = oReader.ReadInt16
		oAcct.TradesToday = oReader.ReadInt32
		oAcct.RequireNotificationConfirmation = oReader.ReadBoolean

		' The count is followed by that many transaction records, each made of a date, a type, an
		' amount and a memo. A count of zero or less adds no transactions.
		nNum = oReader.ReadInt32
		If (nNum > 0) Then
			For I = 0 To nNum - 1
				uItm = New IAccount.TypeAccountTransaction
				' Dates are stored as OLE Automation doubles and converted back here.
				uItm.dTransDate = Date.FromOADate(oReader.ReadDouble)
				uItm.nTransType = oReader.ReadInt16
				uItm.dAmount = oReader.ReadDouble
				uItm.sMemo = CBinaryUtils.StringFromBinary(oReader)

				oAcct.AddTransaction(uItm.dTransDate, uItm.nTransType, uItm.dAmount, uItm.sMemo)
			Next
		End If

		Return oAcct
	End Function

	''' <summary>
	''' Mirrors OptionSearchSettingsToBinary2011PR3X field for field. Items are added to whatever
	''' the Equivalencies and Distances collections already hold, so pass a settings object that has
	''' not been populated yet.
	''' </summary>
	Public Sub OptionSearchSettingsFromBinary2011PR3Z(ByVal oReader As BinaryReader, ByVal oSearchSettings As IOptionSearchSettings)
		Dim nNum1 As Integer
		Dim nNum2 As Integer
		Dim I As Integer
		Dim oDistance As IOptionSearchDistance
		Dim oEquivalency As IOptionSearchEquivalency

		oSearchSettings.SearchOptionSpace = oReader.ReadBoolean
		oSearchSettings.SearchObjective = CType(oReader.ReadInt32, IOptionSearchSettings.enuOptionSearchObjective)
		oSearchSettings.Highest = oReader.ReadBoolean
		oSearchSettings.StrikeMinOffset = oReader.ReadInt32
		oSearchSettings.StrikeMaxOffset = oReader.ReadInt32
		oSearchSettings.ExpMinOffset = oReader.ReadInt32
		oSearchSettings.ExpMaxOffset = oReader.ReadInt32
		oSearchSettings.AllowCrossATM = oReader.ReadBoolean
		oSearchSettings.AllowExpiration = oReader.ReadBoolean

		nNum1 = oReader.ReadInt32
		For I = 0 To nNum1 - 1
			oEquivalency = New COptionSearchEquivalency
			oEquivalency.FromBinary(oReader)

			oSearchSettings.Equivalencies.Add(oEquivalency)
		Next
		nNum2 = oReader.ReadInt32
		For I = 0 To nNum2 - 1
			oDistance = New COptionSearchDistance
			oDistance.FromBinary(oReader)

			oSearchSettings.Distances.Add(oDistance)
		Next
	End Sub

	''' <summary>
	''' Strings here use BinaryReader.ReadString, which reads a length-prefixed string. The stop
	''' names in TradeConditionFromBinary2013PR2G are stored differently, as a single length byte
	''' followed by characters.
	''' </summary>
	Public Sub OptionFinderSettingsFromBinary2011PR3Z(ByVal oReader As BinaryReader, ByVal oFinderSettings As IOptionFinderSettings)
		oFinderSettings.TargetType = oReader.ReadInt32
		oFinderSettings.PointPrice = oReader.ReadString
		oFinderSettings.PointTime = oReader.ReadString
		oFinderSettings.PointLoss = oReader.ReadString
		oFinderSettings.RangePrice1 = oReader.ReadString
		oFinderSettings.RangeTime1 = oReader.ReadString
		oFinderSettings.RangePrice2 = oReader.ReadString
		oFinderSettings.RangeTime2 = oReader.ReadString
		oFinderSettings.RangeLoss1 = oReader.ReadString
		oFinderSettings.RangeLoss2 = oReader.ReadString
		oFinderSettings.DoubleRangePrice1 = oReader.ReadString
		oFinderSettings.DoubleRangeTime1 = oReader.ReadString
		oFinderSettings.DoubleRangePrice2 = oReader.ReadString
		oFinderSettings.DoubleRangeTime2 = oReader.ReadString
		oFinderSettings.DoubleRangePrice3 = oReader.ReadString
		oFinderSettings.DoubleRangePrice4 = oReader.ReadString
		oFinderSettings.RiskFixedLoss = oReader.ReadBoolean
		oFinderSettings.MarginMin = oReader.ReadDouble
		oFinderSettings.MarginMax = oReader.ReadDouble
		oFinderSettings.PriceMin = oReader.ReadSingle
		oFinderSettings.PriceMax = oReader.ReadSingle
		oFinderSettings.VolumeMin = oReader.ReadSingle
		oFinderSettings.VolumeMax = oReader.ReadSingle
		oFinderSettings.BidAskSpreadMin = oReader.ReadSingle
		oFinderSettings.BidAskSpreadMax = oReader.ReadSingle
		oFinderSettings.IVMin = oReader.ReadSingle
		oFinderSettings.IVMax = oReader.ReadSingle
		oFinderSettings.RunAllPlans = oReader.ReadBoolean
		oFinderSettings.ApplyFilters = oReader.ReadBoolean
		oFinderSettings.LossAmount = oReader.ReadDouble
		oFinderSettings.AdjustedLossAmount1 = oReader.ReadDouble
		oFinderSettings.AdjustedLossAmount2 = oReader.ReadDouble
		oFinderSettings.CalcMarginMax = oReader.ReadDouble
		oFinderSettings.CalcRiskMax = oReader.ReadDouble
		oFinderSettings.IVMultiplier = oReader.ReadSingle
		oFinderSettings.MaxPriceAtExpiration = oReader.ReadSingle
		oFinderSettings.OptionFinderDirection = oReader.ReadInt32
	End Sub

	''' <summary>
	''' TableDefs is refreshed first so that the Alerts definition reflects the current schema
	''' before the fields are added.
	''' </summary>
	Private Sub UpdateTo2012R1A(ByVal oDatabase As dao.Database, ByRef sVersion As String)
		goProcess.ProcessMajor = TL("Updating Alerts Table.")
		sVersion = "2012 R1A"

		oDatabase.TableDefs.Refresh()
		Dim oTableDef As dao.TableDef = oDatabase.TableDefs.Item("Alerts")

		CreateDBField(oTableDef, "AlertSignalType", dao.DataTypeEnum.dbInteger, True, "")
		SetDBFieldDescription(oTableDef.Fields("AlertSignalType"), "Signal types to alert on")

		CreateDBField(oTableDef, "AlertSignalDirection", dao.DataTypeEnum.dbInteger, True, "")
		SetDBFieldDescription(oTableDef.Fields("AlertSignalDirection"), "Signal direction to alert on")

		CreateDBField(oTableDef, "AlertAlwaysActive", dao.DataTypeEnum.dbInteger, True, "")
		SetDBFieldDescription(oTableDef.Fields("AlertAlwaysActive"), "Signal alerts remain active")

		' The new columns start empty on existing rows, so every alert is set to 0 for all three
		' values.
		Dim sSQL As String = "UPDATE [Alerts] SET [AlertSignalType] = 0, [AlertSignalDirection] = 0, [AlertAlwaysActive] = 0"
		oDatabase.Execute(sSQL)

		sSQL = "UPDATE [Version] SET [Number] = '" & SQLFixup(sVersion) & "'"
		oDatabase.Execute(sSQL)

		goProcess.ProcessMajor = ""
	End Sub

	''' <summary>
	''' The grouping table is rebuilt from scratch: any existing table is dropped along with all its
	''' rows, then recreated empty.
	''' </summary>
	Private Sub UpdateTo2012R2E(ByVal oDatabase As dao.Database, ByRef sVersion As String)
		sVersion = "2012 PR2E"

		Dim sSQL As String

		oDatabase.TableDefs.Refresh()

		If DAOTableExists(oDatabase, "OpenPositionsGrouping") Then
			sSQL = "DROP TABLE [OpenPositionsGrouping]"
			oDatabase.Execute(sSQL)
		End If

		' The six-column primary key allows only one Grouping string per brokerage, account,
		' symbol, country, exchange and symbol type combination.
		sSQL = "CREATE TABLE [OpenPositionsGrouping] (" & _
			"[Brokerage]     TEXT(50) NOT NULL, " & _
			" [AccountName]   TEXT(50) NOT NULL, " & _
			" [Symbol]        TEXT(50) NOT NULL, " & _
			" [Country]       TEXT(50) NOT NULL, " & _
			" [Exchange]      TEXT(50) NOT NULL, " & _
			" [SymbolType]    INT NOT NULL, " & _
			" [Grouping]      TEXT(255) NOT NULL, " & _
			"Primary Key ([Brokerage], [AccountName], " & _
			"             [Symbol], [Country], [Exchange], " & _
			"             [SymbolType]))"
		oDatabase.Execute(sSQL)

		' TableDefs is refreshed again so later code sees the new table.
		oDatabase.TableDefs.Refresh()

		sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
		oDatabase.Execute(sSQL)
	End Sub

	''' <summary>
	''' Plans are converted before the version row is updated, so the version does not change if the
	''' conversion throws.
	''' </summary>
	Private Sub UpdateTo2013R2G(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)
		sVersion = "2013 PR2G"

		UpdateActivePlans2013PR2G(oDatabase, oOTUtility)

		Dim sSQL As String
		sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
		oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub

	''' <summary>
	''' Serialises the plan into a memory stream through the writer overload. The stream is copied
	''' into the DAO field only when bAppendData is True. Closing the BinaryWriter also closes the
	''' stream it wraps.
	''' </summary>
	Friend Sub TradePlanToBinary2013PR2G(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As dao.Field)
		Dim oStream As New IO.MemoryStream
		Dim oWriter As New BinaryWriter(oStream)

		TradePlanToBinary2013PR2G(oTradePlan, oWriter)

		If bAppendData = True Then CDBUtils.AppendBinaryData(oStream, oField)

		oWriter.Close()
	End Sub

	''' <summary>
	''' Step layout: two flags, two OLE Automation dates, the underlyer close, then a count and the
	''' conditions.
	''' </summary>
	Private Sub TradeStepToBinary2013PR2G(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
		oWriter.Write(oTradeStep.Started)
		oWriter.Write(oTradeStep.Completed)
		oWriter.Write(oTradeStep.StartDate.ToOADate)
		oWriter.Write(oTradeStep.CompletedDate.ToOADate)
		oWriter.Write(oTradeStep.UnderlyerClose)

		' Conditions of undefined type are left out of both the count and the writes, so the count
		' always equals the number of condition records that follow. For example, three conditions
		' with one undefined write a count of 2 and two records.
		Dim nConditionCount As Integer = 0
		For Each oCountCondition As ITradeCondition In oTradeStep.Conditions
			If oCountCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nConditionCount += 1
		Next
		oWriter.Write(nConditionCount)
		For Each oCondition As ITradeCondition In oTradeStep.Conditions
			If oCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined Then Continue For
			TradeConditionToBinary2013PR2G(oCondition, oWriter)
		Next
	End Sub

	''' <summary>
	''' The plan's identity fields come from the parameters, not the stream, so the stream starts at
	''' TemplateTarget.
	''' </summary>
	Friend Sub TradePlanFromBinary2013PR2G(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader, ByRef oTradePlan As ITradePlan)
		oTradePlan.AccountName = sAccountName
		oTradePlan.Symbol = sSymbol
		oTradePlan.Country = sCountry
		oTradePlan.Exchange = sExchange
		oTradePlan.SymbolType = nSymbolType
		oTradePlan.Periodicity = nPeriodicity
		oTradePlan.Compression = nCompression
		oTradePlan.Exchange = sExchange

		oTradePlan.TemplateTarget = oReader.ReadInt16
		oTradePlan.OptionsClass = oReader.ReadInt16
		oTradePlan.TradePlanBase = oReader.ReadString
		oTradePlan.LongSide = oReader.ReadBoolean
		oTradePlan.CloseAllOnComplete = oReader.ReadBoolean
		oTradePlan.Started = oReader.ReadBoolean
		oTradePlan.Completed = oReader.ReadBoolean

		'1.0.0.653 pr-2011
		Dim dTemp As Double
		dTemp = oReader.ReadDouble
		oTradePlan.StartDate = Date.FromOADate(dTemp)
		dTemp = oReader.ReadDouble
		oTradePlan.CompletedDate = Date.FromOADate(dTemp)

		oTradePlan.CurrentStep = oReader.ReadInt32
		oTradePlan.PreviousStep = oReader.ReadInt32
		oTradePlan.InitialQuantity = oReader.ReadSingle

		' Steps are read in order, and each step reads all of its conditions before the next step
		' begins.
		Dim nStepCount As Integer = oReader.ReadInt32
		For I As Integer = 0 To nStepCount - 1
			Dim oTradeStep As ITradeStep = New CTradeStep
			TradeStepFromBinary2013PR2G(oReader, oOTUtility, oTradeStep)
			oTradePlan.AddTradeStep(oTradeStep)
		Next

		' IdentifyLegs is called only after every step has been added, so it sees the full set of
		' orders.
		oTradePlan.IdentifyLegs()

		' The finder settings must be read before the search settings, because the blob stores
		' them in that order after the steps.
		oTradePlan.OptionFinderSettings.FromBinary(oReader)
		oTradePlan.OptionSearchSettings.FromBinary(oReader)
	End Sub

	''' <summary>
	''' Reads the layout that TradeStepToBinary2013PR2G writes. UnderlyerClose is read here as a
	''' Single.
	''' </summary>
	Private Sub TradeStepFromBinary2013PR2G(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
		oTradeStep.Started = oReader.ReadBoolean
		oTradeStep.Completed = oReader.ReadBoolean
		oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
		oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)
		oTradeStep.UnderlyerClose = oReader.ReadSingle

		Dim nConditionCount As Integer = oReader.ReadInt32
		For L As Integer = 0 To nConditionCount - 1
			Dim oTradeCondition As ITradeCondition

			oTradeCondition = New CTradeCondition
			TradeConditionFromBinary2013PR2G(oReader, oOTUtility, oTradeCondition)
			oTradeStep.Conditions.Add(oTradeCondition)
		Next
	End Sub

	''' <summary>
	''' Stops are rebuilt through oOTUtility. The stops collection maps stop names to the strings
	''' passed to CreateStop, and it is fetched again on every call.
	''' </summary>
	Private Sub TradeConditionFromBinary2013PR2G(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)
		Dim oParameterStops As SortedList = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

		oTradeCondition.ConditionType = oReader.ReadInt16
		oTradeCondition.VirtualType = oReader.ReadInt16

		Dim nBuffer As Single
		' Order records are present only for the Order and Both condition types, and each is read
		' by OrderDetailsFromBinary2013PR2G.
		If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or _
					oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
			Dim nNumberOfOrders As Integer = oReader.ReadInt32
			For M As Integer = 0 To nNumberOfOrders - 1
				Dim oTradePlanOrder As ITradePlanOrder = New CTradePlanOrder
				OrderDetailsFromBinary2013PR2G(oReader, oTradePlanOrder)
				oTradeCondition.Orders.Add(oTradePlanOrder)
			Next
		End If

		' The stop block is present for Virtual conditions, and for Both conditions whose
		' VirtualType is Stop. Its layout is: a byte-length name, an Int32 parameter count, the
		' named parameters, then an Int32, a Boolean and an Int16.
		If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual) Or _
				(oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth And oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop) Then
			Dim nLen As Integer
			Dim sTemp As String
			Dim nStopParams As Integer

			' A single length byte limits stored names to 255 characters.
			nLen = oReader.ReadByte
			sTemp = New String(oReader.ReadChars(nLen))

			nStopParams = oReader.ReadInt32

			' Case-insensitive check that maps one stored spelling onto the key used in the stops
			' collection.
			If StrComp(sTemp, "Break even stop", CompareMethod.Text) = 0 Then
				sTemp = "Break Even Stop"
			End If

			If (oParameterStops.ContainsKey(sTemp)) Then
				'Only create stop if it exists
				oTradeCondition.Stop = oOTUtility.CreateStop(CStr(oParameterStops.Item(sTemp)))
			End If

			' Parameters are matched by position J. A value is applied only when the stored name
			' equals the stop's own parameter name at that position, ignoring case; otherwise the
			' stop keeps its own value.
			If Not oTradeCondition.Stop Is Nothing AndAlso CType(oTradeCondition.Stop, CPlottableBase).Compiled Then
				For J As Integer = 0 To nStopParams - 1
					' Get the length of the parameter name.
					nLen = oReader.ReadByte
					sTemp = New String(oReader.ReadChars(nLen))

					nBuffer = oReader.ReadSingle
					If StrComp(sTemp, CType(oTradeCondition.Stop, CPlottableBase).ParameterName(J), CompareMethod.Text) = 0 Then CType(oTradeCondition.Stop, CPlottableBase).ParameterValue(J) = nBuffer
				Next J

				oTradeCondition.Stop.EntryCalcOption = CType(oReader.ReadInt32, INSStops.enuEntryCalcOptions)
				oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
				oTradeCondition.Stop.Unit = oReader.ReadInt16
				' RefreshStopInfo runs after all stop fields are set.
				oTradeCondition.RefreshStopInfo()
			Else
				'Must get rid of the stop
				oTradeCondition.Stop = Nothing

				If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
					oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
				Else
					oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
				End If

				' The stop bytes must still be consumed so that the fields that follow are read
				' from the right position. The values read here are discarded.
				For J As Integer = 0 To nStopParams - 1
					nLen = oReader.ReadByte
					sTemp = New String(oReader.ReadChars(nLen))
					nBuffer = oReader.ReadSingle
				Next J
				nBuffer = oReader.ReadInt32
				nBuffer = oReader.ReadBoolean
				nBuffer = oReader.ReadInt16
			End If
		End If

		' These trailing fields follow every condition, whatever its type.
		oTradeCondition.ModifiedEntry = oReader.ReadDouble
		oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
		oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
		oTradeCondition.ConditionMet = oReader.ReadBoolean
		oTradeCondition.Satisfied = oReader.ReadBoolean
		oTradeCondition.NextStep = oReader.ReadInt32
		oTradeCondition.VBARule = oReader.ReadString
		oTradeCondition.StopAlwaysActive = oReader.ReadBoolean()
		'5005
		oTradeCondition.SimBasedTesting = oReader.ReadBoolean()
		'set to true regardless
		oTradeCondition.TestStopDuringTradingSession = True
	End Sub

	''' <summary>
	''' Reads one order record. The option block is read only for call and put orders, and its
	''' option contract is read only when the order was submitted, so the writer must apply the same
	''' conditions.
	''' </summary>
	Public Sub OrderDetailsFromBinary2013PR2G(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
		oTradePlanOrder.OrderClass = oBin.ReadInt16
		oTradePlanOrder.LegID = oBin.ReadInt32

		oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
		oTradePlanOrder.OrderFilled = oBin.ReadBoolean
		oTradePlanOrder.OrderError = oBin.ReadBoolean
		oTradePlanOrder.OrderRoute = oBin.ReadString
		oTradePlanOrder.OrderToken = oBin.ReadString
		oTradePlanOrder.OrderNumber = oBin.ReadString
		oTradePlanOrder.OrderEvent = oBin.ReadInt16
		oTradePlanOrder.OrderAction = oBin.ReadInt16
		oTradePlanOrder.OrderType = oBin.ReadInt16
		oTradePlanOrder.OrderTIF = oBin.ReadInt16
		oTradePlanOrder.ATRPeriods = oBin.ReadInt32
		oTradePlanOrder.TimeLimit = oBin.ReadInt32
		oTradePlanOrder.Quantity = oBin.ReadSingle
		oTradePlanOrder.QuantityPercent = oBin.ReadSingle()
		oTradePlanOrder.LimitOffset = oBin.ReadDouble
		oTradePlanOrder.StopOffset = oBin.ReadDouble
		oTradePlanOrder.TriggerTime = Date.FromOADate(oBin.ReadDouble)
		oTradePlanOrder.SubmittedStopPrice = oBin.ReadDouble()

		'1.0.0.525 pr-2011
		oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
		oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
		oTradePlanOrder.LimitOffsetDirection = CType(oBin.ReadInt16, IOrder.enuOffsetDirection)
		oTradePlanOrder.LimitOffsetUnit = CType(oBin.ReadInt16, IOrder.enuOffsetUnit)
		oTradePlanOrder.TriggerAtTime = oBin.ReadBoolean()

		'1.0.0.564 pr 2011
		oTradePlanOrder.AllorNone = oBin.ReadBoolean

		'2.0.0.71 pr 2012
		Dim vTemp As Double = oBin.ReadDouble
		oTradePlanOrder.DateSubmitted = Date.FromOADate(vTemp)
		vTemp = oBin.ReadDouble
		oTradePlanOrder.DateExecuted = Date.FromOADate(vTemp)
		oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
		oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

		' Call and put orders carry extra option fields, and other order classes store none of
		' them.
		If oTradePlanOrder.OrderClass = IOrder.enuOrderClass.enuCall Or oTradePlanOrder.OrderClass = IOrder.enuOrderClass.enuPut Then
			oTradePlanOrder.OptionRoll = oBin.ReadInt32
			oTradePlanOrder.OptionExpiration = oBin.ReadInt32
			oTradePlanOrder.OptionITM = oBin.ReadBoolean
			oTradePlanOrder.OptionOffset = CType(oBin.ReadInt16, IOptionable.enuMoneyOffset)
			oTradePlanOrder.OptionOffsetAmount = oBin.ReadSingle()
			oTradePlanOrder.UseWeeklyOptions = oBin.ReadBoolean()
			If oTradePlanOrder.OrderSubmitted Then
				oTradePlanOrder.OptionContract = New COption
				oTradePlanOrder.OptionContract.FromBinary(oBin)
			End If
		End If

		'2006R1 - route changed from Dalriza to Default
		If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then
			oTradePlanOrder.OrderRoute = "Default"
		End If

		'---Set trigger time to market open if empty or outside market hours
		If oTradePlanOrder.TriggerTime < #1/1/1970 9:30:00 AM# Or oTradePlanOrder.TriggerTime > #1/1/1970 4:00:00 PM# Then
			oTradePlanOrder.TriggerTime = #1/1/1970 9:30:00 AM#
		End If

		' Order types that COrderUtils does not treat as stop orders get StopOffset cleared to 0,
		' whatever was stored.
		If COrderUtils.IsStopOrder(oTradePlanOrder.OrderType) = False Then oTradePlanOrder.StopOffset = 0
	End Sub

End Module

' Reads and writes stored trade plans in two binary layouts, and applies a chain of schema and
' data upgrades to the brokerage database, each of which stamps its new number into the [Version]
' table. Plan blobs are decoded top-down: the plan reader fills identity fields from its arguments
' and the rest from the stream, then builds each step, each step builds its conditions, and each
' condition builds its orders and optional stop. Every reader must consume exactly the bytes its
' writer produced, or every later field is misread. The 2011 PR3L upgrade decodes each
' [TradePlans] blob with the 2011 PR3L readers and writes it back through the matching writer.
Imports System.IO
Imports ZenveLor
Imports VTTradePlanEngine110
Imports VelnoMex
Imports VTPatternEngine110
Imports dao
Imports VTProcess110

Partial Friend Module modDBUpdates
	
	''' <summary>
	''' Identity fields come from the row's columns, not the blob; the stream supplies everything
	''' else in a fixed order that must match the 2010 PR3L writer.
	''' </summary>
	Friend Sub TradePlanFromBinary2010PR3L(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader, ByRef oTradePlan As ITradePlan)
		Dim nIndex1 As Integer
		Dim oTradeStep As ITradeStep
		
		oTradePlan.AccountName = sAccountName
		oTradePlan.Symbol = sSymbol
		oTradePlan.Country = sCountry
		oTradePlan.Exchange = sExchange
		oTradePlan.SymbolType = nSymbolType
		oTradePlan.Periodicity = nPeriodicity
		oTradePlan.Compression = nCompression
		oTradePlan.TemplateTarget = oReader.ReadInt16
		oTradePlan.OptionsClass = oReader.ReadInt16
		oTradePlan.TradePlanBase = oReader.ReadString
		' One Boolean sits here in this layout and is discarded; the 2011 PR3L layout has two
		' Booleans in this position (LongSide and CloseAllOnComplete).
		Call oReader.ReadBoolean
		oTradePlan.Started = oReader.ReadBoolean
		oTradePlan.Completed = oReader.ReadBoolean
		oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
		oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
		oTradePlan.CurrentStep = oReader.ReadInt32
		oTradePlan.PreviousStep = oReader.ReadInt32
		oTradePlan.InitialQuantity = oReader.ReadSingle
		
		' VB evaluates the upper bound once, so the step count is read once before the loop; a
		' stored count of 0 gives 0 To -1 and no iterations.
		For nIndex1 = 0 To oReader.ReadInt32 - 1
			oTradeStep = New CTradeStep
			Call TradeStepFromBinary2010PR3L(oReader, oOTUtility, oTradeStep)
			Call oTradePlan.AddTradeStep(oTradeStep)
			
			' LongSide is derived from the first order of the first condition of the first step:
			' True for a Buy action, False for any other, and left untouched when that step has no
			' conditions or that condition has no orders.
			If nIndex1 = 0 Then
				If oTradeStep.Conditions.Count > 0 Then
					If oTradeStep.Conditions(0).Orders.Count > 0 Then
						oTradePlan.LongSide = (oTradeStep.Conditions(0).Orders(0).OrderAction = IOrder.enuOrderAction.enuBuy)
					End If
				End If
			End If
		Next 
	End Sub
	
	''' <summary>
	''' The plan is serialized into a memory stream and copied into oField only when bAppendData is
	''' True; otherwise the bytes are built and thrown away.
	''' </summary>
	Friend Sub TradePlanToBinary2010PR3L(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
		Dim oStream As MemoryStream
		Dim oWriter As BinaryWriter
		
		oStream = New MemoryStream
		oWriter = New BinaryWriter(oStream)
		Call TradePlanToBinary2010PR3L(oTradePlan, oWriter)
		
		If bAppendData = True Then Call CDBUtils.AppendBinaryData(oStream, oField)
		' Closing the writer also closes the MemoryStream, so the append has to happen before this
		' line.
		Call oWriter.Close()
	End Sub
	
	''' <summary>
	''' Reads the step header, then an Int32 condition count followed by that many conditions,
	''' adding them in stored order.
	''' </summary>
	Private Sub TradeStepFromBinary2010PR3L(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
		Dim nIndex1 As Integer
		Dim oTradeCondition As ITradeCondition
		
		oTradeStep.Started = oReader.ReadBoolean
		oTradeStep.Completed = oReader.ReadBoolean
		oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
		oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)
		
		For nIndex1 = 0 To oReader.ReadInt32 - 1
			oTradeCondition = New CTradeCondition
			Call TradeConditionFromBinary2010PR3L(oReader, oOTUtility, oTradeCondition)
			
			Call oTradeStep.Conditions.Add(oTradeCondition)
		Next 
	End Sub
	
	''' <summary>
	''' Writes the step header, then only the conditions whose ConditionType is non-zero, so type 0
	''' conditions are dropped on save.
	''' </summary>
	Private Sub TradeStepToBinary2010PR3L(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
		Dim oTradeCondition As ITradeCondition
		
		Call oWriter.Write(oTradeStep.Started)
		Call oWriter.Write(oTradeStep.Completed)
		Call oWriter.Write(oTradeStep.StartDate.ToOADate)
		Call oWriter.Write(oTradeStep.CompletedDate.ToOADate)
		' A separate counting pass makes the count prefix equal to the number of conditions
		' actually written; for types 2, 0, 1 it writes 2, then the type 2 and type 1 conditions.
		Dim nCount As Integer = 0
		For Each oTradeCondition In oTradeStep.Conditions
			If (oTradeCondition.ConditionType <> 0&) Then nCount += 1
		Next
		Call oWriter.Write(nCount)
		
		For	Each oTradeCondition In oTradeStep.Conditions
			If (oTradeCondition.ConditionType <> 0&) Then Call TradeConditionToBinary2010PR3L(oTradeCondition, oWriter)
		Next 
	End Sub
	
	''' <summary>
	''' Decodes one condition: type and virtual type, then orders for types 2 and 3, stop data for
	''' types 1 and 3 when VirtualType is 0, then trailing fields common to all types.
	''' </summary>
	Private Sub TradeConditionFromBinary2010PR3L(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)
           ' Stops known to the utility, keyed by the stored stop name; the value under a key is
           ' what CreateStop is given.
           Dim oStops As SortedList = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)
		Dim sStopName As String
		Dim sParamName As String
		Dim nArrayLen As Integer
		Dim nOrgParams As Integer
		Dim nIndex1 As Integer
		Dim nIndex2 As Integer
		Dim oTradePlanOrder As ITradePlanOrder
		Dim fValue As Single
		
		oTradeCondition.ConditionType = oReader.ReadInt16
		oTradeCondition.VirtualType = oReader.ReadInt16
		' A 32-bit field stored here is read and discarded.
		Call oReader.ReadInt32
		
		If (oTradeCondition.ConditionType = 2S) Or (oTradeCondition.ConditionType = 3S) Then
			nOrgParams = oReader.ReadInt32
			
			For nIndex1 = 0 To nOrgParams - 1
				oTradePlanOrder = New CTradePlanOrder
				Call OrderDetailsFromBinary2010PR3L(oReader, oTradePlanOrder)
				
				Call oTradeCondition.Orders.Add(oTradePlanOrder)
			Next 
		End If
		
		If (oTradeCondition.ConditionType = 1S) Or (oTradeCondition.ConditionType = 3S) Then
			If (oTradeCondition.VirtualType = 0S) Then
				' The stop name is stored as a one-byte character count followed by that many
				' characters, so names are limited to 255 characters.
				nArrayLen = oReader.ReadByte
				sStopName = New String(oReader.ReadChars(nArrayLen))
				nOrgParams = oReader.ReadInt32
				
				If oStops.ContainsKey(sStopName) Then
					oTradeCondition.Stop = oOTUtility.CreateStop(CStr(oStops(sStopName)))
				End If
				
				' Parameters are applied only when a stop was created and reports Compiled; an
				' unknown name leaves Stop as Nothing and falls to the Else branch.
				If Not oTradeCondition.Stop Is Nothing AndAlso oTradeCondition.Stop.Compiled = True Then
					For nIndex1 = 0 To nOrgParams - 1
						nArrayLen = oReader.ReadByte
						sParamName = New String(oReader.ReadChars(nArrayLen))
						fValue = oReader.ReadSingle
						
						' Values are applied by position, and only when the stored name matches
						' the stop's parameter name at the same index, ignoring case; a mismatched
						' value is read and dropped.
						If StrComp(sParamName, oTradeCondition.Stop.ParameterName(nIndex1), CompareMethod.Text) = 0 Then
							oTradeCondition.Stop.ParameterValue(nIndex1) = fValue
						End If
					Next 
					
					oTradeCondition.Stop.EntryCalcOption = oReader.ReadInt32
					oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
					oTradeCondition.Stop.Unit = oReader.ReadInt16
				Else
					' The condition is downgraded so it no longer claims a stop: type 3 keeps its
					' orders as type 2, and type 1 becomes 0, which the step writer then omits on
					' the next save.
					oTradeCondition.Stop = Nothing
					
					If oTradeCondition.ConditionType = 3S Then
						oTradeCondition.ConditionType = 2S
					Else
						oTradeCondition.ConditionType = 0S
					End If
					
					' Parameter and option bytes are still consumed even though they are not used,
					' so the reader stays aligned for the trailing fields.
					For nIndex2 = 0 To nOrgParams - 1
						nArrayLen = oReader.ReadByte
						Call oReader.ReadChars(nArrayLen)
						Call oReader.ReadSingle
					Next 
					
					Call oReader.ReadInt32
					Call oReader.ReadBoolean
					Call oReader.ReadInt16
				End If
			End If
		End If
		
		' These fields are present for every condition type, after any order or stop data.
		oTradeCondition.ModifiedEntry = oReader.ReadDouble
		oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
		oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
		oTradeCondition.ConditionMet = oReader.ReadBoolean
		oTradeCondition.Satisfied = oReader.ReadBoolean
		oTradeCondition.NextStep = oReader.ReadInt32
		oTradeCondition.VBARule = oReader.ReadString
		oTradeCondition.StopAlwaysActive = oReader.ReadBoolean
		oTradeCondition.SimBasedTesting = oReader.ReadBoolean
	End Sub
	
	''' <summary>
	''' Reads one order's fixed field sequence; the option block appears only for order classes 1
	''' and 2, and the option contract only inside that block.
	''' </summary>
	Public Sub OrderDetailsFromBinary2010PR3L(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
		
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
		oTradePlanOrder.QuantityPercent = oBin.ReadSingle
		oTradePlanOrder.LimitOffset = oBin.ReadDouble
		oTradePlanOrder.StopOffset = oBin.ReadDouble
		oTradePlanOrder.TriggerTime = Date.FromOADate(oBin.ReadDouble)
		oTradePlanOrder.SubmittedStopPrice = oBin.ReadDouble
		oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
		oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
		oTradePlanOrder.LimitOffsetDirection = oBin.ReadInt16
		oTradePlanOrder.LimitOffsetUnit = oBin.ReadInt16
		oTradePlanOrder.TriggerAtTime = oBin.ReadBoolean
		oTradePlanOrder.AllorNone = oBin.ReadBoolean
		oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
		oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
		oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
		oTradePlanOrder.ExecutedPrice = oBin.ReadDouble
		
		' Order classes 1 and 2 carry five extra option settings; other classes have no bytes
		' here.
		If (oTradePlanOrder.OrderClass = 1S) OrElse (oTradePlanOrder.OrderClass = 2S) Then
			oTradePlanOrder.OptionRoll = oBin.ReadInt32
			oTradePlanOrder.OptionExpiration = oBin.ReadInt32
			oTradePlanOrder.OptionITM = oBin.ReadBoolean
			oTradePlanOrder.OptionOffset = oBin.ReadInt16
			oTradePlanOrder.OptionOffsetAmount = oBin.ReadSingle
			
			' A serialized option contract follows only when the order was submitted, and
			' COption.FromBinary reads it from the same stream.
			If oTradePlanOrder.OrderSubmitted = True Then
				oTradePlanOrder.OptionContract = New COption
				oTradePlanOrder.OptionContract.FromBinary(oBin)
			End If
		End If
		
		' One stored route name, compared ignoring case, is replaced with "Default" after the
		' whole order has been read.
		If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then 
			oTradePlanOrder.OrderRoute = "Default"
		End If
	End Sub
	
	''' <summary>
	''' Each version step sets sVersion through ByRef so the caller sees the new number, and writes
	''' it to [Version] last, after its data changes.
	''' </summary>
	Private Sub UpdateTo2010PR3M(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim sSQL As String
		
		sVersion = "2010 PR3M"
		' Keeps only the three listed [Ini] sections and deletes every other row.
		sSQL = "Delete From [Ini] Where [Section] <> 'Brokerage Settings' And [Section] <> 'TradePlans' And [Section] <> 'Default'"
		Call oDatabase.Execute(sSQL)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		' Clears the major progress text once the step ends.
		goProcess.ProcessMajor = ""
	End Sub
	
	Private Sub UpdateTo2010PR3N(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim sSQL As String
		
		sVersion = "2010 PR3N"
		sSQL = "Delete From [Ini] Where [Section] <> 'Brokerage Settings' And [Section] <> 'TradePlans' And [Section] <> 'Default'"
		Call oDatabase.Execute(sSQL)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub
	
	Private Sub UpdateTo2010PR3O(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim sSQL As String
		
		sVersion = "2010 PR3O"
		sSQL = "Delete From [Ini] Where [Section] <> 'Brokerage Settings' And [Section] <> 'TradePlans' And [Section] <> 'Default'"
		Call oDatabase.Execute(sSQL)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub
	
	Private Sub UpdateTo2010PR3P(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim sSQL As String
		
		sVersion = "2010 PR3P"
		sSQL = "Delete From [Ini] Where [Section] <> 'Brokerage Settings' And [Section] <> 'TradePlans' And [Section] <> 'Default'"
		Call oDatabase.Execute(sSQL)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub
	
	Private Sub UpdateTo2010PR3Q(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim sSQL As String
		
		sVersion = "2010 PR3Q"
		sSQL = "Delete From [Ini] Where [Section] <> 'Brokerage Settings' And [Section] <> 'TradePlans' And [Section] <> 'Default'"
		Call oDatabase.Execute(sSQL)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub
	
	''' <summary>
	''' Performs the same [Ini] cleanup and version stamp as the preceding steps, with its own
	''' version number.
	''' </summary>
	Private Sub UpdateTo2010PR3X(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim sSQL As String
		
		sVersion = "2010 PR3X"
		sSQL = "Delete From [Ini] Where [Section] <> 'Brokerage Settings' And [Section] <> 'TradePlans' And [Section] <> 'Default'"
		Call oDatabase.Execute(sSQL)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub
	
	''' <summary>
	''' Moves positive TradePlanID values out of [TradePlans] into a freshly created ID table keyed
	''' by brokerage, account and symbol fields, then drops the column.
	''' </summary>
	Private Sub UpdateTo2010PR3Y(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim oRst As Recordset
		Dim sSQL As String
		
		sVersion = "2010 PR3Y"
		' Refreshes the table list so the existence check sees the current schema; any existing
		' table is dropped and rebuilt empty.
		Call oDatabase.TableDefs.Refresh
		
		If modDBUtils.DAOTableExists(oDatabase, "EliteIDs") = True Then
			sSQL = "DROP TABLE [EliteIDs]"
			Call oDatabase.Execute(sSQL)
		End If
		
		' The primary key spans six columns, so two [TradePlans] rows with the same values in
		' those columns would make the second insert fail.
		sSQL = "CREATE TABLE [EliteIDs] " & "([Brokerage]     TEXT(50) NOT NULL, " & " [AccountName]   TEXT(50) NOT NULL, " & " [Symbol]        TEXT(50) NOT NULL, " & " [Country]       TEXT(50) NOT NULL, " & " [Exchange]      TEXT(50) NOT NULL, " & " [SymbolType]    INT NOT NULL, " & " [ID]            LONG NOT NULL, " & "Primary Key ([Brokerage], [AccountName], " & "             [Symbol], [Country], [Exchange], " & "             [SymbolType]))"
		Call oDatabase.Execute(sSQL)
		Call oDatabase.TableDefs.Refresh
		
		' Rows with TradePlanID of 0 or less are not copied.
		sSQL = "Select [Brokerage], [AccountName], [Symbol], [Country], [Exchange], [SymbolType], [TradePlanID] From [TradePlans] Where [TradePlanID] > 0"
		
		With oDatabase
			oRst = .OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)
		End With
		
		Do While oRst.EOF = False
			' Text values have single quotes doubled to fit inside the quoted literals, so AB'C
			' becomes 'AB''C'.
			sSQL = String.Format("Insert Into [EliteIDs] Values('{0}','{1}','{2}','{3}','{4}',{5},{6})", Replace(CStr(oRst.Fields("Brokerage").Value), "'", "''"), Replace(CStr(oRst.Fields("AccountName").Value), "'", "''"), Replace(CStr(oRst.Fields("Symbol").Value), "'", "''"), Replace(CStr(oRst.Fields("Country").Value), "'", "''"), Replace(CStr(oRst.Fields("Exchange").Value), "'", "''"), CInt(oRst.Fields("SymbolType").Value), CInt(oRst.Fields("TradePlanID").Value))
			Call oDatabase.Execute(sSQL)
			Call oRst.MoveNext
		Loop 
		
		Call oRst.Close
		' The column is dropped only after the recordset is closed and every ID has been copied;
		' reversing the order would lose the IDs.
		sSQL = "Alter Table [TradePlans] Drop [TradePlanID]"
		Call oDatabase.Execute(sSQL)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
	End Sub
	
	''' <summary>
	''' Drops the ID table created by the 2010 PR3Y step, if it exists, and stamps the version.
	''' </summary>
	Private Sub UpdateTo2010PR5F(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim sSQL As String
		
		sVersion = "2010 PR5F"
		Call oDatabase.TableDefs.Refresh
		
		If modDBUtils.DAOTableExists(oDatabase, "EliteIDs") = True Then
			sSQL = "DROP TABLE [EliteIDs]"
			Call oDatabase.Execute(sSQL)
		End If
		
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
	End Sub
	
	''' <summary>
	''' Adds a TPExchange text column to [TradePlans] and fills it from [Exchange] for existing
	''' rows.
	''' </summary>
	Private Sub UpdateTo2011R1(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim oField As Field
		Dim oTblDef As TableDef
		Dim sSQL As String
		
		goProcess.ProcessMajor = TL("Updating Trade Plans Structure.")
		
		sVersion = "2011 R1"
		Call oDatabase.TableDefs.Refresh
		
		oTblDef = oDatabase.TableDefs("TradePlans")
		Call CreateDBField(oTblDef, "TPExchange", DataTypeEnum.dbText, True, "")
		oField = oTblDef.Fields("TPExchange")
		Call SetDBFieldDescription(oField, "The session the trade plan was created on.")
		' Without this copy, existing plans would have no value in the new column.
		sSQL = "Update [TradePlans] Set [TPExchange] = [Exchange]"
		Call oDatabase.Execute(sSQL)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub
	
	''' <summary>
	''' Replaces each broker's UserID and Password with the Base64 text of EncryptTripleDES's
	''' result, row by row through an updatable dynaset.
	''' </summary>
	Private Sub UpdateTo2011PR2K(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim oRst As Recordset
		Dim sSQL As String
		
		goProcess.ProcessMajor = TL("Updating Broker Data Structure.")
		
		sVersion = "2011 PR2K"
		
		Call oDatabase.TableDefs.Refresh
		
		sSQL = "Select [UserID], [Password] From Brokers"
		oRst = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset, RecordsetOptionEnum.dbFailOnError)
		
		While oRst.EOF = False
			Call oRst.Edit
			' Values are encrypted in place, so running this step twice would encrypt
			' already-encrypted text; the version stamp written afterward records that it has run.
			oRst.Fields("UserID").Value = System.Convert.ToBase64String(EncryptTripleDES(CStr(oRst.Fields("UserID").Value)))
			oRst.Fields("Password").Value = System.Convert.ToBase64String(EncryptTripleDES(CStr(oRst.Fields("Password").Value)))
			' Update must follow Edit for each row, before MoveNext, or the change is not saved.
			Call oRst.Update(1, False)
			Call oRst.MoveNext
		End While
		
		Call oRst.Close
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub
	
	Private Sub UpdateTo2011PR3A(ByVal oDatabase As Database, ByRef sVersion As String)
		Dim sSQL As String
		
		goProcess.ProcessMajor = TL("Updating Broker Data Structure.")
		
		sVersion = "2011 PR3A"
		
		' Deletes every [Brokers] row for one named broker.
		sSQL = "Delete From [Brokers] Where [Broker] = 'GXTrader'"
		
		Call oDatabase.Execute(sSQL)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub
	
	''' <summary>
	''' Rewrites all stored plans in the 2011 PR3L layout before stamping the version, so a failure
	''' during the rewrite leaves the old number in place.
	''' </summary>
	Private Sub UpdateTo2011PR3L(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)
		Dim sSQL As String
		
		sVersion = "2011 PR3L"
		Call UpdateActivePlans2011PR3L(oDatabase, oOTUtility)
		sSQL = "Update [Version] Set [Number] = '" & modDBUtils.SQLFixup(sVersion) & "'"
		Call oDatabase.Execute(sSQL)
		goProcess.ProcessMajor = ""
	End Sub
	
	''' <summary>
	''' Opens a dynaset rather than a forward-only recordset because each row is edited and updated
	''' in place.
	''' </summary>
	Private Sub UpdateActivePlans2011PR3L(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility)
		Dim nPeriodicity As enuPeriodicity
		Dim oBin As BinaryReader
		Dim oRst As Recordset
		Dim nSymbolType As enuSymbolType
		Dim sAccountName As String
		Dim sSQL As String
		Dim sSymbol As String
		Dim sCountry As String
		Dim sExchange As String
		Dim nCompression As Short
		
		sSQL = "Select * From [TradePlans]"
		
		With oDatabase
			oRst = .OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
		End With
		
		Do While oRst.EOF = False
			sAccountName = CStr(oRst.Fields("AccountName").Value)
			sSymbol = CStr(oRst.Fields("Symbol").Value)
			sCountry = CStr(oRst.Fields("Country").Value)
			sExchange = CStr(oRst.Fields("Exchange").Value)
			nSymbolType = CInt(oRst.Fields("SymbolType").Value)
			nPeriodicity = CInt(oRst.Fields("Periodicity").Value)
			nCompression = CShort(oRst.Fields("Compression").Value)
			' A Nothing result means the row has no readable blob, and the row is skipped
			' unchanged.
			oBin = CDBUtils.ReadBinaryData(oRst.Fields("TradePlanData"))
			
			If Not oBin Is Nothing Then
				Dim oTradePlan As ITradePlan = New CTradePlan()
				
				Call TradePlanFromBinary2011PR3L(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oBin, oTradePlan)
				' The reader is closed before Edit, so the old blob is fully decoded before the
				' field is rewritten.
				Call oBin.Close
				
				Call oRst.Edit
				' Passing True makes the writer copy the new bytes into TradePlanData within the
				' open Edit.
				Call TradePlanToBinary2011PR3L(oTradePlan, True, oRst.Fields("TradePlanData"))
				Call oRst.Update(1, False)
			End If
			
			Call oRst.MoveNext
		Loop 
		
		Call oRst.Close
	End Sub
	
	''' <summary>
	''' Same as the 2010 PR3L reader except that LongSide and CloseAllOnComplete are read from the
	''' stream where the older layout had one discarded Boolean.
	''' </summary>
	Friend Sub TradePlanFromBinary2011PR3L(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader, ByRef oTradePlan As ITradePlan)
		Dim nIndex1 As Integer
		Dim oTradeStep As ITradeStep
		
		oTradePlan.AccountName = sAccountName
		oTradePlan.Symbol = sSymbol
		oTradePlan.Country = sCountry
		oTradePlan.Exchange = sExchange
		oTradePlan.SymbolType = nSymbolType
		oTradePlan.Periodicity = nPeriodicity
		oTradePlan.Compression = nCompression
		oTradePlan.TemplateTarget = oReader.ReadInt16
		oTradePlan.OptionsClass = oReader.ReadInt16
		oTradePlan.TradePlanBase = oReader.ReadString
		' The stored LongSide may be overwritten below by the action of the first order of the
		' first step.
		oTradePlan.LongSide = oReader.ReadBoolean
		oTradePlan.CloseAllOnComplete = oReader.ReadBoolean
		oTradePlan.Started = oReader.ReadBoolean
		oTradePlan.Completed = oReader.ReadBoolean
		oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
		oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
		oTradePlan.CurrentStep = oReader.ReadInt32
		oTradePlan.PreviousStep = oReader.ReadInt32
		oTradePlan.InitialQuantity = oReader.ReadSingle
		
		For nIndex1 = 0 To oReader.ReadInt32 - 1
			oTradeStep = New CTradeStep
			Call TradeStepFromBinary2011PR3L(oReader, oOTUtility, oTradeStep)
			Call oTradePlan.AddTradeStep(oTradeStep)
			
			' Buy gives True and any other action gives False; the stored value stays when the
			' first step has no conditions or no orders.
			If nIndex1 = 0 Then
				If oTradeStep.Conditions.Count > 0 Then
					If oTradeStep.Conditions(0).Orders.Count > 0 Then
						oTradePlan.LongSide = (oTradeStep.Conditions(0).Orders(0).OrderAction = IOrder.enuOrderAction.enuBuy)
					End If
				End If
			End If
		Next 
	End Sub
	
	''' <summary>
	''' As in the 2010 PR3L writer, bytes reach oField only when bAppendData is True, and the append
	''' precedes Close because Close also closes the stream.
	''' </summary>
	Friend Sub TradePlanToBinary2011PR3L(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As Field)
		Dim oBinary As MemoryStream
		Dim oWriter As BinaryWriter
		
		oBinary = New MemoryStream
		oWriter = New BinaryWriter(oBinary)
		Call TradePlanToBinary2011PR3L(oTradePlan, oWriter)
		
		If bAppendData = True Then Call CDBUtils.AppendBinaryData(oBinary, oField)
		Call oWriter.Close()
	End Sub
	
	''' <summary>
	''' Reads the step header, then an Int32 count and that many conditions through the 2011 PR3L
	''' condition reader.
	''' </summary>
	Private Sub TradeStepFromBinary2011PR3L(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
		Dim nIndex1 As Integer
		Dim oTradeCondition As ITradeCondition
		
		oTradeStep.Started = oReader.ReadBoolean
		oTradeStep.Completed = oReader.ReadBoolean
		oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
		oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)
		
		' The count is read once before looping; 0 yields no conditions.
		For nIndex1 = 0 To oReader.ReadInt32 - 1
			oTradeCondition = New CTradeCondition
			Call TradeConditionFromBinary2011PR3L(oReader, oOTUtility, oTradeCondition)
			
			Call oTradeStep.Conditions.Add(oTradeCondition)
		Next 
	End Sub
End Module

' Migrates a DAO database of trade plans through two format updates, each started by an UpdateTo…
' routine that rewrites the TradePlans rows and then stamps the Version table. The PR2C update
' adds StartDate and Active columns, re-serializes each plan's TradePlanData blob, and only then
' adds a composite primary key that includes StartDate. The PR3A update changes no schema and
' re-serializes the blobs again. Each blob is read by a From… chain (plan, steps, conditions,
' order details) that must consume fields in exactly the stored order, and written back by a To…
' chain. A condition whose stop cannot be rebuilt is downgraded on read, then dropped or kept as
' an order-only condition on write.
Option Strict Off
Option Explicit On

Imports System.IO
Imports dao

Imports ZenveLor
Imports enuConditionType = ZenveLor.ITradeCondition.enuConditionType
Imports enuVirtualType = ZenveLor.ITradeCondition.enuVirtualType


Partial Module modDBUpdates

	''' <summary>
	''' Reads one order's fields, in their stored order, into the given order object; its body
	''' matches OrderDetailsFromBinary2007PR2C below.
	''' </summary>
	Private Sub OrderDetailsFromBinary5K(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
Dim dSingle As Double

        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean
        oTradePlanOrder.OrderRoute = SyvaNo.CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = SyvaNo.CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = SyvaNo.CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderEvent = oBin.ReadInt16
        oTradePlanOrder.OrderAction = oBin.ReadInt16
        oTradePlanOrder.OrderType = oBin.ReadInt16
        oTradePlanOrder.OrderTIF = oBin.ReadInt16
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        ' The reads into dSingle discard fields that stay in the stream but are not carried onto
        ' the order. Each must still be consumed at its exact width (one Int32, then Doubles), or
        ' every later field would be read from the wrong offset.
        dSingle = oBin.ReadInt32()
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        dSingle = oBin.ReadDouble
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        dSingle = oBin.ReadDouble
        dSingle = oBin.ReadDouble
        dSingle = oBin.ReadDouble
        oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
        oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        ' Orders routed to "Dalriza", in any letter case, are moved to the "Default" route.
        If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", vbTextCompare) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

	End Sub

    ''' <summary>
    ''' Runs the PR2C migration on the open database and returns the new version text to the caller
    ''' through sVersion.
    ''' </summary>
    Private Sub UpdateTo2007PR2C(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)
        Dim oTableDef As TableDef
        Dim oIndex As Index
        Dim sSQL As String

        sVersion = "2007 PR2C"

        ' Every index on TradePlans is dropped first, so the composite primary key added at the
        ' end is created on a table with no earlier indexes.
        oTableDef = oDatabase.TableDefs("TradePlans")
        For Each oIndex In oTableDef.Indexes
            sSQL = "Drop Index [" & oIndex.Name & "] On [TradePlans]"
            oDatabase.Execute(sSQL)
        Next oIndex

        ' The new columns must exist before the rows are rewritten, because
        ' UpdateActivePlans2007PR2C writes values into StartDate and Active.
        sSQL = "Alter Table [TradePlans]" & _
               " Add [StartDate] DATE NOT NULL, " & _
               "    [Active] BIT NOT NULL"
        oDatabase.Execute(sSQL)

        UpdateActivePlans2007PR2C(oDatabase, oOTUtility)

        ' The key is added only after the rows have been rewritten with a StartDate, since
        ' StartDate is one of the key columns. Rows that share all the other key columns are told
        ' apart only by StartDate.
        sSQL = "Alter Table [TradePlans]" & _
               " Add Primary Key ([Brokerage], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression], [AccountName], [StartDate]) PrimaryKey"
        oDatabase.Execute(sSQL)

        ' The version text goes through SQLFixup before it is placed between the quotes of the
        ' literal. The statement has no Where clause, so every row of Version receives the new
        ' number.
        sSQL = "Update [Version] Set [Number] = '" & VelnoMex.modDBUtils.SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        ZenveLor.modMain.goProcess.ProcessMajor = ""

    End Sub

	''' <summary>
	''' Walks the TradePlans rows in an updatable dynaset and decodes each blob in the older layout.
	''' It then writes the blob back in the layout that TradePlanFromBinary2007PR3A reads, together
	''' with the new StartDate and Active values.
	''' </summary>
	Private Sub UpdateActivePlans2007PR2C(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility)
        Dim oSymbols As SortedList = New SortedList
        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim oReader As BinaryReader
        Dim oRS_TP As Recordset
        Dim oTradePlan As ITradePlan
        Dim sAccountName As String
        Dim sCountry As String
        Dim sSQL As String
        Dim sExchange As String
        Dim sSymbol As String

		sSQL = "Select * From [TradePlans]"
		oRS_TP = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

		Do While oRS_TP.EOF = False

            ' The key columns come from the row and are handed to the decoder, because the blob
            ' itself does not hold them.
            sAccountName = oRS_TP.Fields("AccountName").Value
            sSymbol = oRS_TP.Fields("Symbol").Value
            sCountry = oRS_TP.Fields("Country").Value
            sExchange = oRS_TP.Fields("Exchange").Value
            nSymbolType = CInt(oRS_TP.Fields("SymbolType").Value)
            nPeriodicity = CInt(oRS_TP.Fields("Periodicity").Value)
            nCompression = CShort(oRS_TP.Fields("Compression").Value)

            oReader = VelnoMex.CDBUtils.ReadBinaryData(oRS_TP.Fields("TradePlanData"))

            ' When ReadBinaryData returns Nothing, the row is not edited at all and the loop moves
            ' straight to the next row.
            If oReader IsNot Nothing Then

                oTradePlan = New VTTradePlanEngine110.CTradePlan()

                TradePlanFromBinary2007PR2C(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)
                oReader.Close()

                ' Edit opens the row change that Update commits. The blob and both new columns are
                ' all written between these two calls, so one Update saves all three.
                oRS_TP.Edit()

                TradePlanToBinary2007PR2C(oTradePlan, oRS_TP.Fields("TradePlanData"))

                ' StartDate takes the current moment, formatted by DateFormatToUS, at the time
                ' each row is rewritten. Every plan rewritten here is marked Active.
                oRS_TP.Fields("StartDate").Value = VelnoMex.modDBUtils.DateFormatToUS(Now)
                oRS_TP.Fields("Active").Value = True

                oRS_TP.Update(UpdateCriteriaEnum.dbUpdateRegular, False)
            End If

            oRS_TP.MoveNext()

        Loop

        oRS_TP.Close()

    End Sub

	''' <summary>
	''' Builds a plan from the row's key values and the old blob layout. That layout holds the base
	''' text, Started, CurrentStep, PreviousStep, InitialQuantity, and then a step count followed by
	''' that many step records.
	''' </summary>
	Private Sub TradePlanFromBinary2007PR2C(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader, ByRef oTradePlan As ITradePlan)
		Dim nStep As Integer
		Dim nSteps As Integer
		Dim oStep As ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

		' ReadString expects the length-prefixed format that BinaryWriter.Write(String) produces.
		oTradePlan.TradePlanBase = oReader.ReadString
		oTradePlan.Started = oReader.ReadBoolean
		oTradePlan.CurrentStep = oReader.ReadInt32
		oTradePlan.PreviousStep = oReader.ReadInt32
		oTradePlan.InitialQuantity = oReader.ReadSingle

		' A stored count of zero or less makes the loop run no times, which leaves the plan with
		' no steps.
		nSteps = oReader.ReadInt32
		For nStep = 0 To nSteps - 1
            oStep = New VTTradePlanEngine110.CTradeStep()
            TradeStepFromBinary2007PR2C(oReader, oOTUtility, oStep)
			oTradePlan.AddTradeStep(oStep)
		Next nStep

	End Sub

	''' <summary>
	''' Writes the plan in the newer layout. TradePlanFromBinary2007PR3A discards the first Boolean,
	''' so the saved Started value is the one thrown away. The constant True then becomes Started,
	''' False becomes Completed, the first step's StartDate becomes the plan's StartDate, and the
	''' fixed date becomes CompletedDate.
	''' </summary>
	Private Sub TradePlanToBinary2007PR2C(ByRef oTradePlan As ITradePlan, ByVal oField As DAO.Field)
		Dim oStep As ITradeStep
		Dim oMemory As New MemoryStream
        Dim oWriter As BinaryWriter

        oWriter = New BinaryWriter(oMemory)
oWriter.Write(oTradePlan.TradePlanBase)
oWriter.Write(oTradePlan.Started)
oWriter.Write(True)
oWriter.Write(False)
' Steps(0) requires the plan to hold at least one step, because the plan's start date is taken
' from its first step.
oWriter.Write(oTradePlan.Steps(0).StartDate.ToOADate)
oWriter.Write((New Date(1970, 1, 1)).ToOADate)
oWriter.Write(oTradePlan.CurrentStep)
oWriter.Write(oTradePlan.PreviousStep)
oWriter.Write(oTradePlan.InitialQuantity)
oWriter.Write(oTradePlan.Steps.Count)
For Each oStep In oTradePlan.Steps
TradeStepToBinary2007PR2C(oStep, oWriter)
Next

	' The stream is appended to the field before oWriter.Close, because closing the writer also
	' closes the MemoryStream it wraps.
	VelnoMex.CDBUtils.AppendBinaryData(oMemory, oField)
            oWriter.Close()

	End Sub

	''' <summary>
	''' Reads one step. The leading Single and Boolean are consumed and thrown away, and the status
	''' flags, both dates and the step's conditions follow.
	''' </summary>
	Private Sub TradeStepFromBinary2007PR2C(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
		Dim nCondition As Integer
		Dim nConditions As Integer
		Dim oCondition As ITradeCondition

		oReader.ReadSingle()
		oReader.ReadBoolean()
		oTradeStep.Started = oReader.ReadBoolean
		oTradeStep.Completed = oReader.ReadBoolean
		oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
		oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

		' Each condition read advances the shared reader, so the stored count must equal the
		' number of condition records that follow.
		nConditions = oReader.ReadInt32
		For nCondition = 0 To nConditions - 1
            oCondition = New VTTradePlanEngine110.CTradeCondition()
            TradeConditionFromBinary2007PR2C(oReader, oOTUtility, oCondition)
			oTradeStep.Conditions.Add(oCondition)
		Next nCondition

	End Sub

	''' <summary>
	''' Writes one step in the layout the step readers expect, putting a zero Single and False in
	''' the two leading positions that those readers discard.
	''' </summary>
	Private Sub TradeStepToBinary2007PR2C(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
		Dim oCondition As ITradeCondition

		oWriter.Write(CSng(0))
		oWriter.Write(False) 'DisplayAllBars
		oWriter.Write(oTradeStep.Started)
		oWriter.Write(oTradeStep.Completed)
		oWriter.Write(oTradeStep.StartDate.ToOADate)
		oWriter.Write(oTradeStep.CompletedDate.ToOADate)
		' Conditions marked enuUndefined are left out, so they are counted first to make the
		' written count match the records that follow. For example, three conditions with one
		' undefined produce a count of 2 followed by two records.
		Dim nCount As Integer
		For Each oCondition In oTradeStep.Conditions
			If oCondition.ConditionType <> enuConditionType.enuUndefined Then nCount += 1
		Next
		oWriter.Write(nCount)
		For Each oCondition In oTradeStep.Conditions
			If oCondition.ConditionType <> enuConditionType.enuUndefined Then TradeConditionToBinary2007PR2C(oCondition, oWriter)
		Next

	End Sub

	''' <summary>
	''' Reads one condition: its type and virtual type, then an order record for enuOrder or
	''' enuBoth, then a stop record for enuBoth or enuVirtual when the virtual type is enuStop. A
	''' trailer that every condition carries comes last.
	''' </summary>
	Private Sub TradeConditionFromBinary2007PR2C(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)
Dim nLength As Integer
Dim nNumberOfStopParameters As Integer
Dim nNumberOfStopParameters2 As Integer
Dim sStopRuleName As String
Dim sStopParamName As String
' The stop collection is keyed by rule name and is looked up with the name read from the stream;
' it is fetched again on each call.
Dim oSDKCollection As SortedList = oOTUtility.GetSDKCollection(ZenveLor.IOTUtility.enuSDKCollectionType.enuStops)
Dim sngStopParamValue As Single

		oTradeCondition.ConditionType = oReader.ReadInt16
		oTradeCondition.VirtualType = oReader.ReadInt16


		' Orders(0) relies on the order just added being the first entry in the new condition's
		' order list.
		If oTradeCondition.ConditionType = enuConditionType.enuOrder Or oTradeCondition.ConditionType = enuConditionType.enuBoth Then
            oTradeCondition.Orders.Add(New VTTradePlanEngine110.CTradePlanOrder())
            OrderDetailsFromBinary2007PR2C(oReader, oTradeCondition.Orders(0))
		End If

		If oTradeCondition.ConditionType = enuConditionType.enuBoth Or oTradeCondition.ConditionType = enuConditionType.enuVirtual Then
			If oTradeCondition.VirtualType = enuVirtualType.enuStop Then

				' The rule name is stored as a one-byte character count followed by that many
				' characters, so a stored name holds at most 255 characters.
				nLength = oReader.ReadByte
				sStopRuleName = New String(oReader.ReadChars(nLength))
				nNumberOfStopParameters = oReader.ReadInt32


                ' When the name is not a key of the collection, no stop is created here, and the
                ' branch below decides how the record is read.
                If oSDKCollection.ContainsKey(sStopRuleName) Then oTradeCondition.Stop = oOTUtility.CreateStop(oSDKCollection(sStopRuleName))

                ' A stop is used only if it was created and reports Compiled. Any other case falls
                ' to the Else branch, which skips the record.
                If oTradeCondition.Stop IsNot Nothing AndAlso oTradeCondition.Stop.Compiled Then
                    For nNumberOfStopParameters2 = 0 To nNumberOfStopParameters - 1
                        nLength = oReader.ReadByte
                        sStopParamName = New String(oReader.ReadChars(nLength))
                        sngStopParamValue = oReader.ReadSingle
                        ' Parameters are matched by position, not by search. A stored value is
                        ' applied only if its name equals, ignoring case, the stop's parameter
                        ' name at the same index; otherwise the stored value is dropped and the
                        ' stop keeps its own.
                        If StrComp(sStopParamName, oTradeCondition.Stop.ParameterName(nNumberOfStopParameters2), vbTextCompare) = 0 Then oTradeCondition.Stop.ParameterValue(nNumberOfStopParameters2) = sngStopParamValue
                    Next
                    oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                    oTradeCondition.Stop.Unit = oReader.ReadInt16
                Else
                    'something went wrong creating the SAX.
                    oTradeCondition.Stop = Nothing
                    ' A pure virtual condition becomes enuUndefined, which the step writers drop,
                    ' while an enuBoth condition keeps its order as enuOrder. The stop record is
                    ' still consumed at the same widths as above. For example, an enuBoth
                    ' condition naming an unknown rule with 2 parameters reads its order, the
                    ' name, the count, two name/value pairs, a Boolean and an Int16, and is then
                    ' written back as order-only.
                    If oTradeCondition.ConditionType <> enuConditionType.enuBoth Then
                        oTradeCondition.ConditionType = enuConditionType.enuUndefined
                    Else
                        oTradeCondition.ConditionType = enuConditionType.enuOrder
                    End If

                    'read the stop rule information so the rest of the trade plan information isn't corrupted
                    For nNumberOfStopParameters2 = 0 To nNumberOfStopParameters - 1
                        nLength = oReader.ReadByte
                        sStopParamName = New String(oReader.ReadChars(nLength))
                        sngStopParamValue = oReader.ReadSingle
                    Next
                    oReader.ReadBoolean()
                    oReader.ReadInt16()
                End If
			End If
		End If
' The trailer is read for every condition, whatever its type, so each branch above must leave the
' reader positioned exactly at its start.
oTradeCondition.ModifiedEntry = oReader.ReadDouble
oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
oTradeCondition.ConditionMet = oReader.ReadBoolean
oTradeCondition.Satisfied = oReader.ReadBoolean
oTradeCondition.NextStep = oReader.ReadInt32
oTradeCondition.VBARule = oReader.ReadString

	End Sub

	''' <summary>
	''' Same body as OrderDetailsFromBinary5K above: the same fixed field order, the same fields
	''' discarded into dSingle, and the same route renaming.
	''' </summary>
	Private Sub OrderDetailsFromBinary2007PR2C(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
Dim dSingle As Double

        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean
        oTradePlanOrder.OrderRoute = SyvaNo.CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = SyvaNo.CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = SyvaNo.CBinaryUtils.StringFromBinary(oBin)
        oTradePlanOrder.OrderEvent = oBin.ReadInt16
        oTradePlanOrder.OrderAction = oBin.ReadInt16
        oTradePlanOrder.OrderType = oBin.ReadInt16
        oTradePlanOrder.OrderTIF = oBin.ReadInt16
        oTradePlanOrder.TimeLimit = oBin.ReadInt32
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        dSingle = oBin.ReadInt32()
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        dSingle = oBin.ReadDouble
        oTradePlanOrder.StopOffset = oBin.ReadDouble
        dSingle = oBin.ReadDouble
        dSingle = oBin.ReadDouble
        dSingle = oBin.ReadDouble
        oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
        oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        ' Orders routed to "Dalriza", in any letter case, are moved to the "Default" route.
        If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", vbTextCompare) = 0 Then
            oTradePlanOrder.OrderRoute = "Default"
        End If

	End Sub
	''' <summary>
	''' Runs the PR3A migration. Unlike PR2C it alters no table; it only rewrites each plan blob and
	''' then stamps the new version into every Version row.
	''' </summary>
	Private Sub UpdateTo2007PR3A(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)
		Dim sSQL As String
		

		sVersion = "2007 PR3A"
		
		UpdateActivePlans2007PR3A(oDatabase, oOTUtility)
		
		sSQL = "Update [Version] Set [Number] = '" & VelnoMex.modDBUtils.SQLFixup(sVersion) & "'"
            oDatabase.Execute(sSQL)

            goProcess.ProcessMajor = ""

	End Sub
	 ''' <summary>
	 ''' Follows the same row walk as UpdateActivePlans2007PR2C, but only TradePlanData is
	 ''' rewritten; no other column of the row is set.
	 ''' </summary>
	 Private Sub UpdateActivePlans2007PR3A(ByVal oDatabase As Database, ByVal oOTUtility As IOTUtility)
        Dim oSymbols As SortedList = New SortedList
        Dim nCompression As Short
        Dim nPeriodicity As enuPeriodicity
        Dim nSymbolType As enuSymbolType
        Dim oReader As BinaryReader
        Dim oRS_TP As Recordset
        Dim oTradePlan As ITradePlan
        Dim sAccountName As String
        Dim sCountry As String
        Dim sSQL As String
        Dim sExchange As String
        Dim sSymbol As String

		
		sSQL = "Select * From [TradePlans]"
		oRS_TP = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
		
		Do While oRS_TP.EOF = False
			
            sAccountName = oRS_TP.Fields("AccountName").Value
            sSymbol = oRS_TP.Fields("Symbol").Value
            sCountry = oRS_TP.Fields("Country").Value
            sExchange = oRS_TP.Fields("Exchange").Value
            nSymbolType = CInt(oRS_TP.Fields("SymbolType").Value)
            nPeriodicity = CInt(oRS_TP.Fields("Periodicity").Value)
            nCompression = CShort(oRS_TP.Fields("Compression").Value)

            oReader = VelnoMex.CDBUtils.ReadBinaryData(oRS_TP.Fields("TradePlanData"))

            If oReader IsNot Nothing Then

                oTradePlan = New VTTradePlanEngine110.CTradePlan()

                TradePlanFromBinary2007PR3A(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)
                
			' The reader is done once decoding returns. A row whose blob yields no reader is
			' skipped without Edit, as in PR2C.
			oReader.Close
			
            oRS_TP.Edit()
			
                TradePlanToBinary2007PR3A(oTradePlan, oRS_TP.Fields("TradePlanData"))
			
                oRS_TP.Update(UpdateCriteriaEnum.dbUpdateRegular, False)
            End If

            oRS_TP.MoveNext()
        Loop
		
		 oRS_TP.Close()
	
	End Sub
	
	''' <summary>
	''' Reads the layout that TradePlanToBinary2007PR2C produces. After the base text, one Boolean
	''' is discarded; Started, Completed, StartDate and CompletedDate then come before the step
	''' pointers, the quantity and the steps.
	''' </summary>
	Private Sub TradePlanFromBinary2007PR3A(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader, ByRef oTradePlan As ITradePlan)
		Dim nStep As Integer
		Dim nSteps As Integer
		Dim oStep As ITradeStep
		

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression
		

           oTradePlan.TradePlanBase = oReader.ReadString
            oReader.ReadBoolean()
           oTradePlan.Started = oReader.ReadBoolean
            oTradePlan.Completed = oReader.ReadBoolean
			oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
			oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
			oTradePlan.CurrentStep = oReader.ReadInt32
			oTradePlan.PreviousStep = oReader.ReadInt32
			oTradePlan.InitialQuantity = oReader.ReadSingle
			
			nSteps = oReader.ReadInt32
			For nStep = 0 To nSteps - 1
                oStep = New VTTradePlanEngine110.CTradeStep()
                TradeStepFromBinary2007PR3A(oReader, oOTUtility, oStep)
			oTradePlan.AddTradeStep(oStep)
		Next nStep
		
	End Sub
	 
	''' <summary>
	''' Writes the same fields as TradePlanToBinary2007PR2C plus a zero Double between
	''' InitialQuantity and the step count. Any reader of this output must therefore consume a
	''' Double at that position.
	''' </summary>
	Private Sub TradePlanToBinary2007PR3A(ByRef oTradePlan As ITradePlan, ByVal oField As DAO.Field)
		Dim oStep As ITradeStep
		Dim oMemory As New MemoryStream
        Dim oWriter As BinaryWriter

        oWriter = New BinaryWriter(oMemory)
		
		    oWriter.Write(oTradePlan.TradePlanBase)
            oWriter.Write(oTradePlan.Started)

            oWriter.Write(True)

            oWriter.Write(False)
			' As in PR2C, Steps(0) needs at least one step. The plan-level status fields written
			' here are constants and the first step's date, not the Started, Completed and dates
			' just read into the plan.
			oWriter.Write(oTradePlan.Steps(0).StartDate.ToOADate)
			oWriter.Write((New Date(1970, 1, 1)).ToOADate)
			oWriter.Write(oTradePlan.CurrentStep)
			oWriter.Write(oTradePlan.PreviousStep)
			oWriter.Write(oTradePlan.InitialQuantity)
			oWriter.Write(CDbl(0)) 'This had been Xml String.  I don't think it points anywhere right now, so set to 0
			oWriter.Write(oTradePlan.Steps.Count)
			For Each oStep In oTradePlan.Steps
				TradeStepToBinary2007PR3A(oStep, oWriter)
      	Next

        ' The stream is appended before oWriter.Close for the same reason as in
        ' TradePlanToBinary2007PR2C.
        VelnoMex.CDBUtils.AppendBinaryData(oMemory, oField)

		oWriter.Close
	End Sub
	''' <summary>
	''' The step layout is unchanged from PR2C: a discarded Single and Boolean, then the status
	''' fields, the dates and the conditions.
	''' </summary>
	Private Sub TradeStepFromBinary2007PR3A(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
		Dim nCondition As Integer
		Dim nConditions As Integer
		Dim oCondition As ITradeCondition
		oReader.ReadSingle()
		oReader.ReadBoolean() 'DisplayAllBars is now removed from the object and this byte just gets thrown away
	
            oTradeStep.Started = oReader.ReadBoolean
			oTradeStep.Completed = oReader.ReadBoolean
			oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
			oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

            nConditions = oReader.ReadInt32()

            For nCondition = 0 To nConditions - 1
                oCondition = New VTTradePlanEngine110.CTradeCondition()
                TradeConditionFromBinary2007PR3A(oReader, oOTUtility, oCondition)
				oTradeStep.Conditions.Add(oCondition)
			Next nCondition

        
	End Sub
	''' <summary>
	''' Writes the step exactly as TradeStepToBinary2007PR2C does, so the counted-then-filtered
	''' condition list keeps count and records in agreement.
	''' </summary>
	Private Sub TradeStepToBinary2007PR3A(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)
		Dim oCondition As ITradeCondition

		oWriter.Write(CSng(0))
		oWriter.Write(False) 'DisplayAllBars
            oWriter.Write(oTradeStep.Started)
			oWriter.Write(oTradeStep.Completed)
			oWriter.Write(oTradeStep.StartDate.ToOADate)
			oWriter.Write(oTradeStep.CompletedDate.ToOADate)
			Dim nCount As Integer
			For Each oCondition In oTradeStep.Conditions
				If oCondition.ConditionType <> enuConditionType.enuUndefined Then nCount += 1
			Next
			oWriter.Write(nCount)
			For Each oCondition In oTradeStep.Conditions
				If oCondition.ConditionType <> enuConditionType.enuUndefined Then 
                TradeConditionToBinary2007PR3A(oCondition, oWriter)
				End If
			Next
		
	End Sub
	''' <summary>
	''' Uses the same reading rules as TradeConditionFromBinary2007PR2C: the same optional order and
	''' stop records, the same downgrade when no compiled stop is made, and the same trailer. Order
	''' details go through OrderDetailsFromBinary2007PR3A.
	''' </summary>
	Private Sub TradeConditionFromBinary2007PR3A(ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)
Dim nLength As Integer
Dim nNumberOfStopParameters As Integer
Dim nNumberOfStopParameters2 As Integer
Dim sStopRuleName As String
Dim sStopParamName As String
Dim oSDKCollection As SortedList = oOTUtility.GetSDKCollection(ZenveLor.IOTUtility.enuSDKCollectionType.enuStops)
Dim sngStopParamValue As Single
		
		oTradeCondition.ConditionType = oReader.ReadInt16
		oTradeCondition.VirtualType  = oReader.ReadInt16
				
		If oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuOrder Or oTradeCondition.ConditionType = ZenveLor.ITradeCondition.enuConditionType.enuBoth Then
            oTradeCondition.Orders.Add(New VTTradePlanEngine110.CTradePlanOrder())
            OrderDetailsFromBinary2007PR3A(oReader, oTradeCondition.Orders(0))
		End If
		
		If oTradeCondition.ConditionType = enuConditionType.enuBoth Or oTradeCondition.ConditionType = enuConditionType.enuVirtual Then
			If oTradeCondition.VirtualType = enuVirtualType.enuStop Then
			
				nLength = oReader.ReadByte
				sStopRuleName = New String(oReader.ReadChars(nLength))
				nNumberOfStopParameters = oReader.ReadInt32
				
				
                ' A rule name missing from the stop collection leaves no stop created, which sends
                ' the record to the skipping branch below.
                If oSDKCollection.ContainsKey(sStopRuleName) Then oTradeCondition.Stop = oOTUtility.CreateStop(oSDKCollection(sStopRuleName))

                If oTradeCondition.Stop IsNot Nothing AndAlso oTradeCondition.Stop.Compiled Then
                    For nNumberOfStopParameters2 = 0 To nNumberOfStopParameters - 1
                        nLength = oReader.ReadByte
                        sStopParamName = New String(oReader.ReadChars(nLength))
                        sngStopParamValue = oReader.ReadSingle
                        ' As in PR2C, a stored parameter value is applied only when its name
                        ' matches, ignoring case, the stop's parameter at the same index.
                        If StrComp(sStopParamName, oTradeCondition.Stop.ParameterName(nNumberOfStopParameters2), vbTextCompare) = 0 Then oTradeCondition.Stop.ParameterValue(nNumberOfStopParameters2) = sngStopParamValue
                    Next
                    oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
                    oTradeCondition.Stop.Unit = oReader.ReadInt16
                Else
                    'something went wrong creating the SAX.
                    oTradeCondition.Stop = Nothing
                    ' An enuVirtual condition becomes enuUndefined and is dropped on write, while
                    ' enuBoth keeps its order as enuOrder. The parameter pairs, the Boolean and
                    ' the Int16 are still read so the trailer stays aligned.
                    If oTradeCondition.ConditionType <> enuConditionType.enuBoth Then
                        oTradeCondition.ConditionType = enuConditionType.enuUndefined
                    Else
                        oTradeCondition.ConditionType = enuConditionType.enuOrder
                    End If

                    'read the stop rule information so the rest of the trade plan information isn't corrupted
                    For nNumberOfStopParameters2 = 0 To nNumberOfStopParameters - 1
                        nLength = oReader.ReadByte
                        sStopParamName = New String(oReader.ReadChars(nLength))
                        sngStopParamValue = oReader.ReadSingle
                    Next
                    oReader.ReadBoolean()
                    oReader.ReadInt16()
                End If
			End If
		End If
				' This trailer belongs to every condition, so each branch above must leave the
				' reader exactly at its first Double.
				oTradeCondition.ModifiedEntry = oReader.ReadDouble
			oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
			oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
			oTradeCondition.ConditionMet = oReader.ReadBoolean
			oTradeCondition.Satisfied = oReader.ReadBoolean
			oTradeCondition.NextStep = oReader.ReadInt32
			oTradeCondition.VBARule = oReader.ReadString
	End Sub
    End Module

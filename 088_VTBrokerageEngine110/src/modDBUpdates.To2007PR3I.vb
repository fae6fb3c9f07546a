Imports ZenveLor
Imports VTTradePlanEngine110

Partial Friend Module modDBUpdates
  ''' <summary>
  ''' Reads one order record in its fixed order; the bare ReadInt32 and ReadDouble calls consume
  ''' stored values that are not kept, which keeps the reader aligned for the fields after them.
  ''' Strings are read through SyvaNo.CBinaryUtils.StringFromBinary, not through the reader's own
  ''' ReadString.
  ''' </summary>
  Private Sub OrderDetailsFromBinary2007PR3A(ByVal oBin As IO.BinaryReader, ByRef oTradePlanOrder As ZenveLor.ITradePlanOrder)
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
    ' Discarded Int32 between QuantityPercent and LimitOffset.
    oBin.ReadInt32()
    oTradePlanOrder.LimitOffset = oBin.ReadDouble
    ' This call and the three bare ReadDouble calls below skip stored doubles; dropping any of
    ' them would load StopOffset and every later field from the wrong bytes.
    oBin.ReadDouble()
    oTradePlanOrder.StopOffset = oBin.ReadDouble
    oBin.ReadDouble()
    oBin.ReadDouble()
    oBin.ReadDouble()
    oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
    oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
    ' Dates are stored as OLE Automation doubles.
    oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
    oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
    oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
    oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

    ' A route stored as "Dalriza", in any letter case, is loaded as "Default".
    If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then oTradePlanOrder.OrderRoute = "Default"
  End Sub

  ''' <summary>
  ''' Renames the two notification tables to the Confirmations names, which keeps their rows, then
  ''' creates empty tables under the old Notifications names.
  ''' </summary>
  Private Sub UpdateTo2007PR3B(ByVal oDatabase As dao.Database, ByRef sVersion As String)
    Dim oTableDef As dao.TableDef
    Dim sSQL As String

    sVersion = "2007 PR3B"

    ' Refresh so the loop sees the current table list.
    oDatabase.TableDefs.Refresh()

    For Each oTableDef In oDatabase.TableDefs
      If StrComp(oTableDef.Name, "OpenNotifications", CompareMethod.Text) = 0 Then
        oTableDef.Name = "OpenConfirmations"
      ElseIf StrComp(oTableDef.Name, "HistoricalNotifications", CompareMethod.Text) = 0 Then
        oTableDef.Name = "HistoricalConfirmations"
      End If
    Next oTableDef

    ' Refresh after the renames so the existence checks below see the new names; without the
    ' renames first, both checks would find the old tables and the CREATE statements would be
    ' skipped.
    oDatabase.TableDefs.Refresh()

    ' The existence check lets this step run again without failing on a table it already created.
    If Not TableExists(oDatabase, "OpenNotifications") Then
      ' The nine-column primary key allows one row per brokerage, account, instrument, bar
      ' settings and date; inserting a second row with the same nine values fails.
      sSQL = "CREATE TABLE [OpenNotifications] (" & _
        "[Brokerage]        TEXT(255) NOT NULL, " & _
        " [AccountName]      TEXT(255) NOT NULL, " & _
        " [Symbol]           TEXT(255) NOT NULL, " & _
        " [Country]          TEXT(255) NOT NULL, " & _
        " [Exchange]         TEXT(255) NOT NULL, " & _
        " [SymbolType]       INT NOT NULL, " & _
        " [Periodicity]      INT NOT NULL, " & _
        " [Compression]      INT NOT NULL, " & _
        " [Date]             DATE NOT NULL, " & _
        " [ProfitStopLevel]  DOUBLE NOT NULL, " & _
        " [LossStopLevel]    DOUBLE NOT NULL, " & _
        " [Acknowledged]     BIT NOT NULL, " & _
        "Primary Key ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], " & _
        "             [SymbolType], [Periodicity], [Compression], [Date]))"
      oDatabase.Execute(sSQL)
    End If

    If Not TableExists(oDatabase, "HistoricalNotifications") Then
      sSQL = "CREATE TABLE [HistoricalNotifications] (" & _
        "[Brokerage]        TEXT(255) NOT NULL, " & _
        " [AccountName]      TEXT(255) NOT NULL, " & _
        " [Symbol]           TEXT(255) NOT NULL, " & _
        " [Country]          TEXT(255) NOT NULL, " & _
        " [Exchange]         TEXT(255) NOT NULL, " & _
        " [SymbolType]       INT NOT NULL, " & _
        " [Periodicity]      INT NOT NULL, " & _
        " [Compression]      INT NOT NULL, " & _
        " [Date]             DATE NOT NULL, " & _
        " [ProfitStopLevel]  DOUBLE NOT NULL, " & _
        " [LossStopLevel]    DOUBLE NOT NULL, " & _
        " [Acknowledged]     BIT NOT NULL, " & _
        "Primary Key ([Brokerage], [AccountName], [Symbol], [Country], [Exchange], " & _
        "             [SymbolType], [Periodicity], [Compression], [Date]))"
      oDatabase.Execute(sSQL)
    End If

    ' SQLFixup is applied to the version text before it goes into the quoted literal; there is no
    ' WHERE clause, so every row of Version gets the new number.
    sSQL = "Update [Version] Set [Number] = '" & VelnoMex.modDBUtils.SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

    goProcess.ProcessMajor = ""
  End Sub

  ''' <summary>
  ''' Adds a Timeout field to Brokers and sets it on the existing broker rows.
  ''' </summary>
  Private Sub UpdateTo2007PR3D(ByVal oDatabase As dao.Database, ByRef sVersion As String)
    Dim oTableDef As dao.TableDef
    Dim sSQL As String

    sVersion = "2007 PR3D"

    oTableDef = oDatabase.TableDefs("Brokers")
    CreateDBField(oTableDef, "Timeout", dao.DataTypeEnum.dbInteger, True, 60)
    SetDBFieldDescription(oTableDef.Fields("Timeout"), "The timeout for the broker connection.")

    ' Sets the value on all existing rows explicitly, so rows that predate the field also get 60.
    sSQL = "Update [Brokers] Set [Timeout] = 60"
    oDatabase.Execute(sSQL)

    sSQL = "Update [Version] Set [Number] = '" & VelnoMex.modDBUtils.SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

    goProcess.ProcessMajor = ""
  End Sub

  ''' <summary>
  ''' Rewrites the stored trade plans before recording the version, so an exception while rewriting
  ''' leaves the old version number in the Version table.
  ''' </summary>
  Private Sub UpdateTo2007PR3E(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)
    Dim sSQL As String

    sVersion = "2007 PR3E"

    UpdateActivePlans2007PR3E(oDatabase, oOTUtility)

    sSQL = "Update [Version] Set [Number] = '" & VelnoMex.modDBUtils.SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

    goProcess.ProcessMajor = ""
  End Sub

  ''' <summary>
  ''' Opens TradePlans as a dynaset so each row can be edited in place while the loop moves forward.
  ''' </summary>
  Private Sub UpdateActivePlans2007PR3E(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility)
    Dim oDataList As New SortedList
    Dim nCompression As Short
    Dim nPeriodicity As enuPeriodicity
    Dim nSymbolType As enuSymbolType
    Dim oReader As IO.BinaryReader
    Dim oRecordset As dao.Recordset
    Dim oTradePlan As ZenveLor.ITradePlan
    Dim sAccountName As String
    Dim sCountry As String
    Dim sExchange As String
    Dim sSQL As String
    Dim sSymbol As String

    sSQL = "Select * From [TradePlans]"
    oRecordset = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
    Do While Not oRecordset.EOF
      sAccountName = CStr(oRecordset.Fields("AccountName").Value)
      sSymbol = CStr(oRecordset.Fields("Symbol").Value)
      sCountry = CStr(oRecordset.Fields("Country").Value)
      sExchange = CStr(oRecordset.Fields("Exchange").Value)
      nSymbolType = CType(oRecordset.Fields("SymbolType").Value, enuSymbolType)
      nPeriodicity = CType(oRecordset.Fields("Periodicity").Value, enuPeriodicity)
      nCompression = CShort(oRecordset.Fields("Compression").Value)
      ' Rows whose blob yields no reader are left unchanged.
      oReader = VelnoMex.CDBUtils.ReadBinaryData(oRecordset.Fields("TradePlanData"))
      If (oReader IsNot Nothing) Then
        oTradePlan = New CTradePlan
        TradePlanFromBinary2007PR3E(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)
        ' The reader is closed before Edit, after the old blob has been fully decoded into
        ' oTradePlan, and only then is the field overwritten.
        oReader.Close()

        oRecordset.Edit()
        TradePlanToBinary2007PR3E(oTradePlan, oRecordset.Fields("TradePlanData"))
        ' Update commits the re-encoded blob for this row before MoveNext.
        oRecordset.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)
      End If

      oRecordset.MoveNext()
    Loop
    oRecordset.Close()
  End Sub

  ''' <summary>
  ''' The key columns come from the row, not the blob; the blob starts with a ReadString header
  ''' followed by a flag that is read and dropped.
  ''' </summary>
  Private Sub TradePlanFromBinary2007PR3E(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
    Dim nCount As Integer
    Dim oNextStep As ITradeStep
    Dim nStep As Integer

    oTradePlan.AccountName = sAccountName
    oTradePlan.Symbol = sSymbol
    oTradePlan.Country = sCountry
    oTradePlan.Exchange = sExchange
    oTradePlan.SymbolType = nSymbolType
    oTradePlan.Periodicity = nPeriodicity
    oTradePlan.Compression = nCompression

    oTradePlan.TradePlanBase = oReader.ReadString
    ' The dropped flag is written back as False by TradePlanToBinary2007PR3E.
    oReader.ReadBoolean()
    oTradePlan.Started = oReader.ReadBoolean
    oTradePlan.Completed = oReader.ReadBoolean
    oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
    oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
    oTradePlan.CurrentStep = oReader.ReadInt32
    oTradePlan.PreviousStep = oReader.ReadInt32
    oTradePlan.InitialQuantity = oReader.ReadSingle
    ' Dropped double, written back as 0.0.
    oReader.ReadDouble()

    ' A step count followed by that many step records; a count of zero or less leaves the plan
    ' with no steps, because the loop does not run.
    nCount = oReader.ReadInt32
    For nStep = 0 To nCount - 1
      oNextStep = New CTradeStep
      TradeStepFromBinary2007PR3E(oReader, oOTUtility, oNextStep)
      oTradePlan.AddTradeStep(oNextStep)
    Next nStep
  End Sub

  ''' <summary>
  ''' Writes the plan in the same field order and widths that TradePlanFromBinary2007PR3E reads.
  ''' </summary>
  Private Sub TradePlanToBinary2007PR3E(ByRef oTradePlan As ITradePlan, ByVal oField As dao.Field)
    Dim oStream As New IO.MemoryStream
    Dim oNextStep As ITradeStep
    Dim oWriter As New IO.BinaryWriter(oStream)

    oWriter.Write(oTradePlan.TradePlanBase)
    ' The constants written here and at the 0.0 below fill the slots the reader discards, so the
    ' layout keeps its width.
    oWriter.Write(False)
    oWriter.Write(oTradePlan.Started)
    oWriter.Write(oTradePlan.Completed)
    oWriter.Write(oTradePlan.StartDate.ToOADate)
    oWriter.Write(oTradePlan.CompletedDate.ToOADate)
    oWriter.Write(oTradePlan.CurrentStep)
    oWriter.Write(oTradePlan.PreviousStep)
    oWriter.Write(oTradePlan.InitialQuantity)
    oWriter.Write(0.0#)

    ' The step count written is Steps.Count, and the loop below writes exactly that many step
    ' records.
    oWriter.Write(oTradePlan.Steps.Count)
    For Each oNextStep In oTradePlan.Steps
      TradeStepToBinary2007PR3E(oNextStep, oWriter)
    Next oNextStep

    ' The stream is passed to AppendBinaryData before oWriter.Close, because closing a
    ' BinaryWriter also closes its MemoryStream.
    VelnoMex.CDBUtils.AppendBinaryData(oStream, oField)
    oWriter.Close()
  End Sub

  ''' <summary>
  ''' The leading Single and Boolean are read and dropped; the step writer puts 0 and False in their
  ''' place.
  ''' </summary>
  Private Sub TradeStepFromBinary2007PR3E(ByVal oReader As IO.BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
    Dim nCount As Integer
    Dim nCondition As Integer
    Dim oNextCondition As ITradeCondition

    oReader.ReadSingle()
    oReader.ReadBoolean()
    oTradeStep.Started = oReader.ReadBoolean()
    oTradeStep.Completed = oReader.ReadBoolean()
    oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
    oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

    nCount = oReader.ReadInt32
    For nCondition = 0 To nCount - 1
      oNextCondition = New CTradeCondition()
      TradeConditionFromBinary2007PR3E(oReader, oOTUtility, oNextCondition)
      oTradeStep.Conditions.Add(oNextCondition)
    Next nCondition
  End Sub

  ''' <summary>
  ''' Writes a step in the reader's layout, with 0 and False in the two slots the reader drops.
  ''' </summary>
  Private Sub TradeStepToBinary2007PR3E(ByVal oTradeStep As ITradeStep, ByVal oWriter As IO.BinaryWriter)
    Dim oNextCondition As ITradeCondition
    Dim nConditionCount As Integer

    oWriter.Write(0.0!)
    oWriter.Write(False)

    oWriter.Write(oTradeStep.Started)
    oWriter.Write(oTradeStep.Completed)
    oWriter.Write(oTradeStep.StartDate.ToOADate)
    oWriter.Write(oTradeStep.CompletedDate.ToOADate)

    For Each oNextCondition In oTradeStep.Conditions
      ' Conditions of type enuUndefined are left out of the count and out of the records, so the
      ' count written always equals the records that follow. For example, a step with three
      ' conditions, one of which became enuUndefined while reading, is stored with a count of 2
      ' and two condition records.
      If oNextCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nConditionCount += 1
    Next oNextCondition
    oWriter.Write(nConditionCount)
    For Each oNextCondition In oTradeStep.Conditions
      If oNextCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then TradeConditionToBinary2007PR3E(oNextCondition, oWriter)
    Next oNextCondition
  End Sub

  ''' <summary>
  ''' Reads one condition: type fields, then an order block and/or a virtual stop block chosen by
  ''' ConditionType, then trailing fields read for every type. A stop that cannot be rebuilt is
  ''' dropped, and its data is still consumed so later conditions stay aligned.
  ''' </summary>
  Private Sub TradeConditionFromBinary2007PR3E(ByVal oReader As IO.BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)
    Dim nLength As Integer
    Dim oSDKList As SortedList
    Dim nParam As Integer
    Dim nParamCount As Integer
    Dim sName As String
    Dim sParam As String
    Dim nValue As Single

    ' The stops SDK collection maps a stored stop name to the value passed to CreateStop.
    oSDKList = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

    oTradeCondition.ConditionType = oReader.ReadInt16()
    oTradeCondition.VirtualType = oReader.ReadInt16()
    ' Dropped flag.
    oReader.ReadBoolean()

    ' enuBoth carries an order block followed by a virtual block, in that order.
    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
      oTradeCondition.Orders.Add(New CTradePlanOrder)
      ' The new order is added and then filled through Orders(0), which is only that order while
      ' the condition held none before.
      OrderDetailsFromBinary2007PR3E(oReader, oTradeCondition.Orders(0))
    End If

    If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual) Or (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth) Then
      If (oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop) Then
        ' The stop name is stored as a one-byte length followed by that many characters, so the
        ' length is at most 255.
        nLength = oReader.ReadByte()
        sName = New String(oReader.ReadChars(nLength))
        nParamCount = oReader.ReadInt32

        ' A stop is created only when its name is a key in the SDK list.
        If oSDKList.ContainsKey(sName) Then oTradeCondition.Stop = oOTUtility.CreateStop(CStr(oSDKList(sName)))

        ' Unknown names and stops that are not compiled both fall to the Else branch.
        If (oTradeCondition.Stop IsNot Nothing) AndAlso (oTradeCondition.Stop.Compiled) Then
          For nParam = 0 To nParamCount - 1
            nLength = oReader.ReadByte()
            sParam = New String(oReader.ReadChars(nLength))
            nValue = oReader.ReadSingle()
            ' A stored value is applied only when its name matches, ignoring case, the stop's
            ' parameter name at the same index. When the names differ, the stop keeps its own
            ' value, but the stored record has still been read.
            If StrComp(sParam, oTradeCondition.Stop.ParameterName(nParam), CompareMethod.Text) = 0 Then
              oTradeCondition.Stop.ParameterValue(nParam) = nValue
            End If
          Next nParam

          ' These two fields come after all parameter records.
          oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean
          oTradeCondition.Stop.Unit = oReader.ReadInt16
        Else
          ' Dropping the stop downgrades the condition: enuBoth becomes enuOrder and keeps its
          ' order, and enuVirtual becomes enuUndefined, which the step writer then omits.
          oTradeCondition.Stop = Nothing
          If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
            oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
          Else
            oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
          End If
          ' The parameters, the close-price flag and the unit are read and thrown away, so the
          ' trailing fields below start at the right bytes.
          For nParam = 0 To nParamCount - 1
            nLength = oReader.ReadByte()
            oReader.ReadChars(nLength)
            oReader.ReadSingle()
          Next nParam
          oReader.ReadBoolean()
          oReader.ReadInt16()
        End If
      End If
    End If

    ' The trailing fields are read for every condition type, including enuUndefined and types with
    ' neither block.
    oTradeCondition.ModifiedEntry = oReader.ReadDouble()
    oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble())
    oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble())

    oTradeCondition.ConditionMet = oReader.ReadBoolean
    oTradeCondition.Satisfied = oReader.ReadBoolean
    oTradeCondition.NextStep = oReader.ReadInt32
    oTradeCondition.VBARule = oReader.ReadString
  End Sub

  ''' <summary>
  ''' Same layout and skipped slots as OrderDetailsFromBinary2007PR3A.
  ''' </summary>
  Private Sub OrderDetailsFromBinary2007PR3E(ByVal oBin As IO.BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)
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
    Call oBin.ReadInt32()
    oTradePlanOrder.LimitOffset = oBin.ReadDouble
    Call oBin.ReadDouble()
    oTradePlanOrder.StopOffset = oBin.ReadDouble
    Call oBin.ReadDouble()
    Call oBin.ReadDouble()
    Call oBin.ReadDouble()
    oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
    oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
    ' The stored layout has one direction and unit pair, so the limit offset takes the same values
    ' as the stop offset.
    oTradePlanOrder.LimitOffsetDirection = oTradePlanOrder.StopOffsetDirection
    oTradePlanOrder.LimitOffsetUnit = oTradePlanOrder.StopOffsetUnit
    oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
    oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
    oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
    oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

    ' Same route renaming as OrderDetailsFromBinary2007PR3A.
    If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then oTradePlanOrder.OrderRoute = "Default"
  End Sub

  ''' <summary>
  ''' Adds Host, Port and ClientID fields to Brokers, with descriptions, and then fills them on the
  ''' existing rows.
  ''' </summary>
  Private Sub UpdateTo2007PR3G(ByVal oDatabase As dao.Database, ByRef sVersion As String)
    Dim oTableDef As dao.TableDef
    Dim sSQL As String

    sVersion = "2007 PR3G"

    oTableDef = oDatabase.TableDefs("Brokers")
    CreateDBField(oTableDef, "Host", dao.DataTypeEnum.dbText, True, "")
    CreateDBField(oTableDef, "Port", dao.DataTypeEnum.dbInteger, True, 7496)
    CreateDBField(oTableDef, "ClientID", dao.DataTypeEnum.dbInteger, True, 2000)
    SetDBFieldDescription(oTableDef.Fields("Host"), "The host's IP address where the broker application resides.")
    SetDBFieldDescription(oTableDef.Fields("Port"), "The port to connect to the host broker application.")
    SetDBFieldDescription(oTableDef.Fields("ClientID"), "The unique ID to identify us to the host broker application.")

    ' Every existing broker row gets the same host, port 7496 and client ID 2000, matching the
    ' port and client ID values passed when the fields are created.
    sSQL = "Update [Brokers] Set [Host] = '127.0.0.1', [Port] = 7496, [ClientID] = 2000"
    oDatabase.Execute(sSQL)

    sSQL = "Update [Version] Set [Number] = '" & VelnoMex.modDBUtils.SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

    goProcess.ProcessMajor = ""
  End Sub

  ''' <summary>
  ''' Same sequence as UpdateTo2007PR3E, through the PR3I reader and writer chain.
  ''' </summary>
  Private Sub UpdateTo2007PR3I(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)
    Dim sSQL As String

    sVersion = "2007 PR3I"

    UpdateActivePlans2007PR3I(oDatabase, oOTUtility)

    sSQL = "Update [Version] Set [Number] = '" & VelnoMex.modDBUtils.SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

    goProcess.ProcessMajor = ""
  End Sub

  ''' <summary>
  ''' Same row walk as UpdateActivePlans2007PR3E: read each blob, decode it, then edit and rewrite
  ''' it in place.
  ''' </summary>
  Private Sub UpdateActivePlans2007PR3I(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility)
    Dim oDataList As New SortedList
    Dim nCompression As Short
    Dim nPeriodicity As enuPeriodicity
    Dim nSymbolType As enuSymbolType
    Dim oReader As IO.BinaryReader
    Dim oRecordset As dao.Recordset
    Dim oTradePlan As ZenveLor.ITradePlan
    Dim sAccountName As String
    Dim sCountry As String
    Dim sExchange As String
    Dim sSQL As String
    Dim sSymbol As String

    sSQL = "Select * From [TradePlans]"
    oRecordset = oDatabase.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
    Do While Not oRecordset.EOF
      sAccountName = CStr(oRecordset.Fields("AccountName").Value)
      sSymbol = CStr(oRecordset.Fields("Symbol").Value)
      sCountry = CStr(oRecordset.Fields("Country").Value)
      sExchange = CStr(oRecordset.Fields("Exchange").Value)
      nSymbolType = CType(oRecordset.Fields("SymbolType").Value, enuSymbolType)
      nPeriodicity = CType(oRecordset.Fields("Periodicity").Value, enuPeriodicity)
      nCompression = CShort(oRecordset.Fields("Compression").Value)
      oReader = VelnoMex.CDBUtils.ReadBinaryData(oRecordset.Fields("TradePlanData"))
      If (oReader IsNot Nothing) Then
        oTradePlan = New CTradePlan
        TradePlanFromBinary2007PR3I(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)
        oReader.Close()

        oRecordset.Edit()
        ' Passing True makes the re-encoded blob be stored into TradePlanData.
        TradePlanToBinary2007PR3I(oTradePlan, True, oRecordset.Fields("TradePlanData"))
        oRecordset.Update(dao.UpdateTypeEnum.dbUpdateRegular, False)
      End If

      oRecordset.MoveNext()
    Loop
    oRecordset.Close()
  End Sub

  ''' <summary>
  ''' Reads the same plan header layout as TradePlanFromBinary2007PR3E, then PR3I step records.
  ''' </summary>
  Private Sub TradePlanFromBinary2007PR3I(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oOTUtility As IOTUtility, ByVal oReader As IO.BinaryReader, ByRef oTradePlan As ITradePlan)
    Dim nCount As Integer
    Dim oNextStep As ITradeStep
    Dim nStep As Integer

    oTradePlan.AccountName = sAccountName
    oTradePlan.Symbol = sSymbol
    oTradePlan.Country = sCountry
    oTradePlan.Exchange = sExchange
    oTradePlan.SymbolType = nSymbolType
    oTradePlan.Periodicity = nPeriodicity
    oTradePlan.Compression = nCompression

    oTradePlan.TradePlanBase = oReader.ReadString
    ' Dropped flag, written back as False.
    oReader.ReadBoolean()
    oTradePlan.Started = oReader.ReadBoolean
    oTradePlan.Completed = oReader.ReadBoolean
    oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
    oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
    oTradePlan.CurrentStep = oReader.ReadInt32
    oTradePlan.PreviousStep = oReader.ReadInt32
    oTradePlan.InitialQuantity = oReader.ReadSingle
    ' Dropped double, written back as 0.0.
    oReader.ReadDouble()

    nCount = oReader.ReadInt32
    For nStep = 0 To nCount - 1
      oNextStep = New CTradeStep
      TradeStepFromBinary2007PR3I(oReader, oOTUtility, oNextStep)
      oTradePlan.AddTradeStep(oNextStep)
    Next nStep
  End Sub

  ''' <summary>
  ''' Encodes the plan into a new MemoryStream through the writer overload and stores it in oField
  ''' only when bAppendData is True; with False the encoding is built and discarded.
  ''' </summary>
  Private Sub TradePlanToBinary2007PR3I(ByRef oTradePlan As ITradePlan, ByVal bAppendData As Boolean, ByVal oField As dao.Field)
    Dim oStream As New IO.MemoryStream
    Dim oWriter As New IO.BinaryWriter(oStream)

    TradePlanToBinary2007PR3I(oTradePlan, oWriter)

    ' AppendBinaryData runs before oWriter.Close, since closing the writer also closes the stream.
    If (bAppendData) Then VelnoMex.CDBUtils.AppendBinaryData(oStream, oField)
    oWriter.Close()
  End Sub

  ''' <summary>
  ''' This overload holds the plan layout itself, so a plan can be written into any BinaryWriter;
  ''' the field order must stay the same as in TradePlanFromBinary2007PR3I.
  ''' </summary>
  Private Sub TradePlanToBinary2007PR3I(ByRef oTradePlan As ITradePlan, ByVal oWriter As IO.BinaryWriter)
    Dim oNextStep As ITradeStep

    oWriter.Write(oTradePlan.TradePlanBase)
    oWriter.Write(False)
    oWriter.Write(oTradePlan.Started)
    oWriter.Write(oTradePlan.Completed)
    oWriter.Write(oTradePlan.StartDate.ToOADate)
    oWriter.Write(oTradePlan.CompletedDate.ToOADate)
    oWriter.Write(oTradePlan.CurrentStep)
    oWriter.Write(oTradePlan.PreviousStep)
    oWriter.Write(oTradePlan.InitialQuantity)
    oWriter.Write(0.0#)

    ' The step count comes first, then one record per step in Steps order.
    oWriter.Write(oTradePlan.Steps.Count)
    For Each oNextStep In oTradePlan.Steps
      TradeStepToBinary2007PR3I(oNextStep, oWriter)
    Next oNextStep
  End Sub

  ''' <summary>
  ''' Same step layout as TradeStepFromBinary2007PR3E; the first two values are dropped.
  ''' </summary>
  Private Sub TradeStepFromBinary2007PR3I(ByVal oReader As IO.BinaryReader, ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
    Dim nCount As Integer
    Dim nCondition As Integer
    Dim oNextCondition As ITradeCondition

    oReader.ReadSingle()
    oReader.ReadBoolean()
    oTradeStep.Started = oReader.ReadBoolean()
    oTradeStep.Completed = oReader.ReadBoolean()
    oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
    oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

    nCount = oReader.ReadInt32
    For nCondition = 0 To nCount - 1
      oNextCondition = New CTradeCondition()
      TradeConditionFromBinary2007PR3I(oReader, oOTUtility, oNextCondition)
      oTradeStep.Conditions.Add(oNextCondition)
    Next nCondition
  End Sub

  ''' <summary>
  ''' Writes 0 and False in the two slots the step reader drops, then the step fields.
  ''' </summary>
  Private Sub TradeStepToBinary2007PR3I(ByVal oTradeStep As ITradeStep, ByVal oWriter As IO.BinaryWriter)
    Dim oNextCondition As ITradeCondition
    Dim nConditionCount As Integer

    oWriter.Write(0.0!)
    oWriter.Write(False)

    oWriter.Write(oTradeStep.Started)
    oWriter.Write(oTradeStep.Completed)
    oWriter.Write(oTradeStep.StartDate.ToOADate)
    oWriter.Write(oTradeStep.CompletedDate.ToOADate)

    ' Undefined conditions are counted out here and skipped below, so the count written matches
    ' the records written after it.
    For Each oNextCondition In oTradeStep.Conditions
      If oNextCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nConditionCount += 1
    Next oNextCondition
    oWriter.Write(nConditionCount)
    For Each oNextCondition In oTradeStep.Conditions
      If oNextCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then TradeConditionToBinary2007PR3I(oNextCondition, oWriter)
    Next oNextCondition
  End Sub

End Module

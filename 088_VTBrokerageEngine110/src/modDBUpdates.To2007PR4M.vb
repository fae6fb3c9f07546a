' Migration steps that carry the trade-plan database from one stored format to the next, each
' setting the ByRef version text and writing it to the [Version] row once its changes are applied.
' The 2007 PR3K step walks every [TradePlans] row, parses its binary data plan by step by
' condition with the PR3K readers, and writes it back through the matching writers, so each reader
' and writer pair must agree field for field. The other steps work through SQL and DAO table
' definitions: trimming [INI], removing inactive or older duplicate trade plans, rebuilding the
' [TradePlans] key without [StartDate], and calling UpdatePositions4M for a fixed list of account
' names. The PR3I readers share the PR3K layout except for one Int32 in the stop record. Progress
' text goes to goProcess.ProcessMajor, which several steps clear when they finish.
Imports System.IO
Imports System.Collections.Specialized
Imports dao
Imports ZenveLor
Imports VelnoMex
Imports SyvaNo
Imports VTTradePlanEngine110

Partial Friend Module modDBUpdates

#Region "2007 PR3I"
  ''' <summary>
  ''' Reads one trade condition in the PR3I layout: two Int16 type codes and an unused Boolean, then
  ''' an order record when the type is Order or Both, then a stop record when the type is Virtual or
  ''' Both with the stop virtual type, then a fixed trailer of values, dates, flags and the rule
  ''' string. Fields are read strictly in stored order, so reading one field too many or too few
  ''' shifts every later field in the data.
  ''' </summary>
  Private Sub TradeConditionFromBinary2007PR3I(ByVal oReader As System.IO.BinaryReader,
                                         ByVal oOTUtility As IOTUtility,
                                         ByRef oTradeCondition As ITradeCondition)

    Dim lIndex As Int32
    Dim iStringLen As Int32
    Dim dStopOffset As Single
    Dim sStopParameter As String
    Dim nStopParamCount As Int32
    Dim sStopSCTName As String
    Dim colSDKCollection As SortedList

    ' The stop collection is a SortedList keyed by stop name; the name read from the data is
    ' looked up in it below.
    colSDKCollection = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

    oTradeCondition.ConditionType = oReader.ReadInt16
    oTradeCondition.VirtualType = oReader.ReadInt16
    oReader.ReadBoolean() 'no longer used

    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
      ' Item(0) below is the order just added only when Orders starts empty, as it does on a newly
      ' constructed condition.
      oTradeCondition.Orders.Add(New CTradePlanOrder)
      OrderDetailsFromBinary2007PR3I(oReader, oTradeCondition.Orders.Item(0))
    End If

    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth AndAlso oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop) Then
      ' The stop name is stored as a one-byte length followed by that many characters, so it holds
      ' at most 255 characters; ReadChars counts characters in the reader's encoding, not bytes.
      iStringLen = oReader.ReadByte
      sStopSCTName = oReader.ReadChars(iStringLen)
      nStopParamCount = oReader.ReadInt32

      ' An unknown name leaves Stop as it was; on a fresh condition that is Nothing, so the Else
      ' branch below runs.
      If colSDKCollection.ContainsKey(sStopSCTName) Then
        oTradeCondition.Stop = oOTUtility.CreateStop(colSDKCollection.Item(sStopSCTName))
      End If

      If (Not oTradeCondition.Stop Is Nothing) AndAlso oTradeCondition.Stop.Compiled Then
        ' A stored value is applied only when its name matches the stop's parameter at the same
        ' index, ignoring case; a mismatched pair is still read so the stream stays aligned, and
        ' that parameter keeps the stop's own value.
        For lIndex = 0 To nStopParamCount - 1
          iStringLen = oReader.ReadByte
          sStopParameter = oReader.ReadChars(iStringLen)
          dStopOffset = oReader.ReadSingle
          If StrComp(sStopParameter, oTradeCondition.Stop.ParameterName(lIndex), CompareMethod.Text) = 0 Then
            oTradeCondition.Stop.ParameterValue(lIndex) = dStopOffset
          End If
        Next
        oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean

        oTradeCondition.Stop.Unit = oReader.ReadInt16
      Else
        ' Without a usable stop the condition is downgraded: Both keeps its order and becomes
        ' Order, Virtual becomes Undefined. The stop record is still read field by field and
        ' discarded, because the trailer must start at the right byte.
        oTradeCondition.Stop = Nothing
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
          oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
        Else
          oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
        End If

        For lIndex = 0 To nStopParamCount - 1
          iStringLen = oReader.ReadByte
          oReader.ReadChars(iStringLen)
          oReader.ReadSingle()
        Next
        oReader.ReadBoolean()
        oReader.ReadInt16()
      End If
    End If

    ' The trailer follows every condition type; dates are OLE Automation doubles, so a stored 0.0
    ' yields the OLE Automation base date rather than an empty value.
    oTradeCondition.ModifiedEntry = oReader.ReadDouble
    oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
    oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
    oTradeCondition.ConditionMet = oReader.ReadBoolean
    oTradeCondition.Satisfied = oReader.ReadBoolean
    oTradeCondition.NextStep = oReader.ReadInt32
    ' ReadString uses a 7-bit encoded length prefix, unlike the one-byte length used for the stop
    ' name above.
    oTradeCondition.VBARule = oReader.ReadString
    oTradeCondition.StopAlwaysActive = oReader.ReadBoolean

  End Sub

  ''' <summary>
  ''' Reads one order record: three status flags, route, token and number through
  ''' CBinaryUtils.StringFromBinary, the Int16 codes, Int32 and Single sizing values, then obsolete
  ''' values interleaved with live ones. Each discarded read must use the written size, since an
  ''' Int32 read where a Double was written would misplace every later field.
  ''' </summary>
  Private Sub OrderDetailsFromBinary2007PR3I(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

    '------------------------------------------------------------------------------
    'Procedure:  OrderDetailsFromBinary
    'Purpose:    Restores the Order Details from the passed oBin BinaryReader
    '------------------------------------------------------------------------------
    oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
    oTradePlanOrder.OrderFilled = oBin.ReadBoolean
    oTradePlanOrder.OrderError = oBin.ReadBoolean
    oTradePlanOrder.OrderRoute = CBinaryUtils.StringFromBinary(oBin)                    'Required for new route model
    oTradePlanOrder.OrderToken = CBinaryUtils.StringFromBinary(oBin)                    'Required for new route model
    oTradePlanOrder.OrderNumber = CBinaryUtils.StringFromBinary(oBin)                    'Required for new route model
    oTradePlanOrder.OrderEvent = oBin.ReadInt16
    oTradePlanOrder.OrderAction = oBin.ReadInt16
    oTradePlanOrder.OrderType = oBin.ReadInt16
    oTradePlanOrder.OrderTIF = oBin.ReadInt16
    oTradePlanOrder.ATRPeriods = oBin.ReadInt32
    oTradePlanOrder.TimeLimit = oBin.ReadInt32
    oTradePlanOrder.Quantity = oBin.ReadSingle
    oTradePlanOrder.QuantityPercent = oBin.ReadSingle

    ' The record carries no field tags, so obsolete values can only be skipped by reading them;
    ' dropping any of these reads breaks the dates and prices that follow.
    oBin.ReadInt32() 'No Op - Obsolete LimitPoints
    oTradePlanOrder.LimitOffset = oBin.ReadDouble
    oBin.ReadDouble() 'No Op - Obsolete LimitFixedPrice
    oTradePlanOrder.StopOffset = oBin.ReadDouble
    oBin.ReadDouble() 'No Op - Obsolete StopPoints
    oBin.ReadDouble() 'No Op - Obsolete StopFixedPrice
    oBin.ReadDouble() 'No Op - Obsolete BreakevenPoints
    oBin.ReadDouble() 'No Op - Obsolete BreakevenTrigger
    oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
    oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
    oTradePlanOrder.LimitOffsetDirection = oBin.ReadInt16
    oTradePlanOrder.LimitOffsetUnit = oBin.ReadInt16
    oBin.ReadInt16() 'No Op - Obsolete StopPointsBasedOnOposite


    oBin.ReadInt16() 'No Op - Obsolete LimitPointsBasedOnOposite
    oBin.ReadInt16() 'No Op - Obsolete ReversePosition
    oBin.ReadInt16() 'No Op - Obsolete BreakevenAddPoints
    oBin.ReadInt16() 'no longer used
    oBin.ReadInt16() 'no longer used
    oBin.ReadInt16() 'no longer used
    ' The dates and prices come last, so their position depends on the exact count of Int16 values
    ' read above.
    oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
    oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
    oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
    oTradePlanOrder.ExecutedPrice = oBin.ReadDouble
    ' Plans routed to "Dalriza", in any case, are moved to the "Default" route.
    If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then
      oTradePlanOrder.OrderRoute = "Default"
    End If

  End Sub

  ''' <summary>
  ''' Sets the version text first, since the caller receives it ByRef, then trims [INI] and stamps
  ''' [Version]. An [INI] row survives when its Section or its Item equals any one of the names in
  ''' the three pairs; every other row is deleted.
  ''' </summary>
  Private Sub UpdateTo2007PR3J(ByVal oDatabase As Database,
                               ByRef sVersion As String)

    'Force removal of unncessary entries
    sVersion = "2007 PR3J"
    Dim sSQL As String = "Delete From [INI] Where ([Section] <> 'Brokerage Settings' And [Item] <> 'Default Broker') AND ([Section] <> 'Default' And [Item] <> 'Version') AND ([Section] <> 'TradePlans' And [Item] <> 'DefaultPlan')"
    oDatabase.Execute(sSQL)

    ' The version row is written after the delete, so an error in the delete leaves the previous
    ' version number in place.
    sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)
    ' Clears the progress caption once this step is done.
    goProcess.ProcessMajor = ""

  End Sub

  ''' <summary>
  ''' All stored plans are converted before [Version] is touched, so an error during conversion ends
  ''' the step with the old version still recorded.
  ''' </summary>
  Private Sub UpdateTo2007PR3K(ByVal oDatabase As Database,
                               ByVal oOTUtility As IOTUtility,
                               ByRef sVersion As String)
    sVersion = "2007 PR3K"
    UpdateActivePlans2007PR3K(oDatabase, oOTUtility)
    Dim sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)
    goProcess.ProcessMajor = ""
  End Sub

  ''' <summary>
  ''' Rewrites every trade plan blob in place: identity values come from the row's columns, the blob
  ''' is parsed with the PR3K readers into a new CTradePlan, and the result goes back into the same
  ''' field inside an Edit/Update pair. The round trip writes zero or False for unused values, drops
  ''' conditions whose stop could not be created, and stores the route remap made by the order
  ''' reader.
  ''' </summary>
  Private Sub UpdateActivePlans2007PR3K(ByVal oDatabase As Database,
                                        ByVal oOTUtility As IOTUtility)
    Dim nSymbolType As enuSymbolType
    Dim nPeriodicity As enuPeriodicity
    Dim nCompression As Short
    Dim rsTradePlans As Recordset
    Dim oTP As ITradePlan
    Dim oReader As BinaryReader
    Dim sAcctName As String, sCountry As String, sExch As String
    Dim colNewTP As New SortedList
    Dim sSQL As String
    sSQL = "Select * From [TradePlans]"

    ' A dynaset is used because rows are edited during the scan.
    rsTradePlans = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

    Do Until rsTradePlans.EOF
      sAcctName = rsTradePlans.Fields("AccountName").Value
      Dim sSymbol As String = rsTradePlans.Fields("Symbol").Value
      sCountry = rsTradePlans.Fields("Country").Value
      sExch = rsTradePlans.Fields("Exchange").Value
      nSymbolType = rsTradePlans.Fields("SymbolType").Value
      nPeriodicity = rsTradePlans.Fields("Periodicity").Value
      nCompression = rsTradePlans.Fields("Compression").Value

      oReader = CDBUtils.ReadBinaryData(rsTradePlans.Fields("TradePlanData"))
      ' A row whose TradePlanData gives no reader is left unchanged and skipped.
      If Not oReader Is Nothing Then
        oTP = New CTradePlan
        TradePlanFromBinary2007PR3K(sAcctName, sSymbol, sCountry, sExch, nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTP)
        oReader.Close()
        ' Edit must come before the field is written and Update commits it; moving to the next row
        ' without Update would discard the change.
        rsTradePlans.Edit()
        TradePlanToBinary2007PR3K(oTP, True, rsTradePlans.Fields("TradePlanData"))
        rsTradePlans.Update()
      End If
      rsTradePlans.MoveNext()
    Loop
    rsTradePlans.Close()
  End Sub

  ''' <summary>
  ''' Copies the row's identity values onto the plan, then reads the header and steps in the order
  ''' TradePlanToBinary2007PR3K writes them: base string, unused Boolean, started and completed
  ''' flags and dates, current and previous step, initial quantity, an unused Double, and the step
  ''' count.
  ''' </summary>
  Private Sub TradePlanFromBinary2007PR3K(ByVal sAccountName As String,
                                          ByVal sSymbol As String,
                                          ByVal sCountry As String,
                                          ByVal sExchange As String,
                                          ByVal nSymbolType As enuSymbolType,
                                          ByVal nPeriodicity As enuPeriodicity,
                                          ByVal nCompression As Short,
                                          ByVal oOTUtility As IOTUtility,
                                          ByVal oReader As BinaryReader,
                                          ByRef oTradePlan As ITradePlan)

    Dim lIndex As Int32
    Dim lNumSteps As Int32
    Dim oStep As ITradeStep

    oTradePlan.AccountName = sAccountName
    oTradePlan.Symbol = sSymbol
    oTradePlan.Country = sCountry
    oTradePlan.Exchange = sExchange
    oTradePlan.SymbolType = nSymbolType
    oTradePlan.Periodicity = nPeriodicity
    oTradePlan.Compression = nCompression

    oTradePlan.TradePlanBase = oReader.ReadString
    oReader.ReadBoolean() 'no longer used
    oTradePlan.Started = oReader.ReadBoolean
    oTradePlan.Completed = oReader.ReadBoolean
    oTradePlan.StartDate = Date.FromOADate(oReader.ReadDouble)
    oTradePlan.CompletedDate = Date.FromOADate(oReader.ReadDouble)
    oTradePlan.CurrentStep = oReader.ReadInt32
    oTradePlan.PreviousStep = oReader.ReadInt32
    oTradePlan.InitialQuantity = oReader.ReadSingle
    oReader.ReadDouble() 'no longer used

    lNumSteps = oReader.ReadInt32

    ' A step count of zero or less leaves the plan with no steps, as the loop body never runs.
    For lIndex = 0 To lNumSteps - 1
      oStep = New CTradeStep
      TradeStepFromBinary2007PR3K(oReader, oOTUtility, oStep)
      oTradePlan.AddTradeStep(oStep)
    Next

  End Sub

  ''' <summary>
  ''' Serializes the plan into a new MemoryStream and, when bAppendData is True, passes that stream
  ''' with the field to CDBUtils.AppendBinaryData; with False the bytes are built and dropped. The
  ''' writer is closed only after that call, since closing it also closes the MemoryStream.
  ''' </summary>
  Private Sub TradePlanToBinary2007PR3K(ByRef oTradePlan As ITradePlan,
                                        ByVal bAppendData As Boolean,
                                        ByVal oField As Field)

    Dim oMemStream As MemoryStream
    Dim oWriter As BinaryWriter

    oMemStream = New MemoryStream
    oWriter = New BinaryWriter(oMemStream)

    TradePlanToBinary2007PR3K(oTradePlan, oWriter)

    If bAppendData Then CDBUtils.AppendBinaryData(oMemStream, oField)

    oWriter.Close()

  End Sub

  ''' <summary>
  ''' Writes the header in exactly the order TradePlanFromBinary2007PR3K reads it, writing False and
  ''' CDbl(0) where the reader discards a Boolean and a Double.
  ''' </summary>
  Private Sub TradePlanToBinary2007PR3K(ByRef oTradePlan As ITradePlan,
                                        ByVal oWriter As BinaryWriter)

    Dim oStep As ITradeStep

    'Current version save

    With oTradePlan

      oWriter.Write(.TradePlanBase)
      oWriter.Write(False)
      oWriter.Write(.Started)
      oWriter.Write(.Completed)
      oWriter.Write(.StartDate.ToOADate)
      oWriter.Write(.CompletedDate.ToOADate)
      oWriter.Write(.CurrentStep)
      oWriter.Write(.PreviousStep)
      oWriter.Write(.InitialQuantity)
      oWriter.Write(CDbl(0))
      ' Steps are not filtered, so Steps.Count always equals the number of step records that
      ' follow.
      oWriter.Write(.Steps.Count)

      For Each oStep In .Steps
        TradeStepToBinary2007PR3K(oStep, oWriter)
      Next
    End With

  End Sub

  ''' <summary>
  ''' Reads a step: a Single and a Boolean that are discarded, the started and completed flags and
  ''' dates, then the condition count and that many conditions, each read into a new CTradeCondition
  ''' so its order list starts empty.
  ''' </summary>
  Private Sub TradeStepFromBinary2007PR3K(ByVal oReader As BinaryReader,
                                          ByVal oOTUtility As IOTUtility,
                                          ByRef oTradeStep As ITradeStep)

    Dim lIndex As Int32
    Dim lNumConditions As Int32
    Dim oCondition As ITradeCondition

    oReader.ReadSingle() 'no longer used
    oReader.ReadBoolean() 'no longer used
    oTradeStep.Started = oReader.ReadBoolean
    oTradeStep.Completed = oReader.ReadBoolean
    oTradeStep.StartDate = Date.FromOADate(oReader.ReadDouble)
    oTradeStep.CompletedDate = Date.FromOADate(oReader.ReadDouble)

    lNumConditions = oReader.ReadInt32

    For lIndex = 0 To lNumConditions - 1
      oCondition = New CTradeCondition
      TradeConditionFromBinary2007PR3K(oReader, oOTUtility, oCondition)
      oTradeStep.Conditions.Add(oCondition)
    Next

  End Sub

  ''' <summary>
  ''' Mirrors TradeStepFromBinary2007PR3K, writing CSng(0) and False where the reader discards a
  ''' Single and a Boolean.
  ''' </summary>
  Private Sub TradeStepToBinary2007PR3K(ByVal oTradeStep As ITradeStep,
                                        ByVal oWriter As BinaryWriter)

    Dim oCondition As ITradeCondition

    oWriter.Write(CSng(0))
    oWriter.Write(False)
    oWriter.Write(oTradeStep.Started)
    oWriter.Write(oTradeStep.Completed)
    oWriter.Write(oTradeStep.StartDate.ToOADate)
    oWriter.Write(oTradeStep.CompletedDate.ToOADate)
    ' The count precedes the records, so conditions are counted in a first pass: three conditions
    ' with one Undefined writes 2 and then two records, which is how conditions downgraded by the
    ' reader drop out on re-save.
    Dim nCount As Integer
    For Each oCondition In oTradeStep.Conditions
      If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nCount += 1
    Next
    oWriter.Write(nCount)

    For Each oCondition In oTradeStep.Conditions
      If oCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
        TradeConditionToBinary2007PR3K(oCondition, oWriter)
      End If
    Next

  End Sub

  ''' <summary>
  ''' Same layout as the PR3I condition reader except that the stop record carries an Int32
  ''' EntryCalcOption between the parameter values and UseClosePrice.
  ''' </summary>
  Private Sub TradeConditionFromBinary2007PR3K(ByVal oReader As System.IO.BinaryReader,
                                         ByVal oOTUtility As IOTUtility,
                                         ByRef oTradeCondition As ITradeCondition)

    Dim lIndex As Int32
    Dim iStringLen As Int32
    Dim dStopOffset As Single
    Dim sStopParameter As String
    Dim nStopParamCount As Int32
    Dim sStopSCTName As String
    Dim colSDKCollection As SortedList

    colSDKCollection = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)

    oTradeCondition.ConditionType = oReader.ReadInt16
    oTradeCondition.VirtualType = oReader.ReadInt16
    oReader.ReadBoolean() 'no longer used

    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
      oTradeCondition.Orders.Add(New CTradePlanOrder)
      OrderDetailsFromBinary2007PR3K(oReader, oTradeCondition.Orders.Item(0))
    End If

    ' Virtual always carries a stop record; Both carries one only when VirtualType is the stop
    ' type, otherwise reading goes straight from the order record to the trailer.
    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth AndAlso oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop) Then
      iStringLen = oReader.ReadByte
      sStopSCTName = oReader.ReadChars(iStringLen)
      nStopParamCount = oReader.ReadInt32

      If colSDKCollection.ContainsKey(sStopSCTName) Then
        oTradeCondition.Stop = oOTUtility.CreateStop(colSDKCollection.Item(sStopSCTName))
      End If

      If (Not oTradeCondition.Stop Is Nothing) AndAlso oTradeCondition.Stop.Compiled Then
        For lIndex = 0 To nStopParamCount - 1
          iStringLen = oReader.ReadByte
          sStopParameter = oReader.ReadChars(iStringLen)
          dStopOffset = oReader.ReadSingle
          If StrComp(sStopParameter, oTradeCondition.Stop.ParameterName(lIndex), CompareMethod.Text) = 0 Then
            oTradeCondition.Stop.ParameterValue(lIndex) = dStopOffset
          End If
        Next
        oTradeCondition.Stop.EntryCalcOption = oReader.ReadInt32  'New method for breakeven
        oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean

        oTradeCondition.Stop.Unit = oReader.ReadInt16
      Else
        ' As in the PR3I reader, a missing or uncompiled stop downgrades the type; for example a
        ' Both condition with an unknown stop name ends as Order with its order intact.
        oTradeCondition.Stop = Nothing
        If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
          oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
        Else
          oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
        End If

        For lIndex = 0 To nStopParamCount - 1
          iStringLen = oReader.ReadByte
          oReader.ReadChars(iStringLen)
          oReader.ReadSingle()
        Next
        ' These three reads match EntryCalcOption, UseClosePrice and Unit in the branch above, so
        ' both paths leave the reader at the start of the trailer.
        oReader.ReadInt32()
        oReader.ReadBoolean()
        oReader.ReadInt16()
      End If
    End If

    oTradeCondition.ModifiedEntry = oReader.ReadDouble
    oTradeCondition.DateSatisfied = Date.FromOADate(oReader.ReadDouble)
    oTradeCondition.DateModified = Date.FromOADate(oReader.ReadDouble)
    oTradeCondition.ConditionMet = oReader.ReadBoolean
    oTradeCondition.Satisfied = oReader.ReadBoolean
    oTradeCondition.NextStep = oReader.ReadInt32
    oTradeCondition.VBARule = oReader.ReadString
    oTradeCondition.StopAlwaysActive = oReader.ReadBoolean

  End Sub

  ''' <summary>
  ''' Same layout as the PR3I order reader; here the route remap at the end is saved, since
  ''' UpdateActivePlans2007PR3K writes each plan back.
  ''' </summary>
  Private Sub OrderDetailsFromBinary2007PR3K(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

    '------------------------------------------------------------------------------
    'Procedure:  OrderDetailsFromBinary
    'Purpose:    Restores the Order Details from the passed oBin BinaryReader
    '------------------------------------------------------------------------------
    oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
    oTradePlanOrder.OrderFilled = oBin.ReadBoolean
    oTradePlanOrder.OrderError = oBin.ReadBoolean
    oTradePlanOrder.OrderRoute = CBinaryUtils.StringFromBinary(oBin)                    'Required for new route model
    oTradePlanOrder.OrderToken = CBinaryUtils.StringFromBinary(oBin)                    'Required for new route model
    oTradePlanOrder.OrderNumber = CBinaryUtils.StringFromBinary(oBin)                    'Required for new route model
    oTradePlanOrder.OrderEvent = oBin.ReadInt16
    oTradePlanOrder.OrderAction = oBin.ReadInt16
    oTradePlanOrder.OrderType = oBin.ReadInt16
    oTradePlanOrder.OrderTIF = oBin.ReadInt16
    oTradePlanOrder.ATRPeriods = oBin.ReadInt32
    oTradePlanOrder.TimeLimit = oBin.ReadInt32
    oTradePlanOrder.Quantity = oBin.ReadSingle
    oTradePlanOrder.QuantityPercent = oBin.ReadSingle

    oBin.ReadInt32() 'No Op - Obsolete LimitPoints
    oTradePlanOrder.LimitOffset = oBin.ReadDouble
    oBin.ReadDouble() 'No Op - Obsolete LimitFixedPrice
    oTradePlanOrder.StopOffset = oBin.ReadDouble
    oBin.ReadDouble() 'No Op - Obsolete StopPoints
    oBin.ReadDouble() 'No Op - Obsolete StopFixedPrice
    oBin.ReadDouble() 'No Op - Obsolete BreakevenPoints
    oBin.ReadDouble() 'No Op - Obsolete BreakevenTrigger
    oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
    oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
    oTradePlanOrder.LimitOffsetDirection = oBin.ReadInt16
    oTradePlanOrder.LimitOffsetUnit = oBin.ReadInt16
    oBin.ReadInt16() 'No Op - Obsolete StopPointsBasedOnOposite


    oBin.ReadInt16() 'No Op - Obsolete LimitPointsBasedOnOposite
    oBin.ReadInt16() 'No Op - Obsolete ReversePosition
    oBin.ReadInt16() 'No Op - Obsolete BreakevenAddPoints
    oBin.ReadInt16() 'no longer used
    oBin.ReadInt16() 'no longer used
    oBin.ReadInt16() 'no longer used
    oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
    oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
    oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
    oTradePlanOrder.ExecutedPrice = oBin.ReadDouble
    ' StrComp with CompareMethod.Text ignores case, so any casing of this route name is remapped.
    If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then
      oTradePlanOrder.OrderRoute = "Default"
    End If

  End Sub

#End Region

#Region "2007 PR4F"

  ''' <summary>
  ''' Same [INI] trim and version stamp as the PR3J step, without clearing the progress caption.
  ''' </summary>
  Private Sub UpdateTo2007PR4F(ByVal oDatabase As Database,
                               ByRef sVersion As String)

    'Force removal of unncessary entries
    sVersion = "2007 PR4F"
    Dim sSQL As String = "Delete From [INI] Where ([Section] <> 'Brokerage Settings' And [Item] <> 'Default Broker') AND ([Section] <> 'Default' And [Item] <> 'Version') AND ([Section] <> 'TradePlans' And [Item] <> 'DefaultPlan')"
    oDatabase.Execute(sSQL)

    sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

  End Sub

#End Region

#Region "2007 PR4H"

  ''' <summary>
  ''' Keeps one active plan date per eight-column identity key, then replaces the table's indexes
  ''' with a primary key on those eight columns and drops [StartDate].
  ''' </summary>
  Private Sub UpdateTo2007PR4H(ByVal oDatabase As Database,
                               ByRef sVersion As String)

    Dim dStartDate As Date
    Dim nSymbolType As enuSymbolType
    Dim nCompression As Short
    Dim nPeriodicity As enuPeriodicity
    Dim sAccount As String
    Dim sSQL As String
    Dim sBrokerage As String, sSymbol As String, sCountry As String
    Dim sExchange As String
    Dim sKey As String
    Dim colAddedPlans As New StringCollection
    Dim rsTradePlans As Recordset
    Dim oTable As TableDef
    Dim oIndex As Index

    sVersion = "2007 PR4H"

    'Remove all inactive trade plans
    sSQL = "Delete From [TradePlans] Where [Active] = 0"
    ' Jet stores True as -1 and False as 0, so this deletes plans flagged inactive and the next
    ' query selects active ones.
    oDatabase.Execute(sSQL)

    'Remove any unused active plans, they can skew the results
    sSQL = "Select * From [TradePlans] Where [Active] = -1 Order By [StartDate] Desc"

    ' Rows arrive with the newest StartDate first, so the first row seen for each key carries the
    ' latest date, and that date is the one kept.
    rsTradePlans = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenForwardOnly)

    Do Until rsTradePlans.EOF
      sBrokerage = rsTradePlans.Fields("Brokerage").Value
      sSymbol = rsTradePlans.Fields("Symbol").Value
      sCountry = rsTradePlans.Fields("Country").Value
      sExchange = rsTradePlans.Fields("Exchange").Value
      nSymbolType = rsTradePlans.Fields("SymbolType").Value
      nPeriodicity = rsTradePlans.Fields("Periodicity").Value
      nCompression = rsTradePlans.Fields("Compression").Value
      sAccount = rsTradePlans.Fields("AccountName").Value
      dStartDate = rsTradePlans.Fields("StartDate").Value

      ' The key joins the eight identity columns with semicolons, for example
      ' "Broker;ABC;US;EX;1;2;5;Main"; colAddedPlans makes the delete run once per key, at its
      ' newest row.
      sKey = sBrokerage & ";" & sSymbol & ";" & sCountry & ";" & sExchange & ";" & CStr(nSymbolType) & ";" & CStr(nPeriodicity) & ";" & CStr(nCompression) & ";" & sAccount
      If Not colAddedPlans.Contains(sKey) Then
        ' This removes rows that match the key's eight columns but have a different StartDate.
        ' Rows sharing this StartDate remain.
        sSQL = "Delete From [TradePlans] Where [Brokerage] = '" & SQLFixup(sBrokerage) & "' AND " & _
               "      [Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
               "      [Country] = '" & SQLFixup(sCountry) & "' AND " & _
               "      [Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
               "      [SymbolType] = " & CStr(nSymbolType) & " AND " & _
               "      [Periodicity] = " & CStr(nPeriodicity) & " AND " & _
               "      [Compression] = " & CStr(nCompression) & " AND " & _
               "      [AccountName] = '" & SQLFixup(sAccount) & "' AND " & _
               "      [StartDate] <> #" & DateFormatToUS(dStartDate) & "#"
        ' Jet reads a #-delimited date literal in month/day/year order regardless of locale.
        oDatabase.Execute(sSQL)
        colAddedPlans.Add(sKey)
      End If
      rsTradePlans.MoveNext()
    Loop

    rsTradePlans.Close()

    'Remove the existing indexes
    oTable = oDatabase.TableDefs("TradePlans")
    ' Every index, the old primary key included, is dropped before [StartDate] is removed and the
    ' new key added, because Jet will not drop a column an index still uses and a table holds only
    ' one primary key.
    oTable.Indexes.Refresh()

    For Each oIndex In oTable.Indexes
      sSQL = "Drop Index [" & oIndex.Name & "] On [TradePlans]"
      oDatabase.Execute(sSQL)
      ' Refreshing after each drop keeps the collection in step with the indexes still on the
      ' table.
      oTable.Indexes.Refresh()
    Next

    'Remove [StartDate]
    sSQL = "Alter Table [TradePlans] Drop [StartDate]"
    oDatabase.Execute(sSQL)

    'Create a new primary key that should guarantee uniqueness
    sSQL = "Alter Table [TradePlans] Add Primary Key ([Brokerage], [Symbol], [Country], [Exchange], [SymbolType], [Periodicity], [Compression], [AccountName]) PrimaryKey"
    ' The key uses the same eight columns as the duplicate check above, and Jet refuses a primary
    ' key over duplicate values, which is why the deletes must run first.
    oDatabase.Execute(sSQL)

    'Update Version
    sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

  End Sub

#End Region

#Region "2007 PR4M"

  ''' <summary>
  ''' Sets a progress caption, calls UpdatePositions4M for each paper account name with both False
  ''' and True and for the last account name with False only, then stamps the version and clears the
  ''' caption.
  ''' </summary>
  Private Sub UpdateTo2007PR4M(ByVal oDatabase As Database,
                               ByRef sVersion As String)
    Dim sSQL As String

    goProcess.ProcessMajor = TL("Updating Orders and Positions Structure.")
    sVersion = "2007 PR4M"

    UpdatePositions4M(oDatabase, "Paper", False)
    UpdatePositions4M(oDatabase, "Paper", True)
    UpdatePositions4M(oDatabase, "Paper-LabMode", False)
    UpdatePositions4M(oDatabase, "Paper-LabMode", True)
    UpdatePositions4M(oDatabase, "Paper-GameMode", False)
    UpdatePositions4M(oDatabase, "Paper-GameMode", True)
    UpdatePositions4M(oDatabase, "MB Trading", False)

    'Update Version
    sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
    oDatabase.Execute(sSQL)

    goProcess.ProcessMajor = ""

  End Sub

#End Region

End Module

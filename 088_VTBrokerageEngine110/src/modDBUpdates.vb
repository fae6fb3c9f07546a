' Upgrades an older trade-plan database to the current schema version, one step at a time.
' UpdateDB reads the stored version string and runs a chain of step routines. The steps shown here
' take sVersion ByRef, set it to the version they produce, and write that value into the Version
' table, so the next If in the chain matches and the upgrades cascade from whatever version was
' found. The 2006 PR2A step rewrites the binary TradePlanData blobs in Templates and TradePlans.
' It parses each blob with the 2A readers into CTradePlan objects and writes the result back with
' the 2A writers. The 2006 PR2C step follows the same pattern: set the version, convert, then
' record the version.
Imports System.IO
Imports ZenveLor.modLocalize
Imports ZenveLor.modMain
Imports VelnoMex.CDBUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.CVTTable
Imports VelnoMex.modStringUtils
Imports ZenveLor.modTradeUtils
Imports ZenveLor
Imports SyvaNo.CBinaryUtils
Imports SyvaNo.CObjectList
Imports SyvaNo.CSecurities
Imports VTTradePlanEngine110
Imports VelnoMex
Imports VTGateway110
Imports VTBrokerageUI110.frmTradePlan

Partial Module modDBUpdates

  Private Const PRIMARY_KEY As String = "PrimaryKey"

  ''' <summary>
  ''' Runs every pending upgrade step against the database. All comparisons use CompareMethod.Text,
  ''' so version strings match regardless of case. Each If tests the value left in sVersion by the
  ''' previous step, so the order of the blocks is the order of the upgrades. A version string that
  ''' matches none of the checks runs no step at all.
  ''' </summary>
  Friend Sub UpdateDB(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility)

    Dim sVersion As String

    ' Make sure the version table exists...
    If (Not TableExists(oDatabase, "Version")) Then
      ' A database without a Version table gets one before its version is read, so
      ' GetVersionNumber below always has a table to read from.
      AddVersionTable(oDatabase)
    End If

    sVersion = GetVersionNumber(oDatabase)

    ' The database is already at the newest version this chain handles, so nothing runs.
    If (StrComp(sVersion, "2016 PR3D", CompareMethod.Text) = 0) Then
      Exit Sub
    End If

    ' Update to 2006 PR2A (Trade Plans)...
    If (StrComp(sVersion, "2006", CompareMethod.Text) = 0) Then 
      ' Start of the chain. A plain "2006" database first has its trade-plan blobs converted, and
      ' every later block can then match in turn.
      UpdateTo2006PR2A(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2006 PR2C (Orders and Positions)...
    If (StrComp(sVersion, "2006 PR2A", CompareMethod.Text) = 0) Then
      UpdateTo2006PR2C(oDatabase, sVersion)
    End If

    ' Update to 2006 PR3D (Filters Optimization)...
    If (StrComp(sVersion, "2006 PR2C", CompareMethod.Text) = 0) Then
      UpdateTo2006PR3D(oDatabase, sVersion)
    End If

    ' Update to 2006 PR3G (Cash Account)...
    If (StrComp(sVersion, "2006 PR3D", CompareMethod.Text) = 0) Then
      UpdateTo2006PR3G(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2006 PR4A (Account Names)...
    If (StrComp(sVersion, "2006 PR3G", CompareMethod.Text) = 0) Then
      UpdateTo2006PR4A(oDatabase,oOTUtility, sVersion)
    End If

    ' Update to 2006 PR4B (Modified Value)...
    If (StrComp(sVersion, "2006 PR4A", CompareMethod.Text) = 0) Then
      UpdateTo2006PR4B(oDatabase, sVersion)
    End If

    ' Update to 2006 PR4C (Order)...
    If (StrComp(sVersion, "2006 PR4B", CompareMethod.Text) = 0) Then
      UpdateTo2006PR4C(oDatabase, sVersion)
    End If

    ' Update to 2006 PR4G (CloseExitValue)...
    If (StrComp(sVersion, "2006 PR4C", CompareMethod.Text) = 0) Then
      UpdateTo2006PR4G(oDatabase, sVersion)
    End If

    ' Update to 2006 PR5A (Optimization Project)
    If (StrComp(sVersion, "2006 PR4G", CompareMethod.Text) = 0) Then
      UpdateTo2006PR5A(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2006 PR5B (TradeStepOrder Content)
    If (StrComp(sVersion, "2006 PR5A", CompareMethod.Text) = 0) Then
      UpdateTo2006PR5B(oDatabase, sVersion)
    End If

    ' Update to 2006 PR5D (TradeCondition ModifiedEntry)
    If (StrComp(sVersion, "2006 PR5B", CompareMethod.Text) = 0) Then
      UpdateTo2006PR5D(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2006 PR5H
    If (StrComp(sVersion, "2006 PR5D", CompareMethod.Text) = 0) Then
      UpdateTo2006PR5H(oDatabase, sVersion)
    End If

    ' Update to 2006 PR5K
    If (StrComp(sVersion, "2006 PR5H", CompareMethod.Text) = 0) Then
      UpdateTo2006PR5K(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2007 PR2C
    If (StrComp(sVersion, "2006 PR5K", CompareMethod.Text) = 0) Then
      UpdateTo2007PR2C(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2007 PR3A
    If (StrComp(sVersion, "2007 PR2C", CompareMethod.Text) = 0) Then
      UpdateTo2007PR3A(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2007 PR3B
    If (StrComp(sVersion, "2007 PR3A", CompareMethod.Text) = 0) Then
      UpdateTo2007PR3B(oDatabase, sVersion)
    End If

    ' Update to 2007 PR3D
    If (StrComp(sVersion, "2007 PR3B", CompareMethod.Text) = 0) Then
      UpdateTo2007PR3D(oDatabase, sVersion)
    End If

    ' Update to 2007 PR3E
    If (StrComp(sVersion, "2007 PR3D", CompareMethod.Text) = 0) Then
      UpdateTo2007PR3E(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2007 PR3G
    If (StrComp(sVersion, "2007 PR3E", CompareMethod.Text) = 0) Then
      UpdateTo2007PR3G(oDatabase, sVersion)
    End If

    ' Update to 2007 PR3I
    If (StrComp(sVersion, "2007 PR3G", CompareMethod.Text) = 0) Then
      UpdateTo2007PR3I(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2007 PR3J
    If (StrComp(sVersion, "2007 PR3I", CompareMethod.Text) = 0) Then
      UpdateTo2007PR3J(oDatabase, sVersion)
    End If

    ' Update to 2007 PR3K
    If (StrComp(sVersion, "2007 PR3J", CompareMethod.Text) = 0) Then
      UpdateTo2007PR3K(oDatabase, oOTUtility, sVersion)
    End If

    ' Update to 2007 PR4F
    If (StrComp(sVersion, "2007 PR3K", CompareMethod.Text) = 0) Then
      UpdateTo2007PR4F(oDatabase, sVersion)
    End If

    ' Update to 2007 PR4H
    If (StrComp(sVersion, "2007 PR4F", CompareMethod.Text) = 0) Then
      UpdateTo2007PR4H(oDatabase, sVersion)
    End If

    '' Update to 2007 PR4M
    If (StrComp(sVersion, "2007 PR4H", CompareMethod.Text) = 0) Or _
      (StrComp(sVersion, "2007 PR4I", CompareMethod.Text) = 0) Then ' Do not remove!!
      ' Both 2007 PR4H and 2007 PR4I lead into the same step, so a database recorded at either
      ' version continues the chain from here.
      UpdateTo2007PR4M(oDatabase, sVersion)
    End If

    '' Update to 2008 PR1A
    If (StrComp(sVersion, "2007 PR4M", CompareMethod.Text) = 0) Then
      UpdateTo2008PR1A(oDatabase, sVersion)
    End If

    '' Update to 2008 PR2A
    If (StrComp(sVersion, "2008 PR1A", CompareMethod.Text) = 0) Then
      UpdateTo2008PR2A(oDatabase, sVersion)
    End If

    '' Update to 2008 PR2B
    If (StrComp(sVersion, "2008 PR2A", CompareMethod.Text) = 0) Then
      UpdateTo2008PR2B(oDatabase, sVersion)
    End If

    '' Update to 2008 PR2E
    If (StrComp(sVersion, "2008 PR2B", CompareMethod.Text) = 0) Then
      UpdateTo2008PR2E(oDatabase, sVersion)
    End If

    '' Update to 2008 PR3D
    If (StrComp(sVersion, "2008 PR2E", CompareMethod.Text) = 0) Then
      UpdateTo2008PR3D(oDatabase, sVersion)
    End If

    '' Update to 2008 PR3M
    If (StrComp(sVersion, "2008 PR3D", CompareMethod.Text) = 0) Then
      UpdateTo2008PR3M(oDatabase, sVersion)
    End If

    '' Update to 2009 R1
    If (StrComp(sVersion, "2008 PR3M", CompareMethod.Text) = 0) Then
      UpdateTo2009R1(oDatabase, sVersion)
    End If

    '' Update to 2009 PR2D
    If (StrComp(sVersion, "2009 R1", CompareMethod.Text) = 0) Then
      UpdateTo2009PR2D(oDatabase, sVersion)
    End If

    '' Update to 2010 PR2B
    If (StrComp(sVersion, "2009 PR2D", CompareMethod.Text) = 0) Then
      UpdateTo2010PR2B(oDatabase, sVersion)
    End If

    '' Update to 2010 PR3A
    If (StrComp(sVersion, "2010 PR2B", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3A(oDatabase, sVersion)
    End If

    '' Update to 2010 PR3G
    If (StrComp(sVersion, "2010 PR3A", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3G(oDatabase, oOTUtility, sVersion)
    End If

    '' Update to 2010 PR3H
    If (StrComp(sVersion, "2010 PR3G", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3H(oDatabase, oOTUtility, sVersion)
    End If

    '' Update to 2010 PR3I
    If (StrComp(sVersion, "2010 PR3H", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3I(oDatabase, oOTUtility, sVersion)
    End If

    '' Update to 2010 PR3J
    If (StrComp(sVersion, "2010 PR3I", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3J(oDatabase, sVersion)
    End If

    '' Update to 2010 PR3K
    If (StrComp(sVersion, "2010 PR3J", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3K(oDatabase, oOTUtility, sVersion)
    End If

    '' Update to 2010 PR3L
    If (StrComp(sVersion, "2010 PR3K", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3L(oDatabase, oOTUtility, sVersion)
    End If

    '' Update to 2010 PR3M
    If (StrComp(sVersion, "2010 PR3L", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3M(oDatabase, sVersion)
    End If

    '' Update to 2010 PR3N
    If (StrComp(sVersion, "2010 PR3M", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3N(oDatabase, sVersion)
    End If

    '' Update to 2010 PR3O
    If (StrComp(sVersion, "2010 PR3N", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3O(oDatabase, sVersion)
    End If

    '' Update to 2010 PR3P
    If (StrComp(sVersion, "2010 PR3O", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3P(oDatabase, sVersion)
    End If

    '' Update to 2010 PR3Q
    If (StrComp(sVersion, "2010 PR3P", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3Q(oDatabase, sVersion)
    End If

    '' Update to 2010 PR3X
    If (StrComp(sVersion, "2010 PR3Q", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3X(oDatabase, sVersion)
    End If

    '' Update to 2010 PR3Y
    If (StrComp(sVersion, "2010 PR3X", CompareMethod.Text) = 0) Then
      UpdateTo2010PR3Y(oDatabase, sVersion)
    End If

    '' Update to 2010 PR5F
    If (StrComp(sVersion, "2010 PR3Y", CompareMethod.Text) = 0) Then
      UpdateTo2010PR5F(oDatabase, sVersion)
    End If

    '' Update to 2011 R1
    If (StrComp(sVersion, "2010 PR5F", CompareMethod.Text) = 0) Then
      UpdateTo2011R1(oDatabase, sVersion)
    End If

    '' Update to 2011 PR2K
    If (StrComp(sVersion, "2011 R1", CompareMethod.Text) = 0) Then
      UpdateTo2011PR2K(oDatabase, sVersion)
    End If

    '' Update to 2011 PR3A
    If (StrComp(sVersion, "2011 PR2J", CompareMethod.Text) = 0) OrElse (StrComp(sVersion, "2011 PR2K", CompareMethod.Text) = 0) Then
      ' 2011 PR2J joins the chain here, as well as 2011 PR2K.
      UpdateTo2011PR3A(oDatabase, sVersion)
    End If

    '' Update to 2011 PR3L
    If (StrComp(sVersion, "2011 PR3A", CompareMethod.Text) = 0) Then
      UpdateTo2011PR3L(oDatabase, oOTUtility, sVersion)
    End If

    '' Update to 2011 PR3X
    If (StrComp(sVersion, "2011 PR3L", CompareMethod.Text) = 0) Then
      UpdateTo2011PR3X(oDatabase, oOTUtility, sVersion)
    End If

    '' Update to 2011 PR3Y
    If (StrComp(sVersion, "2011 PR3X", CompareMethod.Text) = 0) Then
      UpdateTo2011PR3Y(oDatabase, sVersion)
    End If

    '' Update to 2012 R1A
    If (StrComp(sVersion, "2011 PR3Y", CompareMethod.Text) = 0) Then
      UpdateTo2012R1A(oDatabase, sVersion)
    End If

    '' Update to 2012 PR2E
    If (StrComp(sVersion, "2012 R1A", CompareMethod.Text) = 0) Then
      UpdateTo2012R2E(oDatabase, sVersion)
    End If

    '' Update to 2013 R2G
    If (StrComp(sVersion, "2012 PR2E", CompareMethod.Text) = 0) Then
      UpdateTo2013R2G(oDatabase, oOTUtility, sVersion)
    End If

    '' Update to 2016 R1
    If (StrComp(sVersion, "2013 PR2G", CompareMethod.Text) = 0) Then
      UpdateTo2016R1(oDatabase, sVersion)
    End If

    '' Update to 2016 PR3A
    If (StrComp(sVersion, "2016 R1", CompareMethod.Text) = 0) Then
      UpdateTo2016PR3A(oDatabase, oOTUtility, sVersion)
    End If

    '' Update to 2016 PR3D
    If (StrComp(sVersion, "2016 PR3A", CompareMethod.Text) = 0) Then
      UpdateTo2016PR3D(oDatabase, oOTUtility, sVersion)
    End If
  End Sub


  ''' <summary>
  ''' Converts every trade-plan blob to the 2006 PR2A layout. sVersion is set first, so the caller's
  ''' next check sees the new value on return. The Version table is rewritten only after both
  ''' conversions return, so an exception in either one leaves the stored number unchanged.
  ''' </summary>
  Private Sub UpdateTo2006PR2A(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)

    Dim sSQL As String

    goProcess.ProcessMajor = TL("Updating Trade Plans.")

    ' Set the version...
    sVersion = "2006 PR2A"

    ' Update trade plans in templates...
    UpdateTemplates2A(oDatabase, oOTUtility)

    ' Update trade plans in trade plans table...
    UpdateTradePlans2A(oDatabase, oOTUtility)

    ' Update the version...
    sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
    ' The Update has no Where clause, so every row of the Version table receives the new number.
    oDatabase.Execute(sSQL)

    ' Clears the progress caption set at the start of this step.
    goProcess.ProcessMajor = ""

  End Sub

  ''' <summary>
  ''' Rewrites each template's TradePlanData in place. Templates supply no account or symbol columns
  ''' here, so the plan is read with empty strings, symbol type -1, all periodicities and
  ''' compression 0. These placeholders never reach the blob, because TradePlanToBinary2A stores
  ''' only the plan's state and steps.
  ''' </summary>
  Private Sub UpdateTemplates2A(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility)

    Dim oWriter As BinaryWriter
    Dim oReader As BinaryReader
    Dim oRS As dao.Recordset
    Dim sSQL As String
    Dim oStream As MemoryStream
    Dim oTradePlan As CTradePlan

    sSQL = "Select [TradePlanData] From [Templates]"
    ' A dynaset is opened because rows are edited while the loop walks through them.
    oRS = oDatabase.OpenRecordset(sSQL, Type:=dao.RecordsetTypeEnum.dbOpenDynaset)

    Do While (Not oRS.EOF)
      oTradePlan = New CTradePlan
      oReader = ReadBinaryData(oRS.Fields("TradePlanData"))
      TradePlanFromBinary2A("", "", "", "", -1, enuPeriodicity.enuPeriodAll, 0, oOTUtility, oTradePlan, oReader)
      ' A fresh stream per row receives the re-encoded plan, which is handed to AppendBinaryData
      ' while the row is in edit mode and then committed by Update.
      oStream = New MemoryStream
      oWriter = New BinaryWriter(oStream)
      TradePlanToBinary2A(oTradePlan, oWriter)
      oRS.Edit()
      AppendBinaryData(oStream, oRS.Fields("TradePlanData"))
      oRS.Update(, False)
      oReader.Close()
      oReader = Nothing
      oTradePlan = Nothing
      oWriter.Close()
      oWriter = Nothing
      oStream = Nothing
      oRS.MoveNext()
    Loop

    oRS.Close()

  End Sub

  ''' <summary>
  ''' Same read, convert and write loop as UpdateTemplates2A. Here each plan's account, symbol,
  ''' country, exchange, symbol type, periodicity and compression come from its own row and are
  ''' assigned before its blob is parsed.
  ''' </summary>
  Private Sub UpdateTradePlans2A(ByVal oDatabase As dao.Database, ByVal oOTUtility As IOTUtility)

    Dim oWriter As BinaryWriter
    Dim oReader As BinaryReader
    Dim oRS As dao.Recordset
    Dim sSQL As String
    Dim oStream As MemoryStream
    Dim oTradePlan As CTradePlan
    Dim sAccountNumber As String
    Dim sSymbol As String
    Dim sCountry As String
    Dim sExchange As String
    Dim nSymbolType As enuSymbolType
    Dim nPeriodicity As enuPeriodicity
    Dim nCompression As Int16

    sSQL = "Select [AccountNumber], [Symbol], [Country], [Exchange], " _
      & "[SymbolType],        [Periodicity], [Compression], [TradePlanData] " _
      & "From [TradePlans]"
    oRS = oDatabase.OpenRecordset(sSQL, Type:=dao.RecordsetTypeEnum.dbOpenDynaset)

    Do While (Not oRS.EOF)
      sAccountNumber = CType(oRS.Fields("AccountNumber").Value, String)
      sSymbol = CType(oRS.Fields("Symbol").Value, String)
      sCountry = CType(oRS.Fields("Country").Value, String)
      sExchange = CType(oRS.Fields("Exchange").Value, String)
      nSymbolType = CType(oRS.Fields("SymbolType").Value, enuSymbolType)
      nPeriodicity = CType(oRS.Fields("Periodicity").Value, enuPeriodicity)
      nCompression = CType(oRS.Fields("Compression").Value, Int16)
      oReader = ReadBinaryData(oRS.Fields("TradePlanData"))
      oTradePlan = New CTradePlan
      TradePlanFromBinary2A(sAccountNumber, sSymbol, _
        sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, _
        oOTUtility, oTradePlan, oReader)
      oStream = New MemoryStream
      oWriter = New BinaryWriter(oStream)
      TradePlanToBinary2A(oTradePlan, oWriter)
      oRS.Edit()
      AppendBinaryData(oStream, oRS.Fields("TradePlanData"))
      oRS.Update(, False)
      oReader.Close()
      oReader = Nothing
      oTradePlan = Nothing
      oWriter.Close()
      oWriter = Nothing
      oStream = Nothing
      oRS.MoveNext()
    Loop

    oRS.Close()

  End Sub

  ''' <summary>
  ''' Writes the 2A plan layout: Started, CurrentStep, PreviousStep and InitialQuantity, then the
  ''' step count, then each step. Account and symbol details are not part of the blob.
  ''' </summary>
  Private Sub TradePlanToBinary2A(ByVal oTradePlan As ITradePlan, ByVal oWriter As BinaryWriter)

    Dim oTradeStep As CTradeStep

    oWriter.Write(oTradePlan.Started)
    oWriter.Write(oTradePlan.CurrentStep)
    oWriter.Write(oTradePlan.PreviousStep)
    oWriter.Write(oTradePlan.InitialQuantity)
    oWriter.Write(oTradePlan.Steps.Count)
    For Each oTradeStep In oTradePlan.Steps
      TradeStepToBinary2A(oTradeStep, oWriter)
    Next

  End Sub

  ''' <summary>
  ''' Reads a plan in the order TradePlanToBinary2A writes it. The context values passed in are
  ''' assigned first. Then the header is read as Boolean, Int32, Int32 and Single, followed by an
  ''' Int32 step count. A count of 0 or less runs no iterations and leaves the plan with no steps.
  ''' </summary>
  Private Sub TradePlanFromBinary2A(ByVal sAccountNumber As String, _
    ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, _
    ByVal nCompression As Int16, ByVal oOTUtility As IOTUtility, _
    ByVal oTradePlan As ITradePlan, ByVal oReader As BinaryReader)

    Dim nSteps As Int32
    Dim nTradeStep As Int32
    Dim oTradeStep As CTradeStep

    oTradePlan.AccountName = sAccountNumber
    oTradePlan.Symbol = sSymbol
    oTradePlan.Country = sCountry
    oTradePlan.Exchange = sExchange
    oTradePlan.SymbolType = nSymbolType
    oTradePlan.Periodicity = nPeriodicity
    oTradePlan.Compression = nCompression
    oTradePlan.Started = oReader.ReadBoolean()
    oTradePlan.CurrentStep = oReader.ReadInt32()
    oTradePlan.PreviousStep = oReader.ReadInt32()
    oTradePlan.InitialQuantity = oReader.ReadSingle()

    ' Read all of the steps...
    nSteps = oReader.ReadInt32()

    For nTradeStep = 0 To nSteps - 1
      oTradeStep = New CTradeStep
      TradeStepFromBinary2A(oTradeStep, oReader, oOTUtility)
      oTradePlan.AddTradeStep(oTradeStep)
    Next

  End Sub

  ''' <summary>
  ''' Writes a step in the layout TradeStepFromBinary2A reads. The order price offset and the
  ''' leave-open flag are always written as 0 and False, so those two values are reset for every
  ''' converted step. Dates are stored as OLE Automation doubles.
  ''' </summary>
  Private Sub TradeStepToBinary2A(ByVal oTradeStep As ITradeStep, ByVal oWriter As BinaryWriter)

    Dim oTradeCondition As CTradeCondition

    oWriter.Write(CSng(0)) ' valOrderPriceOffset
    oWriter.Write(False) ' Open position before trading resumed.
    oWriter.Write(oTradeStep.Started)
    oWriter.Write(oTradeStep.Completed)
    oWriter.Write(oTradeStep.StartDate.ToOADate)
    oWriter.Write(oTradeStep.CompletedDate.ToOADate)
    oWriter.Write(oTradeStep.Conditions.Count)
    For Each oTradeCondition In oTradeStep.Conditions
      TradeConditionToBinary2A(oTradeCondition, oWriter)
    Next

  End Sub

  ''' <summary>
  ''' Reads the step header and then an Int32 count of conditions. The header is a Single offset, a
  ''' Boolean flag, Started, Completed and two OADate doubles. The offset and flag are read only to
  ''' advance the stream and are never stored on the step.
  ''' </summary>
  Private Sub TradeStepFromBinary2A(ByVal oTradeStep As ITradeStep, ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility)

    Dim oTradeCondition As CTradeCondition
    Dim sngOrderPriceOffset As Single
    Dim nConditions As Int32
    Dim nTradeCondition As Int32
    Dim bLeaveTradesOpen As Boolean

    sngOrderPriceOffset = oReader.ReadSingle()
    bLeaveTradesOpen = oReader.ReadBoolean()
    oTradeStep.Started = oReader.ReadBoolean()
    oTradeStep.Completed = oReader.ReadBoolean()
    oTradeStep.StartDate = DateTime.FromOADate(oReader.ReadDouble())
    oTradeStep.CompletedDate = DateTime.FromOADate(oReader.ReadDouble())

    ' Read all of the conditions...
    nConditions = oReader.ReadInt32()

    For nTradeCondition = 0 To nConditions - 1
      oTradeCondition = New CTradeCondition
      TradeConditionFromBinary2A(oTradeCondition, oReader, oOTUtility)
      oTradeStep.Conditions.Add(oTradeCondition)
    Next

  End Sub

  ''' <summary>
  ''' Parses one condition. An order block is present for enuOrder and enuBoth. A stop block is
  ''' present for enuVirtual, or for enuBoth when the virtual type is enuStop. All other fields
  ''' follow in a fixed order, so skipping or misreading any field shifts every later read in the
  ''' blob.
  ''' </summary>
  Private Sub TradeConditionFromBinary2A(ByVal oTradeCondition As ITradeCondition, ByVal oReader As BinaryReader, ByVal oOTUtility As IOTUtility)

    Dim slSDKCollection As SortedList
    Dim sngStopParameter As Single
    Dim nParameterNameLength As Int32
    Dim nParameters As Int32
    Dim nParameter As Int32
    Dim sStopClass As String
    Dim sParameterName As String

    ' Maps stop class names found in the blob to the values CreateStop is given.
    slSDKCollection = oOTUtility.GetSDKCollection(IOTUtility.enuSDKCollectionType.enuStops)
    oTradeCondition.ConditionType = CType(oReader.ReadInt16(), ITradeCondition.enuConditionType)
    oTradeCondition.VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)

    If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder) Or _
      (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth) Then
      oTradeCondition.Orders.Add(New CTradePlanOrder())
      ' The condition was just created, so the order added on the line above sits at index 0.
      OrderDetailsFromBinary2A(oReader, oTradeCondition.Orders(0))
    End If

    If (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual) Or _
      ((oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth) And _
      (oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop)) Then
      ' Each name is stored as a single length byte followed by its characters, so a name read
      ' here has at most 255 characters.
      nParameterNameLength = oReader.ReadByte()
      sStopClass = New String(oReader.ReadChars(nParameterNameLength))
      nParameters = oReader.ReadInt32()
      oTradeCondition.Stop = oOTUtility.CreateStop(CType(slSDKCollection(sStopClass), String))

      ' When a stop object exists its parameters are filled. Otherwise the Else branch still
      ' consumes the same bytes.
      If (oTradeCondition.Stop IsNot Nothing) Then
        For nParameter = 0 To nParameters - 1
          nParameterNameLength = oReader.ReadByte()
          sParameterName = New String(oReader.ReadChars(nParameterNameLength))
          sngStopParameter = oReader.ReadSingle()
          ' A stored value is applied only when its name matches the stop's parameter at the same
          ' index, ignoring case. For example, if the stop's parameters are Length and Factor and
          ' the stored pairs are Length=2 and Percent=5, Length becomes 2 and Factor keeps the
          ' value the stop was created with.
          If (StrComp(sParameterName, oTradeCondition.Stop.ParameterName(nParameter), CompareMethod.Text) = 0) Then
            oTradeCondition.Stop.ParameterValue(nParameter) = sngStopParameter
          End If
        Next nParameter
        oTradeCondition.Stop.UseClosePrice = oReader.ReadBoolean()
        oTradeCondition.Stop.Unit = CType(oReader.ReadInt16(), enuPriceUnit)
      Else
        ' There is no stop object to fill, so the parameters, the close-price flag and the unit
        ' are read and discarded. This keeps the reader aligned with the fields that follow.
        For nParameter = 0 To nParameters - 1
          nParameterNameLength = oReader.ReadByte()
          oReader.ReadChars(nParameterNameLength)
          oReader.ReadSingle()
        Next nParameter
        oReader.ReadBoolean() ' UseClosePrice
        oReader.ReadInt16() ' Unit
      End If
    End If

    ' These trailing fields are present for every condition type, whether or not an order or stop
    ' block came before them.
    oTradeCondition.ModifiedEntry = oReader.ReadDouble()
    oTradeCondition.DateSatisfied = DateTime.FromOADate(oReader.ReadDouble)
    oTradeCondition.ConditionMet = oReader.ReadBoolean()
    oTradeCondition.Satisfied = oReader.ReadBoolean()
    oTradeCondition.NextStep = oReader.ReadInt32()

  End Sub

  ''' <summary>
  ''' Reads one order's fields in the fixed order of the stored layout. The quantity denominator and
  ''' the limit and stop percentages have no counterpart on the order, so they are read only to move
  ''' past them. Removing any of these reads would shift everything after it.
  ''' </summary>
  Private Sub OrderDetailsFromBinary2A(ByVal oBin As BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

    oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean()
    oTradePlanOrder.OrderFilled = oBin.ReadBoolean()
    oTradePlanOrder.OrderError = oBin.ReadBoolean()
    oTradePlanOrder.OrderRoute = StringFromBinary(oBin)
    oTradePlanOrder.OrderToken = StringFromBinary(oBin)
    oTradePlanOrder.OrderNumber = StringFromBinary(oBin)
    oTradePlanOrder.OrderEvent = CType(oBin.ReadInt16(), IOrder.enuOrderEvent)
    oTradePlanOrder.OrderAction = CType(oBin.ReadInt16(), IOrder.enuOrderAction)
    oTradePlanOrder.OrderType = CType(oBin.ReadInt16(), IOrder.enuOrderType)
    oTradePlanOrder.OrderTIF = CType(oBin.ReadInt16(), IOrder.enuTimeInForce)
    ' Quantities...
    oTradePlanOrder.Quantity = oBin.ReadSingle()
    oTradePlanOrder.QuantityPercent = oBin.ReadSingle()
    oBin.ReadInt32() ' QuantityDenominator
    ' Limit Offsets...
    oTradePlanOrder.LimitOffset = oBin.ReadDouble()
    oBin.ReadDouble() ' LimitOffsetStopPercentage
    ' Stop Offsets...
    oTradePlanOrder.StopOffset = oBin.ReadDouble()
    oBin.ReadDouble() ' StopOffsetInitialPercentage
    oBin.ReadDouble() ' StopOffsetBreakevenPercentage
    oBin.ReadDouble() ' StopOffsetProfitPercentage
    oBin.ReadDouble() ' StopOffsetLimitPercentage
    oTradePlanOrder.StopOffsetDirection = CType(oBin.ReadInt16(), IOrder.enuOffsetDirection)
    oTradePlanOrder.StopOffsetUnit = CType(oBin.ReadInt16(), IOrder.enuOffsetUnit)
    ' Dates...
    oTradePlanOrder.DateSubmitted = DateTime.FromOADate(oBin.ReadDouble())
    oTradePlanOrder.DateExecuted = DateTime.FromOADate(oBin.ReadDouble())
    ' Prices...
    oTradePlanOrder.SubmittedPrice = oBin.ReadDouble()
    oTradePlanOrder.ExecutedPrice = oBin.ReadDouble()

    ' A route stored as "Dalriza", in any case, is carried forward as "Default".
    If (StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0) Then
      oTradePlanOrder.OrderRoute = "Default"
    End If

  End Sub

  ''' <summary>
  ''' Follows the same pattern as UpdateTo2006PR2A. sVersion is advanced first and the orders and
  ''' positions are updated. The two are linked only after both have been converted, and the Version
  ''' table is rewritten last.
  ''' </summary>
  Private Sub UpdateTo2006PR2C(ByVal oDatabase As dao.Database, ByRef sVersion As String)

    goProcess.ProcessMajor = TL("Updating Orders and Positions Structure.")

    ' Set the version...
    sVersion = "2006 PR2C"

    ' Update the orders...
    UpdateOrders2C(oDatabase)

    ' Update the positions...
    UpdatePositions2C(oDatabase)

    ' Link the orders and positions...
    LinkOrdersPositions2C(oDatabase)

    ' Update the version...
    Dim sSQL As String = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"

    ' As in the 2A step, every row of the Version table is overwritten with the new number.
    oDatabase.Execute(sSQL)

    goProcess.ProcessMajor = ""

  End Sub

End Module

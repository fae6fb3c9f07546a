' Upgrades an older brokerage database through DAO, one version step per UpdateTo routine. Each
' step sets the ByRef version string, shows a caption through goProcess.ProcessMajor, then either
' changes the schema (CREATE TABLE, or CreateDBField followed by an UPDATE that fills existing
' rows) or rewrites binary blobs. Each step ends by stamping its number into [Version] and
' clearing the caption. Blob rewrites read the old layout from a BinaryReader given by
' ReadBinaryData, rebuild the object, write the new layout into a MemoryStream, and store it with
' AppendBinaryData inside Edit/Update on a dynaset. Later steps depend on earlier ones; for
' example UpdateTo2008PR2B adds a field to the Fulcrums table that UpdateTo2008PR1A creates.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Math
Imports System.IO
Imports System.Collections.Generic

Imports dao
Imports C1.Win.C1TrueDBGrid
Imports ZenveLor
Imports VTMBTrading110
Imports DorneNix
Imports VTInteractiveBrokers110
Imports VTDalveDex110
Imports VTVBA110
Imports ElroVan
Imports VTGateway110
Imports VTEditor110
Imports VTPatternEngine110
Imports VTProcess110
Imports VTReportingEngine110
Imports VTStrategyRunnerAPI110
Imports VTBrokerageUI110
Imports SyvaNo
Imports SyvaNo.CBinaryUtils
Imports VTTradePlanEngine110
Imports VelnoMex
Imports VelnoMex.CDBUtils
Imports VelnoMex.CIni


Partial Friend Module modDBUpdates

    ''' <summary>
    ''' Rewrites every position blob of one brokerage in either the open or the historical table.
    ''' Each blob is read with the 4M layout and written back through the position's own ToBinary,
    ''' so after this pass every matching row holds the layout CPosition currently writes.
    ''' </summary>
    Private Sub UpdatePositions4M(oDatabase As Database, _
                                  sBroker As String, _
                                  bHistorical As Boolean)

        Dim sSQL As String
        Dim oPosition As IPosition
        Dim oReader As System.IO.BinaryReader
        Dim oRecordset As Recordset
        Dim oMemoryStream As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sTableName As String


        If bHistorical Then
            sTableName = "HistoricalPositions"
        Else
            sTableName = "OpenPositions"
        End If

        ' Only the broker name comes from the caller, so only it goes through SQLFixup; the table
        ' name is one of the two fixed literals chosen above.
        sSQL = "Select [PositionData] From [" & sTableName & _
            "] Where [Brokerage] = '" & modDBUtils.SQLFixup(sBroker) & "'"
        ' A dynaset is needed because each row is edited in place; a forward-only or read-only
        ' recordset would not allow Edit.
        oRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        Do Until (oRecordset.EOF = True)
            oReader = ReadBinaryData(oRecordset.Fields("PositionData"))

            oPosition = PositionFromBinary4M(oReader)

            ' The reader is finished before the field is overwritten, so old bytes are never read
            ' after the new ones are stored.
            oReader.Close()
            oReader = Nothing

            oMemoryStream = New MemoryStream
            oWriter = New BinaryWriter(oMemoryStream)
            oPosition.ToBinary(oWriter)

            ' Edit must come before the field is changed and Update commits it; AppendBinaryData
            ' sits between them so the new bytes land in the current row.
            oRecordset.Edit()
            AppendBinaryData(oMemoryStream, oRecordset.Fields("PositionData"))
            oRecordset.Update(UpdateTypeEnum.dbUpdateRegular, False)

            oWriter.Close()
            oMemoryStream = Nothing
            oWriter = Nothing

            ' MoveNext runs after Update, so each row is read, converted and saved exactly once.
            oRecordset.MoveNext()
        Loop

        oRecordset.Close()
        oRecordset = Nothing

    End Sub

    ''' <summary>
    ''' Reads a position in the 4M layout; the order and width of every read must match the stored
    ''' bytes exactly, or all later fields are misaligned. Layout: four strings, three Int16, four
    ''' OLE Automation date doubles, three singles, four doubles, one ignored double, four doubles,
    ''' memo string, Int32 transaction count, then 40 bytes per transaction.
    ''' </summary>
    Private Function PositionFromBinary4M(oReader As BinaryReader) As IPosition

        'Updated on: 2010PR3A, 4Mpre12D

        Dim oPosition As IPosition
        Dim nTransactionCount As Integer
        Dim tTransaction As IPosition.TypePositionTransaction
        Dim nIndex As Integer

        oPosition = New CPosition

        oPosition.AccountName = StringFromBinary(oReader)
        oPosition.Symbol = StringFromBinary(oReader)
        oPosition.Country = StringFromBinary(oReader)

        oPosition.Exchange = StringFromBinary(oReader)
        oPosition.SymbolType = oReader.ReadInt16

        oPosition.Periodicity = CType(oReader.ReadInt16, enuPeriodicity)
        oPosition.Compression = oReader.ReadInt16
        ' Dates are stored as OLE Automation doubles (days as the whole part, time of day as the
        ' fraction), so 0.5 becomes noon of the OLE base day.
        oPosition.BarEntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.BarExitDate = Date.FromOADate(oReader.ReadDouble)

        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble)

        oPosition.CloseableQuantity = oReader.ReadSingle
        oPosition.PendingBuyQuantity = oReader.ReadSingle
        oPosition.PendingSellQuantity = oReader.ReadSingle

        ' Aggregate quantity is not stored but derived: closeable 100, pending buy 20 and pending
        ' sell 50 give 100 + 20 - 50 = 70.
        oPosition.AggregateQuantity = oPosition.CloseableQuantity + _
            oPosition.PendingBuyQuantity - oPosition.PendingSellQuantity

        oPosition.PriceFactor = oReader.ReadDouble
        oPosition.Margin = oReader.ReadDouble
        oPosition.EntryPrice = oReader.ReadDouble
        oPosition.ExitPrice = oReader.ReadDouble

        ' This double is read and thrown away; it must still be consumed so that CurrentPL and the
        ' later fields line up.
        oReader.ReadDouble()

        oPosition.CurrentPL = oReader.ReadDouble
        oPosition.RealizedPL = oReader.ReadDouble
        oPosition.CurrentCommission = oReader.ReadDouble
        oPosition.LastPrice = oReader.ReadDouble

        oPosition.Memo = StringFromBinary(oReader)

        ' The count drives the loop below; a count of zero, or a negative one, reads no
        ' transactions.
        nTransactionCount = oReader.ReadInt32
        For nIndex = 0 To nTransactionCount - 1

            ' Each transaction takes 8 + 2 + 2 + 4 + 8 + 8 + 8 = 40 bytes: date, action, order
            ' type, quantity, price, commission, amount.
            tTransaction.dTransDate = DateTime.FromOADate(oReader.ReadDouble)
            tTransaction.nOrderAction = oReader.ReadInt16
            tTransaction.nOrderType = oReader.ReadInt16
            tTransaction.fQuantity = oReader.ReadSingle
            tTransaction.dPrice = oReader.ReadDouble
            tTransaction.dCommission = oReader.ReadDouble
            tTransaction.dAmount = oReader.ReadDouble

            ' dFees is not part of this layout and is never assigned here, so every transaction
            ' gets the structure's default for it; the empty first argument and False flag are
            ' passed as fixed values.
            oPosition.AddTransaction("", tTransaction.dTransDate, _
                tTransaction.nOrderAction, tTransaction.nOrderType, _
                False, tTransaction.fQuantity, tTransaction.dPrice, tTransaction.dCommission, _
                tTransaction.dFees, tTransaction.dAmount)

        Next nIndex

        Return oPosition

    End Function

    ''' <summary>
    ''' Creates the Fulcrums table; COUNTER makes FulcrumID a Jet auto-number that also serves as
    ''' the primary key, and every other column is NOT NULL.
    ''' </summary>
    Private Sub UpdateTo2008PR1A(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim sSQL As String

        goProcess.ProcessMajor = TL("Updating Brokerage Database Structure.")
        ' The version string is set before any change, so if a statement raises, the caller's
        ' variable already holds the new number while [Version] still holds the old one.
        sVersion = "2008 PR1A"

        '   Create Fulcrums table
        sSQL = "CREATE TABLE [Fulcrums] " & _
            "([FulcrumID]                COUNTER, " & _
            " [State]                    Int NOT NULL, " & _
            " [ArmedCondition]           Int NOT NULL, " & _
            " [ATRPeriods]               Int NOT NULL, " & _
            " [Broker]                   TEXT(255) NOT NULL, " & _
            " [Symbol]                   TEXT(50) NOT NULL, " & _
            " [Country]                  TEXT(50) NOT NULL, " & _
            " [Exchange]                 TEXT(50) NOT NULL, " & _
            " [SymbolType]               Int NOT NULL, " & _
            " [Periodicity]              Int NOT NULL, " & _
            " [Compression]              Int NOT NULL, " & _
            " [AccountName]              TEXT(255) NOT NULL, " & _
            " [AlwaysActive]             BIT NOT NULL, " & _
            " [Date1]                    Date NOT NULL, " & _
            " [Date2]                    Date NOT NULL, " & _
            " [DateActivated]            Date NOT NULL, " & _
            " [DateExpired]              Date NOT NULL, " & _
            " [FulcrumCushionActive]     BIT NOT NULL, " & _
            " [FulcrumCushion]           SINGLE NOT NULL, " & _
            " [FulcrumCushionUnit]       Int NOT NULL, " & _
            " [FulcrumUpperCushionLevel] SINGLE NOT NULL, " & _
            " [FulcrumLowerCushionLevel] SINGLE NOT NULL, " & _
            " [FulcrumLevel]             SINGLE NOT NULL, " & _
            " [PeriodsActive]            Int NOT NULL, " & _
            " [PeriodsRemaining]         Int NOT NULL, " & _
            " [Price1]                   SINGLE NOT NULL, " & _
            " [Price2]                   SINGLE NOT NULL, " & _
            " [InitialQuantity]          SINGLE NOT NULL, " & _
            " [TradeCondition]           Int NOT NULL, " & _
            " [TradePlan]                TEXT(255) NOT NULL, " & _
            " [TradeRule]                Int NOT NULL, " & _
            " [TradingCushionActive]     BIT NOT NULL, " & _
            " [TradingCushion]           SINGLE NOT NULL, " & _
            " [TradingCushionUnit]       Int NOT NULL, " & _
            " [TradingUpperCushionLevel] SINGLE NOT NULL, " & _
            " [TradingLowerCushionLevel] SINGLE NOT NULL, " & _
            " [ReActivateCount]          Int NOT NULL, " & _
            "Primary Key ([FulcrumID]))"

        oDatabase.Execute(sSQL)

        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Adds MaxLeverage to Brokers and gives every existing broker row the value 200.
    ''' </summary>
    Private Sub UpdateTo2008PR2A(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim sSQL As String
        Dim oTableDef As TableDef

        goProcess.ProcessMajor = TL("Updating Broker Settings Structure.")
        sVersion = "2008 PR2A"

        ' Refresh makes the TableDefs collection reflect tables and fields created earlier in the
        ' session, so the lookup below finds the current definition.
        oDatabase.TableDefs.Refresh()

        oTableDef = oDatabase.TableDefs("Brokers")

        CreateDBField(oTableDef, "MaxLeverage", DataTypeEnum.dbSingle, True, "")
        SetDBFieldDescription(oTableDef.Fields("MaxLeverage"), _
            "Maximum leverage that can be used by open positions.")

        ' The new column is empty in rows that already exist, so this fills each one.
        sSQL = "Update [Brokers] Set [MaxLeverage] = 200"
        oDatabase.Execute(sSQL)

        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Adds the integer ArmedRule column to Fulcrums and sets it to 0 on all existing fulcrums.
    ''' </summary>
    Private Sub UpdateTo2008PR2B(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim sSQL As String
        Dim oTableDef As TableDef

        goProcess.ProcessMajor = TL("Updating Fulcrums Structure.")
        sVersion = "2008 PR2B"

        oDatabase.TableDefs.Refresh()

        oTableDef = oDatabase.TableDefs("Fulcrums")

        'REV: This will eliminate the transition period when users upgrade from.
        '   2008 R1? where they have fulcrums with CID_Open or CID_Close instead of CID_Armed,
        '   which should not exist.
        CreateDBField(oTableDef, "ArmedRule", DataTypeEnum.dbInteger, True, "")
        SetDBFieldDescription(oTableDef.Fields("ArmedRule"), _
            "Rule that must be met before fulcrum is armed.")

        sSQL = "Update [Fulcrums] Set [ArmedRule] = 0"
        oDatabase.Execute(sSQL)

        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub


    ''' <summary>
    ''' Copies the first Paper-LabMode account into a new account row named SimulationMode, whose
    ''' brokerage and account name are both SimulationMode.
    ''' </summary>
    Private Sub UpdateTo2008PR2E(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim oRecordset As Recordset
        Dim oAccountsRecordset As Recordset
        Dim oWriter As BinaryWriter
        Dim oReader As BinaryReader
        Dim sSQL As String
        Dim oAccount As IAccount
        Dim oMemoryStream As System.IO.MemoryStream

        goProcess.ProcessMajor = TL("Updating Paper Accounts.")
        sVersion = "2008 PR2E"

        '   Get paper account for Paper-LabMode brokerage
        '   and create/update two new virtual accounts,
        '   one named simulationmode and one without any account name.

        sSQL = "Select [AccountData] From [Accounts] Where [Brokerage] = 'Paper-LabMode'"
        ' Forward-only and read-only are enough because the source row is read once and never
        ' changed.
        oRecordset = oDatabase.OpenRecordset(sSQL, _
            RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)

        ' Only the first matching row is used; if there is none, no account is added but the
        ' version is still stamped.
        If oRecordset.EOF = False Then

            oReader = ReadBinaryData(oRecordset.Fields("AccountData"))
            oAccount = New CAccount
            oAccount.FromBinary(oReader)

            '   ATTENTION: In next release, these accounts should be made so
            '   that simulationmode can trade in all brokerages, meaning their
            '   brokerage namesd should always be blank.
            '   When that changes, the code might have to change to update simulationmode
            '   if it exists and for all supported brokers, whatever they might be in the
            '   future version.

            '   SimulationMode genereic account shared between all brokers for order routing simulation
            oAccount.AccountName = "SimulationMode"
            ' The account number is made equal to the new name, so both identify the copied
            ' account.
            oAccount.AccountNumber = oAccount.AccountName

            oMemoryStream = New System.IO.MemoryStream
            oWriter = New BinaryWriter(oMemoryStream)
            oAccount.ToBinary(oWriter)

            sSQL = "Select * From [Accounts]"
            oAccountsRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
            ' The new row goes through a separate dynaset over all of Accounts because the source
            ' recordset is read-only.
            oAccountsRecordset.AddNew()
            ' The brokerage column is set to the account name, so the row is filed under
            ' SimulationMode rather than Paper-LabMode.
            oAccountsRecordset.Fields("Brokerage").Value = oAccount.AccountName
            oAccountsRecordset.Fields("AccountName").Value = oAccount.AccountName

            AppendBinaryData(oMemoryStream, oAccountsRecordset.Fields("AccountData"))
            oAccountsRecordset.Update(UpdateTypeEnum.dbUpdateRegular, False)

            oAccountsRecordset.Close()
            oAccountsRecordset = Nothing

        End If

        oRecordset.Close()
        oRecordset = Nothing

        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Removes two saved settings sections kept in the brokerage database, then adds ForexSpotCode
    ''' and ForexContributor text columns to Brokers, both filled with 'Default'.
    ''' </summary>
    Private Sub UpdateTo2008PR3D(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim sSQL As String
        Dim oTableDef As TableDef
        Dim oINI As CIni

        ' The settings store is opened over the brokerage database path and its settings table.
        oINI = New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
        goProcess.ProcessMajor = TL("Updating Broker Settings Structure.")

        sVersion = "2008 PR3D"

        'Modfiy no 2: Fix to delete broker settings
        '   Widths
        oINI.DeleteSection("frmBrokerageSettings")

        '   Delete this one too
        oINI.DeleteSection("tdbBrokers_Width")

        ' The settings object is disposed before the schema work so it is no longer used for the
        ' rest of the step.
        oINI.Dispose()

        oDatabase.TableDefs.Refresh()

        oTableDef = oDatabase.TableDefs("Brokers")

        CreateDBField(oTableDef, "ForexSpotCode", DataTypeEnum.dbText, True, "")
        CreateDBField(oTableDef, "ForexContributor", DataTypeEnum.dbText, True, "")

        SetDBFieldDescription(oTableDef.Fields("ForexSpotCode"), _
            "Default forex spot code for the broker.")

        SetDBFieldDescription(oTableDef.Fields("ForexContributor"), _
            "Default forex contributor for the broker.")

        ' Existing broker rows get 'Default' in both new columns, one UPDATE per column.
        sSQL = "Update [Brokers] Set [ForexSpotCode] = 'Default'"
        oDatabase.Execute(sSQL)

        sSQL = "Update [Brokers] Set [ForexContributor] = 'Default'"
        oDatabase.Execute(sSQL)


        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub


    ''' <summary>
    ''' Adds the boolean ArmWithinZone column to Fulcrums and sets it to False on every existing
    ''' row.
    ''' </summary>
    Private Sub UpdateTo2008PR3M(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim sSQL As String
        Dim oTableDef As TableDef

        goProcess.ProcessMajor = TL("Updating Fulcrums Structure.")
        sVersion = "2008 PR3M"

        oDatabase.TableDefs.Refresh()

        oTableDef = oDatabase.TableDefs("Fulcrums")

        CreateDBField(oTableDef, "ArmWithinZone", DataTypeEnum.dbBoolean, False, "")
        SetDBFieldDescription(oTableDef.Fields("ArmWithinZone"), _
            "Flag that tells if to we should arm if the price is within the zone.")

        sSQL = "Update [Fulcrums] Set [ArmWithinZone] = False"
        oDatabase.Execute(sSQL)

        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub


    ''' <summary>
    ''' Same copy as UpdateTo2008PR2E, but the new account is named Simulation and its balances are
    ''' reset before it is saved.
    ''' </summary>
    Private Sub UpdateTo2009R1(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim oRecordset As Recordset
        Dim oAccountsRecordset As Recordset
        Dim oWriter As BinaryWriter
        Dim oReader As BinaryReader
        Dim sSQL As String
        Dim oAccount As IAccount
        Dim oMemoryStream As System.IO.MemoryStream

        goProcess.ProcessMajor = TL("Updating Paper Accounts.")
        sVersion = "2009 R1"

        '   Get paper account for Paper-LabMode brokerage
        '   and create/update two new virtual accounts,
        '   one named simulationmode and one without any account name.

        sSQL = "Select [AccountData] From [Accounts] Where [Brokerage] = 'Paper-LabMode'"
        oRecordset = oDatabase.OpenRecordset(sSQL, _
            RecordsetTypeEnum.dbOpenForwardOnly, RecordsetOptionEnum.dbReadOnly)

        ' With no Paper-LabMode row, nothing is added and only the version is stamped.
        If oRecordset.EOF = False Then

            oReader = ReadBinaryData(oRecordset.Fields("AccountData"))
            oAccount = New CAccount
            oAccount.FromBinary(oReader)

            '   ATTENTION: In next release, these accounts should be made so
            '   that simulationmode can trade in all brokerages, meaning their
            '   brokerage namesd should always be blank.
            '   When that changes, the code might have to change to update simulationmode
            '   if it exists and for all supported brokers, whatever they might be in the
            '   future version.

            '   SimulationMode genereic account shared between all brokers for order routing simulation
            oAccount.AccountName = "Simulation"
            oAccount.AccountNumber = oAccount.AccountName

            ' Opening balance, cash and equity are each set to 50000 and buying power to 100000.
            oAccount.OpeningBalance = 50000
            oAccount.CurrentCash = 50000
            oAccount.CurrentEquity = 50000
            oAccount.CurrentBP = 100000
            ' The first transaction's amount is set to match the opening balance; this indexes
            ' Transactions(0) directly, so the source account must hold at least one transaction.
            oAccount.Transactions(0).dAmount = 50000

            oMemoryStream = New System.IO.MemoryStream
            oWriter = New BinaryWriter(oMemoryStream)
            oAccount.ToBinary(oWriter)

            sSQL = "Select * From [Accounts]"
            oAccountsRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
            oAccountsRecordset.AddNew()
            ' Brokerage and AccountName both become Simulation, the same pattern as the 2008 PR2E
            ' step.
            oAccountsRecordset.Fields("Brokerage").Value = oAccount.AccountName
            oAccountsRecordset.Fields("AccountName").Value = oAccount.AccountName

            AppendBinaryData(oMemoryStream, oAccountsRecordset.Fields("AccountData"))
            oAccountsRecordset.Update(UpdateTypeEnum.dbUpdateRegular, False)

            oAccountsRecordset.Close()
            oAccountsRecordset = Nothing

        End If

        oRecordset.Close()
        oRecordset = Nothing

        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Creates TPServerTrades, keyed on TPKey, CustNum and ClientOrderToken together, so the same
    ''' token may repeat under another key or customer number.
    ''' </summary>
    Private Sub UpdateTo2009PR2D(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim sSQL As String

        goProcess.ProcessMajor = TL("Updating Database.")
        sVersion = "2009 PR2D"

        '   Create TPServerTrades table
        sSQL = "CREATE TABLE [TPServerTrades] " & _
            "([TPKey]                    TEXT(255) NOT NULL, " & _
            " [CustNum]                  INT NOT NULL, " & _
            " [ClientOrderToken]         TEXT(255) NOT NULL, " & _
            " [ClientExecutedDate]       DATE NOT NULL, " & _
            " [ClientSymbol]             TEXT(255) NOT NULL, " & _
            " [ClientExchange]           TEXT(255) NOT NULL, " & _
            " [ClientSymbolType]         INT NOT NULL, " & _
            " [ClientQuantity]           INT NOT NULL, " & _
            " [ClientFillPrice]          FLOAT NOT NULL, " & _
            " [ClientOrderDescription]   TEXT(255) NOT NULL, " & _
            " [UserName]                 TEXT(255) NOT NULL, " & _
            " [MachineName]              TEXT(255) NOT NULL, " & _
            " [ServerOrderToken]         TEXT(255) NOT NULL, " & _
            " [ServerQuantity]           INT NOT NULL, " & _
            " [ServerExecutedDate]       DATE, " & _
            " [ServerFillPrice]          FLOAT, " & _
            "Primary Key ([TPKey], [CustNum], [ClientOrderToken]))"

        ' dbFailOnError makes Execute raise if the statement fails, so the version below is not
        ' stamped after a failed create.
        oDatabase.Execute(sSQL, RecordsetOptionEnum.dbFailOnError)

        '   Update version number
        sSQL = "UPDATE [Version] SET [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Adds the long TradePlanID column to TradePlans and sets it to -1 on every existing plan.
    ''' </summary>
    Private Sub UpdateTo2010PR2B(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim sSQL As String
        Dim oTableDef As TableDef

        goProcess.ProcessMajor = TL("Updating Trade Plans Structure.")
        sVersion = "2010 PR2B"

        oDatabase.TableDefs.Refresh()

        oTableDef = oDatabase.TableDefs("TradePlans")

        CreateDBField(oTableDef, "TradePlanID", DataTypeEnum.dbLong, True, -1)
        SetDBFieldDescription(oTableDef.Fields("TradePlanID"), _
            "The Trade Plan ID used for trade server communication.")

        ' Each existing row is given -1 by UPDATE rather than relying on the field default.
        sSQL = "Update [TradePlans] Set [TradePlanID] = -1"
        oDatabase.Execute(sSQL)

        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Rewrites position blobs in both position tables, open first and then historical, before
    ''' stamping 2010 PR3A.
    ''' </summary>
    Private Sub UpdateTo2010PR3A(ByVal oDatabase As Database, ByRef sVersion As String)

        Dim sSQL As String

        goProcess.ProcessMajor = TL("Updating Positions Structure.")
        sVersion = "2010 PR3A"

        'Change of structure
        Call UpdatePositions2010PR3A(oDatabase, False)
        Call UpdatePositions2010PR3A(oDatabase, True)

        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Unlike UpdatePositions4M this has no brokerage filter, so every row of the chosen table is
    ''' rewritten, and it writes through PositionToBinary2010PR3A instead of the position's own
    ''' ToBinary.
    ''' </summary>
    Private Sub UpdatePositions2010PR3A(oDatabase As Database, _
                                 bHistorical As Boolean)

        Dim sSQL As String
        Dim oPosition As IPosition
        Dim oReader As System.IO.BinaryReader
        Dim oRecordset As Recordset
        Dim oMemoryStream As MemoryStream
        Dim oWriter As BinaryWriter
        Dim sTableName As String

        If bHistorical Then
            sTableName = "HistoricalPositions"
        Else
            sTableName = "OpenPositions"
        End If

        sSQL = "Select [PositionData] From [" & sTableName & "]"
        oRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        Do Until (oRecordset.EOF = True)
            oReader = ReadBinaryData(oRecordset.Fields("PositionData"))

            ' The reader is closed right after parsing so the blob is no longer read when the
            ' field is rewritten below.
            oPosition = PositionFromBinary2010PR3A(oReader)
            oReader.Close()
            oReader = Nothing

            oMemoryStream = New MemoryStream
            oWriter = New BinaryWriter(oMemoryStream)

            ' The new bytes are written to the stream before Edit starts, so the record is only in
            ' edit mode for the append and Update.
            PositionToBinary2010PR3A(oPosition, oWriter)
            oRecordset.Edit()
            AppendBinaryData(oMemoryStream, oRecordset.Fields("PositionData"))
            oRecordset.Update(UpdateTypeEnum.dbUpdateRegular, False)

            oWriter.Close()
            oMemoryStream = Nothing
            oWriter = Nothing

            oRecordset.MoveNext()
        Loop

        oRecordset.Close()
        oRecordset = Nothing

    End Sub
    ''' <summary>
    ''' Reads the 2010 PR3A position layout: identical to the 4M reader except for one Int32 Advisor
    ''' value between LastPrice and the memo string.
    ''' </summary>
    Private Function PositionFromBinary2010PR3A(oReader As BinaryReader) As IPosition

        'updated on 2010PR3A

        Dim oPosition As IPosition
        Dim nTransactionCount As Integer
        Dim tTransaction As IPosition.TypePositionTransaction
        Dim nIndex As Integer

        oPosition = New CPosition

        oPosition.AccountName = StringFromBinary(oReader)
        oPosition.Symbol = StringFromBinary(oReader)
        oPosition.Country = StringFromBinary(oReader)

        oPosition.Exchange = StringFromBinary(oReader)
        oPosition.SymbolType = oReader.ReadInt16

        oPosition.Periodicity = CType(oReader.ReadInt16, enuPeriodicity)
        oPosition.Compression = oReader.ReadInt16
        oPosition.BarEntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.BarExitDate = Date.FromOADate(oReader.ReadDouble)

        oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble)
        oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble)

        oPosition.CloseableQuantity = oReader.ReadSingle
        oPosition.PendingBuyQuantity = oReader.ReadSingle
        oPosition.PendingSellQuantity = oReader.ReadSingle

        ' Derived the same way as in the 4M reader: closeable plus pending buys minus pending
        ' sells.
        oPosition.AggregateQuantity = oPosition.CloseableQuantity + _
            oPosition.PendingBuyQuantity - oPosition.PendingSellQuantity

        oPosition.PriceFactor = oReader.ReadDouble
        oPosition.Margin = oReader.ReadDouble
        oPosition.EntryPrice = oReader.ReadDouble
        oPosition.ExitPrice = oReader.ReadDouble

        ' Skipped double, consumed only to keep the following reads aligned.
        oReader.ReadDouble()

        oPosition.CurrentPL = oReader.ReadDouble
        oPosition.RealizedPL = oReader.ReadDouble
        oPosition.CurrentCommission = oReader.ReadDouble
        oPosition.LastPrice = oReader.ReadDouble
        ' The only extra field in this layout; without this read the memo string would start four
        ' bytes early.
        oPosition.Advisor = oReader.ReadInt32

        oPosition.Memo = StringFromBinary(oReader)

        nTransactionCount = oReader.ReadInt32
        For nIndex = 0 To nTransactionCount - 1

            tTransaction.dTransDate = DateTime.FromOADate(oReader.ReadDouble)
            tTransaction.nOrderAction = oReader.ReadInt16
            tTransaction.nOrderType = oReader.ReadInt16
            tTransaction.fQuantity = oReader.ReadSingle
            tTransaction.dPrice = oReader.ReadDouble
            tTransaction.dCommission = oReader.ReadDouble
            tTransaction.dAmount = oReader.ReadDouble

            ' As in the 4M reader, dFees is never read from the stream and passes the structure's
            ' default.
            oPosition.AddTransaction("", tTransaction.dTransDate, _
                tTransaction.nOrderAction, tTransaction.nOrderType, _
                False, tTransaction.fQuantity, tTransaction.dPrice, tTransaction.dCommission, _
                tTransaction.dFees, tTransaction.dAmount)

        Next nIndex

        Return oPosition

    End Function

    ''' <summary>
    ''' Rewrites active trade plans first, then positions, orders and confirmations, each pass
    ''' covering the open tables (False) before the historical ones (True), and only then stamps
    ''' 2010 PR3G.
    ''' </summary>
    Private Sub UpdateTo2010PR3G(ByVal oDatabase As Database, _
                              oOTUtility As IOTUtility, _
                              ByRef sVersion As String)

        Dim sSQL As String

        sVersion = "2010 PR3G"

        Call UpdateActivePlans2010PR3G(oDatabase, oOTUtility)
        Call UpdatePositions2010PR3G(oDatabase, False)
        Call UpdatePositions2010PR3G(oDatabase, True)
        Call UpdateOrders2010PR3G(oDatabase, False)
        Call UpdateOrders2010PR3G(oDatabase, True)
        Call UpdateConfirmations2010PR3G(oDatabase, False)
        Call UpdateConfirmations2010PR3G(oDatabase, True)

        '   Update version number
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)

        ' The caption is cleared here as in the other steps.
        goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Rebuilds each TradePlans row's blob: key columns from the row plus the old blob go into a
    ''' new CTradePlan, which is serialized back into the same row.
    ''' </summary>
    Private Sub UpdateActivePlans2010PR3G(oDatabase As Database, _
                                   oOTUtility As IOTUtility)

        Dim oTradeParallels As SortedList
        Dim sSQL As String
        Dim oRecordset As Recordset
        Dim oTradePlan As ITradePlan
        Dim oReader As BinaryReader
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Int16
        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String

        oTradeParallels = New SortedList()

        '   Update regular plans
        sSQL = "Select * From [TradePlans]"
        ' Dynaset, because each row is edited in place during the scan.
        oRecordset = oDatabase.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)
        Do Until oRecordset.EOF

            ' These columns are passed into the plan object because the blob itself does not carry
            ' the account, symbol or bar settings.
            sAccountName = oRecordset.Fields("AccountName").Value
            sSymbol = oRecordset.Fields("Symbol").Value
            sCountry = oRecordset.Fields("Country").Value
            sExchange = oRecordset.Fields("Exchange").Value
            nSymbolType = oRecordset.Fields("SymbolType").Value
            nPeriodicity = oRecordset.Fields("Periodicity").Value
            nCompression = oRecordset.Fields("Compression").Value

            oReader = ReadBinaryData(oRecordset.Fields("TradePlanData"))

            ' Rows for which ReadBinaryData gives no reader are skipped and keep their current
            ' data; the cursor still advances below.
            If oReader Is Nothing = False Then

                oTradePlan = New CTradePlan()

                TradePlanFromBinary2010PR3G(sAccountName, sSymbol, sCountry, sExchange, _
                    nSymbolType, nPeriodicity, nCompression, oOTUtility, oReader, oTradePlan)

                oReader.Close()

                oRecordset.Edit()
                ' True makes the writer store the new bytes in the field; the Edit/Update pair
                ' around it commits them.
                TradePlanToBinary2010PR3G(oTradePlan, True, oRecordset.Fields("TradePlanData"))
                oRecordset.Update(UpdateTypeEnum.dbUpdateRegular, False)

            End If

            oRecordset.MoveNext()

        Loop
        oRecordset.Close()

    End Sub

    ''' <summary>
    ''' Builds a trade plan from the row's key columns plus the blob. Blob layout: length-prefixed
    ''' string, ignored boolean, Started, Completed, two OLE Automation dates, CurrentStep and
    ''' PreviousStep as Int32, InitialQuantity as single, ignored double, Int32 step count, then
    ''' each step.
    ''' </summary>
    Private Sub TradePlanFromBinary2010PR3G(sAccountName As String, _
                                            sSymbol As String, _
                                            sCountry As String, _
                                            sExchange As String, _
                                            nSymbolType As enuSymbolType, _
                                            nPeriodicity As enuPeriodicity, _
                                            nCompression As Int16, _
                                            oOTUtility As IOTUtility, _
                                            oReader As BinaryReader, _
                                            ByRef oTradePlan As ITradePlan)

        '   VTTradePlanEngine110
        '   VTTradePlanEngine111

        '   Updated in 2010PR3G

        '   A little different from TradePlanToBinary4M, because here we were
        '   are upgrading from 4M to 2010.

        '   Do not use this to read 4M, only 4M+

        Dim oTradeStep As ITradeStep
        Dim nIndex As Integer
        Dim nStepCount As Integer

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        ' ReadString expects the length-prefixed form written by BinaryWriter.Write(String), which
        ' the writer below uses.
        oTradePlan.TradePlanBase = oReader.ReadString()
        ' Ignored boolean, read only to stay aligned; the writer puts False in its place.
        oReader.ReadBoolean()
        oTradePlan.Started = oReader.ReadBoolean()
        oTradePlan.Completed = oReader.ReadBoolean()
        oTradePlan.StartDate = DateTime.FromOADate(oReader.ReadDouble())
        oTradePlan.CompletedDate = DateTime.FromOADate(oReader.ReadDouble())
        oTradePlan.CurrentStep = oReader.ReadInt32()
        oTradePlan.PreviousStep = oReader.ReadInt32()
        oTradePlan.InitialQuantity = oReader.ReadSingle()
        ' Ignored double; the writer puts 0.0 in its place.
        oReader.ReadDouble()
        nStepCount = oReader.ReadInt32()

        ' Steps are added in stream order, so step indexes such as CurrentStep keep pointing at
        ' the same steps.
        For nIndex = 0 To nStepCount - 1
            oTradeStep = New CTradeStep()
            TradeStepFromBinary2010PR3G(oReader, oOTUtility, oTradeStep)
            oTradePlan.AddTradeStep(oTradeStep)
        Next

    End Sub

    ''' <summary>
    ''' Serializes the plan into a fresh stream; with bAppendData False the bytes are built and then
    ''' discarded without touching the field.
    ''' </summary>
    Private Sub TradePlanToBinary2010PR3G(ByRef oTradePlan As ITradePlan, _
                                 ByVal bAppendData As Boolean, _
                                 ByVal oField As Field)

        Dim oWriter As BinaryWriter
        Dim oMemoryStream As MemoryStream

        oMemoryStream = New MemoryStream
        oWriter = New BinaryWriter(oMemoryStream)

        Call TradePlanToBinary2010PR3G(oTradePlan, oWriter)

        If bAppendData Then
            Call AppendBinaryData(oMemoryStream, oField)
        End If
        ' Closing a BinaryWriter also closes its MemoryStream, so the append must happen before
        ' this line.
        oWriter.Close()

    End Sub

    ''' <summary>
    ''' Writes the layout that TradePlanFromBinary2010PR3G reads, field for field in the same order
    ''' and widths, so a plan can be read back by that routine.
    ''' </summary>
    Private Sub TradePlanToBinary2010PR3G(ByRef oTradePlan As ITradePlan, ByVal oWriter As BinaryWriter)

        '   VTTradePlanEngine110
        '   VTTradePlanEngine111

        '   Updated in 2010PR3G

        '   A little different from TradePlanToBinary4M because here we were upgrading
        '   from 4M.

        '   Do not use this to write 4M, only 4M+

        Dim oTradeStep As ITradeStep

        oWriter.Write(oTradePlan.TradePlanBase)
        ' A fixed False fills the boolean slot the reader ignores, resetting it whatever it held
        ' before.
        oWriter.Write(False)
        oWriter.Write(oTradePlan.Started)
        oWriter.Write(oTradePlan.Completed)
        oWriter.Write(oTradePlan.StartDate.ToOADate)
        oWriter.Write(oTradePlan.CompletedDate.ToOADate)
        oWriter.Write(oTradePlan.CurrentStep)
        oWriter.Write(oTradePlan.PreviousStep)
        oWriter.Write(oTradePlan.InitialQuantity)
        ' 0.0 is a Double literal, so this writes the eight bytes the reader's skipped ReadDouble
        ' expects.
        oWriter.Write(0.0)
        ' The step count goes before the steps so the reader knows how many to parse.
        oWriter.Write(oTradePlan.Steps.Count)

        For Each oTradeStep In oTradePlan.Steps
            TradeStepToBinary2010PR3G(oTradeStep, oWriter)
        Next

    End Sub

    ''' <summary>
    ''' Reads one trade step: an ignored single and an ignored boolean, Started, Completed, two OLE
    ''' Automation dates, an Int32 condition count, then each condition through
    ''' TradeConditionFromBinary2010PR3G.
    ''' </summary>
    Private Sub TradeStepFromBinary2010PR3G(oReader As BinaryReader, _
                                     oOTUtility As IOTUtility, _
                                     ByRef oTradeStep As ITradeStep)

        '   VTTradePlanEngine110
        '   VTTradePlanEngine111

        '   Updated in 2010PR3G

        Dim nConditionIndex As Integer
        Dim nConditionCount As Integer
        Dim oCondition As ITradeCondition

        ' These two values are read only to keep the stream aligned and are not stored on the
        ' step.
        oReader.ReadSingle()
        oReader.ReadBoolean()

        oTradeStep.Started = oReader.ReadBoolean()
        oTradeStep.Completed = oReader.ReadBoolean()
        oTradeStep.StartDate = DateTime.FromOADate(oReader.ReadDouble())
        oTradeStep.CompletedDate = DateTime.FromOADate(oReader.ReadDouble())
        nConditionCount = oReader.ReadInt32()
        ' Conditions are appended in stream order; a count of zero leaves the step with no added
        ' conditions.
        For nConditionIndex = 0 To nConditionCount - 1
            oCondition = New CTradeCondition()
            TradeConditionFromBinary2010PR3G(oReader, oOTUtility, oCondition)
            oTradeStep.Conditions.Add(oCondition)
        Next nConditionIndex

    End Sub

End Module

' Moves an older database schema forward through two stages, each called with an open DAO
' database. The PR3C helpers add Periodicity and Compression columns to the order and position
' tables. They then copy each trade plan's values onto the open orders and positions that match
' it. The PR3D and PR3G steps rename brokerage values, prune historical orders, and rebuild
' position data. They also export every stored template into its own .ott file and drop the
' Templates table. Each stage writes its version string to the Version table as its last step.
' Templates travel through a binary reader and writer pair, so field order on both sides must
' match exactly.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports VelnoMex.modUtility
Imports VelnoMex.modDBUtils
Imports VelnoMex.modAppUtils
Imports VTTradePlanEngine110
Imports SyvaNo.modOTUtils
Imports SyvaNo.CBinaryUtils
Imports VelnoMex.CDBUtils
Imports ZenveLor.CFileUtils
Imports ZenveLor.CStringUtils
Imports ZenveLor.modTradePlan
Imports SyvaNo

Partial Module modDBUpdates

#Region " Update Orders Table to 2006 PR3C "
    ''' <summary>
    ''' Adds the two columns to HistoricalOrders and OpenOrders. The columns must exist before
    ''' LinkOrdersPositions2C runs its Update statements against OpenOrders.
    ''' </summary>
    Private Sub UpdateOrders2C(ByVal oDatabase As DAO.Database)
        Dim oTableDef As DAO.TableDef
        Dim sSQL As String

        oTableDef = oDatabase.TableDefs("HistoricalOrders")
        ' Each new column is declared as a short integer with a default value. Periodicity
        ' defaults to the invalid periodicity, so rows with no matching plan can be told apart.
        CreateDBField(oTableDef, "Periodicity", DAO.DataTypeEnum.dbInteger, True, enuPeriodicity.enuPeriodInvalid)
        CreateDBField(oTableDef, "Compression", DAO.DataTypeEnum.dbInteger, True, 0)

        SetDBFieldDescription(oTableDef.Fields("Periodicity"), "Periodicity of the order.")
        SetDBFieldDescription(oTableDef.Fields("Compression"), "Compression of the order.")

        ' Has no Where clause, so every row already in the table gets the invalid periodicity and
        ' a compression of 0, whatever the column default did to existing rows.
        sSQL = "Update [HistoricalOrders] Set [Periodicity] = " & enuPeriodicity.enuPeriodInvalid & "," & _
            "     [Compression] = " & 0

        oDatabase.Execute(sSQL)

        oTableDef = Nothing
        ' Same steps as for HistoricalOrders, applied to OpenOrders, with the same text
        ' descriptions and values.
        oTableDef = oDatabase.TableDefs("OpenOrders")
        CreateDBField(oTableDef, "Periodicity", DAO.DataTypeEnum.dbInteger, True, enuPeriodicity.enuPeriodInvalid)
        CreateDBField(oTableDef, "Compression", DAO.DataTypeEnum.dbInteger, True, 0)

        SetDBFieldDescription(oTableDef.Fields("Periodicity"), "Periodicity of the order.")
        SetDBFieldDescription(oTableDef.Fields("Compression"), "Compression of the order.")

        sSQL = "Update [OpenOrders] Set [Periodicity] = " & enuPeriodicity.enuPeriodInvalid & "," & _
            "     [Compression] = " & 0

        oDatabase.Execute(sSQL)
    End Sub
#End Region

#Region " Update Positions Table to 2006 PR3C "
    ''' <summary>
    ''' Mirrors UpdateOrders2C for HistoricalPositions and OpenPositions, with the same column
    ''' types, defaults and blanket Update.
    ''' </summary>
    Private Sub UpdatePositions2C(ByVal oDatabase As DAO.Database)
        Dim oTableDef As DAO.TableDef
        Dim sSQL As String

        oTableDef = oDatabase.TableDefs("HistoricalPositions")
        CreateDBField(oTableDef, "Periodicity", DAO.DataTypeEnum.dbInteger, True, enuPeriodicity.enuPeriodInvalid)
        CreateDBField(oTableDef, "Compression", DAO.DataTypeEnum.dbInteger, True, 0)

        SetDBFieldDescription(oTableDef.Fields("Periodicity"), "Periodicity of the position.")
        SetDBFieldDescription(oTableDef.Fields("Compression"), "Compression of the position.")

        sSQL = "Update [HistoricalPositions] Set [Periodicity] = " & enuPeriodicity.enuPeriodInvalid & "," & _
            "     [Compression] = " & 0

        oDatabase.Execute(sSQL)

        oTableDef = Nothing
        oTableDef = oDatabase.TableDefs("OpenPositions")
        CreateDBField(oTableDef, "Periodicity", DAO.DataTypeEnum.dbInteger, True, enuPeriodicity.enuPeriodInvalid)
        CreateDBField(oTableDef, "Compression", DAO.DataTypeEnum.dbInteger, True, 0)

        SetDBFieldDescription(oTableDef.Fields("Periodicity"), "Periodicity of the position.")
        SetDBFieldDescription(oTableDef.Fields("Compression"), "Compression of the position.")

        sSQL = "Update [OpenPositions] Set [Periodicity] = " & enuPeriodicity.enuPeriodInvalid & "," & _
            "     [Compression] = " & 0

        oDatabase.Execute(sSQL)
    End Sub
#End Region

#Region " Link Orders and Positions to TradePlans "
    ''' <summary>
    ''' Walks every TradePlans row and copies its Periodicity and Compression onto the open orders
    ''' and open positions that share its six identifying fields. Rows with no matching plan keep
    ''' the invalid periodicity set earlier.
    ''' </summary>
    Private Sub LinkOrdersPositions2C(ByVal oDatabase As DAO.Database)
        Dim oRecordset As DAO.Recordset
        Dim sSQL As String
        Dim sAccountNumber As String
        Dim sBrokerage As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short

        sSQL = "Select * From [TradePlans]"
        oRecordset = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Do Until oRecordset.EOF = True
            ' Null plan fields become empty strings or the invalid enum value. A null Brokerage
            ' therefore matches only rows whose Brokerage is an empty string, not rows that are
            ' null.
            sBrokerage = ScreenForNull(oRecordset.Fields("Brokerage").Value, "")
            sAccountNumber = ScreenForNull(oRecordset.Fields("AccountNumber").Value, "")
            sSymbol = ScreenForNull(oRecordset.Fields("Symbol").Value, "")
            sCountry = ScreenForNull(oRecordset.Fields("Country").Value, "")
            sExchange = ScreenForNull(oRecordset.Fields("Exchange").Value, "")
            nSymbolType = ScreenForNull(oRecordset.Fields("SymbolType").Value, enuSymbolType.enuSymbolTypeInvalid)
            nPeriodicity = ScreenForNull(oRecordset.Fields("Periodicity").Value, enuPeriodicity.enuPeriodInvalid)
            ' Option Strict Off lets the ScreenForNull result be converted implicitly to Short and
            ' to the enum types.
            nCompression = ScreenForNull(oRecordset.Fields("Compression").Value, 0)

            ' Both updates run for each plan before MoveNext. If two plans share the same key, the
            ' later plan's values are the ones that remain.
            UpdateOpenOrdersPR2C(oDatabase, sBrokerage, sAccountNumber, sSymbol, _
            sCountry, sExchange, nSymbolType, _
            nPeriodicity, nCompression)

            UpdateOpenPositionsPR2C(oDatabase, sBrokerage, sAccountNumber, sSymbol, _
            sCountry, sExchange, nSymbolType, _
            nPeriodicity, nCompression)

            oRecordset.MoveNext()
        Loop

        oRecordset.Close()
        oRecordset = Nothing
    End Sub
#End Region

#Region " Update OpenOrders PR 2C "
    ''' <summary>
    ''' Sets Periodicity and Compression on OpenOrders rows matching all six key values. String
    ''' values pass through SQLFixup before being placed between single quotes, and SymbolType is
    ''' compared as a number.
    ''' </summary>
    Private Sub UpdateOpenOrdersPR2C(ByVal oDatabase As DAO.Database, ByVal sBrokerage As String, ByVal sAccountNumber As String, _
    ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sSQL As String

        ' The numeric values are joined into the SQL as text. For example, a periodicity enum
        ' value of 3 with compression 5 yields "Set [Periodicity] = 3, [Compression] = 5".
        sSQL = "Update [OpenOrders] Set [Periodicity] = " & nPeriodicity & ", " & _
        "[Compression] = " & nCompression & _
        " Where [Brokerage] = '" & SQLFixup(sBrokerage) & "' AND " & _
        "      [AccountNumber] = '" & SQLFixup(sAccountNumber) & "' AND " & _
        "      [Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
        "      [Country] = '" & SQLFixup(sCountry) & "' AND " & _
        "      [Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
        "      [SymbolType] = " & nSymbolType

        oDatabase.Execute(sSQL)
    End Sub
#End Region

#Region " Update OpenPositions Pr 2C "
    ''' <summary>
    ''' Identical to UpdateOpenOrdersPR2C except that it targets OpenPositions.
    ''' </summary>
    Private Sub UpdateOpenPositionsPR2C(ByVal oDatabase As DAO.Database, ByVal sBrokerage As String, ByVal sAccountNumber As String, _
    ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sSQL As String

        sSQL = "Update [OpenPositions] Set [Periodicity] = " & nPeriodicity & ", " & _
        "[Compression] = " & nCompression & _
        " Where [Brokerage] = '" & SQLFixup(sBrokerage) & "' AND " & _
        "      [AccountNumber] = '" & SQLFixup(sAccountNumber) & "' AND " & _
        "      [Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
        "      [Country] = '" & SQLFixup(sCountry) & "' AND " & _
        "      [Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
        "      [SymbolType] = " & nSymbolType

        oDatabase.Execute(sSQL)
    End Sub
#End Region

#Region " Update To 2006 PR3D "
    ''' <summary>
    ''' Renames the old brokerage values to Paper, Paper-GameMode and Paper-LabMode in six tables,
    ''' points the Default Broker INI item at Paper, and removes unfinished historical orders.
    ''' sVersion is ByRef so the caller sees the new version string.
    ''' </summary>
    Private Sub UpdateTo2006PR3D(ByVal oDatabase As DAO.Database, ByRef sVersion As String)
        Dim sSQL As String

        goProcess.ProcessMajor = TL("Updating Orders and Positions Structure.")
        sVersion = "2006 PR3D"

        'Change Dalriza to Paper
        sSQL = "Update [Accounts] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Dalriza'"
        ' Each table needs three statements because the base name and its two mode suffixes are
        ' separate literal values. Rows with any other brokerage are untouched.
        oDatabase.Execute(sSQL)
        sSQL = "Update [Accounts] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Dalriza-GameMode'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [Accounts] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Dalriza-LabMode'"
        oDatabase.Execute(sSQL)

        sSQL = "Update [HistoricalOrders] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Dalriza'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [HistoricalOrders] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Dalriza-GameMode'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [HistoricalOrders] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Dalriza-LabMode'"
        oDatabase.Execute(sSQL)

        sSQL = "Update [HistoricalPositions] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Dalriza'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [HistoricalPositions] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Dalriza-GameMode'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [HistoricalPositions] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Dalriza-LabMode'"
        oDatabase.Execute(sSQL)

        sSQL = "Update [OpenOrders] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Dalriza'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [OpenOrders] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Dalriza-GameMode'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [OpenOrders] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Dalriza-LabMode'"
        oDatabase.Execute(sSQL)

        sSQL = "Update [OpenPositions] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Dalriza'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [OpenPositions] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Dalriza-GameMode'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [OpenPositions] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Dalriza-LabMode'"
        oDatabase.Execute(sSQL)

        sSQL = "Update [TradePlans] Set [Brokerage] = 'Paper' Where [Brokerage] = 'Dalriza'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [TradePlans] Set [Brokerage] = 'Paper-GameMode' Where [Brokerage] = 'Dalriza-GameMode'"
        oDatabase.Execute(sSQL)
        sSQL = "Update [TradePlans] Set [Brokerage] = 'Paper-LabMode' Where [Brokerage] = 'Dalriza-LabMode'"
        oDatabase.Execute(sSQL)

        ' Changes every INI row whose Item is Default Broker, whatever its old value was.
        sSQL = "Update [INI] Set [DataString] = 'Paper' Where [Item] = 'Default Broker'"
        oDatabase.Execute(sSQL)

        'Remove Pre-Trade Orders
        sSQL = "Delete From [HistoricalOrders] Where [Event] <> " & IOrder.enuOrderEvent.enuOrderExecuted & " AND " & _
                "      [Event] <> " & IOrder.enuOrderEvent.enuOrderCanceled & " AND " & _
                "      [Event] <> " & IOrder.enuOrderEvent.enuOrderExpired
        ' Keeps only historical orders whose Event is executed, canceled or expired. Every other
        ' event value, including any value not in the enum, is deleted.
        oDatabase.Execute(sSQL)

        ' Runs last, so the stored version moves forward only after all the earlier statements
        ' have run without raising an error.
        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)
        goProcess.ProcessMajor = ""
    End Sub
#End Region

#Region " Update To 2006 PR3G "
    ''' <summary>
    ''' Rebuilds position data for each Paper brokerage variant, then exports each stored template
    ''' to its own file under AppPath\TradePlans. The Templates table is dropped and the version is
    ''' recorded only after every export has finished.
    ''' </summary>
    Private Sub UpdateTo2006PR3G(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility, ByRef sVersion As String)
        Dim oDirectoryInfo As New System.IO.DirectoryInfo(AppPath() & "\TradePlans\")
        Dim asTemplates() As String
        Dim nTemplates As Integer
        Dim nIndex As Integer
        Dim oTradePlan As ITradePlan
        Dim sSQL As String

        goProcess.ProcessMajor = TL("Updating Positions Structure.")
        sVersion = "2006 PR3G"

        'Mark Orders that HAVE Positions...
        UpdatePositions3G(oDatabase, "Paper", False)
        ' Each brokerage name is processed twice, once with each Boolean value, so all six
        ' combinations are covered.
        UpdatePositions3G(oDatabase, "Paper", True)
        UpdatePositions3G(oDatabase, "Paper-LabMode", False)
        UpdatePositions3G(oDatabase, "Paper-LabMode", True)
        UpdatePositions3G(oDatabase, "Paper-GameMode", False)
        UpdatePositions3G(oDatabase, "Paper-GameMode", True)

        'Create New TradePlan Engine Database based on year...
        goProcess.ProcessMajor = TL("Updating Trade Plans Structure")
        ' Creates the folder before any file is written, because TradePlanToFile3G builds its
        ' paths inside it.
        If oDirectoryInfo.Exists = False Then oDirectoryInfo.Create()
        nTemplates = GetTemplateNames3G(oDatabase, asTemplates)
        For nIndex = 0 To nTemplates - 1
            ' The template is loaded while its name is still the original stored value. The Where
            ' clause in LoadTemplate3G must match the Name column exactly, so the file-name
            ' cleanup has to come afterwards.
            oTradePlan = LoadTemplate3G(oDatabase, oOTUtility, asTemplates(nIndex))
            ' Two passes turn the stored name into the base name of the .ott file.
            asTemplates(nIndex) = FileNameFixup(asTemplates(nIndex))
            asTemplates(nIndex) = SafeTableName(asTemplates(nIndex))

            TradePlanToFile3G(oTradePlan, asTemplates(nIndex))
        Next nIndex
        ' Runs only after the loop completes. If an export throws, the table and its data remain.
        sSQL = "Drop Table [Templates]"
        oDatabase.Execute(sSQL)

        sSQL = "Update [Version] Set [Number] = '" & SQLFixup(sVersion) & "'"
        oDatabase.Execute(sSQL)
        goProcess.ProcessMajor = ""
    End Sub

    ''' <summary>
    ''' Writes one template to AppPath\TradePlans\&lt;name&gt;.ott as a new DAO database. The
    ''' database holds one table with a single binary column and one row containing the serialized
    ''' plan.
    ''' </summary>
    Private Sub TradePlanToFile3G(ByVal oTradePlan As ITradePlan, ByVal sTemplateName As String)
        Dim oFileInfo As System.IO.FileInfo
        Dim oBin As System.IO.BinaryWriter
        Dim oDatabase As DAO.Database
        Dim sSQL As String
        Dim oRecordset As DAO.Recordset
        Dim oMemStream As System.IO.MemoryStream

        oFileInfo = New System.IO.FileInfo(AppPath() & "\TradePlans\" & sTemplateName & ".ott")
        ' DAO CreateDatabase raises an error when the target file already exists, so any previous
        ' file is removed first.
        If oFileInfo.Exists = True Then
            oFileInfo.Delete()
        End If

        ' The connect string gives the locale and code page used when creating the new database.
        oDatabase = goDBEngine().CreateDatabase(AppPath() & "\TradePlans\" & sTemplateName & ".ott", ";LANGID=0x0409;CP=1252;COUNTRY=0")
        ' IMAGE maps to a long binary column in Jet SQL, which is large enough for the whole
        ' serialized plan.
        sSQL = "CREATE TABLE [TemplateData] ([TradePlanData] IMAGE)"
        oDatabase.Execute(sSQL)

        sSQL = "Select * From [TemplateData]"
        oRecordset = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        oMemStream = New System.IO.MemoryStream
        oBin = New System.IO.BinaryWriter(oMemStream)

        ' The plan is serialized fully into the memory stream before the row is added.
        ' AppendBinaryData then copies that stream into the field between AddNew and Update.
        TradePlanToBinary3G(oBin, oTradePlan)
        oRecordset.AddNew()
        AppendBinaryData(oMemStream, oRecordset.Fields("TradePlanData"))
        oRecordset.Update()

        ' Closing the BinaryWriter also closes the MemoryStream under it, so the stream is no
        ' longer used after this point.
        oBin.Close()
        oRecordset.Close()
        oDatabase.Close()
    End Sub

    ''' <summary>
    ''' Fills asTemplates with every Name in Templates and returns the count. With no rows the array
    ''' stays Nothing and 0 is returned, so the caller's loop from 0 to -1 does not run.
    ''' </summary>
    Private Function GetTemplateNames3G(ByVal oDatabase As DAO.Database, ByRef asTemplates() As String) As Integer
        Dim nTemplates As Integer
        Dim oRecordset As DAO.Recordset
        Dim sSQL As String

        sSQL = "Select [Name] From [Templates]"
        oRecordset = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        Do Until oRecordset.EOF = True
            ' The array grows by one element per row. For example, three rows give sizes 1, 2 and
            ' 3 with indexes 0 to 2, and a return value of 3.
            ReDim Preserve asTemplates(nTemplates)

            asTemplates(nTemplates) = oRecordset.Fields("Name").Value
            nTemplates = nTemplates + 1

            oRecordset.MoveNext()
        Loop

        oRecordset.Close()

        Return nTemplates
    End Function

    ''' <summary>
    ''' Reads the binary blob for one template name and rebuilds a trade plan from it. Returns
    ''' Nothing when no row matches or when ReadBinaryData yields no reader.
    ''' </summary>
    Private Function LoadTemplate3G(ByVal oDatabase As DAO.Database, ByVal oOTUtility As IOTUtility, ByVal sTemplateName As String) As ITradePlan
        Dim oBin As System.IO.BinaryReader = Nothing
        Dim oTradePlan As ITradePlan = Nothing
        Dim oRecordset As DAO.Recordset
        Dim sSQL As String

        sSQL = "Select [TradePlanData] From [Templates] Where [Name] = '" & SQLFixup(sTemplateName) & "'"
        oRecordset = oDatabase.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' Only the first matching row is used. Duplicate names are not read further.
        If oRecordset.EOF = False Then
            oBin = ReadBinaryData(oRecordset.Fields("TradePlanData"))
        End If

        oRecordset.Close()

        If oBin Is Nothing = False Then
            oTradePlan = New CTradePlan
            ' Templates are not tied to an account or symbol, so the identity fields get empty
            ' strings, the invalid symbol type, the periodicity for all, and compression 0.
            TradePlanFromBinary3G("", "", "", "", enuSymbolType.enuSymbolTypeInvalid, enuPeriodicity.enuPeriodAll, 0, oOTUtility, oBin, oTradePlan)
            oBin.Close()
        End If

        Return oTradePlan
    End Function

    ''' <summary>
    ''' Writes the plan header and then each step. TradePlanFromBinary3G reads the header as
    ''' Boolean, Int32, Int32, Single and Int32, so the property types and their order here must
    ''' produce exactly that layout.
    ''' </summary>
    Private Sub TradePlanToBinary3G(ByVal oWriter As System.IO.BinaryWriter, ByVal oTradePlan As ITradePlan)
        Dim oTradeStep As ITradeStep

        With oTradePlan
            oWriter.Write(.Started)
            oWriter.Write(.CurrentStep)
            oWriter.Write(.PreviousStep)
            oWriter.Write(.InitialQuantity)

            ' The step count comes before the steps so the reader knows how many step records
            ' follow.
            oWriter.Write(.Steps.Count)
            For Each oTradeStep In .Steps
                TradeStepToBinary3G(oWriter, oTradeStep)
            Next oTradeStep
        End With
    End Sub

    ''' <summary>
    ''' Writes one step record, laid out exactly as TradeStepFromBinary3G reads it. Conditions of
    ''' undefined type are left out of the output.
    ''' </summary>
    Private Sub TradeStepToBinary3G(ByVal oWriter As System.IO.BinaryWriter, ByVal oTradeStep As ITradeStep)
        Dim oTradeCondition As ITradeCondition
        Dim nConditionCount As Integer

        ' A Single zero and a False lead each step record. The reader consumes and discards both
        ' values, so they only keep the two layouts aligned.
        oWriter.Write(0.0F)
        oWriter.Write(False)

        With oTradeStep
            oWriter.Write(.Started)
            oWriter.Write(.Completed)
            ' Dates are stored as OLE Automation doubles and turned back into dates with
            ' Date.FromOADate when read.
            oWriter.Write(.StartDate.ToOADate)
            oWriter.Write(.CompletedDate.ToOADate)

            ' The first pass only counts defined conditions, so the count written next matches the
            ' records written. For example, three conditions with one undefined give a count of 2
            ' and two condition records.
            For Each oTradeCondition In .Conditions
                If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then nConditionCount = nConditionCount + 1
            Next oTradeCondition
            oWriter.Write(nConditionCount) 'Save Conditions Collection
            For Each oTradeCondition In .Conditions
                If oTradeCondition.ConditionType <> ITradeCondition.enuConditionType.enuUndefined Then
                    TradeConditionToBinary3G(oWriter, oTradeCondition)
                End If
            Next oTradeCondition
        End With
    End Sub

    ' Function to Change TradeCondition and TradeStep object from binary data
    ' in Bin reader object.
    Private Sub TradePlanFromBinary3G(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
    ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
    ByVal oOTUtility As IOTUtility, ByVal oReader As System.IO.BinaryReader, ByRef oTradePlan As ITradePlan)
        ' Sets the plan's identity fields from the arguments, then reads the header and as many
        ' steps as the stored count says, each into a new CTradeStep added to the plan.
        Dim nStepCount As Integer
        Dim nStepIndex As Integer
        Dim oTradeStep As ITradeStep

        oTradePlan.AccountName = sAccountName
        oTradePlan.Symbol = sSymbol
        oTradePlan.Country = sCountry
        oTradePlan.Exchange = sExchange
        oTradePlan.SymbolType = nSymbolType
        oTradePlan.Periodicity = nPeriodicity
        oTradePlan.Compression = nCompression

        With oTradePlan
            ' The read order must match TradePlanToBinary3G. Reading even one field of the wrong
            ' size shifts every value after it.
            .Started = oReader.ReadBoolean
            .CurrentStep = oReader.ReadInt32
            .PreviousStep = oReader.ReadInt32
            .InitialQuantity = oReader.ReadSingle

            nStepCount = oReader.ReadInt32
            For nStepIndex = 0 To nStepCount - 1
                oTradeStep = New CTradeStep
                TradeStepFromBinary3G(oReader, oOTUtility, oTradeStep)
                .AddTradeStep(oTradeStep)
            Next nStepIndex
        End With
    End Sub

    ''' <summary>
    ''' Reads one step record written by TradeStepToBinary3G, then a counted list of condition
    ''' records, each added to the step's Conditions collection.
    ''' </summary>
    Private Sub TradeStepFromBinary3G(ByVal oReader As System.IO.BinaryReader, _
    ByVal oOTUtility As IOTUtility, ByRef oTradeStep As ITradeStep)
        Dim nConditions As Integer
        Dim nConditionIndex As Integer
        Dim oTradeCondition As ITradeCondition

        ' Discards the leading Single and Boolean so the reader lands on Started.
        oReader.ReadSingle()
        oReader.ReadBoolean()

        With oTradeStep
            .Started = oReader.ReadBoolean
            .Completed = oReader.ReadBoolean
            .StartDate = Date.FromOADate(oReader.ReadDouble)
            .CompletedDate = Date.FromOADate(oReader.ReadDouble)

            ' With a stored count of 0 the loop does not run and the step keeps an empty
            ' Conditions collection.
            nConditions = oReader.ReadInt32
            For nConditionIndex = 0 To nConditions - 1
                oTradeCondition = New CTradeCondition
                TradeConditionFromBinary3G(oReader, oOTUtility, oTradeCondition)
                .Conditions.Add(oTradeCondition)
            Next nConditionIndex
        End With
    End Sub

    ''' <summary>
    ''' Reads one condition record: its two type codes, an optional order block, an optional stop
    ''' block, then fields common to all conditions. Every byte of a record is consumed even when
    ''' its contents cannot be used, so the next record still starts in the right place.
    ''' </summary>
    Private Sub TradeConditionFromBinary3G(ByVal oReader As System.IO.BinaryReader, _
    ByVal oOTUtility As IOTUtility, ByRef oTradeCondition As ITradeCondition)
        Dim oSDKCollection As System.Collections.SortedList
        Dim sStop As String
        Dim nCount As Integer
        Dim nIndex As Integer
        Dim nLength As Integer
        Dim nValue As Single
        Dim sKey As String

        ' The returned sorted list is keyed by stop name. A stop name read from the stream is used
        ' only if it is a key in this list.
        oSDKCollection = oOTUtility.GetSDKCollection(2)

        With oTradeCondition
            ' Both codes are stored as Int16 values and converted to the condition's type
            ' properties through Option Strict Off.
            .ConditionType = oReader.ReadInt16
            .VirtualType = oReader.ReadInt16

            'Load Orders...
            If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or _
            oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Then
                .Orders.Add(New CTradePlanOrder)
                OrderDetailsFromBinary3G(oReader, .Orders(0))
            End If

            'Load the Stop
            If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or _
            (oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth _
            And oTradeCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop) Then
                ' A stop name is stored as a one-byte length followed by that many characters, so
                ' names are limited to 255 characters.
                nLength = oReader.ReadByte
                sStop = New String(oReader.ReadChars(nLength))
                nCount = oReader.ReadInt32

                ' For a known stop name, a stop object is created and then filled from the counted
                ' list of name and value parameter pairs that follows.
                If oSDKCollection.ContainsKey(sStop) Then
                    oTradeCondition.Stop = oOTUtility.CreateStop(oSDKCollection.Item(sStop))

                    For nIndex = 0 To nCount - 1
                        nLength = oReader.ReadByte
                        sKey = New String(oReader.ReadChars(nLength))
                        nValue = oReader.ReadSingle

                        ' Get prameter values
                        If StrComp(sKey, .Stop.ParameterName(nIndex), CompareMethod.Text) = 0 Then
                            ' Parameters are matched by position, and a value is kept only when
                            ' the stored name equals the stop's own parameter name at that index,
                            ' ignoring case. Pairs that do not match are read and ignored.
                            .Stop.ParameterValue(nIndex) = nValue
                        End If
                    Next nIndex

                    .Stop.UseClosePrice = oReader.ReadBoolean()
                    .Stop.Unit = oReader.ReadInt16
                Else
                    ' With no stop object available, a condition of both types becomes an
                    ' order-only condition and any other becomes undefined. Undefined conditions
                    ' are left out the next time the step is written.
                    If oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                        oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder
                    Else
                        oTradeCondition.ConditionType = ITradeCondition.enuConditionType.enuUndefined
                    End If

                    ' The parameter pairs, the Boolean and the Int16 are still read and thrown
                    ' away, so the stream stays aligned for the next fields.
                    For nIndex = 0 To nCount - 1
                        nLength = oReader.ReadByte
                        sKey = New String(oReader.ReadChars(nLength))
                        nValue = oReader.ReadSingle
                    Next nIndex

                    oReader.ReadBoolean()
                    oReader.ReadInt16()
                End If
            End If

            ' These trailing fields are read for every condition, whatever its type.
            .ModifiedEntry = oReader.ReadDouble
            .DateSatisfied = Date.FromOADate(oReader.ReadDouble)
            .DateModified = Date.FromOADate(oReader.ReadDouble)
            .ConditionMet = oReader.ReadBoolean
            .Satisfied = oReader.ReadBoolean
            .NextStep = oReader.ReadInt32
        End With
    End Sub

    ''' <summary>
    ''' Fills one trade-plan order from its fixed-order binary record. Several values are read and
    ''' discarded, and each skipped read must stay so that every later field is still read from the
    ''' right position.
    ''' </summary>
    Private Sub OrderDetailsFromBinary3G(ByVal oBin As System.IO.BinaryReader, ByRef oTradePlanOrder As ITradePlanOrder)

        oTradePlanOrder.OrderSubmitted = oBin.ReadBoolean
        oTradePlanOrder.OrderFilled = oBin.ReadBoolean
        oTradePlanOrder.OrderError = oBin.ReadBoolean
        oTradePlanOrder.OrderRoute = StringFromBinary(oBin)
        oTradePlanOrder.OrderToken = StringFromBinary(oBin)
        oTradePlanOrder.OrderNumber = StringFromBinary(oBin)
        oTradePlanOrder.OrderEvent = oBin.ReadInt16
        oTradePlanOrder.OrderAction = oBin.ReadInt16
        oTradePlanOrder.OrderType = oBin.ReadInt16
        oTradePlanOrder.OrderTIF = oBin.ReadInt16
        oTradePlanOrder.Quantity = oBin.ReadSingle
        oTradePlanOrder.QuantityPercent = oBin.ReadSingle
        ' Discards an Int32 that sits between QuantityPercent and LimitOffset in the stored
        ' record.
        oBin.ReadInt32()
        oTradePlanOrder.LimitOffset = oBin.ReadDouble
        ' One Double after LimitOffset and three after StopOffset are read and dropped. No
        ' property receives them.
        oBin.ReadDouble()
        oTradePlanOrder.StopOffset = oBin.ReadDouble       'Offset From Last Price when offset from first valid price
        oBin.ReadDouble()
        oBin.ReadDouble()
        oBin.ReadDouble()
        oTradePlanOrder.StopOffsetDirection = oBin.ReadInt16
        oTradePlanOrder.StopOffsetUnit = oBin.ReadInt16
        oTradePlanOrder.DateSubmitted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.DateExecuted = Date.FromOADate(oBin.ReadDouble)
        oTradePlanOrder.SubmittedPrice = oBin.ReadDouble
        oTradePlanOrder.ExecutedPrice = oBin.ReadDouble

        ' A route equal to the old brokerage name, compared without regard to case, is replaced
        ' with Default.
        If StrComp(oTradePlanOrder.OrderRoute, "Dalriza", CompareMethod.Text) = 0 Then oTradePlanOrder.OrderRoute = "Default"

    End Sub
#End Region

End Module

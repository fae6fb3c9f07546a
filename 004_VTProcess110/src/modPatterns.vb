Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports VTPatternEngine110

Module modPatterns
    Friend Const TN_LABSIGNALS As String = "LabSignalsEx"

    ''' <summary>
    ''' Adds the field only when no field of that name exists, compared without regard to case.
    ''' Returns True only when the field was created, which the caller uses to know the table layout
    ''' has just changed.
    ''' </summary>
    Private Function UpdatePatternField( _
    ByVal sFldName As String, ByVal nType As dao.DataTypeEnum, _
    ByVal bRequired As Boolean, ByRef td As dao.TableDef) As Boolean

        Dim df As dao.Field
        For Each df In td.Fields
            If StrComp(df.Name, sFldName, CompareMethod.Text) = 0 Then
                Return False
            End If
        Next
        If bRequired Then
            CreateDBField(td, sFldName, nType, True, 0)
        Else
            CreateDBField(td, sFldName, nType, False, 0)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when the profile database has no table of that name. The caller then turns
    ''' pattern statistics off.
    ''' </summary>
    Private Function GetRightTable(ByVal sTableName As String) As dao.TableDef
        Dim dbProfile As dao.Database = goGlobals.gdbProfile
        For Each td As dao.TableDef In dbProfile.TableDefs
            If StrComp(td.Name, sTableName, CompareMethod.Text) = 0 Then
                Return td
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' This function is used to fill the PSIXYStats Table (Profile DB).
    ''' The LabSignals2 table contains for a FINAL pattern, 
    ''' a FINAL direction and a pattern short name.
    ''' These are selected.
    ''' The pattern stats table is filled
    ''' Pat: 1 to 5 = Final Pattern, PD = Final Direction,
    ''' PatternShortName, Str = 1 to 5
    ''' The number of occurrence is incremented for a given pattern
    ''' </summary>
    ''' <param name="oDP">The only DP being analyzed for this period type and compression</param>
    ''' <param name="dStartDate">The date at which we begin to generate xyStats.  If it is TimeBased -> the first trading date.</param>
    Public Sub UpdatePSStats(ByVal oDP As COTDPBase, ByVal dStartDate As Date, ByVal oTP As INSTradePeriodPC)
        Dim dDate As Date, dPrevDate As Date
        Dim nPrevRecord As Integer, nRecord As Integer
        Dim oPatternInfo As New CPatternInfo
        Dim oCurrentDP As COTDPBase

        ' The lab flag is copied into LabModePatternStats, which UpdatePatternStats checks before
        ' writing any row.
        If Not goGlobals.LabShowPatterns Then
            goGlobals.LabModePatternStats = False
            Return
        Else
            goGlobals.LabModePatternStats = True
        End If

        Dim oPeriod As CPeriod = CProfile.GetPeriod(oDP.Periodicity, oDP.Compression)
        goProcess.ProcessMajor = TL("%1: Saving %2 Patterns", oDP.Symbol, oPeriod.Description)
        goMouse.Busy()

        ' Must run before the delete below, because it can turn statistics off when a table is
        ' missing and can empty a table whose layout it has just changed.
        AddDateFieldInPatternStats(oDP)		    'Adds a date column on the pattern stats if there is not

        ' Removes only this symbol, periodicity and compression, so a rerun rebuilds that series
        ' from dStartDate without touching other symbols.
        If goGlobals.LabModePatternStats Then
            DeletePatternStats(oDP)					    'Deletes the patterns in each patterns stats table.
        End If

        dDate = dStartDate
        nPrevRecord = Integer.MinValue
        Do While (dDate < goGlobals.LabModeEndDataDate)
            nRecord = oDP.FindRecordByDate(dDate)
            '-- For Time Based the first record found is not necessarily the first index
            '   We must make sure that we have NOT processed the First Index before
            '	Stop when the first index is reached twice
            If Not CPeriod.IsTimeBased(oDP.Periodicity) AndAlso nRecord = nPrevRecord Then
                Exit Do
            End If

            ' dPrevDate starts at the default date, so the first trade date always passes. After
            ' that, a non-time-based series skips any date that did not move forward.
            If nRecord >= 0 AndAlso (CPeriod.IsTimeBased(oDP.Periodicity) OrElse dDate > dPrevDate) Then
                nPrevRecord = nRecord
                ' nRecord + 1 is passed as a record count. For nRecord = 9 the copy is asked for
                ' 10 records, and its last index, NumRec - 1, is the bar found for dDate, so
                ' patterns are judged without later bars.
                oCurrentDP = CType(oDP.Copy(nRecord + 1), COTDPBase)
                goPatternMgr.GetFinalPatterns(oCurrentDP, oPatternInfo, oCurrentDP.NumRec - 1)
                UpdatePatternStats(oCurrentDP, oPatternInfo, dDate)
            End If
            dPrevDate = dDate
            dDate = oTP.NextTradeDate(dDate)
        Loop
        goProcess.ProcessMajor = TL("%1, Done Saving %2 Patterns", oDP.Symbol, oPeriod.Description)
        goMouse.Done()
    End Sub

    ''' <summary>
    ''' This function is used to update the Strength for the 
    ''' Patterns 1-5 / Str 1-5 found on the day before 
    ''' UNLESS the day before was FLAT and the pattern signal is "Still - xxx"
    ''' Find the date at which the latest power became active (from dDate)
    ''' Find signals for this date. Set Str and PBars.
    ''' </summary>
    ''' <history>09 Mar 06, Remove all references to xyStats.PStats and xyStats.SStats.  
    ''' There are no more Primary and Secondary patterns</history>
    Public Sub UpdatePatternsInfoInLabMode( _
    ByVal oDP As COTDPBase, ByVal oTP As INSTradePeriodPC, _
    ByVal dStartDate As Date)

        Dim bDoSignal As Boolean
        Dim dDate As Date, dPrevDate As Date
        Dim nPatternPower As enuPatternPower
        Dim nPrevRecord As Integer, nRecord As Integer
        Dim oCurrentDP As COTDPBase
        Dim oPatternInfo As New CPatternInfo

        If Not goGlobals.LabmodeDump Then
            Return
        End If

        dDate = dStartDate
        nPrevRecord = Integer.MinValue
        bDoSignal = nPatternPower >= enuPatternPower.enuPatternPower1 And nPatternPower <= enuPatternPower.enuPatternPower5
        Do While (dDate < goGlobals.LabModeEndDataDate)
            nRecord = oDP.FindRecordByDate(dDate)
            If Not CPeriod.IsTimeBased(oDP.Periodicity) AndAlso nRecord = nPrevRecord Then
                Exit Do
            End If

            If nRecord >= 0 AndAlso (CPeriod.IsTimeBased(oDP.Periodicity) OrElse dDate > dPrevDate) Then
                nPrevRecord = nRecord
                If bDoSignal Then
                    oCurrentDP = CType(oDP.Copy(nRecord + 1), COTDPBase)
                    goPatternMgr.GetFinalPatterns(oCurrentDP, oPatternInfo, oCurrentDP.NumRec - 1)
                    If HasSignal(oCurrentDP, dDate) Then
                        UpdatePatternInfo(oCurrentDP, dDate, nPatternPower, oPatternInfo)
                    Else
                        InsertNewRecord(oCurrentDP, nRecord, dDate, nPatternPower, oPatternInfo)
                    End If
                End If
            End If
            dPrevDate = dDate
            dDate = oTP.NextTradeDate(dDate)
        Loop
    End Sub

    ''' <summary>
    ''' True when LabSignalsEx already holds any row for this symbol, period and date. The caller
    ''' then updates that row instead of inserting a second one.
    ''' </summary>
    Private Function HasSignal(ByVal oDP As COTDPBase, ByVal dDate As Date) As Boolean
        Dim sSQL As String
        Dim recSet As dao.Recordset

        ' Dates go into Jet # literals in US month/day order, which Jet reads the same way
        ' whatever the regional settings.
        sSQL = "Select Count(*) From LabSignalsEx Where symbol = '" & _
            SQLFixup(oDP.Symbol) & "' And Country = '" & _
            SQLFixup(oDP.Country) & "' And ExchangeName = '" & _
            SQLFixup(oDP.Exchange) & "' And Type = " & _
            oDP.SymbolType & " And Periodicity = " & oDP.Periodicity & _
            " And Compression = " & oDP.Compression & " And [Date] = #" & _
            DateFormatToUS(dDate) & "#"
        recSet = goGlobals.gdbProfile.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenSnapshot)
        If recSet Is Nothing Or recSet.RecordCount = 0 Then
            HasSignal = False
        Else
            HasSignal = CInt(recSet.Fields.Item(0).Value) <> 0
        End If
        recSet.Close()
    End Function

    Private Sub UpdatePatternInfo( _
    ByVal oDP As COTDPBase, ByVal dDate As Date, _
    ByVal nPatternPower As enuPatternPower, ByVal oPatternInfo As CPatternInfo)

        Dim nPrevDtRec As Integer, nCurDtRec As Integer, nPBars As Integer
        Dim sSQL As String

        ' PBars is the bar distance from the pattern's final date to dDate, so records 40 and 45
        ' give 5. It stays 0 when either date has no record.
        nPrevDtRec = oDP.FindRecordByDate(oPatternInfo.FinalDate(nPatternPower))
        nCurDtRec = oDP.FindRecordByDate(dDate)
        If nPrevDtRec >= 0 AndAlso nCurDtRec >= 0 Then
            nPBars = nCurDtRec - nPrevDtRec
        End If

        ' Matches the same symbol, period and date key that HasSignal counts, so every matching
        ' row gets the new pattern values.
        sSQL = "Update LabSignalsEx Set PD = " & _
            CStr(oPatternInfo.FinalDirection(nPatternPower)) & _
            ", PAT = '" & SQLFixup(oPatternInfo.FinalShortName(nPatternPower)) & _
            " ', pName = '" & SQLFixup(oPatternInfo.FinalPattern(nPatternPower)) & _
            " ', Str = " & CStr(oPatternInfo.FinalStrength(nPatternPower)) & _
            ", PBars = " & CStr(nPBars) & _
            " Where symbol = '" & SQLFixup(oDP.Symbol) & _
            "' And Country = '" & SQLFixup(oDP.Country) & _
            "' And ExchangeName = '" & SQLFixup(oDP.Exchange) & _
            "' And Type = " & oDP.SymbolType & " And Periodicity = " & _
            oDP.Periodicity & " And Compression = " & oDP.Compression & _
            " And [Date] = #" & DateFormatToUS(dDate) & "#"

        goGlobals.gdbProfile.Execute(sSQL, dao.RecordsetOptionEnum.dbFailOnError)
    End Sub

    Private Sub InsertNewRecord( _
    ByVal oDP As COTDPBase, ByVal nRec As Integer, ByVal dDate As Date, _
    ByVal nPatternPower As enuPatternPower, ByVal oPatternInfo As CPatternInfo)

        Dim nPrevDtRec As Integer, nCurDtRec As Integer, nPBars As Integer
        Dim sSQL As String, sStrategy As String
        Dim oDP2 As INSDP

        ' Same PBars rule as in UpdatePatternInfo.
        nPrevDtRec = oDP.FindRecordByDate(oPatternInfo.FinalDate(nPatternPower))
        nCurDtRec = oDP.FindRecordByDate(dDate)
        If nPrevDtRec >= 0 AndAlso nCurDtRec >= 0 Then
            nPBars = nCurDtRec - nPrevDtRec
        End If
        sStrategy = goVote.BestStrategy
        ' Throws InvalidCastException when oDP does not implement INSDP. ATR is only reached
        ' through that interface.
        oDP2 = CType(oDP, INSDP)

        ' Signal, SigType, Adv and Bars are written as 0 and StrategySignal as empty. Only the
        ' price, ATR and pattern columns carry values for this row.
        sSQL = "INSERT INTO LabSignalsEx (Symbol, Country, ExchangeName, Type, [Date]," & _
            " Periodicity, Compression, Strategy, Signal, SigType, Adv, Bars, StrategySignal," & _
            " Open, High, Low, Close, Volume, PrevClose, ATR, " & _
            "PD, PAT, PName, Str, PBars) VALUES ('" & _
            SQLFixup(oDP.Symbol) & "', '" & SQLFixup(oDP.Country) & "', '" & _
            SQLFixup(oDP.Exchange) & "', " & oDP.SymbolType & ", #" & _
            DateFormatToUS(dDate) & "#, " & oDP.Periodicity & ", " & _
            oDP.Compression & ", '" & SQLFixup(sStrategy) & _
            "', 0, 0, 0, 0, '', " & _
            NumericToUS(oDP.Open(nRec)) & ", " & _
            NumericToUS(oDP.High(nRec)) & ", " & _
            NumericToUS(oDP.Low(nRec)) & ", " & _
            NumericToUS(oDP.Close(nRec)) & ", " & _
            NumericToUS(oDP.Volume(nRec)) & ", " & _
            NumericToUS(If(nRec > 0, oDP.Close(nRec - 1), 0)) & ", " & _
            NumericToUS(oDP2.ATR(nRec)) & ", " & _
            CStr(oPatternInfo.FinalDirection(nPatternPower)) & _
            ", '" & SQLFixup(oPatternInfo.FinalShortName(nPatternPower)) & " ', ' " & _
            SQLFixup(oPatternInfo.FinalPattern(nPatternPower)) & "', " & _
            CStr(oPatternInfo.FinalStrength(nPatternPower)) & ", " & _
            NumericToUS(nPBars) & ")"

        goGlobals.gdbProfile.Execute(sSQL, dao.RecordsetOptionEnum.dbFailOnError)
    End Sub

    ''' <summary>
    ''' Update the PatternStats ONLY for the power specified for the date
    ''' For a given strength, 
    ''' the Pattern name is unique and we use it as Key 
    ''' to select the PatternName on the PatternStats to update.
    ''' </summary>
    Private Sub UpdatePatternStat( _
    ByVal oDP As COTDPBase, ByVal dDate As Date, ByVal nPatternPower As enuPatternPower, ByVal oPatternInfo As CPatternInfo)

        Dim nPrevDtRec As Integer, nCurDtRec As Integer, nPBars As Integer
        Dim sTableName As String

        '-- For a given strength of the Pattern, we have a pattern name
        '-- and a pattern Short Name.
        '-- We find the dates from which the pattern was created to the present date
        nPrevDtRec = oDP.FindRecordByDate(oPatternInfo.FinalDate(nPatternPower))
        nCurDtRec = oDP.FindRecordByDate(dDate)
        If nPrevDtRec >= 0 AndAlso nCurDtRec >= 0 Then
            nPBars = nCurDtRec - nPrevDtRec
        End If

        '-- Determine the table for which the table is concerned
        sTableName = GetPatStatTableName(nPatternPower)

        ' The delete comes before the insert because the table key covers symbol, period and date.
        ' A second insert for the same date would fail under dbFailOnError.
        Dim qDele As dao.QueryDef
        qDele = GetPatternInserOrDeleteQuery(False, sTableName)
        With qDele
            .Parameters("parSymbol").Value = oDP.Symbol
            .Parameters("parCountry").Value = oDP.Country
            .Parameters("parExchange").Value = oDP.Exchange
            .Parameters("parSymbolType").Value = oDP.SymbolType
            .Parameters("parPeriodicity").Value = oDP.Periodicity
            .Parameters("parCompression").Value = oDP.Compression
            .Parameters("parDate").Value = DateFormatToUS(dDate)
            .Execute(Options:=dao.RecordsetOptionEnum.dbFailOnError)
        End With

        Dim qInsert As dao.QueryDef
        qInsert = GetPatternInserOrDeleteQuery(True, sTableName)
        With qInsert
            .Parameters("parSymbol").Value = oDP.Symbol
            .Parameters("parCountry").Value = oDP.Country
            .Parameters("parExchange").Value = oDP.Exchange
            .Parameters("parSymbolType").Value = oDP.SymbolType
            .Parameters("parPeriodicity").Value = oDP.Periodicity
            .Parameters("parCompression").Value = oDP.Compression
            .Parameters("parDate").Value = DateFormatToUS(dDate)
            .Parameters("parPatternName").Value = oPatternInfo.FinalPattern(nPatternPower)
            .Parameters("parPatternShortName").Value = oPatternInfo.FinalShortName(nPatternPower)
            .Parameters("parPD").Value = oPatternInfo.FinalDirection(nPatternPower)
            .Parameters("parStr").Value = oPatternInfo.FinalStrength(nPatternPower)
            .Execute(Options:=dao.RecordsetOptionEnum.dbFailOnError)
        End With
    End Sub

    Public Sub UpdatePatternStats( _
    ByVal oDP As COTDPBase, ByVal oPatternInfo As CPatternInfo, ByVal dDate As Date)
        ' Off when lab patterns are hidden or when any PatternStats table is missing. In either
        ' case nothing is written.
        If goGlobals.LabModePatternStats Then
            Dim nPower As enuPatternPower
            ' Writes one row per power, each into its own PatternStats table, all for the same
            ' date.
            For nPower = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5
                UpdatePatternStat(oDP, dDate, nPower, oPatternInfo)
            Next
        End If
    End Sub

    ''' <summary>
    ''' A PatternStat looks like:
    ''' Pattern, PatternShortName, PD, Str
    ''' PStatIsAPattern   <- PStatStr  -> PStatPD
    ''' ManyOccurrencesWillHaveSimilarPD
    ''' NOT SO WE NEED:
    ''' Pattern, PatternShortName, PD, Str
    ''' PStatIsAPattern(15)   <- PStatStr(1-5)  -> PStatPD(15)
    ''' 1- The Pattern name has the Str as suffix 
    '''   because ALL similar patterns at ALL strengths will have the same PD
    ''' 2-  Also the Pattern, is like a primary key.
    ''' It exists only for a PD and a Str (Str is in the PatternName, e.g.
    ''' A New Low (5) and PD = -1 (Down)
    ''' </summary>
    Public Sub UpdatePatternStats( _
    ByVal oDP As COTDPBase, _
    ByVal oPatternInfo As CPatternInfo, _
    ByVal nStrength As enuPatternPower)
        ' Updates every row of this symbol and period in the table, whatever its date. It never
        ' adds a row.
        Dim q As dao.QueryDef
        q = GetPatternStatsQuery(PAT_STATS_TABLE & CStr(nStrength))
        With q
            .Parameters("parSymbol").Value = oDP.Symbol
            .Parameters("parCountry").Value = oDP.Country
            .Parameters("parExchange").Value = oDP.Exchange
            .Parameters("parSymbolType").Value = oDP.SymbolType
            .Parameters("parPeriodicity").Value = oDP.Periodicity
            .Parameters("parCompression").Value = oDP.Compression
            .Parameters("parPatternName").Value = oPatternInfo.FinalPattern(nStrength)
            .Parameters("parPatternShortName").Value = oPatternInfo.FinalShortName(nStrength)
            .Parameters("parPatternStrength").Value = oPatternInfo.FinalStrength(nStrength)
            .Parameters("parPatternDirection").Value = oPatternInfo.FinalDirection(nStrength)
            .Execute(Options:=dao.RecordsetOptionEnum.dbFailOnError)
        End With
    End Sub

    Private Function AddDateColumn(ByVal nStr As enuPatternPower, ByVal oDP As COTDPBase) As Boolean
        Dim sTableName As String
        Dim td As dao.TableDef

        sTableName = GetPatStatTableName(nStr)
        td = GetRightTable(sTableName)
        If Not td Is Nothing Then
            If UpdatePatternField("Date", _
                dao.DataTypeEnum.dbDate, True, td) Then
                ' Rows that existed before the Date column was created are deleted for every
                ' symbol, not just this one.
                DropOldValues(sTableName, oDP, True)
            End If
            ' Runs on every call, but the key is only rebuilt when the primary key is not already
            ' LabModeStatsKey.
            UpdatePrimaryKey(td, sTableName)
            AddDateColumn = True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes this series' rows from every power's table before UpdatePSStats writes them again.
    ''' </summary>
    Private Sub DeletePatternStats(ByVal oDP As COTDPBase)
        Dim str As enuPatternPower
        Dim sTN As String

        For str = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5
            sTN = GetPatStatTableName(str)
            DropOldValues(sTN, oDP, False)
        Next
    End Sub

    Private Function GetPatStatTableName(ByVal nStr As enuPatternPower) As String
        GetPatStatTableName = PAT_STATS_TABLE & CStr(nStr)
    End Function

    Private Sub DropOldValues( _
    ByVal sTableName As String, ByVal oDP As COTDPBase, ByVal bDeleAll As Boolean)
        'Drop all the values in the table
        Dim sSQL As String
        sSQL = "DELETE * FROM " & sTableName
        If Not bDeleAll Then
            sSQL = sSQL & _
            " WHERE symbol = '" & SQLFixup(oDP.Symbol) & _
            "' AND  Country = '" & SQLFixup(oDP.Country) & _
            "' AND  Exchange = '" & SQLFixup(oDP.Exchange) & _
            "' AND  SymbolType = " & CStr(oDP.SymbolType) & _
            " AND  Periodicity = " & CStr(oDP.Periodicity) & " AND  Compression = " & _
            CStr(oDP.Compression)
        End If


        goGlobals.gdbProfile.Execute(sSQL, dao.RecordsetOptionEnum.dbFailOnError)
    End Sub

    Private Sub AddDateFieldInPatternStats(ByVal oDP As COTDPBase)
        Dim str As enuPatternPower
        For str = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5
            ' A single missing table turns statistics off for all powers, since UpdatePatternStats
            ' writes to every table.
            If Not AddDateColumn(str, oDP) Then
                goGlobals.LabModePatternStats = False
            End If
        Next
    End Sub

    Private Sub UpdatePrimaryKey(ByVal td As dao.TableDef, ByVal sTableName As String)
        Dim sSQL As String
        Dim nInd As Integer

        For nInd = td.Indexes.Count - 1 To 0 Step -1
            If td.Indexes(nInd).Primary Then
                ' The name check ignores case, so the key created below is recognised on later
                ' calls and left in place.
                If StrComp(td.Indexes(nInd).Name, _
                    "labmodestatsKey", CompareMethod.Text) = 0 Then
                    Exit Sub
                End If
                td.Indexes.Delete(td.Indexes(nInd).Name)
            End If
        Next
        ' The unique key spans the series and Date, so each table holds at most one row per series
        ' per date.
        sSQL = "CREATE UNIQUE INDEX [LabModeStatsKey] ON [" & _
                sTableName & "] ([Symbol], [Country], [Exchange], [SymbolType], " & _
                "                      [Periodicity], [Compression], [Date]) WITH PRIMARY;"
        goGlobals.gdbProfile.Execute(sSQL)
    End Sub

    ''' <summary>
    ''' Get the query that will be used both for Insert and Deletion
    ''' of a PatternStat's record.
    ''' The "PName" is a unique Key to access a record that must be inserted /deleted.
    ''' </summary>
    Private Function GetPatternInserOrDeleteQuery( _
    ByVal bInsert As Boolean, ByVal sTableName As String) As dao.QueryDef

        ' Queries are saved in the profile database under one name per table and kind. An existing
        ' one is returned unchanged, so edits to the SQL below only reach databases that do not
        ' hold it yet.
        Dim nInd As Long
        Dim sName As String
        If bInsert Then
            sName = "LabModeInsert_" & sTableName
        Else
            sName = "LabModeDele_" & sTableName
        End If

        For nInd = 0 To goGlobals.gdbProfile.QueryDefs.Count - 1
            If StrComp(goGlobals.gdbProfile.QueryDefs(nInd).Name, sName, CompareMethod.Text) = 0 Then
                Return goGlobals.gdbProfile.QueryDefs(nInd)
            End If
        Next

        Dim sSQL As String
        If bInsert Then
            sSQL = "parameters [parSymbol] Text, [parCountry] Text, [parExchange] Text, " & _
            "[parSymbolType] Int, [parPeriodicity] Int, [parCompression] Int, " & _
            "[parDate] Date, [parPatternName] Text, [parPatternshortname] Text, [parPD] Int, [parStr] Int"
            sSQL = sSQL & "; INSERT INTO " & sTableName & _
                " (Symbol, Country, Exchange, SymbolType, periodicity, compression, pName, PAT, PD, Str, "
            ' Jet matches parameter names without regard to case, so [ParPd], [ParStr] and
            ' [ParDate] bind to the declared parameters.
            sSQL = sSQL & "[Date]) VALUES ([parSymbol], [parCountry], [parExchange], [parSymbolType], [parPeriodicity], [parCompression], [parPatternName], [parPatternShortName], [ParPd], [ParStr], "
            sSQL = sSQL & "[ParDate])"
        Else
            sSQL = "parameters [parSymbol] Text, [parCountry] Text, [parExchange] Text, " & _
            "[parSymbolType] Int, [parPeriodicity] Int, [parCompression] Int, " & _
            "[parDate] Date; " & _
            "Delete From " & sTableName & " Where [Symbol] = [parSymbol] And [Country] = [parCountry]" & _
            " AND [Exchange] = [parExchange] AND [SymbolType] = [ParSymbolType] AND [Periodicity] = [ParPeriodicity]" & _
            " AND [Compression] = [ParCompression] AND [Date] = [parDate]"
        End If

        ' A named QueryDef created on the database is stored at once, so the lookup above finds it
        ' on the next call.
        Return goGlobals.gdbProfile.CreateQueryDef(sName, sSQL)

    End Function

    Private Function GetPatternStatsQuery(ByVal sTableName As String) As dao.QueryDef
        Dim sName As String, sSQL As String
        Dim nInd As Integer
        ' Cached in the same way as the insert and delete queries, so once saved its SQL is not
        ' rebuilt.
        sName = "UpdatePatternStats_" & sTableName
        For nInd = 0 To goGlobals.gdbProfile.QueryDefs.Count - 1
            If StrComp(goGlobals.gdbProfile.QueryDefs(nInd).Name, _
            sName, CompareMethod.Text) = 0 Then
                Return goGlobals.gdbProfile.QueryDefs(sName)
            End If
        Next
        sSQL = "Parameters [parSymbol] Text, [parCountry] Text, [parExchange] Text, " & _
           "          [parSymbolType] Int, [parPeriodicity] Int, [parCompression] Int, " & _
           "          [parPatternName] Text, [parPatternShortName] Text, " & _
           "          [parPatternStrength] Int, [parPatternDirection] Int"

        'Update existing record
        sSQL = sSQL & "; Update [" & SQLFixup(sTableName) & _
        "] Set [PName] = [parPatternName], [PAT] = [parPatternShortName], " & _
        "     [STR] = [parPatternStrength], [PD] = [parPatternDirection] "
        sSQL = sSQL & "Where [Symbol] = [parSymbol] AND [Country] = [parCountry] " & _
        "AND [Exchange] = [parExchange] AND [SymbolType] = [parSymbolType] " & _
        "And [Periodicity] = [parPeriodicity] AND [Compression] = [parCompression];"

        GetPatternStatsQuery = goGlobals.gdbProfile.CreateQueryDef(sName, sSQL)
    End Function

End Module

' Keeps the profile's pattern statistics tables in step with the symbols being analyzed, and
' answers a few profile-wide questions about periods, bar counts and data sources. There is one
' statistics table per pattern strength, named PAT_STATS_TABLE plus the strength number. Each row
' is keyed by symbol, country, exchange, symbol type, periodicity and compression.
' CheckPatternStatsSymbol seeds a row in every such table, UpdatePatternStats then overwrites the
' row in one table through a saved parameterized query that GetPatternStatsQuery builds once and
' reuses, and DeletePatternStats removes a symbol's rows from all tables. Each public member logs
' the exceptions its filter accepts instead of throwing them.
Imports System.Runtime.InteropServices
Imports dao
Imports ZenveLor
Partial Public Class CProfile
    Implements ZenveLor.IWorld
    Implements IDisposable

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Checks whether any of the periodicities are intraday
    ''' </summary>
    ''' <returns>Boolean true if has any intraday periodicities</returns>
    ''' ----------------------------------------------------------------------------------------------------
    Public Function HasIntradayPeriodicities() As Boolean
        ' sEH is handed to the exception filter and then appended to the logged stack; the same
        ' pattern recurs in every guarded member below.
        Dim sEH As String = String.Empty

        Try
            Dim i As Integer

            ' Stops at the first intraday periodicity found in goVote; with no periods the loop is
            ' skipped and the result is False.
            For i = 0 To goVote.NumPeriods - 1
                If CPeriod.IsIntradayPeriodicity(goVote(i).Periodicity) Then
                    Return True
                End If
            Next
            Return False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            ' Only exceptions the filter accepts reach here; after logging, the function falls
            ' through and returns the default False, while other exceptions propagate to the
            ' caller.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Function

    ''' <summary>
    ''' Works out how many bars of the given period a backtest under tSettings needs and returns
    ''' that rounded figure in nTotalBars. It reports True only when that figure exceeds the
    ''' nOldbars already loaded. On the early False returns nTotalBars is left untouched.
    ''' </summary>
    Private Function ValidateNumberOfBarsLoadedEx(ByVal nPeriodicity As enuPeriodicity, _
                                         ByVal nCompression As Short, _
                                         ByVal nOldbars As Integer, _
                                         ByVal tSettings As TypeAnalyzeSettings, _
                                         ByRef nTotalBars As Integer) As Boolean
        ' Nothing can be judged before initialization or without an update periodicity, so these
        ' cases report that no reload is needed.
        If mbInitialized = False Or mnUpdatePeriodicity = 0 Then
            Return False
        End If

        ' Non-time-based periodicities are never reported as needing more bars.
        If CPeriod.IsTimeBased(nPeriodicity) = False Then
            Return False
        End If

        Dim oPeriod As INSTradePeriodPC = goTradePeriodMgr(nPeriodicity, nCompression)

        Dim dBT_EndDate As Date
        Dim dBT_NextDate As Date
        Dim dNow As Date
        Dim nBarDiff As Integer

        ' Floating backtest: the end date comes from CalculateBTEndDate, and the need is the
        ' backtest length, plus the bars up to the next backtest date, plus the forward-test
        ' length, plus a margin of 50; for example 1000 + 5 + 200 + 50 gives 1255.
        If tSettings.bFloatingBacktest = True Then
            dNow = goGlobals.OT_Now
            dBT_EndDate = CalculateBTEndDate(oPeriod, oPeriod.MakeTradeDate(dNow), mnUpdatePeriodicity, mnUpdateCompression, tSettings.nLenFT)
            dBT_NextDate = NextBTDate(dBT_EndDate)
            nBarDiff = oPeriod.NumTradeBarsBetween(dBT_EndDate, dBT_NextDate)
            nTotalBars = tSettings.nLenBT + nBarDiff
            nTotalBars += tSettings.nLenFT + 50
        Else
            ' Fixed backtest: bars are counted from the fixed start date up to now, plus the same
            ' margin of 50; here dBT_EndDate holds that start date.
            dBT_EndDate = tSettings.dBTFixedStartDate
            nTotalBars = oPeriod.NumTradeBarsBetween(dBT_EndDate, goGlobals.OT_Now) + 50
        End If

        ' Rounds up to the next multiple of 50, always strictly above the value: 1255 becomes
        ' 1300, and an exact 1250 also becomes 1300.
        nTotalBars = ((nTotalBars \ 50) + 1) * 50
        If nTotalBars > nOldbars Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Makes sure every strength table has a row for this data item's six key fields, so that the
    ''' UPDATE run later by UpdatePatternStats has a row to change; rows that already exist are left
    ''' as they are.
    ''' </summary>
    Public Sub CheckPatternStatsSymbol(ByVal oDP As INSDP)
        Dim sEH As String = String.Empty

        Try
            Dim nPatternPower As enuPatternPower
            Dim sTable As String
            Dim sSQL As String
            Dim rs As Recordset

            ' The strength tables run from 0 through enuPatternPower5. The enum concatenates as
            ' its number, which gives the same names GetPatStatTableName builds.
            For nPatternPower = 0 To enuPatternPower.enuPatternPower5
                sTable = PAT_STATS_TABLE & nPatternPower
                sSQL = "Select * From [" & SQLFixup(sTable) & "] " & _
                        "Where [Symbol] = '" & SQLFixup(oDP.Symbol) & "' AND " & _
                        "      [Country] = '" & SQLFixup(oDP.Country) & "' AND " & _
                        "      [Exchange] = '" & SQLFixup(oDP.Exchange) & "' AND " & _
                        "      [SymbolType] = " & oDP.SymbolType & " AND " & _
                        "      [Periodicity] = " & oDP.Periodicity & " AND " & _
                        "      [Compression] = " & oDP.Compression
                rs = goGlobals.gdbProfile.OpenRecordset(sSQL)
                ' When no row matches, a placeholder is added with pattern power off and no
                ' direction, to stay until real statistics are written.
                If rs.EOF = True Then
                    rs.AddNew()

                    rs.Fields("Symbol").Value = oDP.Symbol
                    rs.Fields("Country").Value = oDP.Country
                    rs.Fields("Exchange").Value = oDP.Exchange
                    rs.Fields("SymbolType").Value = oDP.SymbolType
                    rs.Fields("Periodicity").Value = oDP.Periodicity
                    rs.Fields("Compression").Value = oDP.Compression

                    rs.Fields("STR").Value = enuPatternPower.enuPatternPowerOff
                    rs.Fields("PD").Value = enuPatternDirection.enuNone

                    rs.Update(, False)
                End If
                rs.Close()
            Next nPatternPower

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Sub

    Public Function GetPatStatTableName(ByVal nStr As Integer) As String
        Dim sEH As String = String.Empty

        Try
            ' If an exception is logged, the function falls through and returns Nothing.
            Return PAT_STATS_TABLE & CStr(nStr)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Function

    ' To take advantage of the delete query, while we properly enforce referential
    ' integrity with VT schema data, we cannot take full advantage of the pattern
    ' stat schema inside access.  This is because unlike all the other tables,
    ' which have a logical parent table that can relate to you, the pattern
    ' stats table actually relates to everything *except* for its basic data.
    ' this puts an extra field in the symbol field, requiring two fields to
    ' test for parent existing... to handle this, we cannot rely on RI to magically
    ' clean up pattern table referrants when the symbol/whatever is deleted.  So, we
    ' delete explicitly.  Tedious, but needed, and should be efficient and fast. 
    ' Call this whenever you remove a symbol from a profile, that a parallel delete happens
    ' in the pattern stats table.  Since pattern stats last the lifetime of the profile
    ' only, we don't need to worry about this process otherwise.
    Public Sub DeletePatternStats(ByVal sSymbol As String, _
                                  ByVal sCountry As String, _
                                  ByVal sExchange As String, _
                                  ByVal nSymbolType As enuSymbolType)
        Dim sEH As String = String.Empty

        Try
            Dim nPatternPower As enuPatternPower
            Dim sTable As String
            Dim sSQL As String

            ' Periodicity and compression are not part of the filter, so the rows for every period
            ' of the symbol are removed from each strength table.
            For nPatternPower = 0 To enuPatternPower.enuPatternPower5
                sTable = PAT_STATS_TABLE & nPatternPower
                sSQL = "Delete From [" & SQLFixup(sTable) & "] " & _
                        "Where [Symbol] = '" & SQLFixup(sSymbol) & "' AND " & _
                        "      [Country] = '" & SQLFixup(sCountry) & "' AND " & _
                        "      [Exchange] = '" & SQLFixup(sExchange) & "' AND " & _
                        "      [SymbolType] = " & nSymbolType
                goGlobals.gdbProfile.Execute(sSQL)
            Next nPatternPower

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the final pattern name, short name, strength and direction into oDP's row. nStrength
    ''' only chooses the table, while nFinalStrength is the value stored in STR. The row must
    ''' already exist, as CheckPatternStatsSymbol ensures, because an UPDATE that matches nothing
    ''' changes nothing.
    ''' </summary>
    Public Sub UpdatePatternStats(ByVal oDP As INSDP, _
                                  ByVal nStrength As enuPatternPower, _
                                  ByVal sFinalPattern As String, _
                                  ByVal nFinalStrength As enuPatternPower, _
                                  ByVal sFinalShortName As String, _
                                  ByVal nFinalDirection As enuPatternDirection)
        Dim sEH As String = String.Empty

        Try
            Dim qdef As QueryDef
            Dim sTable As String

            sTable = PAT_STATS_TABLE & CStr(nStrength)

            qdef = GetPatternStatsQuery(sTable)

            ' These parameter names must match the Parameters clause built in
            ' GetPatternStatsQuery.
            qdef.Parameters("parSymbol").Value = oDP.Symbol
            qdef.Parameters("parCountry").Value = oDP.Country
            qdef.Parameters("parExchange").Value = oDP.Exchange
            qdef.Parameters("parSymbolType").Value = oDP.SymbolType
            qdef.Parameters("parPeriodicity").Value = oDP.Periodicity
            qdef.Parameters("parCompression").Value = oDP.Compression

            qdef.Parameters("parPatternName").Value = sFinalPattern
            qdef.Parameters("parPatternShortName").Value = sFinalShortName
            qdef.Parameters("parPatternStrength").Value = nFinalStrength
            qdef.Parameters("parPatternDirection").Value = nFinalDirection

            ' dbFailOnError makes DAO raise an error and roll back the update if it fails, so the
            ' failure reaches the catch below.
            qdef.Execute(dao.RecordsetOptionEnum.dbFailOnError)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the saved query named after the table, creating and storing it in the profile
    ''' database on first use. Because an existing saved query is returned as it stands, edits to
    ''' the SQL below only reach profiles that do not yet hold a query of that name.
    ''' </summary>
    Private Function GetPatternStatsQuery(ByVal sTableName As String) As QueryDef
        Dim qdef As QueryDef
        Dim nCount As Integer
        Dim sQueryName As String
        Dim sSQL As String

        sQueryName = "UpdatePatternStats_" & sTableName

        ' Names are compared case-insensitively before the collection is indexed by name.
        For nCount = 0 To goGlobals.gdbProfile.QueryDefs.Count - 1
            If StrComp(goGlobals.gdbProfile.QueryDefs.Item(nCount).Name, sQueryName, CompareMethod.Text) = 0 Then
                qdef = goGlobals.gdbProfile.QueryDefs(sQueryName)
                Return qdef
            End If
        Next nCount

        ' Typed parameters let the values be bound directly instead of being quoted into the SQL
        ' text.
        sSQL = "Parameters [parSymbol] Text, [parCountry] Text, [parExchange] Text, " & _
                        "           [parSymbolType] Int, [parPeriodicity] Int, [parCompression] Int, " & _
                        "           [parPatternName] Text, [parPatternShortName] Text, " & _
                        "           [parPatternStrength] Int, [parPatternDirection] Int"
        sSQL &= "; " & _
               "Update [" & SQLFixup(sTableName) & "] " & _
               "Set [PName] = [parPatternName], " & _
               "[PAT] = [parPatternShortName], " & _
               "    [STR] = [parPatternStrength], " & _
               "[PD] = [parPatternDirection] "
        sSQL &= "Where [Symbol] = [parSymbol] AND " & _
               "[Country] = [parCountry] AND " & _
               "[Exchange] = [parExchange] AND " & _
               "[SymbolType] = [parSymbolType] And " & _
               "[Periodicity] = [parPeriodicity] AND " & _
               "[Compression] = [parCompression];"

        ' Giving CreateQueryDef a name saves the query in the database's QueryDefs collection,
        ' which is what lets the lookup above find it on later calls.
        qdef = goGlobals.gdbProfile.CreateQueryDef(sQueryName, sSQL)

        Return qdef
    End Function

    ''' ----------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' check if any symbols exist that are set to a datasource different from the longserviceid param
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------------------
    Public Sub CheckSymbolsDataSource(ByVal sService As String) Implements ZenveLor.IWorld.CheckSymbolsDataSource
        Dim sEH As String = String.Empty

        Try
            ' These two service names, compared case-insensitively, are skipped without any check.
            If String.Compare(sService, "None", True) = 0 Or String.Compare(sService, "User Data", True) = 0 Then
                Exit Sub
            End If

            If goGlobals.gdbProfile Is Nothing Then
                Exit Sub
            End If

            Dim nResult As MsgBoxResult
            Dim rs As Recordset
            Dim sDataSourceId As String = goGlobals.Utility.GetDataSourceId(sService)

            ' When batch download is enabled in the ini settings, OmniData is given the id
            ' "OmniData" in place of the one GetDataSourceId returned.
            If String.Compare(sService, "OmniData", True) = 0 AndAlso goGlobals.goIni.LoadData("Data Settings", "RTService_BatchDownload", False) Then
                sDataSourceId = "OmniData"
            End If

            Dim sSQL As String = String.Format("SELECT Symbol FROM [FocusList] WHERE [DataSource] <> '{0}'", SQLFixup(sDataSourceId))
            rs = goGlobals.gdbProfile.OpenRecordset(sSQL)
            ' BOF and EOF together mean no FocusList symbol uses another data source, so the user
            ' is not asked.
            If rs.BOF And rs.EOF Then
                rs.Close()
                Exit Sub
            End If
            rs.Close()

            nResult = MsgBox(TL("We've detected symbols that are set to a different data source than the one you're setting now." & vbCrLf & "Do you want to set these symbols to the current data source?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Mixed Data Sources")
            If nResult <> MsgBoxResult.Yes Then
                Exit Sub
            End If

            ' The update has no WHERE clause, so every FocusList row is set, including rows
            ' already on this source.
            sSQL = String.Format("UPDATE [FocusList] SET [DataSource] = '{0}'", SQLFixup(sDataSourceId))
            goGlobals.gdbProfile.Execute(sSQL)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Sub

End Class

' Loads, saves and derives the timeframe (period) settings of a profile, and builds the DAO
' parameter queries that update one symbol's row in the FocusList tables. LoadPeriods fills goVote
' from the PeriodSettings table. When that table is empty it seeds default periods and writes them
' back through SavePeriods. Either way it then calls DetermineMinimumPC, which reads goVote, so
' periods must be added before it runs. Each query builder first looks for an existing QueryDef by
' name and creates one only when none is found, so a stored query keeps its SQL from then on.
' Every method except SavePeriods logs exceptions accepted by FilterNativeException and does not
' rethrow.
Imports VB = Microsoft.VisualBasic
Imports ZenveLor
Imports System.Collections.Generic
Imports DAO

Partial Public Class CProfile
    Implements IDisposable, IWorld
#Region "Load Periods"
    ''' <summary>
    ''' Rebuilds goVote's period list and the daily bar limit. bSuppressWarnings is passed on to
    ''' ValidateNumberOfBarsLoaded. If an exception is logged part way, goVote may hold only some of
    ''' the periods.
    ''' </summary>
    Public Sub LoadPeriods(bSuppressWarnings As Boolean)

        Dim e As String = String.Empty

        Try

            Dim rs As Recordset
            Dim sSQL As String
            Dim lMaxTBOSize As Integer


            ' clear arrays
            goVote.ClearPeriods()

            ' Reset before loading; the non-empty branch recomputes it after all rows are read.
            goGlobals.LimitBarsDaily = LIMITBARSDAILYDEFAULT

            ' Sorts lower periodicity values first and, within one periodicity, the widest span
            ' (Bars times Compression) first. This row order becomes goVote's index order.
            sSQL = "SELECT * FROM PeriodSettings ORDER BY Periodicity ASC, Bars*Compression DESC"
            rs = goGlobals.gdbProfile.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset)

            ' An empty table gets three defaults: daily 1 with LIMITBARSDAILYDEFAULT bars
            ' (analyzed), 1-minute with 100 bars and 4-minute with 25 bars (both not analyzed).
            If rs.EOF Then
                For i As Integer = 1 To 3
                    Dim tp As New CPeriod

                    If i = 1 Then
                        tp.Initialize(enuPeriodicity.enuPeriodDaily, 1, enuPeriodicity.enuPeriodDaily, 1, "")
                        tp.MinRecs = LIMITBARSDAILYDEFAULT
                        goGlobals.LimitBarsDaily = LIMITBARSDAILYDEFAULT
                        tp.Analyze = True
                    ElseIf i = 2 Then
                        tp.Initialize(enuPeriodicity.enuPeriodMinutes, 1, enuPeriodicity.enuPeriodMinutes, 1, "")
                        tp.MinRecs = 100
                        tp.Analyze = False
                    Else
                        tp.Initialize(enuPeriodicity.enuPeriodMinutes, 4, enuPeriodicity.enuPeriodMinutes, 4, "")
                        tp.MinRecs = 25
                        tp.Analyze = False
                    End If

                    goVote.AddPeriod(tp)
                Next
                rs.Close()
                rs = Nothing

                ' Runs after the periods are added because it reads goVote. Saving the defaults
                ' means the next load takes the table branch.
                DetermineMinimumPC(mnMinPeriodicity, mnMinCompression)
                SavePeriods()

                ValidateNumberOfBarsLoaded(bSuppressWarnings)

                ' Fresh stamps mark data, backtest and signals as changed for the newly seeded
                ' profile.
                ChangedData = Now()
                ChangedBackTest = Now()
                ChangedSignals = Now()
            Else
                Do Until rs.EOF
                    Dim tp As CPeriod

                    ' A null Parameters column becomes an empty string.
                    tp = New CPeriod(rs.Fields("Periodicity").Value, rs.Fields("Compression").Value, rs.Fields("BasePeriodicity").Value, rs.Fields("BaseCompression").Value, ScreenForNull(rs.Fields("Parameters").Value, ""))
                    With tp
                        ' Use is stored as 1 or 0, matching what SavePeriods writes.
                        .Analyze = (CInt(rs.Fields("Use").Value) = 1)
                        .MinRecs = rs.Fields("Bars").Value
                        ' A null LastBars defaults to 60.
                        .LastBars = IIf(IsDBNull(rs.Fields("lastbars").Value), 60, rs.Fields("LastBars").Value)

                        ' A non-positive bar count becomes 50, then any count is capped at
                        ' MaxTBOSize minus 100 for that timeframe. For example, if MaxTBOSize
                        ' returns 5000, a stored 6000 becomes 4900. Because the cap is applied
                        ' second, it wins even over the default of 50.
                        If .MinRecs <= 0 Then .MinRecs = 50
                        lMaxTBOSize = goTradePeriodMgr.MaxTBOSize(.Periodicity, .Compression) - 100
                        If .MinRecs > lMaxTBOSize Then
                            .MinRecs = lMaxTBOSize
                        End If
                    End With

                    goVote.AddPeriod(tp)
                    rs.MoveNext()
                Loop

                ' Only EOD profiles compute a daily bar limit; every other mode uses 1.
                If (ProfileMode = enuProfileMode.enuEOD) Then
                    goGlobals.LimitBarsDaily = CalculateLimitBarDaily()
                Else
                    goGlobals.LimitBarsDaily = 1
                End If

                rs.Close()
                rs = Nothing

                DetermineMinimumPC(mnMinPeriodicity, mnMinCompression)

                ValidateNumberOfBarsLoaded(bSuppressWarnings)
                ' Profiles named LABPROFNAME or GAME_PROFILE_NAME (compared case-insensitively)
                ' keep their change stamps. Other profiles read the backtest stamp from the ini
                ' file, with a fixed fallback date.
                If (UCase(msProfileName) <> UCase(LABPROFNAME)) And (UCase(msProfileName) <> UCase(GAME_PROFILE_NAME)) Then
                    ChangedData = Now()
                    ChangedBackTest = goProfileIni.LoadData(INI_SECT_TASK_LIST, INI_ITEM_DATE_TEST_PERIOD, #1/1/1998#)
                    ChangedSignals = Now()
                End If
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            ' The native exception details gathered into e by the filter are appended to the
            ' logged stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the whole PeriodSettings table with goVote's periods in index order. It has no
    ''' handler, so database errors reach the caller, and the delete has already run by then.
    ''' </summary>
    Public Sub SavePeriods()
        goGlobals.gdbProfile.Execute("DELETE * FROM PeriodSettings")

        Dim rs As DAO.Recordset
        Dim tp As CPeriod

        rs = goGlobals.gdbProfile.OpenRecordset(PERIODSETTINGS_TABLE, RecordsetTypeEnum.dbOpenDynaset)
        For i As Integer = 0 To goVote.NumPeriods - 1
            tp = goVote(i)
            rs.AddNew()
            rs.Fields("Periodicity").Value = tp.Periodicity
            rs.Fields("Compression").Value = tp.Compression
            rs.Fields("BasePeriodicity").Value = tp.BasePeriodicity
            rs.Fields("BaseCompression").Value = tp.BaseCompression
            ' These voting and advisor columns are always written as 0; CPeriod values are not
            ' used for them.
            rs.Fields("AdvisorThresholdPct").Value = 0
            rs.Fields("votingTolerance").Value = 0
            rs.Fields("enableGoodSys").Value = 0
            rs.Fields("maxGoodSys").Value = 0
            rs.Fields("MinSigForGoodSys").Value = 0
            ' Analyze is stored as 1 or 0, which LoadPeriods reads back with CInt(Use) = 1.
            rs.Fields("Use").Value = CInt(IIf(tp.Analyze, 1, 0))
            rs.Fields("Bars").Value = tp.MinRecs
            rs.Fields("LastBars").Value = tp.LastBars
            rs.Fields("Description").Value = tp.Description
            ' A Nothing Parameters value is stored as an empty string.
            rs.Fields("Parameters").Value = TIIf(tp.Parameters Is Nothing, String.Empty, tp.Parameters)
            rs.Update()
        Next
        rs.Close()
        rs = Nothing
    End Sub

    ''' <summary>
    ''' Finds the finest analyzed timeframe and returns it through the ByRef arguments. LoadPeriods
    ''' passes the mnMinPeriodicity and mnMinCompression fields.
    ''' </summary>
    Public Sub DetermineMinimumPC(ByRef nMinPeriodicity As enuPeriodicity, ByRef nMinCompression As Short)

        Dim e As String = String.Empty

        Try

            Dim tp As CPeriod
            Dim nCurrPeriodicity As enuPeriodicity
            Dim nCurrCompression As Short

            ' Sentinels: if no period has Analyze set, the caller receives 99 and 999.
            nMinPeriodicity = 99
            nMinCompression = 999

            For i As Integer = 0 To goVote.NumPeriods - 1
                tp = goVote(i)
                If tp.Analyze Then
                    ' Periods that are not time based are measured by their base timeframe. An
                    ' invalid base counts as 1 tick.
                    If tp.TimeBased Then
                        nCurrPeriodicity = tp.Periodicity
                        nCurrCompression = tp.Compression
                    Else
                        nCurrPeriodicity = tp.BasePeriodicity
                        nCurrCompression = tp.BaseCompression
                        If nCurrPeriodicity = enuPeriodicity.enuPeriodInvalid Then
                            nCurrPeriodicity = enuPeriodicity.enuPeriodTicks
                            nCurrCompression = 1
                        End If
                    End If
                    ' A smaller enum value counts as finer, and ties go to the smaller
                    ' compression. For example, with 1-minute and 4-minute both analyzed, the
                    ' result is minutes, 1.
                    If (nCurrPeriodicity < nMinPeriodicity) Or ((nCurrPeriodicity = nMinPeriodicity) And (nCurrCompression <= nMinCompression)) Then
                        nMinPeriodicity = nCurrPeriodicity
                        nMinCompression = nCurrCompression
                    End If
                End If
            Next
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Deletes a profile's .vtp file under PROFILES and its .otr file under RESULTS. The currently
    ''' loaded profile (matched case-insensitively) is left alone.
    ''' </summary>
    Public Shared Sub DeleteProfile(ByVal sProfileName As String)
        Const PROFILE_EXT As String = ".vtp"
        Const RESULTS_EXT As String = ".otr"

        Dim e As String = String.Empty
        Try

            ' Exit if active profile
            If Not goProfile Is Nothing Then
                If goProfile.Name.ToLower = sProfileName.ToLower Then
                    Exit Sub
                End If
            End If

            If System.IO.File.Exists(modAppUtils.AppPath & "\PROFILES\" & sProfileName & PROFILE_EXT) Then
                System.IO.File.Delete(modAppUtils.AppPath & "\PROFILES\" & sProfileName & PROFILE_EXT)
                ' The profile is removed from gcolProfiles only when its .vtp file existed.
                goGlobals.gcolProfiles.Remove(sProfileName)
            End If

            If System.IO.File.Exists(modAppUtils.AppPath & "\RESULTS\" & sProfileName & RESULTS_EXT) Then
                System.IO.File.Delete(modAppUtils.AppPath & "\RESULTS\" & sProfileName & RESULTS_EXT)
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drops FocusList_ tables that belong to strategies no longer enabled in the profile ini.
    ''' </summary>
    Public Sub DeleteFocusListTables()

        Dim e As String = String.Empty

        Try

            Dim sTables() As String
            ' Names are copied first because deleting from TableDefs inside an index loop over it
            ' would shift the remaining indexes.
            ReDim sTables(goGlobals.gdbProfile.TableDefs.Count - 1)

            For i As Integer = 0 To goGlobals.gdbProfile.TableDefs.Count - 1
                sTables(i) = goGlobals.gdbProfile.TableDefs.Item(i).Name
            Next

            Dim sStrategy As String
            For i As Integer = 0 To UBound(sTables)
                If StrComp(Left(sTables(i), Len("FocusList_")), "FocusList_", vbTextCompare) = 0 Then
                    ' Names follow FocusList_<strategy>_<periodicity>_<compression>, so the last
                    ' two underscore segments are cut off. For example, FocusList_Trend_3_5
                    ' becomes Trend_3_5, then Trend_3, then Trend.
                    sStrategy = Mid(sTables(i), Len("FocusList_") + 1)
                    If sStrategy.LastIndexOf("_") >= 0 Then
                        sStrategy = Left(sStrategy, sStrategy.LastIndexOf("_"))
                        sStrategy = Left(sStrategy, sStrategy.LastIndexOf("_"))
                        ' The ALLSTRATEGIES table is always kept. Other tables are kept only when
                        ' the Strategies section marks the strategy true.
                        If StrComp(sStrategy, ALLSTRATEGIES, vbTextCompare) <> 0 Then
                            If Not goProfileIni.LoadData("Strategies", sStrategy, False) Then
                                goGlobals.gdbProfile.TableDefs.Delete(sTables(i))
                            End If
                        End If
                    Else
                        ' A name with no underscore after the prefix is dropped unconditionally.
                        goGlobals.gdbProfile.TableDefs.Delete(sTables(i))
                    End If
                End If
            Next
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Sub

#Region "Query Handling"
    ''' <summary>
    ''' Returns the stored master signal update query, or builds it from oSignals' child signals.
    ''' The query name depends only on lab mode, so once a query is stored it is returned whatever
    ''' oSignals holds.
    ''' </summary>
    <System.CLSCompliant(False)> _
    Public Function Get_MasterStrategyQuery(nPeriodicity As enuPeriodicity, nCompression As Short, oSignals As INSVotingSignals, bDSS As Boolean) As QueryDef

        Dim e As String = String.Empty

        Try

            Dim qd As QueryDef
            Dim i As Integer
            Dim sSignal As String
            Dim sSQLParms As String
            Dim sSQL As String
            Dim sSQLUpdate As String
            Dim sQueryName As String
            ' Build Query
            Const MASTER_STRAT_QUERY_WHERE As String = " WHERE Symbol = [parSymbol] AND Country=[parCountry] AND ExchangeName=[parExchange] and Type=[parSymbolType]"
            Const UPDATE_CLAUSE As String = "UPDATE [FocusList"


            ' The LAB prefix keeps lab-mode queries apart from normal ones.
            sQueryName = IIf(goGlobals.LabModeBegin, "LAB", "") & "MasterStrategySignals"

            For i = 0 To goGlobals.gdbProfile.QueryDefs.Count - 1
                If goGlobals.gdbProfile.QueryDefs.Item(i).Name = sQueryName Then
                    qd = goGlobals.gdbProfile.QueryDefs.Item(sQueryName)
                    Get_MasterStrategyQuery = qd
                    Exit Function
                End If
            Next

            Const CHILD_SIG_SET_PARAM_PREFIX As String = "[par"
            sSQLParms = "PARAMETERS "

            sSQL = "FocusList"
            ' Every child signal gets a LONG parameter [par<UniqueId>]. A SET assignment is added
            ' only when FocusList has a column with that id.
            For i = 0 To oSignals.NumChildSignals - 1
                sSignal = CHILD_SIG_SET_PARAM_PREFIX & oSignals.ChildSignals(i).UniqueId & "]"

                sSQLParms = sSQLParms & sSignal & " LONG, "

                ' The Intraday tables used to be included here, which is probably appropriate. But for many strategies
                ' they did not seem to properly update the signals in Intraday.  By default, each strategy now creates
                ' the proper-located signal in both tables.  This is a generic query and doesn't reference a particular 
                ' strategy, so we'll play the odds here and assume that intraday will not be enabled.

                If DAOFieldExists(goGlobals.gdbProfile.TableDefs(sSQL), oSignals.ChildSignals(i).UniqueId) Then
                    sSQLUpdate = sSQLUpdate & "[" & oSignals.ChildSignals(i).UniqueId & "]=" & sSignal & ", "
                End If

            Next
            ' Example: with children A and B, where only column A exists, the text becomes
            ' PARAMETERS [parA] LONG, [parB] LONG; UPDATE [FocusList] SET [A]=[parA] WHERE ...
            If Right$(sSQLParms, 2) = ", " Then
                sSQLParms = Left$(sSQLParms, Len(sSQLParms) - 2)
            End If

            sSQLUpdate = sSQLParms & "; " & UPDATE_CLAUSE & "] SET " & sSQLUpdate
            ' With no assignments the text ends in "SET " rather than ", ". In that case Nothing
            ' is returned and no query is stored.
            If Right$(sSQLUpdate, 2) = ", " Then
                sSQLUpdate = Left$(sSQLUpdate, Len(sSQLUpdate) - 2) & MASTER_STRAT_QUERY_WHERE
                qd = goGlobals.gdbProfile.CreateQueryDef(sQueryName, sSQLUpdate)
                Get_MasterStrategyQuery = qd
            Else
                Get_MasterStrategyQuery = Nothing
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the stats update query for one strategy table, or for the base FocusList table when
    ''' sStrategy is empty. The base case sets bBase for GetUpdateStatsSQL.
    ''' </summary>
    <System.CLSCompliant(False)> _
    Public Function Get_SignalStatQuery(sStrategy As String, nPeriodicity As enuPeriodicity, nCompression As Short, bDSS As Boolean) As QueryDef

        Dim e As String = String.Empty

        Try

            Dim qd As QueryDef
            Dim i As Integer
            Dim sTableName As String
            Dim sQueryName As String
            Dim bBase As Boolean

            If Len(sStrategy) > 0 Then
                ' Example: strategy Trend, periodicity value 3 and compression 5 give the query
                ' SignalStats_Trend_3_5 and the table FocusList_Trend_3_5. With bDSS, -DSS is
                ' added to both names. With no strategy, only the query name gets -DSS.
                sStrategy = "_" & sStrategy & "_" & nPeriodicity & "_" & nCompression
                sQueryName = IIf(goGlobals.LabModeBegin, "LAB", "") & "SignalStats" & sStrategy
                If bDSS = True Then sStrategy = sStrategy & "-DSS"
            Else
                sQueryName = IIf(goGlobals.LabModeBegin, "LAB", "") & "SignalStats"
                bBase = True
            End If
            If bDSS = True Then sQueryName = sQueryName & "-DSS"
            ' Refresh makes QueryDefs created earlier through this database visible to the name
            ' scan.
            goGlobals.gdbProfile.QueryDefs.Refresh()

            For i = 0 To goGlobals.gdbProfile.QueryDefs.Count - 1
                If goGlobals.gdbProfile.QueryDefs(i).Name = sQueryName Then
                    qd = goGlobals.gdbProfile.QueryDefs(sQueryName)
                    Get_SignalStatQuery = qd
                    Exit Function
                End If
            Next

            sTableName = "UPDATE [FocusList" & sStrategy & "] SET "

            sTableName = sTableName & GetUpdateStatsSQL(nPeriodicity, nCompression, "", False, True, bBase, bDSS)
            ' Parameter declarations must precede the UPDATE. Both bracketed and bare FocusList
            ' references are then pointed at the strategy table in bracketed form, which a name
            ' containing a hyphen needs in Jet SQL.
            sTableName = CreateDefaultParameters(bDSS) & sTableName
            sTableName = Replace(sTableName, "[FocusList].", "[FocusList" & sStrategy & "].", , , vbTextCompare)
            sTableName = Replace(sTableName, "FocusList.", "[FocusList" & sStrategy & "].", , , vbTextCompare)

            ' The same trailing-comma check as the master query decides whether anything was
            ' assigned.
            If Right$(sTableName, 2) = ", " Then
                sTableName = Left$(sTableName, Len(sTableName) - 2) & " WHERE Symbol = [parSymbol] AND Country=[parCountry] AND ExchangeName=[parExchange] and Type=[parSymbolType]"
                qd = goGlobals.gdbProfile.CreateQueryDef(sQueryName, sTableName)
                Get_SignalStatQuery = qd
            Else
                Get_SignalStatQuery = Nothing
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' Looks in three places in turn: the in-memory mcolUpdateQueries dictionary, then the stored
    ''' QueryDefs, and only then creates a query that sets Setup from the text parameter parSetup.
    ''' Table and query names are built the same way as in Get_SignalStatQuery.
    ''' </summary>
    <System.CLSCompliant(False)> _
    Public Function Get_UpdateSetupQuery(sStrategy As String, nPeriodicity As enuPeriodicity, _
            nCompression As Short, bDSS As Boolean) As QueryDef

        Dim e As String = String.Empty

        Try

            Dim qd As QueryDef
            Dim i As Integer
            Dim sSQL As String
            Dim sQueryName As String


            If Len(sStrategy) > 0 Then
                sStrategy = "_" & sStrategy & "_" & nPeriodicity & "_" & nCompression
                sQueryName = IIf(goGlobals.LabModeBegin, "LAB", "") & "_UpdateSetup" & sStrategy
                If bDSS = True Then sStrategy = sStrategy & "-DSS"
            Else
                sQueryName = IIf(goGlobals.LabModeBegin, "LAB", "") & "_UpdateSetup"
            End If
            If bDSS = True Then sQueryName = sQueryName & "-DSS"

            If Not mcolUpdateQueries.TryGetValue(sQueryName, qd) Then
                goGlobals.gdbProfile.QueryDefs.Refresh()

                For i = 0 To goGlobals.gdbProfile.QueryDefs.Count - 1
                    If goGlobals.gdbProfile.QueryDefs(i).Name = sQueryName Then
                        qd = goGlobals.gdbProfile.QueryDefs(i)
                    End If
                Next

                If qd Is Nothing Then
                    sSQL = "PARAMETERS [parSetup] TEXT; UPDATE [FocusList" & _
                        sStrategy & "] SET [Setup] = [parSetup]" & _
                        " WHERE Symbol = [parSymbol] AND Country=[parCountry] AND ExchangeName=[parExchange] and Type=[parSymbolType]"
                    qd = goGlobals.gdbProfile.CreateQueryDef(sQueryName, sSQL)
                End If

                ' Caching the query means later calls with the same name skip the Refresh and the
                ' scan.
                mcolUpdateQueries.Add(sQueryName, qd)
            End If

            Get_UpdateSetupQuery = qd
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    Public Function GetUpdateIndicatorsSQL(sPrefixTable As String) As String

        Dim e As String = String.Empty

        Try

            Dim sReturn As String

            sReturn = sReturn
            GetUpdateIndicatorsSQL = sReturn
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a SET list for the FocusList columns whose periodicity/compression prefix matches the
    ''' arguments, plus whitelisted unprefixed columns. A column counts as unprefixed when
    ''' DeductPrefix leaves sProperty equal to its name.
    ''' </summary>
    Public Function GetUpdateSetupSQL(nPeriodicity As enuPeriodicity, nCompression As Short, sPrefixTable As String, bPCFields As Boolean, bQueryParameter As Boolean) As String

        Dim e As String = String.Empty

        Try

            Dim sSetupPropertyList As String
            Dim tp As enuPeriodicity
            Dim ts As Short
            Dim i As Integer
            Dim sReturn As String
            Dim sFieldName As String
            Dim sProperty As String

            ' The pipes make InStr match whole upper-cased names only; SETUP is the sole entry.
            sSetupPropertyList = "|SETUP|"
            For i = 0 To goGlobals.gdbProfile.TableDefs.Item("FocusList").Fields.Count - 1
                sFieldName = goGlobals.gdbProfile.TableDefs.Item("FocusList").Fields(i).Name
                Call CPeriod.DeductPrefix(sFieldName, tp, ts, sProperty)

                If ((sProperty <> sFieldName) And (tp = nPeriodicity) And (ts = nCompression)) Or _
                        sProperty = sFieldName Then

                    If (sProperty = sFieldName) Then
                        If (InStr(sSetupPropertyList, "|" & UCase(sProperty) & "|") <= 0) Then
                            GoTo ContinueNextField
                        End If
                    End If

                    ' Example: with prefix src., bQueryParameter true and bPCFields false, a
                    ' matching field whose property is Setup yields FocusList.<field> =
                    ' src.[parSetup], with a trailing comma. Callers trim that comma, and the
                    ' result is Nothing when no field matches.
                    sReturn = sReturn & "FocusList." & sFieldName & " = " & sPrefixTable _
                        & "[" & IIf(bQueryParameter, "par", "") & IIf(bPCFields, sFieldName, sProperty) & "], "
                End If
ContinueNextField:
            Next i

            GetUpdateSetupSQL = sReturn
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & e, False)
        End Try
    End Function


#End Region
End Class

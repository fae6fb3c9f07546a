Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor
Imports VelnoMex
Imports VTPatternEngine110

''' <summary>
''' The analysis object's state: the symbol it analyses, its data object, the listeners, and one
''' record per analysed timeframe (signals, patterns, statistics, setup and dynamic-trend columns).
''' </summary>
Partial Public Class CAnalyze

    ''' <summary>
    ''' One analysed timeframe.
    ''' </summary>
    Private Structure tAnalyzePC
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim oSignals As CVotingSignalsBase
        Dim oSignalsDSS As CVotingSignalsBase
        Dim nCurrentSignal As Integer
        Dim nPreviousSignal As Integer
        Dim aoPatternsInfo() As CPatternInfo
        Dim oPatternInfo As CPatternInfo
        Dim bPatternsInfoValid As Boolean
        Dim stats As TSTATS
        Dim colStats As SortedList(Of String, TSTATS)
        Dim colSetupData As SortedList(Of String, CSetupData)
        Dim colDynamicTrendData As SortedList(Of String, CDynamicTrendData)
        Dim dBarDateAnalysisRun As Date
        Dim dLastUpdate As Date
        Dim dDataBTStart As Date
        Dim dDateBTEnd As Date
        Dim dForwardTestStart As Date
        Dim dForwardTestEnd As Date
        Dim bForceAnalyze As Boolean
        Dim nLastDPCount As Integer
        Dim lLastRec As Integer
        Dim lOffset As Integer
    End Structure

    Partial Private Class CSetupData
        Public Strategy As String
        Public Data As String
        Public Dirty As Boolean
    End Class

    Partial Private Class CDynamicTrendData
        Public Data As String
        Public Dirty As Boolean
    End Class

    Private Delegate Sub DelegateSetDBFields(ByVal sSymbol As String, ByVal dMargin As Double, ByVal fClose As Single)

    Private msSymbol As String = String.Empty
    Private msCountry As String = String.Empty
    Private msExchange As String = String.Empty
    Private mnSymbolType As enuSymbolType

    Private moData As CRTData
    Private moSymbol As INSSymbol = New CSymbol
    Private mcolNotify As New Collection
    Private moIndicatorColObjects As New Dictionary(Of String, Single())
    Private moSetDBFieldsDelegate As New DelegateSetDBFields(AddressOf SetDBFields)

    Private matPCS() As tAnalyzePC
    Private mnPCCount As Integer
    Private mnMinPeriodicity As enuPeriodicity
    Private mnMinCompression As Short

    Private mbInitialized As Boolean
    Private mbBacktestOutOfDate As Boolean
    Private mbFullRun As Boolean
    Private mbShowReinforcedSignals As Boolean
    Private mdMarketDate As Date
    Private mdBackTestDate As Date
    Private mdDateBTEnd As Date
    Private mdUpdatedBackTest As Date
    Private mdUpdatedData As Date
    Private mdUpdatedSignals As Date

    ''' <summary>
    ''' Tells the listeners that the analysis status changed (the backtest fell out of date or
    ''' became current).
    ''' </summary>
    Private Sub NotifyChange()
        SyncLock mcolNotify
            For Each oItem As IOTAnalyzeNotify In mcolNotify
                If oItem IsNot Nothing Then
                    oItem.NotifyChange(Me, IOTAnalyzeNotify.enuAnalysisChangedType.enuAnalysis_StatusChanged, enuPeriodicity.enuPeriodInvalid, 0S)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tells the listeners that the vote of every analysed timeframe was renewed.
    ''' </summary>
    Private Sub NotifyClients()
        For nPC As Integer = 0 To mnPCCount - 1
            NotifyClientsPC(matPCS(nPC).nPeriodicity, matPCS(nPC).nCompression)
        Next
    End Sub

    ''' <summary>
    ''' Tells the listeners that the vote of one timeframe was renewed; the DSS vote too when the
    ''' profile processes DSS signals.
    ''' </summary>
    Private Sub NotifyClientsPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        SyncLock mcolNotify
            For Each oItem As IOTAnalyzeNotify In mcolNotify
                If oItem IsNot Nothing Then
                    oItem.NotifyVote(Me, nPeriodicity, nCompression)
                    If goProfile IsNot Nothing AndAlso goProfile.ProcessDSS Then oItem.NotifyVoteDSS(Me, nPeriodicity, nCompression)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forgets the bar counts the stored signals were computed on, so that the next run covers the
    ''' whole series.
    ''' </summary>
    Private Sub ResetOffset()
        For nPC As Integer = 0 To mnPCCount - 1
            matPCS(nPC).lOffset = 0
        Next
    End Sub

    ''' <summary>
    ''' Keeps the dates the backtest ran on and through, which NeedToTest and BacktestEndDate read.
    ''' </summary>
    Private Sub SaveAnalysisFields(ByRef tSettings As TypeAnalyzeSettings)
        mdBackTestDate = goGlobals.OT_Now
        mdUpdatedBackTest = mdBackTestDate
        If tSettings.dBTEndDate <> Date.MinValue Then mdDateBTEnd = tSettings.dBTEndDate
    End Sub

    ''' <summary>
    ''' True when the final patterns of the last bar differ, at any strength, from the stored ones;
    ''' the changed strengths are written to the pattern statistics of the focus lists.
    ''' </summary>
    Private Function UpdatePatternStrengh(ByVal oDP As COTDPBase, ByVal oNew As CPatternInfo, ByVal oOld As CPatternInfo) As Boolean
        Dim bChanged As Boolean
        If oNew Is Nothing Then Return False
        For nPower As enuPatternPower = enuPatternPower.enuPatternPower1 To enuPatternPower.enuPatternPower5
            If oOld Is Nothing OrElse oOld.FinalPattern(nPower) <> oNew.FinalPattern(nPower) OrElse oOld.FinalStrength(nPower) <> oNew.FinalStrength(nPower) OrElse oOld.FinalDirection(nPower) <> oNew.FinalDirection(nPower) Then
                bChanged = True
                If goGlobals.LabModePatternStats Then
                    modPatterns.UpdatePatternStats(oDP, oNew, nPower)
                    UpdateSymbolPatternStats(oDP, nPower)
                End If
            End If
        Next
        Return bChanged
    End Function

    ''' <summary>
    ''' Copies the symbol's pattern of one strength (name, short name, strength, direction) from the
    ''' pattern statistics table into a focus-list table of the profile database; with dToday set,
    ''' only that day's row counts. A missing table is skipped.
    ''' </summary>
    Private Sub UpdateSymbolPatternStatsFL(ByVal oDP As INSDP, ByVal sFLTable As String, ByVal sTableName As String, ByVal dToday As Date, ByVal nStrength As enuPatternPower)
        Dim oDB As DAO.Database = goGlobals.gdbProfile
        If oDB Is Nothing OrElse Not TableExists(oDB, sFLTable) OrElse Not TableExists(oDB, sTableName) Then Return
        Dim sSQL As String = "PARAMETERS pSymbol Text(255), pPeriodicity Short, pCompression Short, pDate DateTime; " & _
            "SELECT PName, PAT, STR, PD FROM [" & sTableName & "] WHERE Symbol = pSymbol AND Periodicity = pPeriodicity AND Compression = pCompression" & _
            IIf(dToday = Date.MinValue, "", " AND [Date] = pDate")
        Dim oQdf As DAO.QueryDef = oDB.CreateQueryDef("", sSQL)
        oQdf.Parameters("pSymbol").Value = oDP.Symbol
        oQdf.Parameters("pPeriodicity").Value = CShort(oDP.Periodicity)
        oQdf.Parameters("pCompression").Value = oDP.Compression
        oQdf.Parameters("pDate").Value = dToday
        Dim oRec As DAO.Recordset = oQdf.OpenRecordset(DAO.RecordsetTypeEnum.dbOpenSnapshot)
        If Not oRec.EOF Then
            Dim oUpd As DAO.QueryDef = oDB.CreateQueryDef("", "PARAMETERS pName Text(255), pPat Text(255), pStr Short, pPD Short, pSymbol Text(255); " & _
                "UPDATE [" & sFLTable & "] SET PName = pName, PAT = pPat, STR = pStr, PD = pPD WHERE Symbol = pSymbol")
            oUpd.Parameters("pName").Value = oRec.Fields("PName").Value
            oUpd.Parameters("pPat").Value = oRec.Fields("PAT").Value
            oUpd.Parameters("pStr").Value = oRec.Fields("STR").Value
            oUpd.Parameters("pPD").Value = oRec.Fields("PD").Value
            oUpd.Parameters("pSymbol").Value = oDP.Symbol
            oUpd.Execute()
        End If
        oRec.Close()
    End Sub

    ''' <summary>
    ''' Makes a strategy's focus-list table of a timeframe (FocusList_<strategy>_<periodicity>_<compression>,
    ''' with -DSS for the DSS signals) in the profile database when it is not there yet: a row a symbol,
    ''' keyed as the signal and pattern queries find it, with the signal statistics they write.
    ''' </summary>
    Private Shared Sub CreateFocusListTable(ByVal sTable As String)
        If TableExists(goGlobals.gdbProfile, sTable) Then Return
        goGlobals.gdbProfile.Execute("CREATE TABLE [" & sTable & "] ([Symbol] TEXT(50), [Country] TEXT(10), [ExchangeName] TEXT(50), [Type] SHORT, [Tag] TEXT(50), " & _
            "[Sig] LONG, [ADV] LONG, [Bars] LONG, [SigType] LONG, [AdvisorCutoff] LONG, [Strategy] TEXT(255), [SigRunDate] DATETIME, " & _
            "[BTHR] LONG, [BTAPR] LONG, [BTProfPct] LONG, [BTNL] LONG, [BTNS] LONG, [BTNT] LONG, [BTPL] LONG, [BTPS] LONG, [BTPT] LONG, [BTZS] LONG, [BTTDays] LONG, " & _
            "[FTHR] LONG, [FTAPR] LONG, [FTProfPct] LONG, [FTNL] LONG, [FTNS] LONG, [FTNT] LONG, [FTPL] LONG, [FTPS] LONG, [FTPT] LONG, [FTZS] LONG, [FTTDays] LONG, " & _
            "[ATR] SINGLE, [BPY] LONG, [GSig] LONG, [GSigCount] SINGLE, [Fulcrum] LONG, [PAT] TEXT(50), [PName] TEXT(255), [STR] SHORT, [PD] SHORT, [DSSRank] LONG)")
    End Sub

    Private Shared Function TableExists(ByVal oDB As DAO.Database, ByVal sTable As String) As Boolean
        For Each oTable As DAO.TableDef In oDB.TableDefs
            If StrComp(oTable.Name, sTable, CompareMethod.Text) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writes a symbol's margin and last price to the symbols database (marshalled onto the user
    ''' interface's thread through moSetDBFieldsDelegate).
    ''' </summary>
    Private Sub SetDBFields(ByVal sSymbol As String, ByVal dMargin As Double, ByVal fClose As Single)
        moSymbol.Initialize(sSymbol, msCountry, msExchange, mnSymbolType, "CAnalyze.SetDBFields")
        moSymbol.SetDouble("Margin", dMargin)
        moSymbol.SetDouble("Typical", fClose)
    End Sub

    ''' <summary>
    ''' Drops the signals of every timeframe; the next analysis recomputes them.
    ''' </summary>
    Public Sub ClearAllSignals()
        For nPC As Integer = 0 To mnPCCount - 1
            ClearTimeFrameSignals(matPCS(nPC).nPeriodicity, matPCS(nPC).nCompression)
        Next
    End Sub

    ''' <summary>
    ''' Drops the signals of one timeframe and tells the listeners.
    ''' </summary>
    Public Sub ClearTimeFrameSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim nPC As Integer = FindPCIndex(nPeriodicity, nCompression)
        If nPC < 0 Then Return
        With matPCS(nPC)
            .oSignals = Nothing
            .oSignalsDSS = Nothing
            .nCurrentSignal = 0
            .nPreviousSignal = 0
            .dLastUpdate = Date.MinValue
            .lOffset = 0
        End With
        NotifyClientsPC(nPeriodicity, nCompression)
    End Sub

End Class

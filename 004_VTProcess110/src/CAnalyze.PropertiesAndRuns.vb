' Exposes the analysis state of one analyzed symbol and decides when its signal, setup and
' indicator calculations must be rerun. Lookups map a periodicity and compression pair to an index
' into matPCS through PCRecord, and a negative index means the period is unknown, so a fallback
' value is returned. The run methods compare timestamps from the profile and vote settings with
' this instance's last-update fields. They then call UpdateOptionsData, ResetOffset and
' RunSignals, or the per-period RunSignalsPC, and finally notify clients. Every public member
' except the MarketDate setter wraps its body in a filtered catch that logs the exception with
' native diagnostic text and then returns the default of its type.
Imports System.Runtime.InteropServices
Imports ZenveLor.modMain
Imports QuariVex.modPrilaVik
Imports VTPatternEngine110.modPatternEngineMain
Imports VelnoMex.modUtilityMain
Imports VTVotingEngine110.modVotingEngineMain

Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110
Imports VTPatternEngine110

Partial Public Class CAnalyze
    Implements ZenveLor.IAnalyze
    Implements ZenveLor.IOTDataNotify
    Implements IDisposable

#Region "Setup Columns"
    ''' <summary>
    ''' Returns the stored setup text for a strategy in one period. An unknown period or unknown
    ''' strategy yields an empty string, while a logged exception leaves the property at Nothing.
    ''' </summary>
    Public ReadOnly Property SetupData(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, _
                    ByVal nCompression As Short) As String Implements IAnalyze.SetupData
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim oSetupData As CSetupData
                ' A negative index means this periodicity and compression pair is not among the
                ' analyzed periods.
                Dim nPC As Integer = PCRecord(nPeriodicity, nCompression, False)
                If nPC < 0 Then Return ""
                If Not matPCS(nPC).colSetupData.TryGetValue(sStrategy, oSetupData) Then Return ""
                SetupData = oSetupData.Data
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Stores setup text for a strategy, creating its entry on first use. Returns True only when
    ''' the text differs from what the entry held before this call. Example: storing "X" twice
    ''' returns True and then False. An unknown period returns False without creating anything.
    ''' </summary>
    Public Function SetSetupData(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, _
                    ByVal nCompression As Short, ByVal sSetupData As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oSetupData As CSetupData
            Dim nPC As Integer = PCRecord(nPeriodicity, nCompression, False)
            If nPC < 0 Then Return False
            If Not matPCS(nPC).colSetupData.TryGetValue(sStrategy, oSetupData) Then
                ' A new entry is added under the strategy name before the comparison, so the first
                ' store is compared with whatever a fresh CSetupData holds in Data.
                oSetupData = New CSetupData(sStrategy)
                matPCS(nPC).colSetupData.Add(sStrategy, oSetupData)
            End If
            ' Dirty stays set until it is cleared through DirtySetup, so storing the same text
            ' again leaves it set. The return value reflects only this call.
            Dim bChanged As Boolean = (oSetupData.Data <> sSetupData)
            ' OrElse keeps an earlier Dirty flag, so an unchanged store never clears it.
            oSetupData.Dirty = oSetupData.Dirty OrElse bChanged
            oSetupData.Data = sSetupData
            Return bChanged
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Lowest periodicity held in mnMinPeriodicity. That field and mnMinCompression together select
    ''' the base trade period used by NeedToTest and the run methods.
    ''' </summary>
    Public ReadOnly Property MinPeriodicity() As ZenveLor.enuPeriodicity
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MinPeriodicity = mnMinPeriodicity
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property MinCompression() As Short
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MinCompression = mnMinCompression
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter has no catch and simply overwrites the field. RunAnalysisAsNeeded sets it from
    ''' the current time on every run.
    ''' </summary>
    Public Property MarketDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MarketDate = mdMarketDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dDate As Date)
            mdMarketDate = dDate
        End Set
    End Property

    ''' <summary>
    ''' Returns the back-test begin date from the period's stats, or a fixed fallback date when the
    ''' period is unknown. A logged exception yields the default DateTime.
    ''' </summary>
    Public Function GetBacktestStartDate(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As DateTime
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nPC As Integer = PCRecord(nPeriodicity, nCompression, False)
            If nPC >= 0 Then
                Return matPCS(nPC).stats.dBTBeginDate
            End If
            Return #1/1/1900#
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public ReadOnly Property BacktestEndDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                BacktestEndDate = mdDateBTEnd
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Forward-test start for one period. An unknown period returns a fixed fallback date rather
    ''' than the default DateTime.
    ''' </summary>
    Public ReadOnly Property ForwardTestStart(ByVal nPeriodicity As enuPeriodicity, ByVal _
                                            nCompression As Short) As DateTime
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim nPC As Integer = Me.PCRecord(nPeriodicity, nCompression, False)
                If nPC < 0 Then
                    Return #1/1/1998#
                End If
                ForwardTestStart = matPCS(nPC).dForwardTestStart
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same lookup and same fallback as ForwardTestStart, reading the end field instead.
    ''' </summary>
    Public ReadOnly Property ForwardTestEnd(ByVal nPeriodicity As enuPeriodicity, ByVal _
                                        nCompression As Short) As DateTime
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Dim nPC As Integer = Me.PCRecord(nPeriodicity, nCompression, False)
                If nPC < 0 Then
                    Return #1/1/1998#
                End If
                ForwardTestEnd = matPCS(nPC).dForwardTestEnd
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Registers a client for change notifications. Nothing prevents the same client from being
    ''' added twice, and each copy is counted by ReferenceCount.
    ''' </summary>
    Public Sub AddReference(ByVal oNotify As IOTAnalyzeNotify)

        Dim sNativeInfo As String = String.Empty
        Try
            ' The collection is locked so that concurrent add, remove and count calls see a
            ' consistent list.
            SyncLock mcolNotify
                mcolNotify.Add(oNotify)
            End SyncLock
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes only the first entry whose reference equals oNotify. If the client is not
    ''' registered, nothing happens.
    ''' </summary>
    Public Sub FreeReference(ByVal oNotify As IOTAnalyzeNotify)

        Dim nID As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            SyncLock mcolNotify
                ' The index runs from 1 to Count because the collection is indexed from one.
                For nID = 1 To mcolNotify.Count
                    If mcolNotify(nID) Is oNotify Then
                        mcolNotify.Remove(nID)
                        ' Leaving the loop right after Remove avoids reading the shifted indexes.
                        ' Exit Sub inside SyncLock still releases the lock.
                        Exit Sub
                    End If
                Next
            End SyncLock
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Counts registered notification entries under the same lock that AddReference and
    ''' FreeReference use.
    ''' </summary>
    Public ReadOnly Property ReferenceCount() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SyncLock (mcolNotify)
                    ReferenceCount = mcolNotify.Count
                End SyncLock
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Function DataObjectExists() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            DataObjectExists = (moData IsNot Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when both the data object and the data server exist and the reference was
    ''' handed back. In every case that does not throw, moData is cleared afterwards.
    ''' </summary>
    Public Function ReleaseDataObject() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ReleaseDataObject = False
            ' And evaluates both operands. Both are plain null checks, so the result is the same
            ' as with AndAlso.
            If moData IsNot Nothing And goDataServer IsNot Nothing Then
                goDataServer.FreeReference(moData, Nothing)
                ReleaseDataObject = True
            End If
            ' Clearing happens even when no server was available, so DataObjectExists reports
            ' False from here on.
            moData = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Cached result of the last NeedToTest decision. NeedToTest updates it and raises NotifyChange
    ''' only when the value flips.
    ''' </summary>
    Public ReadOnly Property BacktestOutOfDate() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                BacktestOutOfDate = mbBacktestOutOfDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Decides whether the back test must be rerun. Without a data object it returns False and
    ''' leaves the cached flag unchanged.
    ''' </summary>
    Public Function NeedToTest() As Boolean
        Dim bNeedToTest As Boolean
        Dim dDate As DateTime
        Dim tSettings As TypeAnalyzeSettings
        Dim sNativeInfo As String = String.Empty
        Try
            If moData Is Nothing Then
                Exit Function
            End If
            ' A profile back-test change newer than the last recorded back-test update forces a
            ' retest. Otherwise the end date that the profile's settings would produce is compared
            ' below.
            If goProfile.ChangedBackTest > mdUpdatedBackTest Then
                bNeedToTest = True
            Else
                goProfile.GetAnalyzeSettings(moData.TP(mnMinPeriodicity, mnMinCompression), mnMinPeriodicity, mnMinCompression, tSettings)
                ' MakeBTDate derives the expected back-test date from the base trade period and
                ' mdBackTestDate. A mismatch with the end date stored in the settings means the
                ' results are stale.
                dDate = goProfile.MakeBTDate(moData.TP(mnMinPeriodicity, mnMinCompression), mdBackTestDate)
                bNeedToTest = bNeedToTest Or (dDate <> tSettings.dBTEndDate)
            End If
            If bNeedToTest Then
                ' When this setting is on, a symbol with a nonzero "Pos" value is not retested
                ' even if the back test is stale.
                If goProfileIni.LoadData("Time Periods", "DontTestOpenPositions", False) Then
                    moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, "CAnalyze.NeedToTest")
                    If moSymbol.GetLong("Pos") <> 0 Then
                        bNeedToTest = False
                    End If
                End If
            End If
            ' Clients are notified only when the flag actually changes, so repeated calls with the
            ' same outcome stay silent.
            If mbBacktestOutOfDate <> bNeedToTest Then
                mbBacktestOutOfDate = bNeedToTest
                NotifyChange()
            End If
            NeedToTest = bNeedToTest
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no periods are set up, when the vote settings date is at or after the last
    ''' signal update, or when any period still lacks a signals object. The &gt;= comparison means
    ''' equal timestamps also trigger a rerun.
    ''' </summary>
    Public Function NeedToRunSignals() As Boolean
        Dim nPC As Int32
        Dim sNativeInfo As String = String.Empty
        Try
            ' Or evaluates both sides, so goVote must be set even when mnPCCount is 0.
            If mnPCCount = 0 Or goVote.SettingsDate >= mdUpdatedSignals Then Return True
            For nPC = 0 To mnPCCount - 1
                If matPCS(nPC).oSignals Is Nothing Then
                    Return True
                End If
            Next nPC
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#End Region

#Region "CAnalysis: Analysis and Recommendations"

    ''' <summary>
    ''' Reads the symbol's "Strategies" text into tSettings. Example: "A\B\" loses its trailing
    ''' backslash and becomes {"A", "B"} with the mode set to specified.
    ''' </summary>
    Private Sub GetSymbolEnabledStrategies(ByRef tSettings As TypeAnalyzeSettings)
        Dim sStrategies As String
        Dim asStrategies() As String
        moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, "CAnalyze.GetSymbolEnabledStrategies")
        sStrategies = Trim(moSymbol.GetString("Strategies"))
        ' Both keywords are matched case-insensitively. For them, and for blank text, asStrategies
        ' keeps whatever the caller's settings already held.
        If StrComp(sStrategies, "(none)", CompareMethod.Text) = 0 Then
            tSettings.nAnalyzedStrategies = enuAnalyzedStrategies.enuNone
        ElseIf StrComp(sStrategies, "(all)", CompareMethod.Text) = 0 Or Len(sStrategies) = 0 Then
            tSettings.nAnalyzedStrategies = enuAnalyzedStrategies.enuAll
        Else
            tSettings.nAnalyzedStrategies = enuAnalyzedStrategies.enuSpecified
            ' The length guard leaves a lone "\" untrimmed, so Split returns two empty names for
            ' it.
            If Len(sStrategies) > 1 Then
                If Right(sStrategies, 1) = "\" Then sStrategies = Left(sStrategies, Len(sStrategies) - 1)
            End If
            asStrategies = Split(sStrategies, "\", -1, CompareMethod.Text)
            tSettings.asStrategies = asStrategies
        End If
    End Sub
    ''' <summary>
    ''' Full analysis entry point. It reinitializes when the profile's data changed, then reruns
    ''' signals when the data is loaded, the profile is EOD or test, the pass is a neural-network
    ''' training or collection pass, or bForce is set.
    ''' </summary>
    Public Sub RunAnalysis(ByVal bForce As Boolean, ByVal bForceOptimize As Boolean, ByVal _
                            nTrainingPass As enuNeuralNetworkPass, ByVal bCalcGroupStats As Boolean)

        Dim bDoIt As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            If moData Is Nothing Then
                Exit Sub
            End If
            ' Outside game mode, a symbol missing from the list is skipped entirely.
            If goGlobals.Mode <> enuMode.GAME_MODE Then
                If Not moSymbol.SymbolExistsInFL(msSymbol, False) Then
                    Exit Sub
                End If
            End If
            ' Inequality rather than greater-than, so any change of the profile's data stamp, in
            ' either direction, triggers Initialize before the stamp is recorded.
            If goProfile.ChangedData <> mdUpdatedData Then
                Initialize()
                mdUpdatedData = goProfile.ChangedData
            End If
            bDoIt = (moData.DataLoadDone Or goProfile.IsEODProfile Or goProfile.IsTestProfile Or _
                      nTrainingPass = enuNeuralNetworkPass.enuCollectData Or _
                      nTrainingPass = enuNeuralNetworkPass.enuTrain Or _
                      nTrainingPass = enuNeuralNetworkPass.enuCollectDataFinalize)
            ' Options data is refreshed and the offset reset before RunSignals, so signals are
            ' computed against current option data.
            If bDoIt Or bForce Then
                UpdateOptionsData()
                ResetOffset()
                RunSignals(bForceOptimize, nTrainingPass, bCalcGroupStats)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Incremental analysis for one period after new data arrives. A stale back test triggers a
    ''' full signal run and returns early. Otherwise only the requested period is rerun, setup
    ''' columns are recomputed for every period, and clients and the focus list are refreshed.
    ''' </summary>
    Public Sub RunAnalysisAsNeeded(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression _
                                    As Short)
        Dim sNativeInfo As String = String.Empty
        Dim oPeriod As CPeriod
        Dim tSettings As TypeAnalyzeSettings
        Dim nPC As Int32
        Try
            If moData Is Nothing Then
                Exit Sub
            End If
            If Not moSymbol.SymbolExistsInFL(msSymbol, False) Then
                Exit Sub
            End If
            ' The market date is set first from the current time as a trade date of the base
            ' period, so later calculations in this run use it.
            MarketDate = moData.TP(mnMinPeriodicity, mnMinCompression).MakeTradeDate(goGlobals.OT_Now)
            ' Options processing is quite processor intensive when working with
            ' a lot of securities that have a lot of option strikes. Our processor is stuck there
            ' 100% of the time. So, make sure to do this processing just once during analyze.
            UpdateOptionsData()
            ' The staleness check applies only once data loading is done or in test mode. While
            ' data is still loading, the method goes straight to the incremental path.
            If moData.DataLoadDone Or goProfile.ProfileMode = enuProfileMode.enuTest Then
                If NeedToTest() Then
                    ResetOffset()
                    RunSignals(True, enuNeuralNetworkPass.enuAnalyze, False)
                    ' The early exit skips the per-period run, setup columns and the client
                    ' notifications below.
                    Exit Sub
                End If
            End If

            oPeriod = goVote.Period(nPeriodicity, nCompression)
            If oPeriod Is Nothing Then
                ' An unlisted period raises an exception, which the filtered catch logs, and
                ' nothing further runs.
                Throw New Exception("CAnalysis:NotifyBars: Specified periodicity is not in the list")
            End If
            If oPeriod.Analyze Then
                ' Settings are built from the base period's trade period. Then symbol-specific
                ' strategies, the last back-test stamp and the current time are filled in before
                ' the per-period run.
                goProfile.GetAnalyzeSettings(moData.TP(mnMinPeriodicity, mnMinCompression), mnMinPeriodicity, mnMinCompression, tSettings)
                GetSymbolEnabledStrategies(tSettings)
                tSettings.dLastOptimized = mdUpdatedBackTest
                tSettings.dBTRunDate = goGlobals.OT_Now
                ' These two statements uninitialize the Symbol object to avoid symbol conflicts in subsequent functions
                moSymbol.Initialize(msSymbol, msCountry, msExchange, mnSymbolType, "CAnalyze.RunAnalysisAsNeeded")
                RunSignalsPC(oPeriod, tSettings, False, False, False)
                moSymbol.Initialize("", "", "", enuSymbolType.enuSymbolTypeInvalid, "CAnalyze.RunAnalysisAsNeeded")
            End If
            If goGlobals.SetupColumnPresent Then
                For nPC = 0 To mnPCCount - 1
                    ' Setup and dynamic trend columns are recomputed for all periods, not only the
                    ' one just analyzed, because a new bar in one period can affect the values
                    ' shown for others.
                    CalculateSetupAndDynamicTrendColumns(moData, matPCS(nPC).nPeriodicity, matPCS(nPC).nCompression, True)
                Next nPC
            End If
            ' Clients are notified for the analyzed period, and then the focus list row for this
            ' symbol is redrawn. The progress text is cleared last.
            NotifyClientsPC(oPeriod.Periodicity, oPeriod.Compression)
            goOTProcessCallback.frmFocusListDataChanged()
            goOTProcessCallback.frmFocusListRefreshRow(msSymbol, msCountry, msExchange, mnSymbolType)
            goProcess.ProcessMajor = ""
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes indicator columns for every configured period in matPCS order. tSettings is
    ''' passed as a fresh, unfilled structure.
    ''' </summary>
    Public Sub RunIndicatorColumns(ByVal bForce As Boolean)

        Dim sNativeInfo As String = String.Empty
        Dim nPC As Int32
        Dim tSettings As TypeAnalyzeSettings

        Try
            If moData Is Nothing Then
                Exit Sub
            End If

            For nPC = 0 To mnPCCount - 1
                RunIndicatorColumnsPC(New CPeriod(matPCS(nPC).nPeriodicity, matPCS(nPC).nCompression), tSettings)
            Next nPC
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Computes indicator columns for one period. It returns silently when there is no data object,
    ''' no data series, an empty series or an unknown period.
    ''' </summary>
    Private Sub RunIndicatorColumnsPC(ByVal oPeriod As CPeriod, ByRef tSettings As TypeAnalyzeSettings)

        Dim dp As CDP
        Dim nPC As Int32
        Dim dpCopy As COTDPBase
        Dim tp As INSTradePeriodPC

        If moData Is Nothing Then
            Exit Sub
        End If
        ' The data object returns a base type that is cast to CDP. A different runtime type makes
        ' CType throw.
        dp = _
            CType(moData.DPObject(oPeriod.Periodicity, oPeriod.Compression), CDP)
        If dp Is Nothing Then Exit Sub
        If dp.NumRec = 0 Then Exit Sub
        nPC = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
        If nPC < 0 Then
            Exit Sub
        End If
        ' The calculation receives the object returned by dp.Copy, together with the trade period
        ' for the same periodicity and compression.
        dpCopy = dp.Copy
        tp = moData.TP(oPeriod.Periodicity, oPeriod.Compression)

        ' Progress text is set around the calculation. This method has no catch, so an exception
        ' leaves the first message in place and is logged by RunIndicatorColumns.
        goProcess.ProcessMajor = TL("%1: Calculating indicator stats.", msSymbol)
        CalculateIndicatorColumns(dpCopy, oPeriod, tp, tSettings)
        goProcess.ProcessMajor = TL("Done")
    End Sub
    ''' <summary>
    ''' Refreshes option data only when the options module is authorized, the profile is real-time,
    ''' the symbol is a stock or future, updates run on first use, and the strategy manager uses
    ''' options.
    ''' </summary>
    Private Sub UpdateOptionsData()
        If Not goSecurity.AuthorizedOptionsModule AndAlso Not goSecurity.AuthorizedOptionsModule2 Then
            Exit Sub
        End If
        If goProfile.IsRTProfile Then
            If (mnSymbolType = enuSymbolType.enuSymbolTypeStock) OrElse (mnSymbolType = enuSymbolType.enuSymbolTypeFuture) Then
                ' We don't need to waste time updating this data for the RT 
                ' Engine models which don't even use options as yet.
                If goGlobals.ModelingDataUpdate = enuModelingDataUpdate.enuOnFirstUse Then
                    ' DirectCast requires goVote to be a CStrategyManager at run time. Any other
                    ' type throws here, and the calling run method logs the exception.
                    If DirectCast(goVote, CStrategyManager).UsesOptions Then
                        goOptionsDataManager.UpdateOptionsData(0, False, False)
                    End If
                End If
            End If
        End If

    End Sub
#End Region

End Class

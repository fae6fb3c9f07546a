' Keeps analysis settings, finds loaded strategies, and maintains results and orders for every
' strategy held in mcolStrategies. Most work follows one pattern: each loaded strategy is visited
' first, then the regular results manager moResultsMgr and the DSS manager moResultsMgrDSS, each
' only when it is not Nothing. Public members wrap their bodies in a Try whose filter,
' FilterNativeException, fills sNativeInfo, so logged errors carry native stack details; an
' exception the filter rejects goes on to the caller. ReleaseResultsDatabase disposes the
' managers, and AcquireResultsDatabase initializes the same manager objects against a results path
' and the shared DAO handles from goDBResults() and goDBResultsDSS().
Option Strict Off
Option Explicit On

Imports OleDb
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTDataStoreAPI110
Imports VTReportingEngine110
Imports dao

Partial Public Class CStrategyManager
	Inherits CStrategyBlockBase
	Implements IStrategyManager
    Implements _CStrategyManager

	'critical data block

	Public Sub EnableAnalysis(ByVal bEnable As Boolean)
		Dim sNativeInfo As String = String.Empty
		Try
			' Writes to the section "Analysis", key "Enabled" of the shared profile ini, which is
			' the same key IsAnalysisEnabled reads back.
			goProfileIni.SaveData("Analysis", "Enabled", bEnable)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Function IsAnalysisEnabled() As Boolean
		Dim sNativeInfo As String = String.Empty
		Try
			' The default of True means analysis counts as enabled until a value has been saved.
			' If an exception is caught, the function returns False, because VB leaves an
			' unassigned Boolean function result at False.
			IsAnalysisEnabled = goProfileIni.LoadData("Analysis", "Enabled", True)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' Callers pass a bare strategy name, while mcolStrategies is keyed by full path. For example,
	''' "Trend" is looked up as UserAppPath &amp; "\Strategies\Trend.ots".
	''' </summary>
	Public Function StrategyLoaded(ByVal sStrategy As String) As Boolean Implements _CStrategyManager.StrategyLoaded, IStrategyManager.StrategyLoaded
		Dim sNativeInfo As String = String.Empty
		Try
			'true if strategy loaded, false otherwise
			StrategyLoaded = mcolStrategies.ContainsKey(UserAppPath & "\Strategies\" & sStrategy & ".ots")
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	Public Function GetStrategy(ByVal sPath As String) As CStrategyBlockBase
		Dim sNativeInfo As String = String.Empty
		Dim oStrategy As CStrategyMain

		Try
			' Unlike StrategyLoaded, this expects the full path key. The thrown exception is
			' logged only if FilterNativeException accepts it; otherwise it reaches the caller.
			If mcolStrategies.Contains(sPath) = False Then
				Throw New Exception("GetStrategy called with invalid strategy: " & sPath)
			End If

			' With Option Strict Off, the item is converted implicitly to CStrategyMain, so an
			' item of another type fails at run time.
			oStrategy = mcolStrategies.Item(sPath)
			GetStrategy = oStrategy
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

    Public Function GetStrategyByUniqueId(ByVal sUniqueId As String) As CStrategyBlockBase Implements _CStrategyManager.GetStrategyByUniqueId, IStrategyManager.GetStrategyByUniqueId
        Dim sNativeInfo As String = String.Empty
        Dim oStrategy As CStrategyMain

        Try
            ' Linear scan that returns the first strategy whose UniqueID compares equal.
            ' String.CompareTo is case-sensitive, so "abc" does not match "ABC". Nothing entries
            ' are skipped.
            For Each oStrategy In mcolStrategies.Values
                If Not oStrategy Is Nothing AndAlso oStrategy.UniqueID.CompareTo(sUniqueId) = 0 Then
                    GetStrategyByUniqueId = oStrategy
                    Exit Function
                End If
            Next

            ' Reached only when no strategy matched.
            GetStrategyByUniqueId = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

	Public Property BoostPriority() As Boolean
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				BoostPriority = mbBoostPriority
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
		Set(ByVal bBoostPriority As Boolean)

			' The setter only stores the flag and has no Try wrapper, so it never logs.
			mbBoostPriority = bBoostPriority

		End Set
	End Property

    Public Sub ResetGAData()
        Dim sNativeInfo As String = String.Empty
        Dim oStrategy As CStrategyMain

        Try
            ' Resets GA data on every loaded strategy and skips empty entries.
            For Each oStrategy In mcolStrategies.Values
                If Not oStrategy Is Nothing Then
                    oStrategy.ResetGAData()
                End If
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Property StrategyManagerSettingsDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The getter returns the cached field only; it does not reread the ini.
                StrategyManagerSettingsDate = mdSettingsDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dSettingsDate As Date)
            Dim oIni As CIni

            ' Each assignment opens the profile ini at msProfilePath and writes
            ' "General"/"ConfigDate" at once, so the file and the field agree after the set.
            oIni = New CIni(msProfilePath, msUniqueID)
            mdSettingsDate = dSettingsDate
            oIni.SaveData("General", "ConfigDate", mdSettingsDate)
            oIni.Dispose()
        End Set
    End Property


	''' <summary>
	''' Turns on only the timeframes listed in the parallel arrays anPeriodicity and anCompression.
	''' Both arrays must hold at least nNumPCs entries. For example, nNumPCs = 2 enables the pairs
	''' at index 0 and index 1, and nNumPCs = 0 enables none beyond what AllTimeframes gives.
	''' </summary>
	Private Sub EnableStrategyTimeframes(ByVal oStrategy As CStrategyMain, ByVal bAll As Boolean, ByVal nNumPCs As Integer, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
		Dim i As Integer

		'clear out turned on timeframes
		' and enable only the ones we need for current Optimization
		oStrategy.ClearEnabledTimeframes()
		' ClearEnabledTimeframes runs first, so timeframes left from an earlier run do not stay
		' enabled.
		oStrategy.AllTimeframes = bAll
		For i = 0 To nNumPCs - 1
			oStrategy.EnableTimeframe(anPeriodicity(i), anCompression(i))
		Next i
	End Sub

    Public Overrides Sub DeleteSymbolResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim sNativeInfo As String = String.Empty
        Dim oStrategy As CStrategyMain

        Try
            ' Removes the symbol's results from each strategy, then from both results managers
            ' when they exist.
            For Each oStrategy In mcolStrategies.Values
                oStrategy.DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType)
            Next

            If Not moResultsMgr Is Nothing Then
                moResultsMgr.DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType)
            End If

            If Not moResultsMgrDSS Is Nothing Then
                moResultsMgrDSS.DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function GetResult(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bDSS As Boolean) As CVotingResultBase Implements IStrategyManager.GetResult, _CStrategyManager.GetResult
        Dim sNativeInfo As String = String.Empty
        Try
            ' bDSS selects which manager answers. If that manager was never created, the result is
            ' Nothing rather than an error. The query is scoped to this manager's msUniqueID.
            If bDSS Then
                If moResultsMgrDSS Is Nothing Then Return Nothing
                Return moResultsMgrDSS.GetResult(msUniqueID, sSymbol, sCountry, sExchange, nSymbolType)
            Else
                If moResultsMgr Is Nothing Then Return Nothing
                Return moResultsMgr.GetResult(msUniqueID, sSymbol, sCountry, sExchange, nSymbolType)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetSignals(ByVal oBinReader As System.IO.BinaryReader, ByVal adActualDPDates() As Date, ByVal oConditionsMgr As CConditionManager) As CVotingSignalsBase Implements _CStrategyManager.GetSignals, IStrategyManager.GetSignals
        Dim sNativeInfo As String = String.Empty
        Try
            ' Builds a new signals object from the caller's reader, actual data-point dates and
            ' condition manager. The manager keeps no state of its own here.
            Return New CVotingSignals(oBinReader, adActualDPDates, oConditionsMgr)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetStrategiesInfo(ByRef atStrategyInfo() As TypeStrategyRecord, ByVal bIncludeServerStrategies As Boolean) As Integer
        Dim nReturn As Integer
        Dim _asFiles() As String
        Dim i As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nNumServerStrategies As Integer
            ' The server strategy count is always 0, so the array size and the return value come
            ' from local files only.
            nNumServerStrategies = 0

            Dim nNumStrategies As Integer
            nNumStrategies = GetAllStrategyFilePaths(_asFiles)
            ' Sized to exactly the file count. For example, 3 files give indices 0 to 2 and a
            ' return of 3. With no files, ReDim to -1 gives an empty array and a return of 0.
            ReDim atStrategyInfo(nNumStrategies + nNumServerStrategies - 1)
            For i = 0 To nNumStrategies - 1
                ' Look for local strategy ini files
                GetStrategyInfo(_asFiles(i), atStrategyInfo(i))
            Next

            nReturn = nNumStrategies + nNumServerStrategies

            GetStrategiesInfo = nReturn
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    'Strategy info is kept in the INI file next to the strategy
    Private Sub GetStrategyInfo(ByVal sStrategyPath As String, ByRef tStrategyInfo As TypeStrategyRecord)
        Dim oIni As CIni
        Dim oStrategy As CStrategyBlockBase

        Try
            ' Without a DAO engine, the record is left untouched, including sName.
            If goDBEngine() Is Nothing Then Exit Sub
            tStrategyInfo.sName = System.IO.Path.GetFileNameWithoutExtension(sStrategyPath)

            oIni = New CIni(sStrategyPath, "Ini")
            ' When the ini lacks strategy info, the strategy file is opened both as a DAO database
            ' and as an OLE DB Jet connection to the same file (through oDBStrategy.Name). A
            ' temporary CStrategyMain loads the settings and then saves them back to the same
            ' path.
            If CStrategyMain.HasStrategyInfo(oIni) = False Then

                Dim oDBStrategy As dao.Database
                Dim oCMStrategy As OleDb.OleDbConnection
                oDBStrategy = goDBEngine().OpenDatabase(sStrategyPath, False, False)
                oCMStrategy = New OleDb.OleDbConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" + oDBStrategy.Name)
                oCMStrategy.Open()

                oStrategy = New CStrategyMain
                oStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(sStrategyPath)
                ' Results go to UserAppPath\Results\<profile name>.otr. The OLE DB connection is
                ' needed only while loading and is closed right after.
                oStrategy.LoadSettings(sStrategyPath, msProfilePath, UserAppPath & "\Results\" & msProfileName & ".otr", "", oDBStrategy, oCMStrategy)
                oCMStrategy.Close()
                oCMStrategy.Dispose()
                oCMStrategy = Nothing

                ' After the connection is closed, a garbage collection is forced and the DAO cache
                ' is refreshed before SaveSettings writes to the file.
                CVotingEngineLib.ForceGCShared()
                goDBEngine().Idle(IdleEnum.dbRefreshCache)
                oStrategy.SaveSettings(sStrategyPath, False)
                CType(oStrategy, CStrategyMain).Dispose()

                oDBStrategy.Close()
                oDBStrategy = Nothing

                oIni.Dispose()
                ' The ini is reopened after the save, so the read below sees the file as it now
                ' stands, not the handle opened before.
                oIni = New CIni(sStrategyPath, "Ini")
            End If

            ' Fills the four flags of the record from the ini.
            CStrategyMain.GetStrategyInfo(oIni, tStrategyInfo.bMechanicalExits, tStrategyInfo.bNonOptimized, tStrategyInfo.bDynOptimized, tStrategyInfo.bUsesOptions)

            oIni.Dispose()
        Catch ex As Exception
            Log("GetStrategiesInfo failure - Strategy: " & System.IO.Path.GetFileNameWithoutExtension(sStrategyPath) & ", Error: " & ex.Message)
            SetErrorOccurred(True)
        End Try
    End Sub

    Public Sub DeleteStrategyResults(ByVal sResultsPath As String, ByVal sStrategy As String)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Deletes the named strategy's results from the given results path through the shared
            ' CResultsMgr routine.
            CResultsMgr.DeleteAllResults(sResultsPath, sStrategy)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub CleanupResultsDatabase(ByVal sProfileName As String, ByVal sProfileDBPath As String, ByVal sOmniDataDBPath As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The regular results database is always cleaned. The DSS one is cleaned only when the
            ' profile processes DSS, with its own manager and database handle.
            CleanupResultsDatabaseInternal(sProfileName, sProfileDBPath, sOmniDataDBPath, sKeepFilter, bStaticList, moResultsMgr, goDBResults())

            If goProfile.ProcessDSS Then
                CleanupResultsDatabaseInternal(sProfileName, sProfileDBPath, sOmniDataDBPath, sKeepFilter, bStaticList, moResultsMgrDSS, goDBResultsDSS())
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub CleanupResultsDatabaseInternal(ByVal sProfileName As String, ByVal sProfileDBPath As String, ByVal sOmniDataDBPath As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean, ByVal oResultsMgr As CResultsMgr, ByVal oDBResults As Database)
        Dim oStrategy As CStrategyMain
        Dim oOrders As COrders

        ' Without a database handle, nothing is cleaned.
        If oDBResults Is Nothing Then Exit Sub

        oOrders = New COrders(oDBResults)
        oOrders.Initialize("", New TypeAnalyzeSettings, String.Empty)

        Try
            ' An empty keep filter means symbols not in the profile's list are deleted. Otherwise
            ' the filter decides which symbols stay. The same choice is applied again to each
            ' strategy and to the results manager.
            If sKeepFilter.Length = 0 Then
                oOrders.DeleteSymbolsNotInFL(sProfileDBPath)
            Else
                oOrders.DeleteSymbolsByFilter(sProfileDBPath, sOmniDataDBPath, sKeepFilter, bStaticList)
            End If

            ' Cleans the default orders table first. ChangeOrdersTable then switches the same
            ' COrders object to each strategy's table, named by its UniqueID.
            oOrders.CleanupTable("")

            For Each oStrategy In mcolStrategies.Values
                oOrders.ChangeOrdersTable(oStrategy.UniqueID)
                oOrders.CleanupTable("")

                If sKeepFilter.Length = 0 Then
                    oStrategy.DeleteResultsNotInFL(sProfileDBPath)
                Else
                    oStrategy.DeleteResultsByFilter(sProfileDBPath, sOmniDataDBPath, sKeepFilter, bStaticList)
                End If
            Next

            ' The results manager is optional. Without it, only orders and strategy results are
            ' cleaned.
            If Not oResultsMgr Is Nothing Then
                If sKeepFilter.Length = 0 Then
                    oResultsMgr.DeleteResultsNotInFL(sProfileDBPath, "")
                Else
                    oResultsMgr.DeleteResultsByFilter(sProfileDBPath, sOmniDataDBPath, "", sKeepFilter, bStaticList)
                End If
            End If

            ' These tables are cleaned by name after the loop, so the current table left by the
            ' loop does not affect them.
            oOrders.CleanupTable("PatternAnalysis")
            oOrders.CleanupTable("PatternResults")
        Finally
            ' Runs even when a step fails, so the orders object is released; the exception still
            ' reaches CleanupResultsDatabase.
            oOrders.Dispose()
        End Try
    End Sub

	Public Overrides Sub ReleaseResultsDatabase()
        Dim sNativeInfo As String = String.Empty
        Dim oStrategy As CStrategyMain

        Try
            'release results manager and any results
            For Each oStrategy In mcolStrategies.Values
                oStrategy.ReleaseResultsDatabase()
            Next

            If Not moResultsMgr Is Nothing Then
                moResultsMgr.Dispose()
            End If

            If Not moResultsMgrDSS Is Nothing Then
                moResultsMgrDSS.Dispose()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

	Public Overrides Sub AcquireResultsDatabase(ByVal sResultsDB As String)
        Dim sNativeInfo As String = String.Empty
        Dim oStrategy As CStrategyMain

        Try
            ' Each strategy gets the new results path before the managers are initialized on it
            ' with this manager's UniqueID and the current DAO handles.
            For Each oStrategy In mcolStrategies.Values
                oStrategy.AcquireResultsDatabase(sResultsDB)
            Next

            If moResultsMgr IsNot Nothing Then
                moResultsMgr.Initialize(sResultsDB, Me.msUniqueID, goDBResults())
            End If
            If moResultsMgrDSS IsNot Nothing Then
                moResultsMgrDSS.Initialize(sResultsDB, Me.msUniqueID, goDBResultsDSS())
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

	Public Sub DeleteSymbolOrders(ByVal sProfileName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bRegular As Boolean, ByVal bDSS As Boolean) Implements IStrategyManager.DeleteSymbolOrders, _CStrategyManager.DeleteSymbolOrders
        Dim sNativeInfo As String = String.Empty
        Try
            ' bRegular and bDSS act independently, so both true deletes from both databases. Only
            ' the DSS database is checked for Nothing before use.
            If (bRegular) Then
                DeleteSymbolOrdersInternal(sProfileName, sSymbol, sCountry, nSymbolType, goDBResults())
            End If
            If (bDSS AndAlso goDBResultsDSS() IsNot Nothing) Then
                DeleteSymbolOrdersInternal(sProfileName, sSymbol, sCountry, nSymbolType, goDBResultsDSS())
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub DeleteSymbolOrdersInternal(ByVal sProfileName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal oDBResults As Database)
        Dim oStrategy As CStrategyMain
        Dim oOrders As COrders

        ' Deletes the symbol from the default orders table, then from each strategy's table by
        ' switching the same COrders object to that strategy's UniqueID.
        oOrders = New COrders(oDBResults)
        oOrders.Initialize("", New TypeAnalyzeSettings, String.Empty)

        oOrders.DeleteSymbolOrders(sSymbol, sCountry, nSymbolType)

        For Each oStrategy In mcolStrategies.Values
            oOrders.ChangeOrdersTable(oStrategy.UniqueID)
            oOrders.DeleteSymbolOrders(sSymbol, sCountry, nSymbolType)
        Next

        oOrders.Dispose()
    End Sub
End Class

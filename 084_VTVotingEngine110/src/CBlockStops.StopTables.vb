' Keeps this block's database tables, whose names all start with msUniqueID, in step with the set
' of available stops in gcolAllStops, then loads those tables and builds the runtime stop and
' execution settings. UpdateStops is the write path: it prunes stops that are no longer available,
' rewrites parameter rows whose count no longer matches the stop object, and adds stops that are
' missing. When a block is created fresh, it also rebuilds the entry and re-entry rule tables. On
' the read path, LoadStops fills the in-memory tables that InitStops and InitEntryExecution then
' read, so it must run first. InitStops also branches on mtExitExecution, so InitExitExecution
' must run before it for the exit mode to take effect.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization

Imports ZenveLor
Imports VTStops110
Imports VelnoMex

Partial Public Class CBlockStops
	Inherits ZenveLor.CStrategyBlockBase
	Implements System.IDisposable
	Implements ISerializable


	' The collection of Stops

	' Entry execution

	' Exit execution

    'STOPS database tables

    'entry rules database tables

    'Re-entry rules database tables


#Region "Update Stops Tables"

    ' The below functions are used to update the database tables for the setup of this block. (SDK functionality)

    Private Function UpdateStops(ByVal oConnection As CADOConnection, ByVal bNewlyCreating As Boolean) As Boolean
        Dim nIndex As Integer
        Dim nFound As Integer
        Dim oStopParamTable As DataView
        Dim oSortedStopsView As DataView
        Dim oSortedStops As DataTable
        Dim sName As String
        Dim sObjectName As String
        Dim sMsg As String
        Dim oRd As OleDb.OleDbDataReader
        Dim bEnabled As Boolean
        Dim oStop As CStopBase
        Dim bDeleted As Boolean
        Dim sSQL As String

        ' The returned flag is set when an enabled stop is removed, when orphaned parameter rows
        ' are deleted, or when a stop's parameters are rewritten; it signals that saved settings
        ' changed.
        bDeleted = False

        ' Don't delete old stops when importing from another database
        If bNewlyCreating = False Then
            ' Delete all stops that are not available
            oRd = oConnection.GetDataReader("SELECT [Stop], Enabled FROM [" & msUniqueID & "_Stops] ORDER BY Stop ASC")
            ' Each stored stop whose name is not a key in gcolAllStops loses its rows in both
            ' _Stops and _Parameters.
            While oRd.Read
                sName = oRd.GetString(0)
                If gcolAllStops.ContainsKey(sName) = False Then
                    ' That stop is no longer available, delete it
                    bEnabled = oRd.GetBoolean(1)
                    ' Removing a disabled stop leaves the active set unchanged, so only enabled
                    ' ones set the flag.
                    If bEnabled = True Then
                        bDeleted = True
                    End If
                    Log("Deleting stop: '" & sName & "'")
                    oConnection.ExecuteNonQuery("DELETE * FROM [" & msUniqueID & "_Stops] WHERE [Stop]='" & SQLFixup(sName) & "'")
                    oConnection.ExecuteNonQuery("DELETE * FROM [" & msUniqueID & "_Parameters] WHERE [Stop]='" & SQLFixup(sName) & "'")
                End If
            End While
            oRd.Close()
            oRd = Nothing

            ' Drops parameter rows whose stop has no row in _Stops at all, regardless of which
            ' stop they belong to; a positive affected-row count means something was removed.
            sSQL = "DELETE FROM [" & msUniqueID & "_Parameters] " & "WHERE [Stop] NOT IN " & "(SELECT [Stop] FROM [" & msUniqueID & "_Stops])"
            If (oConnection.ExecuteNonQuery(sSQL)) > 0 Then
                bDeleted = True
            End If
        Else
            ' A fresh block skips pruning and instead rebuilds the entry and re-entry rule tables
            ' from scratch.
            AddRulesToTables(oConnection)
        End If

        ' Get sorted stops for faster adding
        oSortedStops = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_Stops] ORDER BY Stop ASC", msUniqueID & "_Stops")
        ' The view is sorted on Stop so Find below can look up a stored stop by name; CurrentRows
        ' excludes deleted rows.
        oSortedStopsView = New DataView(oSortedStops)
        oSortedStopsView.Sort = "Stop"
        oSortedStopsView.RowStateFilter = DataViewRowState.CurrentRows

        ' Get all stop parameters
        oStopParamTable = oConnection.GetDataView("SELECT * FROM [" & msUniqueID & "_Parameters] ORDER BY Stop ASC", msUniqueID & "_Parameters")

        If bNewlyCreating = False Then
            ' UPDATE all existing stops to see if number of parameters are different
            For nIndex = 0 To oSortedStops.Rows.Count - 1
                ' Rows were pruned above, so each stored name still has an entry in gcolAllStops
                ' that gives the object name to instantiate.
                sName = CStr(oSortedStops.Rows(nIndex).Item("Stop"))
                sObjectName = CStr(gcolAllStops.Item(sName))
                oStop = CVotingEngineLib.CreateStopObject(sObjectName)
                oStopParamTable.RowFilter = "Stop='" & SQLFixup(sName) & "'"
                ' Only compiled stops are checked. For example, if the table holds 2 rows for a
                ' stop that now reports 3 parameters, all rows are rewritten with the stop's own
                ' values, which replaces any saved settings for that stop.
                If (oStopParamTable.Count <> oStop.NumParameters) AndAlso oStop.Compiled Then
                    bDeleted = True
                    sMsg = TL("Mismatch between number of parameters (%1) in table, and in the stop (%2). Re-adding parameters for: %3", oStopParamTable.Count, oStop.NumParameters, sName)
                    Log(sMsg)
                    AddStopParametersToTable(oConnection, oStop, sName)
                End If
                ' Every stop object created here is disposed once its check is done.
                oStop.Dispose()
            Next nIndex
        End If

        ' Walks every available stop and writes the ones the tables lack, or all of them when the
        ' block is new.
        For nIndex = 0 To gcolAllStops.Count - 1
            sName = CStr(gcolAllStops.GetKey(nIndex))
            sObjectName = CStr(gcolAllStops.GetByIndex(nIndex))
            oStop = CVotingEngineLib.CreateStopObject(sObjectName)

            If bNewlyCreating = True Then
                ' By default, enable the fixed loss stop and the eights stop
                bEnabled = bNewlyCreating And ((StrComp(oStop.Name, "Fixed Loss Stop", CompareMethod.Text) = 0) Or (StrComp(oStop.Name, "Eights Stop", CompareMethod.Text) = 0))
                AddStopToTable(oConnection, oStop, bEnabled)
                AddStopParametersToTable(oConnection, oStop, oStop.Name)
            Else
                ' Find returns a negative index when the name is not in the sorted view.
                nFound = oSortedStopsView.Find(sName)
                If nFound < 0 Then
                    ' Add the stop if it doesn't exist
                    AddStopToTable(oConnection, oStop, bNewlyCreating)
                    AddStopParametersToTable(oConnection, oStop, oStop.Name)
                End If
            End If

            oStop.Dispose()
        Next nIndex

        ' The working tables and views are released before returning; only the flag leaves this
        ' method.
        oSortedStops.Clear()
        oSortedStops.Dispose()
        oSortedStops = Nothing
        oSortedStopsView.Dispose()
        oSortedStopsView = Nothing
        oStopParamTable.Dispose()
        oStopParamTable = Nothing

        Return bDeleted
    End Function

    ''' <summary>
    ''' Deletes any row with the same name before inserting, so calling this twice leaves one row.
    ''' Optimize starts at 0, and Unit and EntryCalcOption are stored as the integer values of the
    ''' stop's enums.
    ''' </summary>
    Private Sub AddStopToTable(ByVal oConnection As CADOConnection, ByVal oStop As CStopBase, ByVal bEnable As Boolean)
        Dim sSQL As String

        sSQL = "DELETE FROM [" & msUniqueID & "_Stops] " & "WHERE [Stop]='" & SQLFixup(oStop.Name) & "'"
        oConnection.ExecuteNonQuery(sSQL)

        ' Add the stop
        sSQL = "INSERT INTO [" & msUniqueID & "_Stops] " & "([Stop], [Enabled], [Optimize], [Unit], [EntryCalcOption]) " & "VALUES ('" & SQLFixup(oStop.Name) & "', " & IIf(bEnable, "1", "0") & ", " & "0, " & CInt(oStop.Unit).ToString & ", " & CInt(oStop.EntryCalcOption).ToString & ")"
        oConnection.ExecuteNonQuery(sSQL)
    End Sub

    ''' <summary>
    ''' Entry rules are written before re-entry rules; each table is cleared before it is refilled.
    ''' </summary>
    Private Sub AddRulesToTables(ByVal oConnection As CADOConnection)
        AddEntryRulesToTables(oConnection)
        AddReEntryRulesToTables(oConnection)
    End Sub

    ''' <summary>
    ''' Rebuilds _EntryParameters with parameter indexes in this order: TimeBoundary minutes after
    ''' open (0) and before close (1), then each parameter of the "Highest High Price" stop starting
    ''' at 2, then a "Time Limit" row after them.
    ''' </summary>
    Private Sub AddEntryRulesToTables(ByVal oConnection As CADOConnection)
        Dim sSQL As String
        Dim nIndex As Integer
        Dim oStop As CStopBase
        Dim sName As String

        ' gcolAllStops maps the stop's display name to the object name that CreateStopObject
        ' needs.
        sName = CStr(gcolAllStops.Item("Highest High Price"))
        oStop = CVotingEngineLib.CreateStopObject(sName)

        'delete all existing database information concerning entry rules
        sSQL = "DELETE * FROM [" & msUniqueID & "_EntryParameters]"
        oConnection.ExecuteNonQuery(sSQL)


        'add entry rule parameters to table
        sSQL = "INSERT INTO [" & msUniqueID & "_EntryParameters] " & _
                "([EntryRule], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                "VALUES ('" & SQLFixup("TimeBoundary") & "', " & _
                0 & ", '" & SQLFixup("Minutes After Open") & "', " & False & ", " & _
                NumericToUS(0) & ", " & NumericToUS(90) & ", " & NumericToUS(10) & ", " & _
                NumericToUS(0) & ")"
        ' Concatenating False into the statement writes the text False as the Optimize value; the
        ' range is 0 to 90 in steps of 10, with a default of 0.
        oConnection.ExecuteNonQuery(sSQL)

        'add entry rule parameters for entry functions
        sSQL = "INSERT INTO [" & msUniqueID & "_EntryParameters] " & _
                "([EntryRule], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                "VALUES ('" & SQLFixup("TimeBoundary") & "', " & _
                1 & ", '" & SQLFixup("Minutes Before Close") & "', " & False & ", " & _
                NumericToUS(0) & ", " & NumericToUS(90) & ", " & NumericToUS(10) & ", " & _
                NumericToUS(0) & ")"
        oConnection.ExecuteNonQuery(sSQL)


        'add entry rule parameters for TimeBoundary.oStop
        For nIndex = 0 To oStop.NumParameters - 1

            ' Stop parameters are shifted by 2 so they follow the two TimeBoundary rows;
            ' NumericToUS writes each number into the SQL text.
            sSQL = "INSERT INTO [" & msUniqueID & "_EntryParameters] " & _
                   "([EntryRule], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                   "VALUES ('" & SQLFixup(oStop.Name) & "', " & _
                   nIndex + 2 & ", '" & _
                   SQLFixup(oStop.ParameterName(nIndex)) & "', " & _
                   oStop.ParameterOptimized(nIndex) & ", " & _
                   NumericToUS(oStop.ParameterMinValue(nIndex)) & ", " & _
                   NumericToUS(oStop.ParameterMaxValue(nIndex)) & ", " & _
                   NumericToUS(oStop.ParameterIncrementValue(nIndex)) & ", " & _
                   NumericToUS(oStop.ParameterFixedValue(nIndex)) & ")"
            oConnection.ExecuteNonQuery(sSQL)
        Next nIndex

        ' After the loop, nIndex equals NumParameters, so Time Limit gets index NumParameters + 2.
        ' For example, a 3-parameter stop puts its parameters at 2 to 4 and Time Limit at 5; a
        ' stop with no parameters puts it at 2.
        sSQL = "INSERT INTO [" & msUniqueID & "_EntryParameters] " & _
               "([EntryRule], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
               "VALUES ('" & SQLFixup(oStop.Name) & "', " & _
               nIndex + 2 & ", '" & _
                SQLFixup("Time Limit") & "', " & False & ", " & _
               NumericToUS(0) & ", " & NumericToUS(5) & ", " & NumericToUS(1) & ", " & _
                NumericToUS(5) & ")"
        ' The Time Limit range is 0 to 5 in steps of 1, with a default of 5.
        oConnection.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Rebuilds _ReEntryParameters with three fixed rows for the "ReEntry" rule, at indexes 0 to 2.
    ''' N-Times runs 0 to 3 (default 1), Max Loss runs 1 to 5 (default 1), and Time Limit runs 0 to
    ''' 5 (default 0), each in steps of 1.
    ''' </summary>
    Private Sub AddReEntryRulesToTables(ByVal oConnection As CADOConnection)
        Dim sSQL As String

        'delete all existing database information concerning entry rules
        sSQL = "DELETE * FROM [" & msUniqueID & "_ReEntryParameters]"
        oConnection.ExecuteNonQuery(sSQL)

        'add re-entry rule parameters for entry functions
        sSQL = "INSERT INTO [" & msUniqueID & "_ReEntryParameters] " & _
                "([ReEntryRule], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                "VALUES ('" & SQLFixup("ReEntry") & "', " & _
                0 & ", '" & SQLFixup("N-Times") & "', " & False & ", " & _
                NumericToUS(0) & ", " & NumericToUS(3) & ", " & NumericToUS(1) & ", " & _
                NumericToUS(1) & ")"
        oConnection.ExecuteNonQuery(sSQL)

        sSQL = "INSERT INTO [" & msUniqueID & "_ReEntryParameters] " & _
                "([ReEntryRule], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                "VALUES ('" & SQLFixup("ReEntry") & "', " & _
                1 & ", '" & SQLFixup("Max Loss") & "', " & False & ", " & _
                NumericToUS(1) & ", " & NumericToUS(5) & ", " & NumericToUS(1) & ", " & _
                NumericToUS(1) & ")"
        oConnection.ExecuteNonQuery(sSQL)

        sSQL = "INSERT INTO [" & msUniqueID & "_ReEntryParameters] " & _
                "([ReEntryRule], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                "VALUES ('" & SQLFixup("ReEntry") & "', " & _
                2 & ", '" & SQLFixup("Time Limit") & "', " & False & ", " & _
                NumericToUS(0) & ", " & NumericToUS(5) & ", " & NumericToUS(1) & ", " & _
                NumericToUS(0) & ")"

        oConnection.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Rows are keyed by sName rather than oStop.Name, so UpdateStops can pass the name read from
    ''' the table. Parameter indexes are 0-based, and DefaultValue comes from the stop's fixed
    ''' value.
    ''' </summary>
    Private Sub AddStopParametersToTable(ByVal oConnection As CADOConnection, ByVal oStop As CStopBase, ByVal sName As String)
        Dim nIndex As Integer
        Dim sSQL As String

        ' Clearing first means the inserted row count always equals NumParameters, which is the
        ' count UpdateStops compares against.
        sSQL = "DELETE FROM [" & msUniqueID & "_Parameters] WHERE [Stop]='" & SQLFixup(sName) & "'"
        oConnection.ExecuteNonQuery(sSQL)

        For nIndex = 0 To oStop.NumParameters - 1
            sSQL = "INSERT INTO [" & msUniqueID & "_Parameters] " & _
                    "([Stop], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                    "VALUES ('" & SQLFixup(sName) & "', " & _
                    nIndex & ", '" & _
                    SQLFixup(oStop.ParameterName(nIndex)) & "', " & _
                    oStop.ParameterOptimized(nIndex) & ", " & _
                    NumericToUS(oStop.ParameterMinValue(nIndex)) & ", " & _
                    NumericToUS(oStop.ParameterMaxValue(nIndex)) & ", " & _
                    NumericToUS(oStop.ParameterIncrementValue(nIndex)) & ", " & _
                    NumericToUS(oStop.ParameterFixedValue(nIndex)) & ")"

            oConnection.ExecuteNonQuery(sSQL)
        Next nIndex

    End Sub

#End Region

#Region "Init Stops from Tables"

    ' Set the stops arrays. (SDK functionality used when block collection is initiated.)

    Private Sub LoadStops(ByVal oConnection As CADOConnection)

        'load the stops database tables
        mdtStops = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_Stops] ORDER BY Stop ASC", msUniqueID & "_Stops")
        ' Ordering by Stop then Parameter makes each stop's child rows come back in parameter
        ' order, which InitStopParameters relies on when it reads rows by position.
        mdtParameters = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_Parameters] ORDER BY Stop ASC, Parameter ASC", msUniqueID & "_Parameters")
        ' Links the two tables on the Stop column under the relation name "Parameters", so a stop
        ' row can reach its parameter rows.
        mdsData = CADOConnection.ConnectTables("Parameters", mdtStops, "Stop", mdtParameters, "Stop")

        'load the entry rules tables
        mdtEntryParameters = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_EntryParameters] ORDER BY Parameter ASC", msUniqueID & "_EntryParameters")

        'load the re-entry rules tables
        mdtReEntryParameters = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_ReEntryParameters] ORDER BY ReEntryRule ASC, Parameter ASC", msUniqueID & "_ReEntryParameters")


    End Sub

    ''' <summary>
    ''' Rebuilds mcolStops and the mbMechanicalExits and mbReversingSignals flags from mdtStops, or
    ''' from a fixed single-stop setup when exits execute by market reversal.
    ''' </summary>
    Private Sub InitStops()
        Dim nIndex As Integer
        Dim oStop As CStopBase
        Dim tStopInfo As TypeStopInfo
        Dim sName As String
        Dim sObjectName As String

		' Stops from an earlier call are disposed before the list is replaced, so calling this
		' again does not keep old stop objects alive.
		If Not (mcolStops Is Nothing) Then
			For Each tStopInfo In mcolStops.Values
				tStopInfo.oStop.Dispose()
			Next
		End If

		' Exits count as mechanical unless a next-pivot-point stop ends up in the list.
		mbMechanicalExits = True
		If Not (mtExitExecution.mnExecution = enumExitExecution.enuMarketReversal) Then

			mcolStops = New System.Collections.SortedList(mdtStops.Rows.Count + 2)
			For nIndex = 0 To mdtStops.Rows.Count - 1
				' Only enabled rows whose name is still in gcolAllStops are built; other rows are
				' skipped without a message.
				If CBool(mdtStops.Rows.Item(nIndex).Item("Enabled")) = True Then
					sName = CStr(mdtStops.Rows.Item(nIndex).Item("Stop"))
					If gcolAllStops.Contains(sName) Then
						sObjectName = CStr(gcolAllStops(sName))
						' InitStop hands back the new stop and its info through oStop and
						' tStopInfo, which are used straight after the call.
						InitStop(mdtStops.Rows.Item(nIndex), sObjectName, oStop, tStopInfo)
						' The list is keyed by the stop's own Name, and SortedList.Add throws on a
						' duplicate key.
						mcolStops.Add(oStop.Name, tStopInfo)
						If TypeOf (oStop) Is CStops_NextPivotPoint Then
							mbMechanicalExits = False
						End If
					End If
				End If
			Next nIndex

			' The reversing-signals flag is taken from that stop's enabled state in the list just
			' built.
			tStopInfo = mcolStops.Item("Reversing Signals")
			mbReversingSignals = tStopInfo.bEnabled

		Else

			' In market-reversal mode the table settings are ignored: only "Next Pivot Point" is
			' set up, measured in pips, calculated from the close, enabled and not optimized.
			mcolStops = New System.Collections.SortedList(2)
			sName = "Next Pivot Point"
			If gcolAllStops.Contains(sName) Then
				sObjectName = CStr(gcolAllStops(sName))

				oStop = CVotingEngineLib.CreateStopObject(sObjectName)
				oStop.Unit = enuPriceUnit.enuPriceUnitPip
				oStop.EntryCalcOption = INSStops.enuEntryCalcOptions.enuClose
				oStop.UseClosePrice = True

				tStopInfo = New TypeStopInfo(oStop)
				tStopInfo.bEnabled = True
				tStopInfo.bOptimize = False

				mcolStops.Add(oStop.Name, tStopInfo)

				mbMechanicalExits = False
			End If

			' Reversing signals are always on in this mode, even if "Next Pivot Point" is not
			' available.
			mbReversingSignals = True

		End If
	End Sub

    ''' <summary>
    ''' Sizes every per-parameter array from the stop's NumParameters and copies values by position.
    ''' oRows must hold at least that many rows in Parameter order. afOptParam is sized here but not
    ''' filled, and zero parameters give empty arrays.
    ''' </summary>
    Private Sub InitStopParameters(ByRef oStopInfo As TypeStopInfo, ByVal oRows() As DataRow)
        Dim nIndex As Integer
        Dim nNumParams As Integer

        nNumParams = oStopInfo.oStop.NumParameters
        ReDim oStopInfo.abOptimize(nNumParams - 1)
        ReDim oStopInfo.afDefParam(nNumParams - 1)
        ReDim oStopInfo.afOptParam(nNumParams - 1)
        ReDim oStopInfo.afMinParam(nNumParams - 1)
        ReDim oStopInfo.afMaxParam(nNumParams - 1)
        ReDim oStopInfo.afIncParam(nNumParams - 1)

        For nIndex = 0 To nNumParams - 1
            oStopInfo.abOptimize(nIndex) = CBool(oRows(nIndex).Item("Optimize"))
            oStopInfo.afDefParam(nIndex) = CSng(oRows(nIndex).Item("DefaultValue"))
            oStopInfo.afMinParam(nIndex) = CSng(oRows(nIndex).Item("MinValue"))
            oStopInfo.afMaxParam(nIndex) = CSng(oRows(nIndex).Item("MaxValue"))
            oStopInfo.afIncParam(nIndex) = CSng(oRows(nIndex).Item("Increment"))
        Next nIndex

    End Sub

    Private Sub InitEntryExecution(ByVal oIni As CIni)
        Dim nIndex As Integer
        Dim nOptimizeBy As enuCalculationType

        ' The general OptimizeBy setting is only the fallback when no OptimizeEntryBy value is
        ' saved.
        nOptimizeBy = oIni.LoadData("General", "OptimizeBy", CInt(enuCalculationType.enuCalculationTypeNetProfit))

        mtEntryExecution.mnExecution = oIni.LoadData("Execution", "EntryExecution", CInt(enumEntryExecution.enuMarketOnOpen))
        ' A stored disabled-market value is read as market on close, so older files still load.
        If mtEntryExecution.mnExecution = enumEntryExecution.enuStopMarketDisabled Then
            ' verify that incorrect values are not saved in the VOT file
            ' market entries are no longer disabled but replaced by enuMarketOnClose
            mtEntryExecution.mnExecution = enumEntryExecution.enuMarketOnClose
        End If
        mtEntryExecution.mnOptimizeBy = oIni.LoadData("Execution", "OptimizeEntryBy", CInt(nOptimizeBy))
        mtEntryExecution.mnEnterTrades = oIni.LoadData("Execution", "EnterTrades", CInt(enumEnterTrades.enuBoth))

        ' The name combines the execution mode and the trade direction, so it changes whenever
        ' either setting changes.
        mtEntryExecution.msName = "Entry_" & mtEntryExecution.mnExecution.ToString & "_" & mtEntryExecution.mnEnterTrades.ToString

        'get stop multi # of parameters for the strategy
        mtEntryExecution.mnNumParam = mdtEntryParameters.Rows.Count

        ' minus entry rule parameters for market on open and market on close
        If mtEntryExecution.mnExecution = enumEntryExecution.enuMarketOnOpen Or mtEntryExecution.mnExecution = enumEntryExecution.enuMarketOnClose Then
            ' Market on open and market on close use two fewer slots. For example, 6 entry rows
            ' give 4 slots, and the loop reads only the first 4 rows in Parameter order.
            mtEntryExecution.mnNumParam = mtEntryExecution.mnNumParam - 2
        End If

        ' bOptimize starts False and is ORed with each row's flag, so it ends True if any entry
        ' parameter is set to optimize.
        mtEntryExecution.bOptimize = False
        'A little odd...but entry rule must always be enabled.
        mtEntryExecution.bEnabled = True

        'set the size of the entry rules arrays
        ReDim mtEntryExecution.abOptimize(mtEntryExecution.mnNumParam - 1)
        ReDim mtEntryExecution.afDefParam(mtEntryExecution.mnNumParam - 1)
        ReDim mtEntryExecution.afOptParam(mtEntryExecution.mnNumParam - 1)
        ReDim mtEntryExecution.afMinParam(mtEntryExecution.mnNumParam - 1)
        ReDim mtEntryExecution.afMaxParam(mtEntryExecution.mnNumParam - 1)
        ReDim mtEntryExecution.afIncParam(mtEntryExecution.mnNumParam - 1)

        'get stop multi settings for the strategy
        For nIndex = 0 To mtEntryExecution.mnNumParam - 1
            ' Each slot's optimized value starts equal to its default, so it is usable before any
            ' optimization runs.
            mtEntryExecution.abOptimize(nIndex) = CBool(mdtEntryParameters.Rows(nIndex).Item("Optimize"))
            mtEntryExecution.bOptimize = mtEntryExecution.bOptimize Or mtEntryExecution.abOptimize(nIndex)
            mtEntryExecution.afDefParam(nIndex) = CSng(mdtEntryParameters.Rows(nIndex).Item("DefaultValue"))
            mtEntryExecution.afMinParam(nIndex) = CSng(mdtEntryParameters.Rows(nIndex).Item("MinValue"))
            mtEntryExecution.afMaxParam(nIndex) = CSng(mdtEntryParameters.Rows(nIndex).Item("MaxValue"))
            mtEntryExecution.afIncParam(nIndex) = CSng(mdtEntryParameters.Rows(nIndex).Item("Increment"))

            ' set the parameters equal to the default values by default
            mtEntryExecution.afOptParam(nIndex) = mtEntryExecution.afDefParam(nIndex)
        Next nIndex

    End Sub

    ''' <summary>
    ''' Exit mode defaults to market on close. The optimize target is read from the General
    ''' OptimizeBy key, so there is no separate exit-specific setting.
    ''' </summary>
    Private Sub InitExitExecution(ByVal oIni As CIni)

        mtExitExecution.mnExecution = oIni.LoadData("Execution", "ExitExecution", CInt(enumExitExecution.enuMarketOnClose))

        mtExitExecution.mnOptimizeBy = oIni.LoadData("General", "OptimizeBy", CInt(enuCalculationType.enuCalculationTypeNetProfit))

        mtExitExecution.msName = "Exit_" & mtExitExecution.mnExecution.ToString

    End Sub

#End Region

End Class

' Supplies the analysis side of the stops strategy block: it reports whether any optimization is
' configured, reloads settings when stop scripts change, keeps the block's collection of stop
' objects, turns voted entry and exit signals into orders, and saves or checks the block's
' settings storage. AnalyzePC is the core path. It reads the voted entry signals from the first
' child, votes the remaining children into a separate exit-signal set, and lets PrepareStops,
' PrepareEntryExecution and PrepareReEntryExecution adjust the entry dates. ApplyStops then builds
' order strategies, which are written back onto the signals. State is shared through class fields
' such as the stop collection, the stop and parameter tables, the cache flag and the last symbol
' seen. The table-creation methods and ValidateTables agree on four tables, each named from the
' block's unique ID plus a fixed suffix.
Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class CBlockStops
   Inherits ZenveLor.CStrategyBlockBase
   Implements System.IDisposable
   Implements System.Runtime.Serialization.ISerializable

#Region "Member Variables"

   'Private Variables

#End Region

   ''' <summary>
   ''' Returns True only when no enabled, optimize-flagged stop has a parameter row that is also
   ''' flagged for optimization. A missing stop table counts as something to optimize, so the result
   ''' is False. If a filtered exception is logged, the function falls through with its default
   ''' value of False.
   ''' </summary>
   Public Overrides Function NoOptimization() As Boolean
      Dim oStopsRow As DataRow
      Dim oParamRow As DataRow
      Dim sStopName As String
      Dim sNativeInfo As String = String.Empty

      Try
         If mdtStops Is Nothing Then
            NoOptimization = False
            Exit Function
         End If

         ' Deleted rows are skipped because reading their columns would throw. A stop needs both
         ' its own Optimize flag and at least one optimizing parameter to make the block
         ' optimizable.
         For Each oStopsRow In mdtStops.Rows
            If oStopsRow.RowState <> DataRowState.Deleted Then
               If CBool(oStopsRow("Enabled")) AndAlso _
                  CBool(oStopsRow("Optimize")) Then

                  sStopName = CStr(oStopsRow("Stop"))

                  'See if there are params
                  For Each oParamRow In mdtParameters.Rows
                     ' Parameters are matched to the stop by a case-sensitive name comparison. The
                     ' first match with Optimize set ends the search with False.
                     If oParamRow.RowState <> DataRowState.Deleted AndAlso _
                        String.Compare(sStopName, oParamRow("Stop").ToString) = 0 Then
                        If CBool(oParamRow("Optimize")) Then
                           NoOptimization = False
                           Exit Function
                        End If
                     End If
                  Next 'Each oRow
               End If
            End If
         Next 'oStopsRow

         ' Reached only when the scan found nothing to optimize, including when the stop table has
         ' no rows.
         NoOptimization = True
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         ' The When filter lets FilterNativeException capture native details into sNativeInfo
         ' before the stack unwinds, so the logged entry includes them. Exceptions the filter
         ' rejects are not caught here and propagate to the caller.
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Function

   Public Overrides ReadOnly Property VBAScriptNotifyName() As String
      Get
         Dim sNativeInfo As String = String.Empty

         Try
            ' Reports the block's own name to the script notification mechanism.
            VBAScriptNotifyName = Name()
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property VBAScriptNotifyPriority() As ZenveLor.enumNotifyPriority
      Get
         Dim sNativeInfo As String = String.Empty

         Try
            ' A fixed lowest priority is returned for every call.
            VBAScriptNotifyPriority = enumNotifyPriority.enuLowest
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Only deletion of a stop script matters here. The block reloads its saved settings and
   ''' discards cached stop results, so stale stop objects are not reused. Nothing happens until a
   ''' strategy path has been set.
   ''' </summary>
   Public Overrides Sub VBAScriptDeleted(ByVal nType As ZenveLor.enumVBAScriptType, ByVal sProgID As String)
      Dim sNativeInfo As String = String.Empty

      Try
         If nType <> ZenveLor.enumVBAScriptType.enuStop Then Exit Sub
         If msStrategyPath Is Nothing Then Exit Sub

         ' Empty strings are passed for the two middle arguments, and the password stored with the
         ' strategy is reused.
         LoadSettings(msStrategyPath, "", "", msStrategyPassWord)
         ResetCachedStops()
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' Scans the changed-script types for any stop script. One match is enough to trigger a single
   ''' reload, however many stop scripts changed. For example, if the second element is a stop type,
   ''' the scan stops there and reloads once.
   ''' </summary>
   Public Overrides Sub VBAScriptChanged(ByRef anType() As ZenveLor.enumVBAScriptType, ByRef asProgID() As String)
      Dim sNativeInfo As String = String.Empty
      Dim nCount As Integer
      Dim bReload As Boolean

      Try
         If msStrategyPath Is Nothing Then Exit Sub

         For nCount = 0 To anType.Length - 1
            ' The element is read with GetValue and compared by the enumeration's underlying
            ' integer value.
            If CInt(anType.GetValue(nCount)) = ZenveLor.enumVBAScriptType.enuStop Then
               bReload = True
               Exit For
            End If
         Next 'nCount

         If bReload Then
            LoadSettings(msStrategyPath, "", "", msStrategyPassWord)
            ResetCachedStops()
         End If
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub

   Public Overrides Sub VBAScriptChangedFinalCall()
      Dim sNativeInfo As String = String.Empty

      Try
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
   End Sub

   ''' <summary>
   ''' Turning caching off immediately clears the cache through ResetCache, so results computed
   ''' while it was on are not used afterward. Turning it on clears nothing.
   ''' </summary>
   Public Property CacheExits() As Boolean
      Get
         Dim sNativeInfo As String = String.Empty

         Try
            CacheExits = mbCacheExits
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal Value As Boolean)
         mbCacheExits = Value
         If mbCacheExits = False Then
            ResetCache()
         End If
      End Set
   End Property

   Public Property UseEntries() As Boolean
      Get
         Dim sNativeInfo As String = String.Empty

         Try
            UseEntries = mbUseEntries
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
         End Try
      End Get
      Set(ByVal Value As Boolean)
         mbUseEntries = Value
      End Set
   End Property

   Friend Property ReversingSignals() As Boolean
      Get
         ReversingSignals = mbReversingSignals
      End Get
      Set(ByVal bReversing As Boolean)
         mbReversingSignals = bReversing
      End Set
   End Property

   ''' <summary>
   ''' Registers a stop object under its name with default settings: enabled and not optimized. Each
   ''' numeric parameter gets its current value as default, minimum and maximum, with an increment
   ''' of 1, which gives a one-point range. Boolean and string parameters keep zero entries in those
   ''' arrays.
   ''' </summary>
   Friend Sub AddStop(ByVal oStop As ZenveLor.CStopBase)
      Dim nCount As Integer
      Dim nNumParams As Integer
      Dim tStop As TypeStopInfo

      'See if we already have this stop
      If mcolStops.Contains(oStop.Name) Then
         ' The passed object is disposed because the existing entry with this name is kept and the
         ' new object would otherwise be left unused.
         oStop.Dispose()
         Exit Sub
      End If

      ' Adding a next-pivot-point stop turns off mechanical exits, a flag later passed to
      ' ApplyStops. Nothing in this method turns it back on.
      If TypeOf oStop Is VTStops110.CStops_NextPivotPoint Then
         mbMechanicalExits = False
      End If

      tStop = New TypeStopInfo(oStop)
      tStop.bEnabled = True
      tStop.bOptimize = False

      nNumParams = tStop.oStop.NumParameters
      ' All six arrays are sized to the parameter count. With zero parameters, ReDim to -1 yields
      ' empty arrays and the loop below does not run.
      ReDim tStop.abOptimize(nNumParams - 1)
      ReDim tStop.afDefParam(nNumParams - 1)
      ReDim tStop.afOptParam(nNumParams - 1)
      ReDim tStop.afMinParam(nNumParams - 1)
      ReDim tStop.afMaxParam(nNumParams - 1)
      ReDim tStop.afIncParam(nNumParams - 1)

      For nCount = 0 To nNumParams - 1
         tStop.abOptimize(nCount) = False

         If oStop.ParameterType(nCount) <> ZenveLor.enuParamType.enuParamTypeBoolean And oStop.ParameterType(nCount) <> enuParamType.enuParamTypeString Then
            tStop.afDefParam(nCount) = oStop.ParameterValue(nCount)
            tStop.afMinParam(nCount) = oStop.ParameterValue(nCount)
            tStop.afMaxParam(nCount) = oStop.ParameterValue(nCount)
            tStop.afIncParam(nCount) = 1
         End If 'Boolean or string
      Next 'nCount

      mcolStops.Add(oStop.Name, tStop)
   End Sub

   ''' <summary>
   ''' Adds a stop by its short name. Names already present, and names missing from the global list
   ''' of all stops, are ignored without error. The global list maps the short name to the full name
   ''' used to create the stop object, which is then passed to the other overload.
   ''' </summary>
   Friend Sub AddStop(ByVal sStopName As String)
      Dim sFullName As String
      Dim oStop As ZenveLor.CStopBase

      'See if we already have this stop
      If mcolStops.Contains(sStopName) Then Exit Sub
      If gcolAllStops.Contains(sStopName) = False Then Exit Sub

      sFullName = CStr(gcolAllStops.Item(sStopName))
      oStop = CVotingEngineLib.CreateStopObject(sFullName)
      AddStop(oStop)
   End Sub


   ''' <summary>
   ''' Child signal 0 supplies the entries when there are several children; otherwise the whole
   ''' signal set does. Children 1 and up form the exit side. The method returns early without
   ''' changing the signals when the data provider has no records, when the requested count is zero
   ''' or negative, or when no voted entries exist.
   ''' </summary>
   Private Sub AnalyzePC(ByVal oPeriod As VelnoMex.CPeriod, _
                         ByVal oDP As ZenveLor.CNSDPBase, _
                         ByVal nStartRec As Integer, _
                         ByVal nNumRec As Integer, _
                         ByVal oSymbol As ZenveLor.INSSymbol, _
                         ByVal oResult As ZenveLor.CVotingResultBase, _
                         ByVal oProfitData As ZenveLor.IProfitData, _
                         ByVal bOptimize As Boolean, _
                         ByRef tSettings As TypeAnalyzeSettings, _
                         ByVal oSignals As ZenveLor.CVotingSignalsBase)
      'DESCRIPTION:
      '  Analyzes for entries.
      '
      'RETURNS: n/a
      Dim anEndDatesTBE(), anEndDatesTBO() As Short
      Dim alEntryDatesTBO(), alEntryDatesTBC(), alExitDatesTBC() As Integer
      Dim anExitDatesTBO() As Short
      Dim aoOrderStrategies() As ZenveLor.COrderStrategy
      Dim bOptimizedStops, bNoMoreDailyMods As Boolean
      Dim bOptimized As Boolean
      Dim nNumSignals, nNumOrders As Integer
      Dim nStartOptIdx, nEndOptIdx, nStartOptLink, nEndOptLink As Integer
      Dim nExitSignals As Integer
      Dim i2 As Integer


      ' With exit caching on, a change of symbol invalidates the cached stops and the new symbol
      ' is remembered for the next call. With caching off this check is skipped and msLastSymbol
      ' is not updated.
      If mbCacheExits AndAlso String.Compare(oDP.Symbol, msLastSymbol) <> 0 Then
         ResetCachedStops()
         msLastSymbol = oDP.Symbol
      End If

      'No records, no entries!
      If oDP.NumRec = 0 Or nNumRec <= 0 Then Exit Sub 'Nothing to vote

      'Ahh.  Here we must check to see if we should be using the entry
      '  signals or the exit signals.

      'Get the voted signal, this is the one which will be used
      If oSignals.NumChildSignals > 1 Then
         ' The range call always spans the whole data set, from record 0 for oDP.NumRec records,
         ' whatever nStartRec and nNumRec are. The three arrays come back filled, and the return
         ' value is the signal count.
         nNumSignals = oSignals.ChildSignals(0).VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, _
                                                  0, _
                                                  oDP.NumRec, _
                                                  alEntryDatesTBC, anEndDatesTBO, anEndDatesTBE)
      Else
         nNumSignals = oSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, _
                                                  0, _
                                                  oDP.NumRec, _
                                                  alEntryDatesTBC, anEndDatesTBO, anEndDatesTBE)
      End If
      If nNumSignals <= 0 Then Exit Sub 'No signals, don't bother

      'NOTE: I can't just do a copy here because the CSignals end up being re-referencedd
      Dim oExitSignals As New CVotingSignals("", False, False, False, 0)

      'Create the exit signals
      For i2 = 1 To oSignals.NumChildSignals - 1
         ' Children that are already voted are added as they are. Children with tracks but no vote
         ' are voted first through moVote. Children with neither are left out of the exit set.
         If oSignals.ChildSignals(i2).HasVote Then
            'It is voted already, so just push it into the array
            With oExitSignals
               ' NumChildSignals is raised before the store, so the child goes into the new last
               ' index, NumChildSignals - 1.
               .NumChildSignals = .NumChildSignals + 1
               oExitSignals.ChildSignals(oExitSignals.NumChildSignals - 1) = oSignals.ChildSignals(i2)
            End With
         ElseIf oSignals.ChildSignals(i2).HasTracks Then
            'Vote these so we've got it all sorted
            moVote.Analyze(oDP, oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals.ChildSignals(i2), Nothing, Nothing)
            'Now, we should add it to the list of "exit" signals
            With oExitSignals
               .NumChildSignals = .NumChildSignals + 1
               oExitSignals.ChildSignals(oExitSignals.NumChildSignals - 1) = oSignals.ChildSignals(i2)
            End With
         Else 'If it has nothing then we won't add it in
         End If
      Next 'i2

      ' With several exit children, the set is voted together first and its combined result is
      ' read. With exactly one, that child's own voted range is read directly. With no exit
      ' children, nExitSignals stays 0.
      If oExitSignals.NumChildSignals > 0 Then
         'Now find the exit signals
         If oExitSignals.NumChildSignals > 1 Then
            'Vote them all together
            moVote.Analyze(oDP, oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oExitSignals, Nothing, Nothing)
            nExitSignals = oExitSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, _
                                                     0, _
                                                     oDP.NumRec, _
                                                     alExitDatesTBC, anExitDatesTBO, anExitDatesTBO)
         Else
            'Just grab the only tracks we have
            nExitSignals = oExitSignals.ChildSignals(0).VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, _
                                                     0, _
                                                     oDP.NumRec, _
                                                     alExitDatesTBC, anExitDatesTBO, anExitDatesTBO)
         End If
      End If

      ' A zero count clears the exit dates, so ApplyStops receives Nothing rather than an empty
      ' array.
      If nExitSignals = 0 Then alExitDatesTBC = Nothing 'No exit signals

      ' bOptimized reports whether the settings call for optimization, judged against the stored
      ' settings date or by the forced full-optimization flag.
      bOptimized = VelnoMex.CStrategyBlockUtils.NeedToOptimize(tSettings, mdSettingsDate, tSettings.bForceFullOptimization)

      'Prepare the stop for the analysis
      VelnoMex.CStrategyBlockUtils.GetOptimizationIntervals(oDP, tSettings, nStartOptIdx, nEndOptIdx, nStartOptLink, nEndOptLink)

      'Repair entry execution settings
      ReDim alEntryDatesTBO(nNumSignals - 1)
      ' Entry dates are copied into a separate array, so the prepare steps work on the copy while
      ' alEntryDatesTBC keeps the voted dates.
      alEntryDatesTBC.CopyTo(alEntryDatesTBO, 0)

      'We optimize the stops only if PrepareStops and PrepareEntryExecution returns True
      bOptimizedStops = PrepareStops(oDP, oSymbol, oResult, tSettings, bOptimize Or bOptimized, tSettings.nPass, _
                                     alEntryDatesTBO, anEndDatesTBO, anEndDatesTBE, nNumSignals, _
                                     nStartOptIdx, nEndOptIdx, nStartOptLink, nEndOptLink, bNoMoreDailyMods)
      ' Each later prepare step is told to optimize if any earlier step optimized, so optimization
      ' in PrepareStops makes the entry and re-entry steps optimize too. Results are combined with
      ' Or, so a single True is kept. All three calls receive the same entry-date arrays, in this
      ' fixed order.
      bOptimizedStops = bOptimizedStops Or PrepareEntryExecution(oDP, oSymbol, oResult, tSettings, oProfitData, bOptimizedStops Or bOptimize Or bOptimized, tSettings.nPass, _
                                                         alEntryDatesTBO, anEndDatesTBO, anEndDatesTBE, nNumSignals, _
                                                         nStartOptIdx, nEndOptIdx, nStartOptLink, nEndOptLink)
      bOptimizedStops = bOptimizedStops Or PrepareReEntryExecution(oDP, oSymbol, oResult, tSettings, oProfitData, bOptimizedStops Or bOptimize Or bOptimized, tSettings.nPass, _
                                                        alEntryDatesTBO, anEndDatesTBO, anEndDatesTBE, nNumSignals, _
                                                        nStartOptIdx, nEndOptIdx, nStartOptLink, nEndOptLink)

      ' When PrepareStops reports no more daily modifications, the vote line is reset with a zero
      ' count and empty arrays and the method returns. That skips order creation, the
      ' optimized-flag update and the tick count increment.
      If bNoMoreDailyMods Then
         oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
         Exit Sub
      Else
         'Apply the stop to all the TBO signals.  NOTE: no SPP objects should have been created
         '  by this point.
         With CType(oDP, ZenveLor.COTDPBase)
            ' ApplyStops covers records nStartRec through nStartRec + nNumRec - 1; for example, a
            ' start of 100 with 50 records ends at 149. It fills aoOrderStrategies and returns how
            ' many orders it built. The data provider must be a COTDPBase for the cast to succeed.
            nNumOrders = ApplyStops(oDP, .ArrTBO, .ArrClose, .TradePeriodPC.NumBarsPerYear, _
                                     tSettings.tCommissions, _
                                     anEndDatesTBO, anEndDatesTBE, _
                                     alEntryDatesTBO, alExitDatesTBC, nNumSignals, _
                                     aoOrderStrategies, nStartRec, nStartRec + nNumRec - 1, _
                                     True, False, mbMechanicalExits, False)

            'Save back the voted signal lines
            oSignals.SetVoteLineRange(oPeriod.Periodicity, oPeriod.Compression, 0, nNumSignals, alEntryDatesTBO, anEndDatesTBO, anEndDatesTBE)
            'Save these very important order strategy objects
            oSignals.SetOrders(oPeriod.Periodicity, oPeriod.Compression, nNumOrders, aoOrderStrategies)
         End With
      End If


      ' Make sure we reset the settings per optimized criteria
      tSettings.bOptimized = tSettings.bOptimized Or bOptimizedStops Or bOptimized

      ' The tick count for this periodicity and compression is increased only on the path where
      ' orders were applied.
      With oSignals
         .TickCount(oPeriod.Periodicity, oPeriod.Compression) += 1
      End With
   End Sub

 
   ''' <summary>
   ''' Writes execution modes and optimize-by choices as integers. Most go under the Execution
   ''' section, but the exit optimize-by value and the settings date go under General, so any reader
   ''' must use the same sections and keys.
   ''' </summary>
   Friend Sub SaveINISettings(ByVal oIni As VelnoMex.CIni)
      oIni.SaveData("Execution", "EntryExecution", CInt(mtEntryExecution.mnExecution))
      oIni.SaveData("Execution", "EnterTrades", CInt(mtEntryExecution.mnEnterTrades))
      oIni.SaveData("Execution", "OptimizeEntryBy", CInt(mtEntryExecution.mnOptimizeBy))

      oIni.SaveData("Execution", "ExitExecution", CInt(mtExitExecution.mnExecution))
      oIni.SaveData("General", "OptimizeBy", CInt(mtExitExecution.mnOptimizeBy))

      oIni.SaveData("Execution", "ReEntryExecution", CInt(mtReEntryExecution.mnExecution))
      oIni.SaveData("Execution", "OptimizeReEntryBy", CInt(mtReEntryExecution.mnOptimizeBy))

      oIni.SaveData("General", "SettingsDate", mdSettingsDate)
   End Sub

#Region "Add/Recover Strategy Settings"

   ''' <summary>
   ''' Checks each of the four tables for the expected column types, sizes and flags, its primary
   ''' key and its exact column count. Using And rather than AndAlso runs every check even after one
   ''' fails. Any failure raises a single error, so loading stops.
   ''' </summary>
   Private Sub ValidateTables(ByVal oConn As VelnoMex.CADOConnection)
      Dim bOK As Boolean

      bOK = oConn.FieldTypeCheck(msUniqueID & "_Stops", "Stop", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Stops", "Enabled", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Stops", "Optimize", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Stops", "Unit", OleDb.OleDbType.Integer, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Stops", "ClosePrices", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Stops", "EntryCalcOption", OleDb.OleDbType.Integer, 0, True, False, Nothing)
      bOK = bOK And oConn.PrimaryKeyCheck(msUniqueID & "_Stops", "Stop")
      bOK = bOK And oConn.NumFieldCheck(msUniqueID & "_Stops", 6)

      bOK = bOK And oConn.FieldTypeCheck(msUniqueID & "_Parameters", "Stop", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "Parameter", OleDb.OleDbType.Integer, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "ParameterName", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "Optimize", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "MinValue", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "MaxValue", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "Increment", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "DefaultValue", OleDb.OleDbType.Single, 0, True, False, Nothing)
      bOK = bOK And oConn.PrimaryKeyCheck(msUniqueID & "_Parameters", "Stop", "Parameter")
      bOK = bOK And oConn.NumFieldCheck(msUniqueID & "_Parameters", 8)

      bOK = bOK And oConn.FieldTypeCheck(msUniqueID & "_EntryParameters", "EntryRule", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_EntryParameters", "Parameter", OleDb.OleDbType.Integer, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_EntryParameters", "ParameterName", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_EntryParameters", "Optimize", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_EntryParameters", "MinValue", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_EntryParameters", "MaxValue", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_EntryParameters", "Increment", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_EntryParameters", "DefaultValue", OleDb.OleDbType.Single, 0, True, False, Nothing)
      bOK = bOK And oConn.PrimaryKeyCheck(msUniqueID & "_EntryParameters", "EntryRule", "Parameter")
      bOK = bOK And oConn.NumFieldCheck(msUniqueID & "_EntryParameters", 8)

      bOK = bOK And oConn.FieldTypeCheck(msUniqueID & "_ReEntryParameters", "ReEntryRule", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_ReEntryParameters", "Parameter", OleDb.OleDbType.Integer, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_ReEntryParameters", "ParameterName", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_ReEntryParameters", "Optimize", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_ReEntryParameters", "MinValue", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_ReEntryParameters", "MaxValue", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_ReEntryParameters", "Increment", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
            oConn.FieldTypeCheck(msUniqueID & "_ReEntryParameters", "DefaultValue", OleDb.OleDbType.Single, 0, True, False, Nothing)
      bOK = bOK And oConn.PrimaryKeyCheck(msUniqueID & "_ReEntryParameters", "ReEntryRule", "Parameter")
      bOK = bOK And oConn.NumFieldCheck(msUniqueID & "_ReEntryParameters", 8)

      If Not bOK Then Err.Raise(-1, "CSystemTestingBlock.ValidateTables", "The strategy database has an incorrect schema, and cannot be loaded!")
   End Sub


   Private Sub CreateStopsTable(ByVal oConn As VelnoMex.CADOConnection)
      Dim sCreate As String

      ' The unique ID is wrapped in bracket quotes with any closing bracket doubled, so an ID
      ' containing ] still yields one valid table name. The six columns and the key on Stop match
      ' what ValidateTables expects.
      sCreate = "CREATE TABLE [" & Replace(msUniqueID, "]", "]]") & "_Stops] (" & _
                "[Stop]             TEXT(255) NOT NULL, " & _
                "[Enabled]           BIT NOT NULL, " & _
                "[Optimize]          BIT NOT NULL, " & _
                "[Unit]              INT NOT NULL, " & _
                "[ClosePrices]       BIT NOT NULL, " & _
                "[EntryCalcOption]   INT NOT NULL, " & _
                "Primary Key ([Stop]))"
      oConn.ExecuteNonQuery(sCreate)
   End Sub

   Private Sub CreateParametersTable(ByVal oConn As VelnoMex.CADOConnection)
      Dim sCreate As String

      ' Rows are keyed on stop name plus parameter index, so each stop can have one row per
      ' parameter. The eight columns match ValidateTables.
      sCreate = "CREATE TABLE [" & Replace(msUniqueID, "]", "]]") & "_Parameters] (" & _
                "[Stop]             TEXT(255) NOT NULL, " & _
                "[Parameter]         INT NOT NULL, " & _
                "[ParameterName]     TEXT(255) NOT NULL, " & _
                "[Optimize]          BIT NOT NULL, " & _
                "[MinValue]          SINGLE NOT NULL, " & _
                "[MaxValue]          SINGLE NOT NULL, " & _
                "[Increment]         SINGLE NOT NULL, " & _
                "[DefaultValue]      SINGLE NOT NULL, " & _
                "Primary Key ([Stop], [Parameter]))"
      oConn.ExecuteNonQuery(sCreate)
   End Sub

   Private Sub CreateEntryParametersTable(ByVal oConn As VelnoMex.CADOConnection)
      Dim sCreate As String

      ' Same eight-column layout as the stop parameters, keyed by entry rule and parameter index
      ' instead of stop name.
      sCreate = "CREATE TABLE [" & Replace(msUniqueID, "]", "]]") & "_EntryParameters] (" & _
                "[EntryRule]        TEXT(255) NOT NULL, " & _
                "[Parameter]         INT NOT NULL, " & _
                "[ParameterName]     TEXT(255) NOT NULL, " & _
                "[Optimize]          BIT NOT NULL, " & _
                "[MinValue]          SINGLE NOT NULL, " & _
                "[MaxValue]          SINGLE NOT NULL, " & _
                "[Increment]         SINGLE NOT NULL, " & _
                "[DefaultValue]      SINGLE NOT NULL, " & _
                "Primary Key ([EntryRule], [Parameter]))"
      oConn.ExecuteNonQuery(sCreate)
   End Sub


   Private Sub CreateReEntryParametersTable(ByVal oConn As VelnoMex.CADOConnection)
      Dim sCreate As String

      ' Same layout again, keyed by re-entry rule and parameter index, and checked by
      ' ValidateTables with the same column count.
      sCreate = "CREATE TABLE [" & Replace(msUniqueID, "]", "]]") & "_ReEntryParameters] (" & _
                "[ReEntryRule]      TEXT(255) NOT NULL, " & _
                "[Parameter]         INT NOT NULL, " & _
                "[ParameterName]     TEXT(255) NOT NULL, " & _
                "[Optimize]          BIT NOT NULL, " & _
                "[MinValue]          SINGLE NOT NULL, " & _
                "[MaxValue]          SINGLE NOT NULL, " & _
                "[Increment]         SINGLE NOT NULL, " & _
                "[DefaultValue]      SINGLE NOT NULL, " & _
                "Primary Key ([ReEntryRule], [Parameter]))"
      oConn.ExecuteNonQuery(sCreate)
   End Sub

#End Region


End Class

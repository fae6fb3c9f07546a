' Loads, saves and edits the settings of a strategy manager that holds several CStrategyMain
' objects in mcolStrategies alongside its own ranking (moRanking) and voting (moVote) blocks. It
' also routes parameter, timeframe, plotting, stop and click calls. Loading opens the profile INI
' through CIni, hands the same database to the ranking and voting blocks and reads two signal
' flags; saving writes the blocks and then those flags back. Per-strategy calls either go to the
' one strategy matching a path or UniqueID, or fan out over every entry in mcolStrategies; an
' empty UniqueID means the manager handles the call itself. Each public member uses the same
' filtered Catch, so an exception that FilterNativeException accepts is logged with the native
' stack and not rethrown.
Option Strict On
Option Explicit On
Imports System.IO
Imports ZenveLor
Imports VelnoMex
Imports ZenveLor.modAppUtil
Imports System.Runtime.InteropServices

Partial Public Class CStrategyManager
    Inherits ZenveLor.CStrategyBlockBase
    Implements VelnoMex.IStrategyManager


#Region " Declares "
#End Region

    ''' <summary>
    ''' Convenience overload that passes Nothing for both the DAO database and the OleDb connection,
    ''' so the full overload opens and closes its own profile database.
    ''' </summary>
    Public Overrides Sub LoadSettings _
    ( _
    ByVal sStrategyPath As String, _
    ByVal sProfilePath As String, _
    ByVal sResultsPath As String, _
    ByVal sStrategyPassWord As String _
    )

        ' Receives the native stack text from FilterNativeException while the Catch filter runs,
        ' so the log entry can include it; it stays empty if no exception occurs.
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Any exception the full overload does not handle itself reaches this filter.
            ' Exceptions the filter rejects propagate to the caller.
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            ' The logged detail joins the managed stack trace and the native stack captured by the
            ' filter. The trailing False is passed through to LogError unchanged.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            ' Resets the VB Err object so that later code checking Err.Number does not see this
            ' failure.
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the results manager and reads the manager's own settings, then loads the ranking
    ''' and voting blocks from the same database. The caller keeps ownership of oDB when it supplies
    ''' one. A supplied oDB is neither opened nor closed here.
    ''' </summary>
    Public Overrides Sub LoadSettings _
    ( _
    ByVal sStrategyPath As String, _
    ByVal sProfilePath As String, _
    ByVal sResultsPath As String, _
    ByVal sStrategyPassWord As String, _
    ByVal oDB As DAO.Database, _
    ByVal oADOConn As OleDb.OleDbConnection _
    )

        Dim sNativeStackTrace As String = String.Empty

        Try


            ' Any earlier results manager is disposed before a new one replaces it, so repeated
            ' loads do not leave open handles on the previous results store.
            If Not moResultsMgr Is Nothing Then
                moResultsMgr.Dispose()
                moResultsMgr = Nothing
            End If
            ' The new results manager is keyed by sResultsPath and this manager's msUniqueID, and
            ' it shares the global results database goDBResults.
            moResultsMgr = New VTDataStoreAPI110.CResultsMgr(sResultsPath, msUniqueID, goDBResults)

            ' The secondary results manager is disposed and set to Nothing here; this method does
            ' not create a new one.
            If Not moResultsMgrDSS Is Nothing Then
                moResultsMgrDSS.Dispose()
                moResultsMgrDSS = Nothing
            End If

            Dim oDBLocal As DAO.Database
            Dim oIni As CIni

            ' A local database is opened from msProfilePath unless oDB is
            ' supplied.
            If oDB Is Nothing Then
                ' The local database is opened from the msProfilePath field, not from the
                ' sProfilePath argument. The two False arguments and Nothing are passed straight
                ' to goDBEngine.OpenDatabase.
                oDBLocal = goDBEngine.OpenDatabase(msProfilePath, False, False, Nothing)
            Else
                oDBLocal = oDB
            End If
            ' CIni reads and writes this manager's section (msUniqueID) through oDBLocal, so it
            ' must be created after the database is chosen.
            oIni = New CIni(msProfilePath, msUniqueID, "", oDBLocal)

            ' The version check runs before any value is read, so every LoadData call below sees
            ' the stored data after CheckVersion has handled it.
            CheckVersion(oIni)

            ' 1970-01-01 acts as a "not stored yet" sentinel: a profile with no ConfigDate returns
            ' it, gets stamped with the current time, and keeps that same date on every later
            ' load.
            mdSettingsDate = oIni.LoadData("General", "ConfigDate", New Date(1970, 1, 1))
            If mdSettingsDate = New Date(1970, 1, 1) Then
                mdSettingsDate = Now()
                oIni.SaveData("General", "ConfigDate", mdSettingsDate)
            End If
            ' The ranking block receives both msProfilePath and the sProfilePath argument,
            ' together with this method's database and connection, so it reads from the same open
            ' database.
            moRanking.LoadSettings(msProfilePath, sProfilePath, sResultsPath, sStrategyPassWord, oDBLocal, oADOConn)
            ' The voting block gets msProfilePath for both path arguments, unlike the ranking call
            ' above.
            moVote.LoadSettings(msProfilePath, msProfilePath, sResultsPath, sStrategyPassWord, oDBLocal, oADOConn)

            ' Exit On Reversing Signals
            mbExitOnReversingSignals = oIni.LoadData("General", "UseReversing", True)
            ' Both signal flags default to True when the profile has no stored value.
            mbUseReinforcingSignals = oIni.LoadData("General", "UseReinforcing", True)

            ' The INI object is disposed before the database it uses is closed below.
            oIni.Dispose()
            oIni = Nothing
            ' Only a database this method opened itself is closed; a caller-supplied oDB stays
            ' open for the caller.
            If oDB Is Nothing Then
                oDBLocal.Close()
                oDBLocal = Nothing
            End If

            ' Clears the global major-process text once loading has finished.
            goProcess.ProcessMajor = ""

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Saves the ranking and voting blocks, then the two signal flags, always to msProfilePath; the
    ''' sPath argument is not used in the body.
    ''' </summary>
    Public Overrides Sub SaveSettings _
    ( _
    ByVal sPath As String, _
    ByVal bReSave As Boolean _
    )

        Dim sNativeStackTrace As String = String.Empty

        Try

            ' bReSave is passed unchanged to both blocks, which write before the manager's own
            ' flags.
            moRanking.SaveSettings(msProfilePath, bReSave)
            moVote.SaveSettings(msProfilePath, bReSave)

            ' This CIni takes only the path and msUniqueID, so it opens its own storage instead of
            ' reusing a database handle.
            Dim oIni As New CIni(msProfilePath, msUniqueID)
            oIni.SaveData("General", "UseReversing", mbExitOnReversingSignals)
            oIni.SaveData("General", "UseReinforcing", mbUseReinforcingSignals)

            ' Necessary because class required to write last class to INI file before giving control back
            ' - closes transaction (necessary in this instance to write the registry strategy types INI file)
            oIni.Dispose()

            ' Clears the global major-process text once saving has finished.
            goProcess.ProcessMajor = ""

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Delegates to EditSettingsEx with no parameter-adding delegate. After a logged exception the
    ''' function falls through and returns False, the default Boolean value.
    ''' </summary>
    Public Overrides Function EditSettings( _
    ByVal sProfileName As String, _
    ByVal sStrategyPath As String, _
    ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock _
    ) As Boolean

        Dim sNativeStackTrace As String = String.Empty

        Try

            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, delAddBlock)

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Function

    ''' <summary>
    ''' A non-empty sStrategyPath opens the editor of that one contained strategy; an empty path
    ''' opens the manager's own dialog. It returns True only when the dialog was confirmed and a
    ''' setting changed. Example: OK with both flags unchanged and Dirty False returns False, but
    ''' the settings are still saved.
    ''' </summary>
    Public Overrides Function EditSettingsEx( _
    ByVal sProfileName As String, _
    ByVal sStrategyPath As String, _
    ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, _
    ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock _
    ) As Boolean

        Dim sNativeStackTrace As String = String.Empty

        Try

            ' An unknown path throws. The Catch below logs it and the function returns False.
            If Len(sStrategyPath) > 0 Then
                If Not mcolStrategies.Contains(sStrategyPath) Then
                    Throw New Exception("EditSettings called with invalid strategy: " & sStrategyPath)
                End If
                Dim oStrategy As CStrategyMain
                oStrategy = CType(mcolStrategies.Item(sStrategyPath), CStrategyMain)
                ' The strategy's own result is returned as is, without the manager's dialog, order
                ' deletion or save steps.
                Return oStrategy.EditSettingsEx(sProfileName, sStrategyPath, delAddParam, delAddBlock)
            End If


            Dim oForm As New frmStrategyManager

            Dim bResult As Boolean = False
            ' The ranking and voting blocks fill the form's controls before it is shown, and the
            ' form receives the current flag values, so the dialog opens with the stored settings.
            moRanking.InitUI(oForm.ctlBlockSystemRanking1, True, delAddParam)
            moVote.InitUI(oForm.ctlBlockVoting1, True, True, False, Nothing)
            oForm.SetValues(mbExitOnReversingSignals, mbUseReinforcingSignals)

            Dim bOK As Boolean
            Dim bExitOnReversingSignals As Boolean
            Dim bUseReinforcingSignals As Boolean

            ' On any result other than OK, nothing is read back, nothing is saved, no orders are
            ' deleted, and the function returns False.
            bOK = oForm.ShowDialog() = Windows.Forms.DialogResult.OK
            If bOK Then
                ' The blocks copy their edited values back from the controls first. The flags are
                ' then compared one by one, and bResult is set only when a flag actually changed.
                moRanking.GetValuesFromUI(oForm.ctlBlockSystemRanking1)
                moVote.GetValuesFromUI(oForm.ctlBlockVoting1)
                oForm.GetValues(bExitOnReversingSignals, bUseReinforcingSignals)
                If bExitOnReversingSignals <> mbExitOnReversingSignals Then
                    mbExitOnReversingSignals = bExitOnReversingSignals
                    bResult = True
                End If
                If bUseReinforcingSignals <> mbUseReinforcingSignals Then
                    mbUseReinforcingSignals = bUseReinforcingSignals
                    bResult = True
                End If

                ' Dirty also counts as a change, so edits made only in the ranking or voting
                ' blocks also mark the result.
                bResult = bResult OrElse Dirty
                If bResult Then
                    ' A changed configuration removes every order stored for this profile. Orders
                    ' made under the old settings do not survive the edit.
                    DeleteAllOrdersInternal(sProfileName)
                End If

                ' Saving happens on every OK, whether or not anything changed.
                SaveSettings("", False)
            End If

            oForm.Dispose()

            ' A non-short-circuit And, so both flags are combined; the form is already disposed
            ' here.
            Return bOK And bResult

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Finally makes sure the orders object is disposed even if DeleteAllOrders throws; the
    ''' exception itself still propagates to the caller.
    ''' </summary>
    Private Sub DeleteAllOrdersInternal(ByVal sProfileName As String)

        Dim oOrderGeneration As New VTReportingEngine110.COrders(goDBResults())
        Try
            ' The empty second argument is passed as is.
            oOrderGeneration.DeleteAllOrders(sProfileName, "")
        Finally
            oOrderGeneration.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Only a path held in mcolStrategies is accepted; an unknown path throws and is logged by the
    ''' Catch filter, and nothing is deleted.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)

        Dim sNativeStackTrace As String = String.Empty

        Try

            If Not mcolStrategies.Contains(sPath) Then
                Throw New Exception("DeleteSettings called with invalid strategy: " & sPath)
            End If

            Dim oStrategy As CStrategyMain
            oStrategy = CType(mcolStrategies.Item(sPath), CStrategyMain)
            oStrategy.DeleteSettings(sPath)

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' For each contained strategy, forwards the same timeframe arrays, reloads that strategy's
    ''' stored sub-timeframe selection, enables timeframes from that selection and saves it again.
    ''' The ByRef arrays are passed on unchanged to each strategy in turn.
    ''' </summary>
    Public Overrides Sub SetTimeFrames _
    ( _
    ByVal nNumPCs As Short, _
    ByRef anPeriodicity() As enuPeriodicity, _
    ByRef anCompression() As Short _
    )

        Dim sNativeStackTrace As String = String.Empty

        Try

            Dim oStrategy As CStrategyMain
            For Each oStrategy In mcolStrategies.Values
                oStrategy.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)

                ' Strategy Manager level timeframe code is a "fake" timeframe (really a selection of other timeframes)
                Dim bMultipleSelect As Boolean
                Dim nPCCount As Integer
                Dim anSubPeriodicity() As enuPeriodicity
                Dim anSubCompression() As Short

                ' Returns the number of stored sub-timeframes and fills the selection flag and
                ' arrays for this strategy's UniqueID. Declaring them inside the loop keeps them
                ' per iteration.
                nPCCount = LoadStrategyTimeFrames(oStrategy.UniqueID, bMultipleSelect, anSubPeriodicity, anSubCompression)

                ' Turn on the default strategy TimeFrame (the last one) in those cases where another isn't selected
                EnableStrategyTimeframes(oStrategy, bMultipleSelect, nPCCount, anSubPeriodicity, anSubCompression)

                ' Saving after enabling stores any default timeframe that was switched on, so the
                ' next load sees it.
                SaveStrategyTimeFrames(oStrategy)
            Next oStrategy

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Sub

   ''' <summary>
   ''' Clears colList and then fills it with one SortedList of parameters per strategy, keyed by
   ''' UniqueID. SortedList.Add throws on a duplicate key, so two strategies with the same UniqueID
   ''' stop the fill at the second one.
   ''' </summary>
   Public Overrides Sub GetParameterList(colList As System.Collections.SortedList)

        Dim sNativeStackTrace As String = String.Empty

        Try

            colList.Clear()

            Dim oStrategy As CStrategyMain
            For Each oStrategy In mcolStrategies.Values
                Dim colParams As New SortedList
                oStrategy.GetParameterList(colParams)
                colList.Add(oStrategy.UniqueID, colParams)
            Next

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Sub

   ''' <summary>
   ''' Applies parameter lists keyed by UniqueID. Strategies without an entry keep their current
   ''' parameters, and keys that match no strategy are ignored.
   ''' </summary>
   Public Overrides Sub SetParameters(colList As System.Collections.SortedList)

        Dim sNativeStackTrace As String = String.Empty

        Try


            Dim oStrategy As CStrategyMain
            For Each oStrategy In mcolStrategies.Values
                If colList.Contains(oStrategy.UniqueID) Then
                    Dim colParams As SortedList
                    colParams = CType(colList.Item(oStrategy.UniqueID), SortedList)
                    oStrategy.SetParameters(colParams)
                End If
            Next

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Passes the block arrays to each strategy whose UniqueID equals sBaseStrategy. The index
    ''' argument given to the strategy is always 0, not nIndex.
    ''' </summary>
    Public Overrides Sub SetBlocks _
    ( _
    ByVal sBaseStrategy As String, _
    ByVal asBaseUniqueID() As String, _
    ByVal asStrategy() As String, _
    ByVal asUniqueID() As String, _
    ByVal nIndex As Integer, _
    ByVal bSaveSettings As Boolean _
    )

        Dim sNativeStackTrace As String = String.Empty

        Try

            Dim oStrategy As CStrategyMain
            For Each oStrategy In mcolStrategies.Values
                If oStrategy.UniqueID = sBaseStrategy Then
                    oStrategy.SetBlocks(sBaseStrategy, asBaseUniqueID, asStrategy, asUniqueID, 0, bSaveSettings)
                End If
            Next oStrategy

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Routes a plot request to the manager itself or to one strategy, but only for stop plots.
    ''' </summary>
    Public Overrides Sub Plot  _
    ( _
    ByVal sUniqueID As String, _
    ByVal sName As String, _
    ByVal oDP As CNSDPBase, _
    ByVal nPeriodicity As enuPeriodicity, _
    ByVal nCompression As Short, _
    ByVal nStartRec As Integer, _
    ByVal nNumRec As Integer, _
    ByVal oSymbol As INSSymbol, _
    ByVal oResult As CVotingResultBase, _
    ByVal oSignals As CVotingSignalsBase, _
    ByVal oPlot As CSystemPlotExBase, _
    ByVal oDisplaySettings As INSDisplaySettings, _
    ByRef tSettings As TypeAnalyzeSettings _
    )

        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Only stop plots are drawn; any other plot type does nothing.
            If oPlot.PlotType = enuPlotType.enuPlotTypeStops Then
                ' tSettings is ByRef, so the global analyze settings overwrite the caller's values
                ' before any drawing uses them.
                goWorld.GetAnalyzeSettings(Nothing, enuPeriodicity.enuPeriodInvalid, 0, tSettings)

                'base class, use all symbols
                If Len(sUniqueID) = 0 Then
                    ' An empty UniqueID means the manager draws the orders from all symbols
                    ' itself.
                    PlotOrders(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
                Else

                    Dim oStrategy As CStrategyBlockBase
                    ' An unknown UniqueID ends the call without drawing or logging anything.
                    oStrategy = GetStrategyByUniqueId(sUniqueID)
                    If oStrategy Is Nothing Then
                        Exit Sub
                    End If

                    ' The strategy is called with an empty UniqueID, so it draws at its own level
                    ' instead of routing the call again.
                    oStrategy.Plot("", sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
                End If
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Fills oStopInfo with the active stops, either for the manager as a whole or for one strategy
    ''' chosen by UniqueID.
    ''' </summary>
    Public Overrides Sub GetCurrentStops( _
    ByVal sUniqueId As String, _
    ByVal oDP As CNSDPBase, _
    ByVal oSignals As CVotingSignalsBase, _
    ByVal oResult As CVotingResultBase, _
    ByRef tSettings As TypeAnalyzeSettings, _
    ByVal oStopInfo As CStopInfoBase _
    )

        Dim sNativeStackTrace As String = String.Empty

        Try

            ' Without signals, or with no orders for the data's own periodicity and compression,
            ' there are no stops to report and oStopInfo is left untouched.
            If oSignals Is Nothing Then Exit Sub
            If oSignals.NumOrders(oDP.Periodicity, oDP.Compression) = 0 Then
                Exit Sub
            End If


            'base class, use all symbols
            If Len(sUniqueId) = 0 Then
                ' The manager gathers active stops over all symbols itself when no UniqueID is
                ' given.
                GetActiveStops(sUniqueId, oDP, oSignals, oResult, tSettings, oStopInfo)
            Else
                Dim oStrategy As CStrategyBlockBase
                oStrategy = GetStrategyByUniqueId(sUniqueId)

                If oStrategy Is Nothing Then
                    Exit Sub
                End If
                ' An empty UniqueID is passed on so the strategy reports its own stops without
                ' routing again.
                oStrategy.GetCurrentStops("", oDP, oSignals, oResult, tSettings, oStopInfo)
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            Err.Clear()
        End Try

    End Sub

   ''' <summary>
   ''' Describes the order that matters at the current bar: its signal and entry dates, advisor,
   ''' closest stop and chart template. Returns False when there is no data, no signals, no orders,
   ''' or the live bar cannot be found. Otherwise it returns True, even if no order matched and only
   ''' the defaults were set.
   ''' </summary>
   Public Overrides Function CurrentOrderDetails(oDP As ZenveLor.CNSDPBase, oSignals As ZenveLor.CVotingSignalsBase, nPeriodicity As ZenveLor.enuPeriodicity, nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single, ByRef sChartTemplate As String) As Boolean

      Dim sNativeStackTrace As String = String.Empty

      Try

         If oDP Is Nothing Then Return False
         If oDP.NumRec <= 0 Then Return False
         If oSignals Is Nothing Then Return False

         ' 1970-01-01 marks "no date found" for both outputs. nAdvisor and sChartTemplate are not
         ' reset and keep the caller's values when no order matches.
         dSignalDate = New Date(1970, 1, 1)
         dEntryDate = New Date(1970, 1, 1)
         sClosestStop = ""
         fClosestStopLevel = 0

         Dim asVotedSignals() As String
         Dim nSignalsSource As Integer
         Dim oOrders() As COrderStrategy
         Dim oOrdersCopy() As COrderStrategy

         Dim nOrderCount As Integer
         Dim bRealTime As Boolean
         Dim nCurrentRec As Integer
         Dim nIndex As Integer
         Dim nStopIndex As Integer

         Dim bMinSet As Boolean
         Dim fMinEntry As Single

         'order signal source
         nSignalsSource = oSignals.VotedSignalsSource(nPeriodicity, nCompression, asVotedSignals)

         'get signals
         nOrderCount = oSignals.GetOrders(nPeriodicity, nCompression, oOrders)
         If nOrderCount <= 0 Then
            Return False
         End If

         ' The loop reads from oOrdersCopy, an array CopyTo filled from what GetOrders returned.
         ReDim oOrdersCopy(oOrders.GetLength(0) - 1)
         oOrders.CopyTo(oOrdersCopy, 0)

         ' In modes 2 and 3 the current bar is the record at goGlobals.OT_Now. In every other mode
         ' it is the last record, so historical use always looks at the final bar.
         bRealTime = (goGlobals.Mode = CType(3, enuMode)) OrElse (goGlobals.Mode = CType(2, enuMode))
         If bRealTime Then
            nCurrentRec = oDP.FindRecordByDate(goGlobals.OT_Now)
            If nCurrentRec < 0 Then
               Return False
            End If
         Else
            nCurrentRec = oDP.NumRec - 1
         End If

         ' Orders are scanned in array order, and the first one that matches a case below ends the
         ' scan. Orders whose signal bar is 0 or not inside the data are skipped, and a skipped
         ' order does not update dSignalDate.
         For nIndex = 0 To oOrdersCopy.Length - 1
            If oOrdersCopy(nIndex).nSigEntryRec > 0 And oDP.NumRec > oOrdersCopy(nIndex).nSigEntryRec Then
               dSignalDate = oDP.Date(oOrdersCopy(nIndex).nSigEntryRec)

               ' A signal on the current bar with no entry price yet is a pending entry. Its stop
               ' is shown as an offset of twice the ATR from the open. Example: ATR 1.25 gives a
               ' level of 2.5, below the open for a long and above it for a short.
               If oOrdersCopy(nIndex).nSigEntryRec = nCurrentRec And oOrdersCopy(nIndex).fEntryValue = 0 Then

                  If oOrdersCopy(nIndex).bLong Then
                     sClosestStop = "Offset Below Open"
                     fClosestStopLevel = oDP.ATR(oOrdersCopy(nIndex).nSigEntryRec) * 2
                  Else
                     sClosestStop = "Offset Above Open"
                     fClosestStopLevel = oDP.ATR(oOrdersCopy(nIndex).nSigEntryRec) * 2
                  End If

                  sChartTemplate = StrategyTemplate(oSignals, oOrdersCopy(nIndex))

                  nAdvisor = oOrdersCopy(nIndex).nADV
                  Exit For

               ElseIf oOrdersCopy(nIndex).nExitRec = nCurrentRec Then
                  'realtime didn't find initial entry
                  dEntryDate = oDP.Date(oOrdersCopy(nIndex).nEntryRec)
                  nAdvisor = oOrdersCopy(nIndex).nADV

                  sChartTemplate = StrategyTemplate(oSignals, oOrdersCopy(nIndex))

                  ' When every bit of the 496 mask is set in nExitExecution, the closest active
                  ' stop is looked up; otherwise the last trade-plan condition and fExitValue
                  ' describe the exit.
                  If (oOrdersCopy(nIndex).nExitExecution And 496) = 496 Then

                     'get the closest stop
                     If Not oOrdersCopy(nIndex).asStops Is Nothing AndAlso oOrdersCopy(nIndex).asStops.Length > 0 Then
                        For nStopIndex = 0 To oOrdersCopy(nIndex).asStops.Length - 1
                           ' Only active stops with a positive level are considered. The first one
                           ' seeds the minimum that the others are compared against.
                           If oOrdersCopy(nIndex).abStopActive(nStopIndex) And oOrdersCopy(nIndex).afStopLevels(nStopIndex) > 0 Then
                              If Not bMinSet Then
                                 fMinEntry = oOrdersCopy(nIndex).afStopLevels(nStopIndex)
                                 sClosestStop = oOrdersCopy(nIndex).asStops(nStopIndex)
                                 fClosestStopLevel = oOrdersCopy(nIndex).afStopLevels(nStopIndex)
                                 bMinSet = True
                              Else
                                 'already have a stop set, see if this is closer
                                 If (oOrdersCopy(nIndex).bLong And oOrdersCopy(nIndex).afStopLevels(nStopIndex) > fMinEntry) Or _
                                    (Not oOrdersCopy(nIndex).bLong And oOrdersCopy(nIndex).afStopLevels(nStopIndex) < fMinEntry) Then
                                    fMinEntry = oOrdersCopy(nIndex).afStopLevels(nStopIndex)
                                    sClosestStop = oOrdersCopy(nIndex).asStops(nStopIndex)
                                    fClosestStopLevel = oOrdersCopy(nIndex).afStopLevels(nStopIndex)
                                 End If
                              End If
                           End If
                        Next nStopIndex
                     End If

                  Else
                     If Not oOrdersCopy(nIndex).aoOrderTradePlan Is Nothing AndAlso oOrdersCopy(nIndex).aoOrderTradePlan.Length > 0 Then
                        sClosestStop = oOrdersCopy(nIndex).aoOrderTradePlan(oOrdersCopy(nIndex).aoOrderTradePlan.Length - 1).sCondition
                     Else
                        ' With no trade plan the stop name is "Unknown", but the level still comes
                        ' from fExitValue.
                        sClosestStop = "Unknown"
                     End If
                     fClosestStopLevel = oOrdersCopy(nIndex).fExitValue
                  End If
                  Exit For
               ElseIf bRealTime Then
                  ' Live only: an order open across the current bar whose successor signals after
                  ' that bar supplies the chart template. The Length check keeps nIndex + 1 inside
                  ' the array.
                  If oOrdersCopy(nIndex).nExitRec > nCurrentRec AndAlso oOrdersCopy(nIndex).nSigEntryRec <= nCurrentRec Then
                     If oOrdersCopy.Length > nIndex + 1 AndAlso oOrdersCopy(nIndex + 1).nSigEntryRec > nCurrentRec Then
                        'bad case, realtime template breaks chain
                        sChartTemplate = StrategyTemplate(oSignals, oOrdersCopy(nIndex))
                        Exit For
                     End If
                  End If
               End If

            End If
         Next nIndex

         Return True

      Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
         Err.Clear()
      End Try

   End Function

   ''' <summary>
   ''' Handles a click on a vote line. Without signals the click is ignored.
   ''' </summary>
   Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal oSymbol As ZenveLor.INSSymbol, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)

      Dim sNativeStackTrace As String = String.Empty

      Try

         If oSignals Is Nothing Then
            Exit Sub
         End If

         ' With no block ID, a plain left click (button 1, no shift) runs the advisor at record
         ' lRec. Shift+left or button 2 opens the vote probe of one strategy, and with no strategy
         ' ID only a message box is shown.
         If sBlockID = "" Then
            If nButton = 1 And nShift = 0 Then
               DoAdvisor(oDP, oSignals, oSymbol, nPeriodicity, nCompression, lRec, True)
            ElseIf (nButton = 1 And nShift = 1) Or (nButton = 2) Then
               If sStrategyID = "" Then
                  MsgBox("The vote probe for multiple strategies is not yet implemented. Please click on the individual strategies vote line.", vbInformation)
               Else
                  Dim oStrategy As CStrategyBlockBase
                  oStrategy = GetStrategyByUniqueId(sStrategyID)

                  ' The signals are narrowed to that strategy's subset before it is looked up, so
                  ' the strategy only sees its own signals.
                  oSignals = oSignals.GetSignals(sStrategyID)

                  If oStrategy Is Nothing Then
                     Exit Sub
                  End If

                  oStrategy.ClickVote(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, tSettings, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)
               End If
            End If
         Else
            ' With a block ID, the click goes to the strategy and carries only that block's
            ' signals.
            Dim oStrategy As CStrategyBlockBase = GetStrategyByUniqueId(sStrategyID)
            oSignals = oSignals.GetSignals(sBlockID)
            ' An unknown strategy ID ends the call quietly after the signals were already
            ' narrowed.
            If oStrategy Is Nothing Then
               Exit Sub
            End If

            oStrategy.ClickVote(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, tSettings, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)
         End If

      Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
         Err.Clear()
      End Try

   End Sub

   Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal sName As String, ByVal nType As ZenveLor.enuTrackType)

      Dim sNativeStackTrace As String = String.Empty

      Try
      Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
         Err.Clear()
      End Try

   End Sub
End Class

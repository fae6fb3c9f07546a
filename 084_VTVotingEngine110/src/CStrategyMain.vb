' Acts as the top-level strategy block that owns a tree of other strategy blocks (CVotingTree) and
' forwards nearly every operation to them. Loading reads the tree layout from the "_VotingTree"
' table and then each block's settings, while editing runs frmStrategyMain on a clone and
' afterwards saves or reloads the blocks. Analysis walks the tree depth-first: each node's
' children are analyzed first, their signals are converted between the symbol and timeframe
' contexts held in TypeAnalyzeParams, and then the node's own block runs. A dynamic backtest
' repeats that walk for a series of backtest end dates and merges the results. The results
' managers, the timeframe lists built by SetTimeFrames and the root tree are shared by all these
' paths, so LoadSettings and SetTimeFrames must have run before analysis or editing.
Imports System.IO
Imports OleDb
Imports System.Windows.Forms
Imports ZenveLor
Imports VTConsensusMatrixSolver110
Imports VTDataStoreAPI110
Imports VTGeneticAlgorithmSolver110
Imports VTIndicators110
Imports VTNeuralNetworkSolver110
Imports VTReportingEngine110
Imports VTStops110
Imports QuareRo
Imports VelnoMex
Imports VTVotingEngineResource110
Imports VTEditor110
Imports VTGraphs110
Imports System.Runtime.InteropServices
Imports VTVBA110

Public Class CStrategyMain
    Inherits CStrategyBlockBase
    Implements System.IDisposable

#Region " Misc "

    ''' <summary>
    ''' Removes one symbol's results from the DSS manager first, then from the main manager, then
    ''' from every block in the tree. When the main manager is Nothing the method returns before
    ''' reaching the blocks, so their results stay. The Try/Catch used throughout this class catches
    ''' and logs an exception only when modOTError.FilterNativeException accepts it; any other
    ''' exception propagates to the caller.
    ''' </summary>
    Public Overrides Sub DeleteSymbolResults(ByVal sSymbol As String, sCountry As String, sExchange As String, ByVal nSymbolType As enuSymbolType)

        Dim sNativeInfo As String = String.Empty

        Try

            If moResultsMgrDSS IsNot Nothing Then moResultsMgrDSS.DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType)

            If moResultsMgr Is Nothing Then Exit Sub
            moResultsMgr.DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType)

            ' GetStrategies yields the tree's blocks as a SortedList; each value is cast to
            ' CStrategyBlockBase and receives the same call with the same arguments.
            With moTree.GetStrategies()
                For i As Integer = 0 To .Count - 1
                    DirectCast(.GetByIndex(i), CStrategyBlockBase).DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType)

                Next i
            End With

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Logs the managed stack trace followed by the native details the filter gathered,
            ' then the method returns normally, so a Function here yields its type's default
            ' value.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same order as DeleteSymbolResults: DSS manager, main manager, then each block. Both managers
    ''' get an empty string as second argument, and a missing main manager stops the walk before the
    ''' blocks.
    ''' </summary>
    Public Overrides Sub DeleteResultsNotInFL(ByVal sProfilePath As String)

        Dim sNativeInfo As String = String.Empty

        Try
            If moResultsMgrDSS IsNot Nothing Then moResultsMgrDSS.DeleteResultsNotInFL(sProfilePath, "")
            If moResultsMgr Is Nothing Then Exit Sub
            moResultsMgr.DeleteResultsNotInFL(sProfilePath, "")

            With moTree.GetStrategies()
                For i As Integer = 0 To .Count - 1
                    DirectCast(.GetByIndex(i), CStrategyBlockBase).DeleteResultsNotInFL(sProfilePath)

                Next i
            End With

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards sKeepFilter and bStaticList unchanged to both managers and all blocks; the managers
    ''' receive an empty string in their third position, which the blocks' overload does not take.
    ''' </summary>
    Public Overrides Sub DeleteResultsByFilter(ByVal sProfilePath As String, _
                                               ByVal sOmniDataDBPath As String, _
                                               ByVal sKeepFilter As String, _
                                               ByVal bStaticList As Boolean)

        Dim sNativeInfo As String = String.Empty

        Try
            If moResultsMgrDSS IsNot Nothing Then moResultsMgrDSS.DeleteResultsByFilter(sProfilePath, sOmniDataDBPath, "", sKeepFilter, bStaticList)
            If moResultsMgr Is Nothing Then Exit Sub
            moResultsMgr.DeleteResultsByFilter(sProfilePath, sOmniDataDBPath, "", sKeepFilter, bStaticList)

            With moTree.GetStrategies()
                For i As Integer = 0 To .Count - 1
                    DirectCast(.GetByIndex(i), CStrategyBlockBase).DeleteResultsByFilter(sProfilePath, sOmniDataDBPath, sKeepFilter, bStaticList)

                Next i
            End With

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Disposes both managers but keeps the references, so AcquireResultsDatabase can later call
    ''' Initialize on the same objects. Blocks are released only when the main manager exists.
    ''' </summary>
    Public Overrides Sub ReleaseResultsDatabase()

        Dim sNativeInfo As String = String.Empty

        Try
            If moResultsMgrDSS IsNot Nothing Then moResultsMgrDSS.Dispose()
            If moResultsMgr Is Nothing Then Exit Sub
            moResultsMgr.Dispose()

            With moTree.GetStrategies()
                For i As Integer = 0 To .Count - 1
                    DirectCast(.GetByIndex(i), CStrategyBlockBase).ReleaseResultsDatabase()

                Next i
            End With

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reinitializes the managers on sResultsDB under this strategy's msUniqueID: the DSS manager
    ''' only when both it and the global goDBResultsDSS exist, the main one against goDBResults.
    ''' Every block then acquires the same database.
    ''' </summary>
    Public Overrides Sub AcquireResultsDatabase(ByVal sResultsDB As String)

        Dim sNativeInfo As String = String.Empty

        Try
            If moResultsMgrDSS IsNot Nothing AndAlso goDBResultsDSS IsNot Nothing Then moResultsMgrDSS.Initialize(sResultsDB, msUniqueID, goDBResultsDSS)
            If moResultsMgr Is Nothing Then Exit Sub
            moResultsMgr.Initialize(sResultsDB, msUniqueID, goDBResults)

            With moTree.GetStrategies()
                For i As Integer = 0 To .Count - 1
                    DirectCast(.GetByIndex(i), CStrategyBlockBase).AcquireResultsDatabase(sResultsDB)

                Next i
            End With

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the methods above, a missing manager does not stop this walk; every block's cache is
    ''' reset in any case.
    ''' </summary>
    Public Overrides Sub ResetCache()

        Dim sNativeInfo As String = String.Empty

        Try
            If moResultsMgr IsNot Nothing Then moResultsMgr.ResetCache()
            If moResultsMgrDSS IsNot Nothing Then moResultsMgrDSS.ResetCache()
            With moTree.GetStrategies()
                For i As Integer = 0 To .Count - 1
                    DirectCast(.GetByIndex(i), CStrategyBlockBase).ResetCache()

                Next i
            End With

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Every timeframe the profile offers, each CPeriod used as both key and value and sorted by
    ''' the CPeriod comparer given in SetTimeFrames. The sort order is what lets
    ''' ContainsHigherTimeFrameOnLeftSide step from one timeframe to another by index.
    ''' </summary>
    Dim mcolAllTimeframes As SortedList

    ''' <summary>
    ''' Subset of mcolAllTimeframes chosen through EnableTimeframe. SetTimeFrames replaces it with
    ''' an empty list, so enabled timeframes must be set again after every call to it.
    ''' </summary>
    Dim mcolEnabledTimeframes As SortedList

    ''' <summary>
    ''' Passed to frmStrategyMain and read back from it in EditSettingsEx; no analysis code in this
    ''' class reads it.
    ''' </summary>
    Private mbAllTimeFrames As Boolean

    ''' <summary>
    ''' Adds the CPeriod from mcolAllTimeframes that matches both periodicity and compression, so
    ''' the enabled list holds the very same objects. A pair absent from mcolAllTimeframes is
    ''' ignored without notice, and a pair already enabled is not added twice. Example: with only
    ''' (P,1) and (P,2) known, asking for (P,5) changes nothing.
    ''' </summary>
    Friend Sub EnableTimeframe(ByVal nPeriodicity As enuPeriodicity, _
                       ByVal nCompression As Short)

        Dim oPeriod As CPeriod

        For Each oPeriod In mcolAllTimeframes.Values
            If oPeriod.Periodicity = nPeriodicity And oPeriod.Compression = nCompression Then
                If Not mcolEnabledTimeframes.Contains(oPeriod) Then mcolEnabledTimeframes.Add(oPeriod, oPeriod)
                Return
            End If
        Next

    End Sub

    Friend Function NumEnabledTimeframes() As Integer

        Return mcolEnabledTimeframes.Count

    End Function

    Friend Sub ClearEnabledTimeframes()

        mcolEnabledTimeframes.Clear()

    End Sub

    ''' <summary>
    ''' The index follows the sort order of mcolEnabledTimeframes, not the order of EnableTimeframe
    ''' calls; valid indexes run from 0 to NumEnabledTimeframes - 1.
    ''' </summary>
    Friend Function GetEnabledTimeframe(ByVal nIndex As Integer) As CPeriod

        Return DirectCast(mcolEnabledTimeframes.GetByIndex(nIndex), CPeriod)

    End Function

    ''' <summary>
    ''' Linear search by value rather than by key, so it matches on periodicity and compression even
    ''' when a different CPeriod instance describes the same timeframe.
    ''' </summary>
    Friend Function TimeframeEnabled(ByVal nPeriodicity As enuPeriodicity, _
                                     ByVal nCompression As Short) As Boolean

        Dim oPeriod As CPeriod

        For Each oPeriod In mcolEnabledTimeframes.Values
            If oPeriod.Periodicity = nPeriodicity And oPeriod.Compression = nCompression Then
                Return True
            End If
        Next

        Return False

    End Function

    Friend Property AllTimeframes() As Boolean

        Get
            Return mbAllTimeFrames
        End Get
        Set(ByVal bValue As Boolean)
            mbAllTimeFrames = bValue
        End Set

    End Property

    ''' <summary>
    ''' The backing flag is written to the strategy INI by SaveStrategyInfo and changed through the
    ''' editor; a change made in EditSettingsEx forces a full recalculation.
    ''' </summary>
    Friend Property DynamicOptimization() As Boolean

        Get
            Return mbDynamicOptimization
        End Get
        Set(ByVal bValue As Boolean)
            mbDynamicOptimization = bValue
        End Set

    End Property

    ''' <summary>
    ''' Section and keys of the strategy INI written by SaveStrategyInfo and read by the shared
    ''' GetStrategyInfo, which lets callers inspect a strategy's flags without loading its tree.
    ''' </summary>
    Private Shared INI_SECTION_STRATEGY_INFO As String = "Global Strategy Info"
    Private Shared INI_ITEM_MECHANICAL_EXITS As String = "Mechanical Exits"
    Private Shared INI_ITEM_NON_OPTIMIZED As String = "Non Optimized"
    Private Shared INI_ITEM_DYN_OPTIMIZED As String = "Dyn Optimized"
    Private Shared INI_ITEM_USES_OPTIONS As String = "Uses Options"

    Dim mbDynamicOptimization As Boolean

    ''' <summary>
    ''' Setup and chart template names live on the root tree and are saved with it when
    ''' EditSettingsEx calls CVotingTree.Save.
    ''' </summary>
    Public Overrides ReadOnly Property Setup() As String

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return moTree.msSetup
            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ChartTemplate() As String

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return moTree.msTemplate
            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

#Region " Exchange "

    ''' <summary>
    ''' First compiles the strategy's script project through the shared CIDE instance, passing the
    ''' newest settings date of the whole tree. On failure the error text is shown in a message box
    ''' and False is returned without touching the blocks. On success each CBlockNSPBase in the tree
    ''' compiles its own part. A caught and logged exception makes the function return False.
    ''' </summary>
    Public Function CompileStrategy(ByVal sStrategy As String, ByVal bForce As Boolean) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            Dim sError As String

            If Not CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileStrategies, sStrategy, False, False, False, bForce, SettingsDate, sError) Then
                MsgBox(TL("Compile error: ") & vbNewLine & sError, MsgBoxStyle.Exclamation, TL("Compile errors in strategy: '%1'", sStrategy))
                Return False
            End If

            CompileStrategyTree(moTree)

            Return True

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' Compile strategy
    Private Sub CompileStrategyTree(ByVal oTree As CVotingTree)

        ' A node without a block ends the walk for its whole subtree, so blocks below an empty
        ' node are not compiled.
        If oTree.moBlock Is Nothing Then Exit Sub

        If TypeOf oTree.moBlock Is CBlockNSPBase Then
            With CType(oTree.moBlock, CBlockNSPBase)
                .CompileStrategy()
            End With
        End If

        For i As Integer = 0 To oTree.maoTree.Length - 1
            CompileStrategyTree(oTree.maoTree(i))

        Next i

    End Sub

    ''' <summary>
    ''' Only the presence of the section is tested; the individual keys are not checked.
    ''' </summary>
    Friend Shared Function HasStrategyInfo(ByVal oIni As CIni) As Boolean

        Return oIni.IsExistSection(INI_SECTION_STRATEGY_INFO)

    End Function

    ''' <summary>
    ''' Fills the four flags from the INI and returns True, or returns False and leaves them
    ''' unchanged when the section is absent. A missing key reads as False through the default
    ''' passed to LoadData.
    ''' </summary>
    Friend Shared Function GetStrategyInfo(ByVal oIni As CIni, _
                                           ByRef bMechanicalExits As Boolean, _
                                           ByRef bNonOptimized As Boolean, _
                                           ByRef bDynOptimized As Boolean, _
                                           ByRef bUsesOptions As Boolean) As Boolean

        If Not HasStrategyInfo(oIni) Then Return False

        bMechanicalExits = oIni.LoadData(INI_SECTION_STRATEGY_INFO, INI_ITEM_MECHANICAL_EXITS, False)
        bNonOptimized = oIni.LoadData(INI_SECTION_STRATEGY_INFO, INI_ITEM_NON_OPTIMIZED, False)
        bDynOptimized = oIni.LoadData(INI_SECTION_STRATEGY_INFO, INI_ITEM_DYN_OPTIMIZED, False)
        bUsesOptions = oIni.LoadData(INI_SECTION_STRATEGY_INFO, INI_ITEM_USES_OPTIONS, False)

        Return True

    End Function

    Friend Function GetStopsBlock() As CBlockStops

        Return GetStopsBlock(moTree)

    End Function

    ''' <summary>
    ''' Looks only at the root's direct children, from last to first, and then at the root block
    ''' itself; a stops block nested deeper is never found.
    ''' </summary>
    Private Function GetStopsBlock(ByVal oTree As CVotingTree) As CBlockStops

        ' Counting down makes the rightmost matching child the result when several children are
        ' stops blocks.
        For i As Integer = oTree.maoTree.Length - 1 To 0 Step -1
            If TypeOf oTree.maoTree(i).moBlock Is CBlockStops Then
                Return CType(oTree.maoTree(i).moBlock, CBlockStops)
            End If
        Next

        If TypeOf oTree.moBlock Is CBlockStops Then
            Return CType(oTree.moBlock, CBlockStops)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Same shallow search as the stops lookup but for trade plans; returns Nothing when nothing
    ''' matches or when a caught exception was logged.
    ''' </summary>
    Public Function GetTradePlansBlock() As CBlockTradePlans

        Dim sNativeInfo As String = String.Empty

        Try
            Return GetTradePlansBlock(moTree)

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Checks direct children from right to left, then the root block; grandchildren are never
    ''' examined.
    ''' </summary>
    Private Function GetTradePlansBlock(ByVal oTree As CVotingTree) As CBlockTradePlans

        For i As Integer = oTree.maoTree.Length - 1 To 0 Step -1
            If TypeOf oTree.maoTree(i).moBlock Is CBlockTradePlans Then
                Return CType(oTree.maoTree(i).moBlock, CBlockTradePlans)
            End If
        Next

        If TypeOf oTree.moBlock Is CBlockTradePlans Then
            Return CType(oTree.moBlock, CBlockTradePlans)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Same shallow search for the genetic-algorithm signals block; Nothing when absent or after a
    ''' logged exception.
    ''' </summary>
    Public Function GetGASignalsBlock() As CBlockGASignals

        Dim sNativeInfo As String = String.Empty

        Try
            Return GetGASignalsBlock(moTree)

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Direct children right to left first, then the root block, exactly as in the trade plans
    ''' lookup.
    ''' </summary>
    Private Function GetGASignalsBlock(ByVal oTree As CVotingTree) As CBlockGASignals

        For i As Integer = oTree.maoTree.Length - 1 To 0 Step -1
            If TypeOf oTree.maoTree(i).moBlock Is CBlockGASignals Then
                Return CType(oTree.maoTree(i).moBlock, CBlockGASignals)
            End If
        Next

        If TypeOf oTree.moBlock Is CBlockGASignals Then
            Return CType(oTree.moBlock, CBlockGASignals)
        End If

        Return Nothing

    End Function

    Friend Function GetFulcrumBlock() As CBlockFulcrum

        Return GetFulcrumBlock(moTree)

    End Function

    ''' <summary>
    ''' Same shallow right-to-left search as the stops lookup, for the fulcrum block.
    ''' </summary>
    Private Function GetFulcrumBlock(ByVal oTree As CVotingTree) As CBlockFulcrum

        For i As Integer = oTree.maoTree.Length - 1 To 0 Step -1
            If TypeOf oTree.maoTree(i).moBlock Is CBlockFulcrum Then
                Return CType(oTree.maoTree(i).moBlock, CBlockFulcrum)
            End If
        Next

        If TypeOf oTree.moBlock Is CBlockFulcrum Then
            Return CType(oTree.moBlock, CBlockFulcrum)
        End If

        Return Nothing

    End Function

    Friend Function GetClassicOTVotingBlock() As CBlockClassicOTVoting

        Return GetClassicOTVotingBlock(moTree)

    End Function

    ''' <summary>
    ''' Unlike the shallow lookups above, this one searches the whole tree: the node's own block
    ''' first, then each child subtree from last to first, returning the first match. Example: a
    ''' root with children A and B, both of which contain a voting block somewhere below, yields the
    ''' block found under B.
    ''' </summary>
    Private Function GetClassicOTVotingBlock(ByVal oTree As CVotingTree) As CBlockClassicOTVoting

        If oTree.moBlock IsNot Nothing Then
            If TypeOf oTree.moBlock Is CBlockClassicOTVoting Then Return CType(oTree.moBlock, CBlockClassicOTVoting)
        End If

        If oTree.maoTree IsNot Nothing Then
            Dim oBlock As CBlockClassicOTVoting
            For i As Integer = oTree.maoTree.Length - 1 To 0 Step -1
                oBlock = GetClassicOTVotingBlock(oTree.maoTree(i))
                If oBlock IsNot Nothing Then Return oBlock
            Next
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the runtime type's full name including its namespace; VBAScriptNotifyName reuses it.
    ''' </summary>
    Public Overrides Function Name() As String

        Dim sNativeInfo As String = String.Empty

        Try
            Return Me.GetType.ToString
        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function Description() As String

        Dim sNativeInfo As String = String.Empty

        Try
            Return "Strategy connecting other strategy blocks."
        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function LongDescription() As String

        Dim sNativeInfo As String = String.Empty

        Try
            Return "Strategy connecting other strategy blocks, thereby generating more complex strategies."
        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reports the first non-empty block symbol among the trees returned by GetTreeCollection, in
    ''' that SortedList's order, or an empty string when no block names one or no tree is loaded.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                If moTree Is Nothing Then Return ""

                With moTree.GetTreeCollection
                    For i As Integer = 0 To .Count - 1
                        With DirectCast(.GetByIndex(i), CVotingTree)
                            If .moBlock IsNot Nothing Then
                                If Len(.moBlock.Symbol) > 0 Then Return .moBlock.Symbol

                            End If

                        End With

                    Next

                    Return ""
                End With

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Fixed at 0: this block names no timeframe of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Timeframe() As Integer

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return 0

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' These fixed answers describe the strategy itself: it takes a single connection and has no
    ''' votes, tracks or filters of its own; its signals are assembled from the blocks in the tree.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return False

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return False

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return False

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return False

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Aggregates the blocks' training modes: the first block needing full training makes the
    ''' answer full at once; otherwise resume-training if any block needs it; otherwise none.
    ''' Example: modes none, resume, none give resume; none, full give full.
    ''' </summary>
    Public Overrides ReadOnly Property Trainable() As enuAITrain

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Dim aoTrees As SortedList
                Dim nMinType As enuAITrain = enuAITrain.enuAITrainNone

                aoTrees = moTree.GetTreeCollection

                With aoTrees
                    For iTrees As Integer = 0 To .Count - 1
                        With DirectCast(.GetByIndex(iTrees), CVotingTree)
                            If .moBlock.Trainable = enuAITrain.enuAITrainFull Then
                                Return enuAITrain.enuAITrainFull

                            ElseIf .moBlock.Trainable = enuAITrain.enuAITrainResumeTraining Then
                                nMinType = enuAITrain.enuAITrainResumeTraining

                            End If
                        End With

                    Next iTrees
                End With

                Return nMinType

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Latest settings date over the root tree's own date and every block's date, found by
    ''' GetMaxSettingsDate; CompileStrategy passes this value to the compiler.
    ''' </summary>
    Public Overrides ReadOnly Property SettingsDate() As Date

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return GetMaxSettingsDate(moTree, moTree.mdSettingsDate)

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Convenience overload that passes Nothing for both the DAO database and the OLE DB
    ''' connection.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)

        Dim sNativeInfo As String = String.Empty

        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the whole in-memory state. Old managers are disposed, a new main results manager is
    ''' created on sResultsPath when goDBResults is available, a fresh global indicator library is
    ''' created, the tree layout is read from the strategy file and each block then loads its own
    ''' settings from the same file. The rank is recomputed and the dirty flag cleared so the loaded
    ''' state counts as saved.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, _
                                      ByVal sProfilePath As String, _
                                      ByVal sResultsPath As String, _
                                      ByVal sStrategyPassWord As String, _
                                      ByVal oDB As dao.Database, _
                                      ByVal oADOConn As OleDbConnection)

        Dim sNativeInfo As String = String.Empty

        Try
            If moResultsMgr IsNot Nothing Then moResultsMgr.Dispose()
            If moResultsMgrDSS IsNot Nothing Then moResultsMgrDSS.Dispose()
            msProfilePath = sProfilePath

            ' Progress text shown while the results manager is created; it is cleared again right
            ' after.
            goProcess.ProcessMajor = TL("Initializing results DB for %1", msUniqueID)

            If goDBResults() IsNot Nothing Then moResultsMgr = New CResultsMgr(sResultsPath, _
                                                                               msUniqueID, _
                                                                               goDBResults)

            goProcess.ProcessMajor = ""

            ' Load Indicators
            goIndiLib = New VTIndi110.CIndicatorLib

            ' Load Strategy
            moTree = New CVotingTree
            ' The tree must be loaded before LoadSettingsTree, since that walk visits the blocks
            ' this call creates.
            moTree.Load(sStrategyPath, "_VotingTree", sStrategyPassWord, oDB)

            LoadSettingsTree(moTree, sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)

            ' Analyze reads mnRank: a rank above 1 requires advanced-strategy authorization before
            ' any block runs.
            mnRank = moTree.DetermineRank

            mbDirty = False

            ' The cache resets are guarded by the same global database checks as the manager
            ' creation above.
            If goDBResults() IsNot Nothing Then moResultsMgr.ResetCache()
            If goDBResultsDSS() IsNot Nothing Then moResultsMgrDSS.ResetCache()

            goProcess.ProcessMajor = ""

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the tree layout to "_VotingTree", then every block's settings, then the INI flags,
    ''' all into sPath; bReSave is passed through to each block. Afterwards the rank is recomputed
    ''' and the strategy marked clean.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)

        Dim sNativeInfo As String = String.Empty

        Try

            Dim bSaveSignals As Boolean = True
            Dim bSaveCommissions As Boolean = True

            moTree.Save(sPath, "_VotingTree")

            SaveSettingsTree(moTree, sPath, bReSave)
            SaveStrategyInfo(sPath)

            mnRank = moTree.DetermineRank

            mbDirty = False

            goProcess.ProcessMajor = ""

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes the INI flags from the current tree instead of using cached values. Mechanical
    ''' exits and non-optimized start True and are AND-ed over the blocks, uses-options is OR-ed
    ''' over them, and the dynamic-optimization flag comes from the member field.
    ''' </summary>
    Private Sub SaveStrategyInfo(ByVal sStrategyPath As String)

        Dim oIni As New VelnoMex.CIni(sStrategyPath, "INI")
        Dim bMechanicalExits As Boolean = True
        Dim bNonOptimized As Boolean = True
        Dim bUsesOptions As Boolean = True

        GetStrategyInfoFromTree(moTree, bMechanicalExits, bNonOptimized, bUsesOptions)
        oIni.SaveData(INI_SECTION_STRATEGY_INFO, INI_ITEM_MECHANICAL_EXITS, bMechanicalExits)
        oIni.SaveData(INI_SECTION_STRATEGY_INFO, INI_ITEM_NON_OPTIMIZED, bNonOptimized)
        oIni.SaveData(INI_SECTION_STRATEGY_INFO, INI_ITEM_DYN_OPTIMIZED, mbDynamicOptimization)
        oIni.SaveData(INI_SECTION_STRATEGY_INFO, INI_ITEM_USES_OPTIONS, bUsesOptions)

        oIni.Dispose()

    End Sub

    ''' <summary>
    ''' Plain edit without a Strategy Wizard parameter delegate; all work happens in EditSettingsEx.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, _
                                   ByVal sStrategyPath As String, _
                                   ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, delAddBlock)

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Runs the strategy editor on a clone and returns True when the change needs a full
    ''' recalculation. On OK, dirty blocks are saved, the tree layout is saved if it or the setup or
    ''' template changed, settings of removed blocks are deleted, and on a full recalculation the
    ''' INI flags are rewritten and the profile's orders for this strategy are deleted. On Cancel,
    ''' dirty blocks reload from disk to drop their edits. A caught and logged exception returns
    ''' False.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, _
                                   ByVal sStrategyPath As String, _
                                   ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, _
                                   ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean

        ' Stays True throughout, so any dirty block or saved tree change marks a full
        ' recalculation.
        Dim bAdded As Boolean = True

        Dim sNativeInfo As String = String.Empty

        Try

            Dim oForm As New frmStrategyMain

            ' The warning does not stop the editor; Analyze is where an unauthorized rank actually
            ' suppresses signals.
            If moTree.DetermineRank > 1 And Not goSecurity.AuthorizedRunAdvancedStrategies Then MsgBox(TL("This strategy uses features, which are part of the Strategy Builder. It seems you're not authorized for the Strategy Builder, and this strategy is therefore disabled!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Not Authorized") 'v8.5

            ' The form works on a clone, so moTree keeps its layout until the dialog is accepted.
            Dim oOldTree As CVotingTree = moTree.Clone

            Dim sMsg As String

            ' The caption depends on which delegate is set; when both are set, the Wizard wording
            ' is used.
            If delAddParam Is Nothing AndAlso delAddBlock Is Nothing Then
                sMsg = TL("Editing: %1", msUniqueID)
            ElseIf delAddParam IsNot Nothing Then
                sMsg = TL("Adding Strategy Wizard Parameters: %1", msUniqueID)
            Else
                sMsg = TL("Adding Strategy Maker Blocks: %1", msUniqueID)
            End If

            ' moResultsMgr must exist at this point, since its ResultsPath is read directly.
            oForm.InitEditMode(sStrategyPath, _
                               msProfilePath, _
                               moResultsMgr.ResultsPath, _
                               oOldTree, _
                               sProfileName, _
                               msUniqueID, _
                               mcolAllTimeframes, _
                               mcolEnabledTimeframes, _
                               mbAllTimeFrames, _
                               moTree.msSetup, _
                               moTree.msTemplate, _
                               mbDynamicOptimization, _
                               sMsg, _
                               delAddParam, _
                               delAddBlock)

            Dim bFullRecalc As Boolean = False

            Dim sOrigStrategyPath As String = sStrategyPath

            ' Everything up to the Else handles an accepted dialog.
            If oForm.ShowDialog = DialogResult.OK Then
                goMouse.Busy()

                ' Snapshot of the current tree taken after the dialog, compared below against the
                ' edited tree to detect layout changes.
                Dim oNewTree As CVotingTree = moTree.Clone
                Dim oNewStartegyTree As CVotingTree
                Dim oStrat As CStrategyBlockBase
                Dim scolStrats As SortedList

                Dim bRenameFiles As Boolean
                Dim sNewName As String

                mbAllTimeFrames = oForm.AllTimeframes 'v8

                'mbDynamicOptimization
                If mbDynamicOptimization <> oForm.DynamicOptimization Then
                    mbDynamicOptimization = oForm.DynamicOptimization
                    bFullRecalc = True
                End If

                ' GetValues hands back the edited tree and a file path that may have been changed
                ' in the dialog.
                oForm.GetValues(oNewStartegyTree, sNewName)
                ' Case-insensitive comparison: a path differing only in letter case is not a
                ' rename. A real rename copies the strategy file first, and all later saves go to
                ' the copy.
                If StrComp(sNewName, sStrategyPath, CompareMethod.Text) <> 0 Then
                    FileCopy(sStrategyPath, sNewName)
                    sStrategyPath = sNewName
                    bRenameFiles = True

                End If


                Dim nNumPCs As Short
                Dim anPeriodicity() As enuPeriodicity
                Dim anCompression() As Short

                ' Get time frames for this strategy
                GetTimeFrames(nNumPCs, anPeriodicity, anCompression)

                ' Only blocks flagged dirty are saved; each first receives the strategy's
                ' timeframes so the saved settings match the current profile.
                scolStrats = oNewStartegyTree.GetStrategies()
                For Each oStrat In scolStrats.Values
                    If oStrat.Dirty Then
                        oStrat.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
                        oStrat.SaveSettings(sStrategyPath, False)
                        bFullRecalc = bFullRecalc Or bAdded 'full recalc only if added 
                        ' Filter blocks also compile their script under this strategy's ID after
                        ' saving.
                        If TypeOf oStrat Is CBlockFilter Then
                            DirectCast(oStrat, CBlockFilter).SaveAndCompile(msUniqueID)
                        End If


                    End If

                Next

                Dim bDoSave As Boolean = False

                ' Setup and chart template are compared case-insensitively; a difference alone is
                ' enough to save the tree again.
                If String.Compare(moTree.msSetup, oForm.Setup, True) <> 0 OrElse String.Compare(moTree.msTemplate, oForm.ChartTemplate, True) <> 0 Then
                    bDoSave = True
                End If

                'save
                Dim bTreeChanged As Boolean = oNewStartegyTree.CompareTo(oNewTree) <> 0
                ' On a layout change, blocks present in the old tree but missing from the edited
                ' one have their settings deleted, and the settings date is stamped; Analyze hands
                ' that date to NeedToOptimize.
                If bTreeChanged OrElse bDoSave Then
                    If bTreeChanged Then
                        CleanupSettings(oNewTree, oNewStartegyTree, sStrategyPath) ' Cleanup
                        oNewStartegyTree.mdSettingsDate = Now
                    End If
                    oNewStartegyTree.msSetup = oForm.Setup
                    oNewStartegyTree.msTemplate = oForm.ChartTemplate
                    oNewStartegyTree.Save(sStrategyPath, "_VotingTree")
                    bFullRecalc = bFullRecalc Or bAdded 'full recalc only if added
                End If

                ' Determine rank
                mnRank = oNewStartegyTree.DetermineRank
                ' Cached results may belong to the previous layout, so both caches are dropped.
                moResultsMgr.ResetCache()
                If moResultsMgrDSS IsNot Nothing Then moResultsMgrDSS.ResetCache()

                ' After a rename, the blocks of the tree still held in moTree reload from the
                ' original path and filter blocks recompile; the strategy project is then compiled
                ' under the original file's base name.
                If bRenameFiles Then
                    Dim sNewFileName As String = Path.GetFileNameWithoutExtension(sOrigStrategyPath)
                    scolStrats = moTree.GetStrategies()
                    For Each oStrat In scolStrats.Values
                        oStrat.LoadSettings(sOrigStrategyPath, msProfilePath, moResultsMgr.ResultsPath, "")
                        If TypeOf oStrat Is CBlockFilter Then
                            DirectCast(oStrat, CBlockFilter).SaveAndCompile(msUniqueID)
                        End If
                    Next

                    goIDE.Compile(enuVBACompileProject.enuCompileStrategies, sNewFileName, False, False, False, False, Now, "")

                Else 'load hores, save old tree
                    ' Without a rename the edited tree becomes the live tree.
                    moTree = oNewStartegyTree
                End If


                ' A full recalculation rewrites the INI flags and removes every stored order of
                ' this strategy in the profile.
                If bFullRecalc Then 'save info and delete orders
                    SaveStrategyInfo(sStrategyPath)
                    DeleteAllOrdersInternal(sProfileName)

                End If


            Else : goMouse.Busy()
                Dim oStrat As CStrategyBlockBase
                Dim scolStrats As SortedList
                ' Cancel path: dirty blocks reload their saved settings, discarding changes made
                ' in the dialog, and filter blocks recompile from the reloaded state.
                scolStrats = moTree.GetStrategies()
                For Each oStrat In scolStrats.Values
                    If oStrat.Dirty Then
                        oStrat.LoadSettings(sStrategyPath, msProfilePath, moResultsMgr.ResultsPath, "")
                        If TypeOf oStrat Is CBlockFilter Then
                            DirectCast(oStrat, CBlockFilter).SaveAndCompile(msUniqueID)
                        End If
                    End If

                Next

            End If

            ' The busy cursor and progress text are cleared on both paths before returning.
            oForm.Dispose()

            goProcess.ProcessMajor = ""
            goMouse.Done()

            Return bFullRecalc

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Opens an order store over the global results database and deletes every order of
    ''' sProfileName that belongs to msUniqueID; the Finally disposes the store even if the deletion
    ''' throws.
    ''' </summary>
    Private Sub DeleteAllOrdersInternal(sProfileName As String)

        Dim oRepOrders As New VTReportingEngine110.COrders(goDBResults)

        Try
            oRepOrders.DeleteAllOrders(sProfileName, msUniqueID)

        Finally
            oRepOrders.Dispose()

        End Try


    End Sub

    ''' <summary>
    ''' Drops this strategy's own table, named by msUniqueID, and the "_VotingTree" table from the
    ''' database file at sPath; a table that does not exist is skipped. Tables of removed blocks are
    ''' handled by CleanupSettings instead.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim oDB As CADOConnection
            ' Opens the file at sPath through the OLE DB provider named in the connection string,
            ' in a shared mode.
            oDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oDB.Open()

            Try
                ' Bracket-quotes the table name and doubles any closing bracket inside it, so a
                ' name "a]b" becomes [a]]b].
                If oDB.TableExists(msUniqueID) Then oDB.ExecuteNonQuery("DROP TABLE [" & msUniqueID.Replace("]", "]]") & "]")
                If oDB.TableExists("_VotingTree") Then oDB.ExecuteNonQuery("DROP TABLE [_VotingTree]")

            Finally
                ' Close and Dispose run even when a DROP statement fails.
                oDB.Close()
                oDB.Dispose()
            End Try

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds both timeframe lists from the profile's parallel arrays and pushes the same arrays
    ''' to every block. Only the first nNumPCs entries are read, so each array needs at least that
    ''' length. A repeated periodicity/compression pair makes SortedList.Add throw.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, _
                                       ByRef anPeriodicity() As enuPeriodicity, _
                                       ByRef anCompression() As Short)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim oPeriod As CPeriod
            Dim Counter As Integer

            ' Construct and store all available time frames in strategy
            mcolAllTimeframes = New SortedList(New CPeriod, nNumPCs)
            ' Enabled timeframes are reset to none; callers must enable them again afterwards.
            mcolEnabledTimeframes = New SortedList

            For Counter = 0 To nNumPCs - 1
                ' CProfile.GetPeriod supplies the CPeriod that serves as both key and value.
                oPeriod = CProfile.GetPeriod(anPeriodicity(Counter), anCompression(Counter))
                mcolAllTimeframes.Add(oPeriod, oPeriod)

            Next Counter

            SetTimeFramesTree(moTree, nNumPCs, anPeriodicity, anCompression)

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Inverse of SetTimeFrames, but the arrays come out in the sorted order of mcolAllTimeframes
    ''' rather than the order originally given. SetTimeFrames must have run first, since the list is
    ''' created there.
    ''' </summary>
    Friend Sub GetTimeFrames(ByRef nNumPCs As Short, _
                             ByRef anPeriodicity() As enuPeriodicity, _
                             ByRef anCompression() As Short)

        Dim oPeriod As CPeriod
        Dim Counter As Short

        ' Get all available time frames in strategy
        nNumPCs = mcolAllTimeframes.Count
        ' The upper bound is nNumPCs - 1; with no timeframes that is -1, which in VB gives an
        ' empty array.
        ReDim anPeriodicity(nNumPCs - 1)
        ReDim anCompression(nNumPCs - 1)

        For Counter = 0 To nNumPCs - 1
            oPeriod = DirectCast(mcolAllTimeframes.GetByIndex(Counter), CPeriod)
            anPeriodicity(Counter) = oPeriod.Periodicity
            anCompression(Counter) = oPeriod.Compression

        Next Counter

    End Sub


    ''' <summary>
    ''' Builds one nested SortedList per block, filled by that block and stored in colParam under
    ''' the block's UniqueID. colParam must not already hold those IDs, since SortedList.Add throws
    ''' on a duplicate key.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colParam As SortedList)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim colStrategyParam As SortedList

            With moTree.GetStrategies
                For i As Integer = 0 To .Count - 1
                    colStrategyParam = New SortedList
                    DirectCast(.GetByIndex(i), CStrategyBlockBase).GetParameterList(colStrategyParam)
                    colParam.Add(DirectCast(.GetByIndex(i), CStrategyBlockBase).UniqueID, colStrategyParam)

                Next i
            End With

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Inverse of GetParameterList: each block whose UniqueID is a key in colParam receives its
    ''' nested list; blocks without an entry keep their parameters.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colParam As SortedList)

        Dim sNativeInfo As String = String.Empty

        Try
            With moTree.GetStrategies()
                For i As Integer = 0 To .Count - 1
                    With DirectCast(.GetByIndex(i), CStrategyBlockBase)
                        Dim sUniqueID As String = .UniqueID

                        If colParam.Contains(sUniqueID) Then
                            .SetParameters(DirectCast(colParam.Item(sUniqueID), SortedList))

                        End If

                    End With

                Next i
            End With

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns at once when sBaseStrategy is empty. For each position iFun, the block whose
    ''' UniqueID equals asBaseUniqueID(iFun) handles that entry, receiving all arrays plus iFun as
    ''' its index; at most one block is called per position. asBaseUniqueID needs at least as many
    ''' entries as asStrategy. Afterwards the base strategy is recompiled with bForce True.
    ''' </summary>
    Public Overrides Sub SetBlocks(sBaseStrategy As String, ByVal asBaseUniqueID() As String, _
                                   ByVal asStrategy() As String, _
                                   ByVal asUniqueID() As String, _
                                   ByVal nIndex As Integer, _
                                   bSaveSettings As Boolean)

        Dim sNativeInfo As String = String.Empty

        Try
            If sBaseStrategy Is Nothing OrElse sBaseStrategy.Length = 0 Then Exit Sub
            With moTree.GetStrategies()
                For iFun As Integer = 0 To asStrategy.Length - 1
                    For i As Integer = 0 To .Count - 1
                        With DirectCast(.GetByIndex(i), CStrategyBlockBase)
                            ' String.Compare without options is case-sensitive, so IDs differing
                            ' only in case do not match.
                            If String.Compare(.UniqueID, asBaseUniqueID(iFun)) = 0 Then
                                .SetBlocks(sBaseStrategy, asBaseUniqueID, asStrategy, asUniqueID, iFun, bSaveSettings)
                                Exit For
                            End If
                        End With

                    Next i
                Next iFun

            End With

            CompileStrategy(sBaseStrategy, True)

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

#End Region

#Region " Plot "

    ''' <summary>
    ''' With an empty sUniqueID the whole tree is plotted, children before parents. Otherwise only
    ''' the block with that ID is plotted, after its stored result replaces the oResult passed in;
    ''' an unknown ID plots nothing.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, _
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
                              ByRef tSettings As TypeAnalyzeSettings)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim oTree As CVotingTree


            If sUniqueID.Length = 0 Then
                PlotTree(moTree, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
            Else

                oTree = GetVotingTree(moTree, sUniqueID)
                If oTree Is Nothing Then Exit Sub

                ' The stored result for that block and the data series' symbol replaces the
                ' caller's oResult.
                oResult = moResultsMgr.GetResult(sUniqueID, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
                oTree.moBlock.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
            End If

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same dispatch as Plot: an empty ID visits every block, children first; a given ID reaches
    ''' only that block, with its stored result.
    ''' </summary>
    Public Overrides Sub GetCurrentStops(ByVal sUniqueId As String, _
                                         ByVal oDP As CNSDPBase, _
                                         ByVal oSignals As CVotingSignalsBase, _
                                         ByVal oResult As CVotingResultBase, _
                                         ByRef tSettings As TypeAnalyzeSettings, _
                                         ByVal oStopInfo As CStopInfoBase)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim oTree As CVotingTree
            If sUniqueId.Length = 0 Then
                CurrentStopsTree(moTree, oDP, oSignals, oResult, tSettings, oStopInfo)
            Else
                oTree = GetVotingTree(moTree, sUniqueId)
                If oTree Is Nothing Then Exit Sub

                oResult = moResultsMgr.GetResult(sUniqueId, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
                oTree.moBlock.GetCurrentStops(sUniqueId, oDP, oSignals, oResult, tSettings, oStopInfo)
            End If
        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

#End Region

#Region " Interaction "

    ''' <summary>
    ''' Routes chart clicks by button and Shift state. A plain left click (button 1, shift 0) or a
    ''' Shift+left click on a block forwards to that block with its stored result. A Shift+left
    ''' click on the strategy name, where sBlockID is empty, opens the vote probe dialog on a clone
    ''' of the tree. Any other combination does nothing.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, _
                                   ByVal nShift As Short, _
                                   ByVal sStrategyID As String, _
                                   ByVal sBlockID As String, _
                                   ByVal oDP As CNSDPBase, _
                                   ByVal oResult As CVotingResultBase, _
                                   ByVal oSignals As CVotingSignalsBase, _
                                   ByRef tSettings As TypeAnalyzeSettings, _
                                   ByVal oSymbol As INSSymbol, _
                                   ByVal nPeriodicity As enuPeriodicity, _
                                   ByVal nCompression As Short, _
                                   ByVal lRec As Integer, _
                                   ByVal sStrategyPath As String)

        Dim sNativeInfo As String = String.Empty

        Try

            Dim oForm As New frmStrategyMain
            Dim oBlock As CStrategyBlockBase

            If (nButton = 1 And nShift = 0) Then
                ' Left button click over block
                If sBlockID <> "" Then
                    ' Indexing the SortedList with a key it lacks yields Nothing rather than
                    ' throwing, which the next line checks.
                    oBlock = moTree.GetStrategies()(sBlockID)
                    If oBlock Is Nothing Then Exit Sub
                    oResult = moResultsMgr.GetResult(oBlock.UniqueID, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
                    oBlock.ClickVote(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, tSettings, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)

                    Exit Sub
                End If

            ElseIf (nButton = 1 And nShift = 1) Then
                ' Shift + left button click over block
                If sBlockID <> "" Then
                    oBlock = moTree.GetStrategies()(sBlockID)
                    If oBlock Is Nothing Then Exit Sub
                    oResult = moResultsMgr.GetResult(oBlock.UniqueID, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
                    oBlock.ClickVote(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, tSettings, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)

                    ' Click over strategy name
                Else
                    Dim oOldTree As CVotingTree
                    oOldTree = moTree.Clone

                    ' The probe shows the result stored under sStrategyID for the data series'
                    ' symbol.
                    oResult = moResultsMgr.GetResult(sStrategyID, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)


                    oForm.InitVoteProbeMode(sStrategyPath, _
                                        msProfilePath, _
                                        moResultsMgr.ResultsPath, _
                                        oOldTree, _
                                        "", _
                                        msUniqueID, _
                                        mcolAllTimeframes, _
                                        mcolEnabledTimeframes, _
                                        mbAllTimeFrames, _
                                        mbDynamicOptimization, _
                                        TL("Vote Probe: %1", msUniqueID), _
                                        oDP, _
                                        oSignals, _
                                        oSymbol, _
                                        oResult, _
                                        lRec, _
                                        tSettings)

                    oForm.ShowDialog()
                    oForm.Dispose()
                End If

            End If

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the clicked block's subtree but fetches the result under the identity carried by
    ''' oSignals (its UniqueID, symbol, country, exchange and type) rather than under sUniqueID. A
    ''' missing tree or result ends the call without notice.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, _
                                    ByVal nShift As Short, _
                                    ByVal sUniqueID As String, _
                                    ByVal oDP As CNSDPBase, _
                                    ByVal oResult As CVotingResultBase, _
                                    ByVal oSignals As CVotingSignalsBase, _
                                    ByVal nPeriodicity As enuPeriodicity, _
                                    ByVal nCompression As Short, _
                                    ByRef tSettings As TypeAnalyzeSettings, _
                                    ByVal sName As String, _
                                    ByVal nType As enuTrackType)

        Dim sNativeInfo As String = String.Empty

        Try
            Dim oTree As CVotingTree
            If sUniqueID.Length = 0 Then Exit Sub

            oTree = GetVotingTree(moTree, sUniqueID)
            If oTree Is Nothing Then Exit Sub

            oResult = moResultsMgr.GetResult(oSignals.UniqueID, oSignals.Symbol, oSignals.Country, oSignals.Exchange, oSignals.SymbolType)
            If oResult Is Nothing Then Exit Sub

            oTree.moBlock.ClickTrack(nButton, nShift, sUniqueID, oDP, oResult, oSignals, nPeriodicity, nCompression, tSettings, sName, nType)

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the block's parameter array. An unknown block or a missing result returns Nothing
    ''' with bValidParams set False; an empty sUniqueId returns Nothing and leaves bValidParams as
    ''' the caller set it.
    ''' </summary>
    Public Overrides Function GetParametersOfRightClickedItem(ByVal sUniqueId As String, ByVal sName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal bSystem As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByRef bValidParams As Boolean) As Single()

        Dim sNativeInfo As String = String.Empty

        Try
            Dim oTree As CVotingTree

            If sUniqueId.Length <> 0 Then

                oTree = GetVotingTree(moTree, sUniqueId)

                If oTree Is Nothing Then
                    bValidParams = False
                    Return Nothing
                End If

                oResult = moResultsMgr.GetResult(oSignals.UniqueID, oSignals.Symbol, oSignals.Country, oSignals.Exchange, oSignals.SymbolType)

                If oResult Is Nothing Then
                    bValidParams = False
                    Return Nothing
                End If

                Return oTree.moBlock.GetParametersOfRightClickedItem(sUniqueId, sName, nPeriodicity, nCompression, oResult, oSignals, bSystem, tSettings, bValidParams)
            Else
                Return Nothing
            End If
        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region

#Region " Analysis "

    ''' <summary>
    ''' Clears genetic-algorithm data in every CBlockGASignals block reachable through the tree.
    ''' </summary>
    Public Sub ResetGAData()

        Dim sNativeInfo As String = String.Empty

        Try
            ResetGAData(moTree)

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Private Sub ResetGAData(ByVal oTree As CVotingTree)

        ' The type test runs before the empty-block check; TypeOf on Nothing is False, so an empty
        ' node simply ends this branch.
        If TypeOf oTree.moBlock Is CBlockGASignals Then
            CType(oTree.moBlock, CBlockGASignals).ResetGAData()
        End If

        If oTree.moBlock Is Nothing Then Exit Sub

        For i As Integer = 0 To oTree.maoTree.Length - 1
            ResetGAData(oTree.maoTree(i))

        Next i

    End Sub

    ''' <summary>
    ''' Entry point for analysis of one data series. Optimization is forced when NeedToOptimize says
    ''' so, and a strategy of rank above 1 runs only with advanced authorization. Without a root
    ''' block or authorization the caller gets placeholder signals with no vote, tracks or filters.
    ''' Otherwise the tree is analyzed once or through AnalyzeDynamicBacktest, and settings changed
    ''' during analysis are copied back into tSettings. Finally every order in the signals is
    ''' stamped with msUniqueID as its source.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, _
                                 ByVal nPeriodicity As enuPeriodicity, _
                                 ByVal nCompression As Short, _
                                 ByVal lStartRec As Integer, _
                                 ByVal lNumRec As Integer, _
                                 ByVal bOptimize As Boolean, _
                                 ByRef tSettings As TypeAnalyzeSettings, _
                                 ByVal oSymbol As INSSymbol, _
                                 ByVal oResult As CVotingResultBase, _
                                 ByRef oSignals As CVotingSignalsBase, _
                                 ByRef anScoreLong() As Short, _
                                 ByRef anScoreShort() As Short)

        Dim sNativeInfo As String = String.Empty

        Try

            ' Check if we need to optimize
            If CStrategyBlockUtils.NeedToOptimize(tSettings, moTree.mdSettingsDate, tSettings.bForceFullOptimization) Then bOptimize = True

            Dim bAuthorized As Boolean
            ' Rank 0 or 1 needs no authorization.
            If mnRank <= 1 Then
                bAuthorized = True
            Else
                bAuthorized = goSecurity.AuthorizedRunAdvancedStrategies
            End If

            ' Or evaluates both sides; the placeholder is named "N/A" and has zero child signal
            ' slots.
            If IsNothing(moTree.moBlock) Or Not bAuthorized Then 'v8.5
                oSignals = New CVotingSignals("N/A", False, _
                                                     False, _
                                                     False, 0)

            Else

                ' Set analyze parameters
                Dim tInParams As TypeAnalyzeParams
                Dim tOutParams As TypeAnalyzeParams

                ' tInParams is the working context; tOutParams starts as an identical copy and
                ' stands for the caller's context that converted signals must end up in.
                tInParams = New TypeAnalyzeParams(oDP, _
                                                  oSymbol, _
                                                  oResult, _
                                                  nPeriodicity, _
                                                  nCompression, _
                                                  lStartRec, _
                                                  lNumRec, _
                                                  bOptimize, _
                                                  tSettings)
                tOutParams = tInParams

                ' Dynamic backtesting applies only when the strategy is optimized or lacks
                ' mechanical exits, and both floating and dynamic backtest settings are on.
                ' Example: NoOptimization True with MechanicalExits True always takes the plain
                ' AnalyzeTree path.
                If Not NoOptimization() OrElse Not MechanicalExits() Then

                    If tSettings.bFloatingBacktest AndAlso tSettings.bDynamicBacktest Then
                        AnalyzeDynamicBacktest(moTree, tInParams, tOutParams, oSignals)
                    Else
                        AnalyzeTree(moTree, tInParams, tOutParams, oSignals)
                    End If

                Else
                    AnalyzeTree(moTree, tInParams, tOutParams, oSignals)
                End If
                ' TypeAnalyzeParams is a structure, so settings changed inside the walk reach the
                ' caller only through this copy back into the ByRef tSettings.
                tSettings = tInParams.tSettings

            End If

            ' The tick count rises only on the plain analysis pass, not on the neural-network
            ' collection or training passes.
            If tSettings.nPass = enuNeuralNetworkPass.enuAnalyze Then
                ' Increment tick count
                oSignals.TickCount(nPeriodicity, nCompression) = oSignals.TickCount(nPeriodicity, nCompression) + 1
            End If

            Dim vsVL As COrderStrategy()
            Dim vsLastVL As COrderStrategy
            Dim nBars As Integer


            ' oSignals can be Nothing here, for example when AnalyzeTree left it unset; nBars then
            ' stays 0 and no order is touched.
            If oSignals IsNot Nothing Then
                nBars = oSignals.GetOrders(nPeriodicity, nCompression, vsVL)
            End If

            If nBars > 0 Then
                ' Each order of this timeframe gets msUniqueID as its source.
                For Each vsLastVL In vsVL
                    vsLastVL.sSource = msUniqueID

                Next
            End If

            goProcess.ProcessMajor = ""

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' True only when every block reports mechanical exits; an unloaded tree counts as True. The
    ''' literal True arguments are passed through temporaries, so only the first flag is read back.
    ''' </summary>
    Public Overrides Function MechanicalExits() As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            Dim bMechanicalExits As Boolean = True

            If moTree IsNot Nothing Then GetStrategyInfoFromTree(moTree, bMechanicalExits, True, True)

            Return bMechanicalExits

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' True only when no block needs optimization, found by AND-ing over the tree; an unloaded tree
    ''' gives True.
    ''' </summary>
    Public Overrides Function NoOptimization() As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            Dim bNoOptimization As Boolean = True

            If moTree IsNot Nothing Then GetStrategyInfoFromTree(moTree, True, bNoOptimization, True)

            Return bNoOptimization

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Starts False and becomes True if any block uses options; an unloaded tree gives False.
    ''' </summary>
    Public Overrides Function UsesOptions() As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            Dim bUsesOptions As Boolean

            If moTree IsNot Nothing Then GetStrategyInfoFromTree(moTree, True, True, bUsesOptions)

            Return bUsesOptions

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides ReadOnly Property VBAScriptNotifyName() As String

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return Name()

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Fixed medium priority for script notifications.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority

        Get

            Dim sNativeInfo As String = String.Empty

            Try
                Return enumNotifyPriority.enuMedium

            Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Broadcasts the deletion of a script to every block; each block decides whether it is
    ''' affected.
    ''' </summary>
    Public Overrides Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String)

        Dim sNativeInfo As String = String.Empty
        Dim scolStrats As SortedList
        Dim oStrat As CStrategyBlockBase

        Try
            scolStrats = moTree.GetStrategies()
            For Each oStrat In scolStrats.Values
                oStrat.VBAScriptDeleted(nType, sProgID)
            Next

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Passes the same changed-script arrays to every block; VBAScriptChangedFinalCall is the
    ''' matching closing broadcast.
    ''' </summary>
    Public Overrides Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)

        Dim sNativeInfo As String = String.Empty
        Dim scolStrats As SortedList
        Dim oStrat As CStrategyBlockBase

        Try
            scolStrats = moTree.GetStrategies()
            For Each oStrat In scolStrats.Values
                oStrat.VBAScriptChanged(anType, asProgID)
            Next

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Sub VBAScriptChangedFinalCall()

        Dim sNativeInfo As String = String.Empty
        Dim scolStrats As SortedList
        Dim oStrat As CStrategyBlockBase

        Try
            scolStrats = moTree.GetStrategies()
            For Each oStrat In scolStrats.Values
                oStrat.VBAScriptChangedFinalCall()
            Next

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Root of the block tree: each node holds one block in moBlock and its children in maoTree.
    ''' Many recursive walks in this class stop at a node whose block is Nothing.
    ''' </summary>
    Dim moTree As CVotingTree
    ''' <summary>
    ''' Complexity rank from CVotingTree.DetermineRank; above 1 the strategy needs advanced
    ''' authorization to be analyzed.
    ''' </summary>
    Dim mnRank As Integer
    ''' <summary>
    ''' Stores one result per block and symbol identity; every GetResult call here is keyed by a
    ''' block's UniqueID plus symbol, country, exchange and symbol type.
    ''' </summary>
    Dim moResultsMgr As CResultsMgr ' Mgr = managaer
    ''' <summary>
    ''' Second results manager, tied to the global DSS results database; the code only touches it
    ''' when it is not Nothing.
    ''' </summary>
    Dim moResultsMgrDSS As CResultsMgr ' Mgr = managaer
    ''' <summary>
    ''' Profile path remembered from LoadSettings and handed to the editor and to block reloads.
    ''' </summary>
    Dim msProfilePath As String

    ''' <summary>
    ''' Bundles the context one tree node is analyzed in: data series, symbol, result, timeframe,
    ''' record range and settings. Being a structure, each assignment copies the fields, but the DP,
    ''' symbol and result objects stay shared references, so disposing through one copy affects the
    ''' objects seen by the others.
    ''' </summary>
    Private Structure TypeAnalyzeParams
        Implements IDisposable

        Public oDP As CNSDPBase
        Public oSymbol As INSSymbol
        Public oResult As CVotingResultBase
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Short
        Public nStartRec As Integer
        Public nNumRec As Integer
        Public bOptimize As Boolean
        Public tSettings As TypeAnalyzeSettings
        ''' <summary>
        ''' False means the node was not analyzed in this context, so its signals are neither
        ''' converted nor compared by content.
        ''' </summary>
        Public bAnalyze As Boolean
        ''' <summary>
        ''' Set by AdjustSymbol when oSymbol, oDP and oResult were fetched for a block's own symbol;
        ''' Dispose then also disposes oSymbol.
        ''' </summary>
        Public bSymbolChanged As Boolean
        ''' <summary>
        ''' Set by AdjustTimeframe when the data series was swapped for another timeframe.
        ''' </summary>
        Public bTimeframeChanged As Boolean

        Public Sub New(ByVal oDP As CNSDPBase, _
                       ByVal oSymbol As INSSymbol, _
                       ByVal oResult As CVotingResultBase, _
                       ByVal nPeriodicity As enuPeriodicity, _
                       ByVal nCompression As Short, _
                       ByVal nStartRec As Integer, _
                       ByVal nNumRec As Integer, _
                       ByVal bOptimize As Boolean, _
                       ByVal tSettings As TypeAnalyzeSettings)

            Me.oDP = oDP
            Me.oSymbol = oSymbol
            Me.oResult = oResult
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
            Me.nStartRec = nStartRec
            Me.nNumRec = nNumRec
            Me.bOptimize = bOptimize
            Me.tSettings = tSettings
            bSymbolChanged = False
            bTimeframeChanged = False
            ' A new context starts as analyzable with no symbol or timeframe change.
            bAnalyze = True

        End Sub

        ''' <summary>
        ''' Decides whether two contexts describe the same data, so ConvertData can skip conversion.
        ''' If either side is not analyzable, the answer is whether both flags agree: two
        ''' unanalyzable contexts are equal, one of each is not. Otherwise symbol identity, the
        ''' timeframe of both DP and context, and the record range must all match; oResult and
        ''' tSettings are ignored.
        ''' </summary>
        Public Overloads Function Equals(ByVal tObj As Object) As Boolean

            If TypeOf tObj Is TypeAnalyzeParams Then
                Dim tParams As TypeAnalyzeParams = CType(tObj, TypeAnalyzeParams)

                If Not (bAnalyze And tParams.bAnalyze) Then Return bAnalyze = tParams.bAnalyze

                ' And does not short-circuit, so every property on both sides is read; oDP and
                ' oSymbol must be set in both contexts.
                Return (oDP.Symbol = tParams.oDP.Symbol And _
                       oDP.Country = tParams.oDP.Country And _
                       oDP.Exchange = tParams.oDP.Exchange And _
                       oDP.SymbolType = tParams.oDP.SymbolType And _
                       oDP.Periodicity = tParams.oDP.Periodicity And _
                       oDP.Compression = tParams.oDP.Compression And _
                       oSymbol.Symbol = tParams.oSymbol.Symbol And _
                       oSymbol.Country = tParams.oSymbol.Country And _
                       oSymbol.Exchange = tParams.oSymbol.Exchange And _
                       oSymbol.SymbolType = tParams.oSymbol.SymbolType And _
                       nPeriodicity = tParams.nPeriodicity And _
                       nCompression = tParams.nCompression And _
                       nStartRec = tParams.nStartRec And _
                       nNumRec = tParams.nNumRec)

            End If

            Return False

        End Function

        ''' <summary>
        ''' Releases what this copy of the context owns: always the result, and the symbol only when
        ''' it came from a symbol change. It then resets bAnalyze to True and bSymbolChanged to
        ''' False, which affects only this copy of the structure.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose

            If oResult IsNot Nothing Then
                oResult.Dispose()
                oResult = Nothing
            End If

            If bSymbolChanged And Not oSymbol Is Nothing Then
                oSymbol.Dispose()
                oResult = Nothing
            End If

            bAnalyze = True
            bSymbolChanged = False

        End Sub

    End Structure

    ''' <summary>
    ''' Replays the strategy bar by bar through the forward-test window. At each bar the backtest
    ''' end date is rounded to the update timeframe, and whenever that date moves on, the whole tree
    ''' is analyzed as of that date and the new signals are merged into oSignals from the current
    ''' bar onward. Existing signals are reused when the data series still matches the snapshot kept
    ''' by the previous run, so only end dates at or after the last backtested one are recomputed.
    ''' Cancelling discards the signals and empty ones are built instead.
    ''' </summary>
    Private Sub AnalyzeDynamicBacktest(ByVal oTree As CVotingTree, _
                                       ByRef tParams As TypeAnalyzeParams, _
                                       ByRef tPrevParams As TypeAnalyzeParams, _
                                       ByRef oSignals As CVotingSignalsBase)

        Dim dBTEndDate As Date
        Dim dNextBTEndDate As Date
        Dim dLastBTEndDate As Date
        Dim dFinalBTEndDate As Date
        Dim dPrevBTEndDate As Date = Nothing
        Dim oSignalsCopy As CVotingSignalsBase
        Dim nPreviousSignal As Integer
        Dim oOrigDP As COTDPBase
        ' Copies of the caller's contexts; each cycle restarts from these, since AnalyzeTree
        ' leaves tParams changed.
        Dim tOrigParams As TypeAnalyzeParams = tParams
        Dim tPrevOrigParams As TypeAnalyzeParams = tPrevParams
        ' v5.1 Start
        Dim oLastBacktestDP As CDP
        ' v5.1 End
        Dim nStartBarNew As Integer, nBar As Integer, lSignalCnt As Integer
        Dim alVSignals() As Integer
        Dim anVSignalMap() As Integer


        oOrigDP = tParams.oDP
        dNextBTEndDate = Nothing
        dLastBTEndDate = Nothing
        ' Bars dated before the configured end date are skipped in the loop below.
        dFinalBTEndDate = tParams.tSettings.dBTEndDate
        nPreviousSignal = -1

        ' A forced full optimization discards any signals from earlier runs, so everything is
        ' recomputed.
        If tParams.tSettings.bForceFullOptimization Then
            oSignals = Nothing
        ElseIf oSignals IsNot Nothing Then

            dLastBTEndDate = CType(oSignals, CVotingSignals).LastBackTestDate
            oLastBacktestDP = CType(CType(oSignals, CVotingSignals).DPLastBackTest, CDP)

            ' Without a usable snapshot, or with no bars now, old signals cannot be mapped and are
            ' discarded.
            If oLastBacktestDP Is Nothing OrElse oLastBacktestDP.NumRec = 0 OrElse oOrigDP.NumRec = 0 Then

                oSignals = Nothing

            ElseIf Not (oOrigDP.NumRec = oLastBacktestDP.NumRec AndAlso _
                        oOrigDP.Date(0) = oLastBacktestDP.Date(0) AndAlso _
                        oOrigDP.Date(oOrigDP.NumRec - 1) = oLastBacktestDP.Date(oLastBacktestDP.NumRec - 1)) Then

                ' The series changed since the snapshot (different bar count, first date or last
                ' date), so filters, tracks and vote line are remapped from the snapshot's bars
                ' onto the current bars at the same timeframe.
                oSignals.ConvertFilters(oOrigDP.Periodicity, oOrigDP.Compression, oLastBacktestDP, oOrigDP, False, False)
                oSignals.ConvertTracks(oOrigDP.Periodicity, oOrigDP.Compression, oLastBacktestDP, oOrigDP, False, False, 0, 0)
                oSignals.ConvertVoteLine(oOrigDP.Periodicity, oOrigDP.Compression, oLastBacktestDP, oOrigDP, tParams.oSymbol, tParams.tSettings.tCommissions, False, False, 0, 0)

                ' First, looking for original signal(at/before actual bar) position
                Dim nSigCount As Integer = oSignals.VotedSignals(oOrigDP.Periodicity, oOrigDP.Compression, alVSignals, anVSignalMap, Nothing, Nothing)
                ' Searches the voted signals from the newest backwards for the bar of the last
                ' signal with a sign; that bar later becomes the start of the first merge instead
                ' of the cycle's own bar.
                If nSigCount > 0 Then
                    ' Find previous ( at/before actual) signal
                    For lSignalCnt = nSigCount - 1 To 0 Step -1
                        If PureSigSign(alVSignals(lSignalCnt)) <> enuSigSign.enuNone Then
                            nPreviousSignal = anVSignalMap(lSignalCnt)
                            Exit For

                        Else
                            ' Unsigned entries are masked with 496; the masked values listed keep
                            ' the search going, and any other value ends it with nPreviousSignal
                            ' still -1.
                            Select Case alVSignals(lSignalCnt) And 496
                                Case 0, 160, 176, 496 ' Continue to search
                                Case Else
                                    Exit For

                            End Select
                        End If

                    Next lSignalCnt

                End If

            End If

        End If

        ' The Finally below sets ProcessIsDone again and clears the cancel flag, even if analysis
        ' throws.
        goProcess.ProcessIsDone = False

        Try

            ' Start with the forward test bars
            nStartBarNew = oOrigDP.NumRec - tParams.tSettings.nLenFT
            ' Example: 500 bars with nLenFT 20 start at bar 480; nLenFT 0 starts at the last bar,
            ' 499; nLenFT 600 gives -100 and is clamped to 0.
            If tParams.tSettings.nLenFT = 0 Then nStartBarNew -= 1
            If nStartBarNew < 0 Then nStartBarNew = 0

            ' Perform dynamic backtest
            For nBar = nStartBarNew To oOrigDP.NumRec - 1

                ' A cancel drops all signals; after the loop CreateEmptySignals builds an empty
                ' set in the tree's shape so the caller still receives a signals object.
                If goProcess.ProcessIsCanceled Then

                    ' Safe exit
                    oSignals = Nothing
                    Exit For

                End If

                ' Skip bars before the final backtest end date
                If oOrigDP.Date(nBar) < dFinalBTEndDate Then Continue For

                ' Rounding bt end date based on bar close
                Dim oTradePeriod As INSTradePeriodPC
                Dim oPeriodicity As enuPeriodicity
                Dim nCompression As Short

                ' The smallest timeframe reported by the process callback picks the trade period
                ' used to round the bar's date to the update periodicity and compression.
                goOTProcessCallback.GetMinPeridicity(oPeriodicity, nCompression)
                oTradePeriod = oOrigDP.TradePeriod(oPeriodicity, nCompression)
                dBTEndDate = goOTProcessCallback.CalculateBTEndDate(oTradePeriod, oOrigDP.Date(nBar), tParams.tSettings.nUpdatePeriodicity, tParams.tSettings.nUpdateCompression, 0)

                ' A cycle starts only when the rounded date lies after the first bar and differs
                ' from the previous bar's rounded date, so bars inside one update period share a
                ' single analysis. dPrevBTEndDate starts as the default Date value.
                If dBTEndDate > oOrigDP.Date(0) AndAlso dBTEndDate <> dPrevBTEndDate Then

                    ' The first new end date found is kept and written into the settings after the
                    ' loop.
                    If dNextBTEndDate = Nothing Then dNextBTEndDate = dBTEndDate

                    ' Only analyze from the last backtested date on
                    If dBTEndDate >= dLastBTEndDate Then

                        ' Restore originals
                        tParams = tOrigParams
                        tPrevParams = tPrevOrigParams

                        ' The cycle's end date goes into the settings, and optimization follows
                        ' the original forced-full-optimization flag. With dLastBTEndDate left at
                        ' the default Date value, every cycle passes the test above and runs.
                        tParams.tSettings.dBTEndDate = dBTEndDate
                        tParams.bOptimize = tOrigParams.tSettings.bForceFullOptimization

                        ' Progress text: periodicities up to enuPeriodDaily in the enum's order
                        ' show the timeframe and full date-time, higher values only the short
                        ' date.
                        With VelnoMex.CProfile.GetPeriod(tParams.nPeriodicity, tParams.nCompression)

                            If tParams.nPeriodicity <= enuPeriodicity.enuPeriodDaily Then
                                goProcess.ProcessMajor = TL("%1: %2 - Running analysis at %3...", tParams.oDP.Symbol, .ShortDescriptionTL, tParams.tSettings.dBTEndDate.ToString)
                            Else
                                goProcess.ProcessMajor = TL("%1: Running analysis at %2...", tParams.oDP.Symbol, tParams.tSettings.dBTEndDate.ToShortDateString)
                            End If

                        End With

                        ' Analyze
                        AnalyzeTree(moTree, tParams, tPrevParams, oSignalsCopy)
                        ' A change AnalyzeTree makes to the force flag carries into the next
                        ' cycle's restored context.
                        tOrigParams.tSettings.bForceFullOptimization = tParams.tSettings.bForceFullOptimization

                        ' The first cycle's signals become the result as they are; later cycles
                        ' merge their copy into it over the range from the start bar to the last
                        ' bar.
                        If oSignals Is Nothing Then
                            ' Set signals for first time
                            oSignals = oSignalsCopy
                        Else

                            ' Copy only signals for current cycle
                            If nPreviousSignal >= 0 AndAlso nPreviousSignal < nBar Then
                                ' The previous signal found before the loop widens only the first
                                ' merge, and only when it lies before the current bar; it is reset
                                ' to -1 right after.
                                oSignals.Merge(oSignalsCopy, nPreviousSignal, oOrigDP.NumRec - 1, True)
                            Else
                                oSignals.Merge(oSignalsCopy, nBar, oOrigDP.NumRec - 1, True)
                            End If
                            nPreviousSignal = -1

                        End If
                        ' Stamping the end date and refreshing the DP snapshot lets the next call
                        ' tell what has already been backtested.
                        CType(oSignals, CVotingSignals).LastBackTestDate = dBTEndDate

                        ' v5.1 Start
                        If CType(oSignals, CVotingSignals).DPLastBackTest Is Nothing Then
                            oLastBacktestDP = New CDP
                            oLastBacktestDP.Initialize(oOrigDP.Symbol, oOrigDP.Country, oOrigDP.Exchange, oOrigDP.SymbolType, oOrigDP.TickSize, oOrigDP.Period, oOrigDP.TradePeriodPC, Nothing, Nothing, Nothing, False)
                            CType(oSignals, CVotingSignals).DPLastBackTest = oLastBacktestDP

                        Else
                            oLastBacktestDP = CType(CType(oSignals, CVotingSignals).DPLastBackTest, CDP)

                        End If

                        ' The snapshot takes the current price arrays, so the next run compares
                        ' bar count, first and last date against this state.
                        oLastBacktestDP.SetPriceArr(oOrigDP.NumRec, oOrigDP.ArrOpen(), oOrigDP.ArrHigh(), oOrigDP.ArrLow(), oOrigDP.ArrClose(), oOrigDP.ArrVolume(), oOrigDP.ArrDate(), oOrigDP.ArrOpenInt)
                        'v5.1 End

                    End If ' End If dBTEndDate >= dLastBTEndDate

                End If ' End If dBTEndDate > oOrigDP.Date(0) AndAlso dBTEndDate <> dPrevBTEndDate

                dPrevBTEndDate = dBTEndDate

            Next

            ' When no cycle started, dBTEndDate in the settings is left as it was.
            If dNextBTEndDate <> Nothing Then tParams.tSettings.dBTEndDate = dNextBTEndDate

            If oSignals Is Nothing Then CreateEmptySignals(oTree, oSignals)

            goProcess.ProcessMajor = ""

        Finally
            goProcess.ProcessIsDone = True
            goProcess.ProcessIsCanceled = False

        End Try

    End Sub

    ''' <summary>
    ''' Recursive core of analysis. In neural-network collection and training passes it only visits
    ''' children and lets trainable blocks process data, building no signals. Otherwise it analyzes
    ''' every child, keeps the first child's signals as the node's base, converts later children
    ''' back into the caller's context, moves the context to the block's own symbol or timeframe if
    ''' it names one, runs the block, and for the root block converts the output back. tParams
    ''' carries the working context, tPrevParams the context results must end in.
    ''' </summary>
    Private Sub AnalyzeTree(ByVal oTree As CVotingTree, _
                            ByRef tParams As TypeAnalyzeParams, _
                            ByRef tPrevParams As TypeAnalyzeParams, _
                            ByRef oSignals As CVotingSignalsBase)

        ' Lets the UI process pending events between nodes during long walks.
        goProcess.DoEvents(False)

        ' Skip empty trees
        If oTree.moBlock Is Nothing Then Exit Sub

        Dim anScoreLong() As Short
        Dim anScoreShort() As Short
        Dim i As Integer
        Dim oChildSignals As CVotingSignalsBase

        ' -----------------------------------------
        ' AI training or calculated symbol data
        ' -----------------------------------------

        If tParams.tSettings.nPass = enuNeuralNetworkPass.enuCollectDataInitialize Or _
           tParams.tSettings.nPass = enuNeuralNetworkPass.enuCollectData Or _
           tParams.tSettings.nPass = enuNeuralNetworkPass.enuCollectDataFinalize Or _
           tParams.tSettings.nPass = enuNeuralNetworkPass.enuTrain Then

            ' First analyze all children
            For i = 0 To oTree.maoTree.Length - 1
                ' Both ByRef parameters receive the same variable, so a child's changes to either
                ' one land in tParams.
                AnalyzeTree(oTree.maoTree(i), tParams, tParams, oChildSignals)

            Next i

            ' Train block
            If oTree.moBlock.Trainable <> enuAITrain.enuAITrainNone Then
                ' Trainable blocks get no data series, result or signals in these passes, only
                ' timeframe, range, optimize flag, settings and symbol.
                oTree.moBlock.Analyze(Nothing, tParams.nPeriodicity, tParams.nCompression, _
                                      tParams.nStartRec, tParams.nNumRec, tParams.bOptimize, _
                                      tParams.tSettings, tParams.oSymbol, Nothing, Nothing, anScoreLong, anScoreShort)
            End If

            Exit Sub

        End If

        ' -----------------
        ' Analyze children
        ' -----------------


        With oTree.moBlock
            ' The node's signals get one slot per child and take their vote, track and filter
            ' abilities from the block.
            oSignals = New CVotingSignals(.UniqueID, _
                                          .HasVote, _
                                          .HasTracks, _
                                          .HasFilters, _
                                          oTree.maoTree.Length)
        End With

        ' Analyze all children
        For i = 0 To oTree.maoTree.Length - 1

            ' Analyze child
            AnalyzeTree(oTree.maoTree(i), tParams, tPrevParams, oChildSignals)

            ' The first child's signals are copied unconverted, and its context stays in tParams
            ' for the steps that follow; each later child's signals are converted back to
            ' tPrevParams, which also resets tParams to tPrevParams and re-enables analysis.
            If i > 0 Then
                ConvertData(oChildSignals, tParams, tPrevParams, MustPreventCheating(oTree.moBlock))
                tParams.bAnalyze = True
            Else
                ' First signal
                oChildSignals.CopyTo(oSignals, True, True, True)

            End If
            oSignals.ChildSignals(i) = oChildSignals
        Next i

        ' ------------------
        ' Analyze this block
        ' ------------------

        ' If block does not have a symbol, the OTF links on the next call to the AnalyzeBlock function
        ' will be wrong. By converting this signals, we fix this. Also continue to calculate, symbol,
        ' country, exchange and symbol type will not be set return values
        If oTree.moBlock.Symbol.Trim.Length > 0 Or oTree.moBlock.Timeframe <> 0 Then

            ' Without advanced authorization, a block with its own symbol, or with its own
            ' timeframe unless it is a system-testing block, is not run; its signals hold only
            ' what the children supplied.
            If Not goSecurity.AuthorizedRunAdvancedStrategies Then 'v8.5

                ' Symbol and timeframe changes need advanced strategy authorization
                If oTree.moBlock.Symbol.Trim.Length > 0 Then Exit Sub
                If oTree.moBlock.Timeframe <> 0 And Not TypeOf oTree.moBlock Is CBlockSystemTesting Then Exit Sub

            End If

            ' Before switching, the collected signals are brought back to tPrevParams and tParams
            ' is reset to it, so the symbol and timeframe shift starts from the caller's context.
            ConvertData(oSignals, tParams, tPrevParams, MustPreventCheating(oTree.moBlock))

            If oTree.moBlock.Symbol.Trim.Length > 0 Then

                ' AndAlso means a failed symbol switch skips the timeframe step. Both of
                ' AdjustTimeframe's contexts are the switched tParams here, so the timeframe
                ' shifts relative to the new symbol's data.
                tParams.bAnalyze = AdjustSymbol(oTree, tPrevParams, tParams) AndAlso _
                                   AdjustTimeframe(oTree, tParams, tParams)

            Else

                ' Set timeframe to pPrevieus params
                tParams.bAnalyze = AdjustTimeframe(oTree, tPrevParams, tParams)

            End If

        End If

        ' An unanalyzable node gets a cleared vote line sized to the current data series, and its
        ' block is not run.
        If Not tParams.bAnalyze Then
            ' Clear signals
            oSignals.SetVoteLine(tParams.nPeriodicity, tParams.nCompression, tParams.oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
            Exit Sub

        End If

        ' Signals are labelled with the identity of the data series actually analyzed, which after
        ' a symbol change is the block's own symbol.
        oSignals.SetSymbol(tParams.oDP.Symbol)
        oSignals.SetCountry(tParams.oDP.Country)
        oSignals.SetExchange(tParams.oDP.Exchange)
        oSignals.SetSymbolType(tParams.oDP.SymbolType)

        ' After a symbol change AdjustSymbol has already fetched the block's result for the new
        ' symbol.
        If Not tParams.bSymbolChanged Then
            ' Get result
            tParams.oResult = moResultsMgr.GetResult(oTree.moBlock.UniqueID, tParams.oDP.Symbol, tParams.oDP.Country, tParams.oDP.Exchange, tParams.oDP.SymbolType) ' Results manager, returns the result for this block and dp

        End If
        ' Analyze block
        ' Get highend dp
        If TypeOf oTree.moBlock Is CBlockClassicConfirmation Then
            ' Confirmation blocks that use the current bar of higher timeframes need their aligned
            ' data series built before they run.
            If CType(oTree.moBlock, CBlockClassicConfirmation).HigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar Then
                PrepareAlignedDPs(oTree, tParams, tParams.oDP, tParams.nPeriodicity, tParams.nCompression, oSignals)
            End If
        End If

        oTree.moBlock.Analyze(tParams.oDP, tParams.nPeriodicity, tParams.nCompression, _
                              tParams.nStartRec, tParams.nNumRec, tParams.bOptimize, _
                              tParams.tSettings, tParams.oSymbol, tParams.oResult, oSignals, anScoreLong, anScoreShort)

        ' Releases the result fetched above; a context from a symbol change keeps its objects
        ' until a later ConvertData disposes it.
        If Not tParams.bSymbolChanged Then tParams.Dispose()

        ' Convert if its the last block
        If oTree.moBlock.UniqueID = moTree.moBlock.UniqueID Then
            ' Only the root block converts its own output, back to the context Analyze passed in;
            ' inner nodes leave that to their parent.
            ConvertData(oSignals, tParams, tPrevParams, MustPreventCheating(oTree.moBlock))

        End If

    End Sub

    ''' <summary>
    ''' Builds a signals tree with the same shape AnalyzeTree would produce, without running any
    ''' block: one signals object per node, child slots filled recursively and the first child's
    ''' content copied into its parent.
    ''' </summary>
    Private Sub CreateEmptySignals(ByVal oTree As CVotingTree, _
                                   ByRef oSignals As CVotingSignalsBase)

        If oTree.moBlock Is Nothing Then Exit Sub

        Dim oChildSignals As CVotingSignalsBase

        With oTree.moBlock
            oSignals = New CVotingSignals(.UniqueID, _
                                          .HasVote, _
                                          .HasTracks, _
                                          .HasFilters, _
                                          oTree.maoTree.Length)
        End With

        ' Analyze all children
        For i As Integer = 0 To oTree.maoTree.Length - 1

            CreateEmptySignals(oTree.maoTree(i), oChildSignals)

            If i <= 0 Then
                ' First signal
                oChildSignals.CopyTo(oSignals, True, True, True)

            End If
            oSignals.ChildSignals(i) = oChildSignals
        Next i

    End Sub

    ''' <summary>
    ''' For a confirmation block, finds the first child after the first one whose subtree asks for a
    ''' higher timeframe; then, for every signed voted signal already in oSignals, analyzes that
    ''' child on a data series aligned to the signal bar's date. Nothing happens with fewer than two
    ''' children, no such child, or no voted signals.
    ''' </summary>
    Private Sub PrepareAlignedDPs(ByVal oTree As CVotingTree, _
                                  ByVal tParams As TypeAnalyzeParams, _
                                  ByVal oDP As CDP, _
                                  ByVal nPeriodicity As enuPeriodicity, _
                                  ByVal nCompression As Short, _
                                  ByVal oSignals As CVotingSignalsBase)

        Dim alVSignals() As Integer
        Dim anVSignalMap() As Integer
        Dim nStartTFChildIx As Integer
        Dim nVSignals As Integer
        Dim oAlignPeriod As New CPeriod(nPeriodicity, nCompression)
        Dim oHighTF As CPeriod
        Dim i As Integer

        ' Check if there's a hight tf on the left side, skip first since it has no higher tf to its left
        nStartTFChildIx = -1
        If oTree.maoTree.Length < 2 Then
            Exit Sub
        Else
            For i = 1 To oTree.maoTree.Length - 1
                ' The higher timeframe is resolved relative to the current periodicity and
                ' compression through the sorted list of all timeframes.
                If ContainsHigherTimeFrameOnLeftSide(oTree.maoTree(i), mcolAllTimeframes, oAlignPeriod, oHighTF) Then
                    nStartTFChildIx = i
                    Exit For
                End If
            Next
        End If

        If oHighTF Is Nothing Then Exit Sub

        ' Get confirmed signals
        nVSignals = oSignals.VotedSignals(nPeriodicity, nCompression, alVSignals, anVSignalMap, Nothing, Nothing)

        If nVSignals = 0 Then Exit Sub

        For i = 0 To nVSignals - 1
            If SigSign(alVSignals(i)) <> enuSigSign.enuNone Then
                CreateAlignedDPs(oTree.maoTree(nStartTFChildIx), _
                                         tParams, _
                                         oDP, _
                                         oSignals, _
                                         oDP.Date(anVSignalMap(i)), _
                                         oHighTF)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Analyzes one subtree on a data series aligned to dAlignToDate at oAlignPeriod, and stores
    ''' the converted signals in oSignals under that period and aligned start offset. Signals
    ''' already stored for the same period and offset are reused, so several signals inside one
    ''' higher-timeframe bar are analyzed once. tParams is received by value, so the caller's
    ''' context is not changed.
    ''' </summary>
    Private Sub CreateAlignedDPs(ByVal oTree As CVotingTree, _
                                 ByVal tParams As TypeAnalyzeParams, _
                                 ByVal oDP As CDP, _
                                 ByVal oSignals As CVotingSignalsBase, _
                                 ByVal dAlignToDate As Date, _
                                 ByVal oAlignPeriod As CPeriod)

        Dim nOffset As Integer
        Dim nAlignStartDateOffset As Integer
        Dim oAlignedDP As CDP
        Dim oAlignedSignals As CVotingSignalsBase
        Dim sUniqueID As String

        ' CalcAlignedDateOffset supplies the child-series offset, the start offset used as storage
        ' key, and the unique ID given to the resulting signals.
        nOffset = CDP.CalcAlignedDateOffset(oDP, dAlignToDate, oAlignPeriod, True, nAlignStartDateOffset, sUniqueID)

        ' Check existence of aligned signals
        If CType(oSignals, CVotingSignals).ContainsAlignedSignals(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nAlignStartDateOffset) = True Then Exit Sub

        ' bForceCreate True rebuilds the aligned series even when one already exists for this
        ' offset.
        If Not CreateAlignedDP(oDP, nOffset, oAlignPeriod, False, True, oAlignedDP) Then Exit Sub

        tParams.oDP = oAlignedDP
        tParams.nStartRec = 0
        tParams.nNumRec = oAlignedDP.NumRec

        ' Snapshot taken before the confirm id is set; the id then becomes nOffset + 1, so offset
        ' 0 gives 1, and a nonzero id makes AdjustTimeframe leave the aligned series alone. The
        ' snapshot is repointed to the original series below as conversion target.
        Dim tPrevParams As TypeAnalyzeParams = tParams

        ' Set alignment dp setting to relevant nOffset
        tParams.tSettings.nDynamicConfirmId = nOffset + 1

        ' Analyze
        AnalyzeTree(oTree, tParams, tPrevParams, oAlignedSignals)

        ' Conversion runs from the aligned series back to the original series and timeframe,
        ' always with cheating prevention on.
        tPrevParams.oDP = oDP
        tPrevParams.nPeriodicity = oDP.Periodicity
        tPrevParams.nCompression = oDP.Compression

        ConvertData(oAlignedSignals, tParams, tPrevParams, True)

        ' The signals and their tracks at the original timeframe take the aligned unique ID before
        ' being stored.
        CType(oAlignedSignals, CVotingSignals).SetUniqueId(sUniqueID)
        CType(oAlignedSignals, CVotingSignals).RenameTracks(oDP.Periodicity, oDP.Compression, sUniqueID)

        CType(oSignals, CVotingSignals).AddAlignedSignals(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nAlignStartDateOffset, oAlignedSignals)

    End Sub

    ''' <summary>
    ''' Returns False for an empty series. Otherwise reuses the child series for this period and
    ''' offset, or creates it when missing; bForceCreate replaces an existing one. The result is
    ''' True whenever a child series came back.
    ''' </summary>
    Friend Shared Function CreateAlignedDP(ByVal oDP As CDP, _
                                           ByVal nOffset As Integer, _
                                           ByVal oAlignPeriod As CPeriod, _
                                           ByVal bLabelUpperInterval As Boolean, _
                                           ByVal bForceCreate As Boolean, _
                                           ByRef oAlignedDP As CDP) As Boolean

        If oDP.NumRec = 0 Then Return False

        If oDP.TryGetChildDP(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nOffset, oAlignedDP) = False Then
            oAlignedDP = oDP.AddChildDP(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nOffset, bLabelUpperInterval)

        ElseIf bForceCreate Then
            oDP.RemoveChildDP(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nOffset)
            oAlignedDP = oDP.AddChildDP(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nOffset, bLabelUpperInterval)

        End If

        If oAlignedDP Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Finds, in pre-order, the first block with a positive Timeframe and uses that number as a
    ''' step up the sorted timeframe list from oPeriod. Example: with four timeframes and oPeriod at
    ''' index 1, a Timeframe of 2 gives index 3 and that CPeriod; a Timeframe of 3 gives 4, outside
    ''' the list, and returns False. If oPeriod is absent, IndexOfKey gives -1 and the index becomes
    ''' Timeframe - 1.
    ''' </summary>
    Friend Shared Function ContainsHigherTimeFrameOnLeftSide(ByVal oTree As CVotingTree, ByVal colAllTimeframes As SortedList, ByVal oPeriod As CPeriod, ByRef oHigherTimeframe As CPeriod) As Boolean

        oHigherTimeframe = Nothing

        If oTree Is Nothing Then Return False

        ' Zero or negative timeframes do not count here; the search continues into the children.
        If oTree.moBlock.Timeframe > 0 Then

            ' Check existence of higher time frame
            Dim nIndex As Integer = colAllTimeframes.IndexOfKey(oPeriod) + oTree.moBlock.Timeframe
            If nIndex < 0 Or nIndex >= colAllTimeframes.Count Then Return False
            oHigherTimeframe = colAllTimeframes.GetByIndex(nIndex)
            Return True

        Else

            For i As Integer = 0 To oTree.maoTree.Length - 1
                ' Stops at the first child subtree that yields a timeframe, leaving
                ' oHigherTimeframe set to it.
                If ContainsHigherTimeFrameOnLeftSide(oTree.maoTree(i), colAllTimeframes, oPeriod, oHigherTimeframe) Then Return True

            Next i
        End If

        Return False

    End Function

    ''' <summary>
    ''' Looks the block up by UniqueID anywhere in the tree and tests only its subtree; an unknown
    ''' ID gives False.
    ''' </summary>
    Friend Shared Function ContainsHigherTimeFrameOnLeftSide(ByVal oTree As CVotingTree, ByVal sBlockUniqueID As String) As Boolean

        Dim oFoundTree As CVotingTree = GetVotingTreeForBlock(oTree, sBlockUniqueID)

        If oFoundTree Is Nothing Then Return False

        Return ContainsHigherTimeFrameOnLeftSide(oFoundTree)

    End Function

    ''' <summary>
    ''' True when any block in the subtree, its root included, has a positive Timeframe.
    ''' </summary>
    Friend Shared Function ContainsHigherTimeFrameOnLeftSide(ByVal oTree As CVotingTree) As Boolean

        If oTree Is Nothing OrElse oTree.moBlock Is Nothing Then Return False

        If oTree.moBlock.Timeframe > 0 Then
            Return True
        Else
            For i As Integer = 0 To oTree.maoTree.Length - 1
                If ContainsHigherTimeFrameOnLeftSide(oTree.maoTree(i)) Then Return True

            Next i
        End If

        Return False

    End Function

    ''' <summary>
    ''' Pre-order search by UniqueID that returns Nothing for a Nothing tree or an empty node
    ''' instead of failing.
    ''' </summary>
    Friend Shared Function GetVotingTreeForBlock(ByVal oTree As CVotingTree, ByVal sBlockUniqueID As String) As CVotingTree

        If oTree Is Nothing OrElse oTree.moBlock Is Nothing Then Return Nothing

        If oTree.moBlock.UniqueID = sBlockUniqueID Then
            Return oTree
        Else
            Dim vtFoundTree As CVotingTree

            For i As Integer = 0 To oTree.maoTree.Length - 1
                vtFoundTree = GetVotingTreeForBlock(oTree.maoTree(i), sBlockUniqueID)
                If vtFoundTree IsNot Nothing Then Return vtFoundTree

            Next i
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Moves signals from the working context tParams to tPrevParams, then makes tParams a copy of
    ''' tPrevParams after disposing what the working copy owned. For time-based periodicities
    ''' nothing at all happens when both contexts are equal by TypeAnalyzeParams.Equals; for other
    ''' periodicities that comparison is not used.
    ''' </summary>
    Private Sub ConvertData(ByVal oSignals As CVotingSignalsBase, _
                            ByRef tParams As TypeAnalyzeParams, _
                            ByRef tPrevParams As TypeAnalyzeParams, _
                            ByVal bPreventCheating As Boolean)

        If CPeriod.IsTimeBased(tParams.nPeriodicity) AndAlso tParams.Equals(tPrevParams) Then Exit Sub

        ' Signals are converted only when both contexts were analyzed; the dispose and reset below
        ' happen either way.
        If tParams.bAnalyze And tPrevParams.bAnalyze Then ConvertSignals(oSignals, tParams, tPrevParams, bPreventCheating)

        tParams.Dispose()
        tParams = tPrevParams

    End Sub

    ''' <summary>
    ''' Converts tracks, vote line and filters of one signals object between the two contexts, then
    ''' repeats for every child signals object with the same contexts. Downsampling means the target
    ''' is coarser in enum terms: a higher periodicity, or the same periodicity with a larger
    ''' compression. Example: compression 1 to 5 at equal periodicity downsamples; 5 to 1 does not.
    ''' </summary>
    Private Sub ConvertSignals(ByVal oSignals As CVotingSignalsBase, _
                               ByVal tFrom As TypeAnalyzeParams, _
                               ByVal tTo As TypeAnalyzeParams, _
                               ByVal bPreventCheating As Boolean)

        ' Make sure signals have been converted
        If Not (tFrom.bAnalyze And tTo.bAnalyze) Then Exit Sub

        Dim bDownsample As Boolean

        bDownsample = (tTo.oDP.Periodicity > tFrom.oDP.Periodicity OrElse _
                      (tTo.oDP.Periodicity = tFrom.oDP.Periodicity AndAlso _
                       tTo.oDP.Compression > tFrom.oDP.Compression))

        If oSignals.HasTracks Then
            oSignals.ConvertTracks(tFrom.nPeriodicity, tFrom.nCompression, _
                                   tFrom.oDP, tTo.oDP, _
                                   bPreventCheating, bDownsample, _
                                   0, 0)
        End If

        If oSignals.HasVote Then
            oSignals.ConvertVoteLine(tFrom.nPeriodicity, tFrom.nCompression, _
                                     tFrom.oDP, tTo.oDP, _
                                     tTo.oSymbol, _
                                     tTo.tSettings.tCommissions, _
                                     bPreventCheating, bDownsample, _
                                     0, 0)
        End If

        If oSignals.HasFilters Then
            ' Filters are always converted with downsampling False, whatever the direction.
            oSignals.ConvertFilters(tFrom.nPeriodicity, tFrom.nCompression, _
                                   tFrom.oDP, tTo.oDP, _
                                   bPreventCheating, False)
        End If

        For i As Integer = 0 To oSignals.NumChildSignals - 1
            ConvertSignals(oSignals.ChildSignals(i), tFrom, tTo, bPreventCheating)
        Next i

    End Sub

    ''' <summary>
    ''' True only for classic confirmation blocks whose higher-timeframe method is current-bar or
    ''' align; every other block converts without prevention.
    ''' </summary>
    Private Function MustPreventCheating(ByVal oBlock As CStrategyBlockBase) As Boolean

        Dim bPreventCheating As Boolean = False

        If TypeOf oBlock Is CBlockClassicConfirmation Then
            If CType(oBlock, CBlockClassicConfirmation).HigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar Then
                bPreventCheating = True
            ElseIf CType(oBlock, CBlockClassicConfirmation).HigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign Then
                bPreventCheating = True
            End If
        End If

        Return bPreventCheating

    End Function

    ''' <summary>
    ''' Switches the working context to the block's own symbol when it differs from the previous
    ''' one. The new symbol comes from the previous symbol's confirm lookup and must be in the focus
    ''' list; the data series is fetched at the same timeframe over its full range, and the block's
    ''' result is fetched for it. Any failure returns False and the caller skips the block. When no
    ''' switch is needed it returns True and changes nothing.
    ''' </summary>
    Private Function AdjustSymbol(ByVal oTree As CVotingTree, _
                                  ByRef tPrevParams As TypeAnalyzeParams, _
                                  ByRef tParams As TypeAnalyzeParams) As Boolean

        If oTree.moBlock Is Nothing Then Return False

        ' CompareTo is case-sensitive, so a symbol written in different case counts as a change.
        If oTree.moBlock.Symbol.Trim.Length > 0 AndAlso _
           tPrevParams.oSymbol.Symbol.CompareTo(oTree.moBlock.Symbol) <> 0 Then

            ' New symbol, re-init objects. Not nice, but the worst case scenario (what would occur '
            ' if you have a strategy with 2 directly consecutive symbol changes) is that we spawn a 
            ' new BO after each symbol change and not simply the first time each starts Confirming
            ' and not following the symbol change signals...
            Dim tOTSymbol As ZenveLor.tSymbol
            ' The previous symbol's identity is packed into the tSymbol structure passed to
            ' GetConfirmSymbol.
            With tPrevParams.oSymbol
                tOTSymbol.sSymbol = .Symbol
                tOTSymbol.sCountry = .Country
                tOTSymbol.sExchange = .Exchange
                tOTSymbol.nSymbolType = .SymbolType
            End With
            tParams.oSymbol = tPrevParams.oSymbol.GetConfirmSymbol(oTree.moBlock.Symbol, "", "", -1, tOTSymbol, True, "CStrategyMain.AdjustSymbol")
            If tParams.oSymbol Is Nothing Then Return False

            With tParams.oSymbol
                If Not CType(tParams.oDP, CDP).IsSymbolInVTFocusList(.Symbol, .Country, .Exchange, .SymbolType) Then
                    Return False
                End If
            End With

            tPrevParams.bOptimize = tPrevParams.bOptimize
            ' Optimization state: the previous context takes over bOptimized from the working one,
            ' and the new symbol optimizes only if it was last optimized before the backtest end
            ' date, starting with bOptimized cleared.
            tPrevParams.tSettings.bOptimized = tParams.tSettings.bOptimized
            tParams.bOptimize = tParams.tSettings.dLastOptimized < tParams.tSettings.dBTEndDate
            tParams.tSettings.bOptimized = False

            tParams.oDP = tParams.oDP.GetDPEx(tParams.oSymbol.Symbol, tParams.oSymbol.Country, tParams.oSymbol.Exchange, tParams.oSymbol.SymbolType, tParams.nPeriodicity, tParams.nCompression)
            If tParams.oDP Is Nothing Then Return False

            ' The range restarts at record 0 and spans all records, since record numbers of the
            ' old series do not apply to the new one.
            tParams.nStartRec = 0
            tParams.nNumRec = tParams.oDP.NumRec

            If tParams.oResult IsNot Nothing Then tParams.oResult.Dispose()
            tParams.oResult = moResultsMgr.GetResult(oTree.moBlock.UniqueID, tParams.oDP.Symbol, tParams.oDP.Country, tParams.oDP.Exchange, tParams.oDP.SymbolType)
            If tParams.oResult Is Nothing Then Return False

            ' Marks this context as owning the new symbol, so its Dispose releases it.
            tParams.bSymbolChanged = True
        End If

        Return True

    End Function

    ''' <summary>
    ''' Moves the working context to the block's timeframe offset relative to tPrevParams' timeframe
    ''' and maps the record range onto the new series. Skipped when the block has no timeframe or
    ''' during aligned analysis with a nonzero nDynamicConfirmId. Example: a previous range starting
    ''' at 100 with 50 records ends at 149; if those records map to 20 and 29 in the new series, the
    ''' range becomes 20 with 10 records. Returns False only when
    ''' CStrategyBlockUtils.AdjustTimeFrame fails.
    ''' </summary>
    Private Function AdjustTimeframe(ByVal oTree As CVotingTree, _
                                     ByVal tPrevParams As TypeAnalyzeParams, _
                                     ByRef tParams As TypeAnalyzeParams) As Boolean

        If oTree.moBlock Is Nothing Then Return False

        If oTree.moBlock.Timeframe <> 0 AndAlso tParams.tSettings.nDynamicConfirmId = 0 Then

            Dim nStartRec As Integer
            Dim nEndRec As Integer
            Dim oPeriod As New CPeriod(tPrevParams.nPeriodicity, tPrevParams.nCompression)

            If Not CStrategyBlockUtils.AdjustTimeFrame(tPrevParams.oDP, _
                                                       mcolAllTimeframes, _
                                                       oTree.moBlock.Timeframe, _
                                                       oPeriod, _
                                                       tParams.oDP) Then
                Return False
            End If

            nStartRec = CStrategyBlockUtils.ConvertRecord(tPrevParams.oDP, _
                                               tParams.oDP, _
                                               tParams.nStartRec, _
                                               False, _
                                               False)

            ' A start before the new series begins is clamped to 0.
            If nStartRec < 0 Then nStartRec = 0

            nEndRec = CStrategyBlockUtils.ConvertRecord(tPrevParams.oDP, _
                                             tParams.oDP, _
                                             tParams.nStartRec + tParams.nNumRec - 1, _
                                             False, _
                                             False)

            tParams.nStartRec = nStartRec
            tParams.nNumRec = nEndRec - nStartRec + 1

            ' A negative length, or a range running past the last record, leaves the block with
            ' zero records to analyze.
            If tParams.nNumRec < 0 Or tParams.nStartRec + tParams.nNumRec > tParams.oDP.NumRec Then tParams.nNumRec = 0
            tParams.bTimeframeChanged = True
        End If

        Return True

    End Function


    ''' <summary>
    ''' Gets the voting tree of a block.
    ''' </summary>
    ''' <param name="oTree"></param>
    ''' <param name="sUniqueId"></param>
    ''' <returns>CVotingTree</returns>
    ''' <remarks></remarks>
    Private Function GetVotingTree(ByVal oTree As CVotingTree, ByVal sUniqueId As String) As CVotingTree

        ' Pre-order search: the node itself first, then each child subtree in order, returning the
        ' first match. oTree must not be Nothing here, unlike in GetVotingTreeForBlock.
        Dim oVotingTree As CVotingTree = Nothing

        ' Skip empty trees
        If oTree.moBlock Is Nothing Then Return Nothing

        ' Is this it
        If oTree.moBlock.UniqueID = sUniqueId Then Return oTree

        For i As Integer = 0 To oTree.maoTree.Length - 1
            ' Analyze child
            oVotingTree = GetVotingTree(oTree.maoTree(i), sUniqueId)
            If Not (oVotingTree Is Nothing) Then Exit For

        Next i

        Return oVotingTree

    End Function

    ''' <summary>
    ''' Returns base voting tree.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetVotingTree() As CVotingTree

        ' The live root is returned by reference, so changes a caller makes affect this strategy
        ' directly.
        Dim sNativeInfo As String = String.Empty

        Try
            Return moTree

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#End Region

#Region " Plot "

    ''' <summary>
    ''' Post-order walk: children plot before their parent. Each block gets its own stored result,
    ''' fetched and disposed around its Plot call, so the oResult passed in is replaced at every
    ''' node.
    ''' </summary>
    Private Sub PlotTree(ByVal oTree As CVotingTree, _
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
                         ByRef tSettings As TypeAnalyzeSettings)

        ' Skip empty trees
        If oTree.moBlock Is Nothing Then Exit Sub

        ' Plot children
        For i As Integer = 0 To oTree.maoTree.Length - 1
            PlotTree(oTree.maoTree(i), sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)

        Next i

        oResult = moResultsMgr.GetResult(oTree.moBlock.UniqueID, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
        oTree.moBlock.Plot(oTree.moBlock.UniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
        ' Disposed right after the block's Plot returns.
        oResult.Dispose()

    End Sub

    ''' <summary>
    ''' Same post-order walk as PlotTree, asking each block for its current stops with its own
    ''' stored result.
    ''' </summary>
    Private Sub CurrentStopsTree(ByVal oTree As CVotingTree, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oResult As CVotingResultBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oStopInfo As CStopInfoBase)

        ' Skip empty trees
        If oTree.moBlock Is Nothing Then Exit Sub

        ' Calculate children
        For i As Integer = 0 To oTree.maoTree.Length - 1
            CurrentStopsTree(oTree.maoTree(i), oDP, oSignals, oResult, tSettings, oStopInfo)

        Next i

        oResult = moResultsMgr.GetResult(oTree.moBlock.UniqueID, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
        oTree.moBlock.GetCurrentStops(oTree.moBlock.UniqueID, oDP, oSignals, oResult, tSettings, oStopInfo)
        oResult.Dispose()

    End Sub

#End Region

#Region " Misc "

    ''' <summary>
    ''' Returns the later of dMaxDate and every block's SettingsDate in the subtree, visited
    ''' pre-order; an empty node returns dMaxDate unchanged and its children are not visited.
    ''' </summary>
    Private Function GetMaxSettingsDate(ByVal oTree As CVotingTree, ByVal dMaxDate As Date) As Date

        ' Skip empty trees
        If oTree.moBlock Is Nothing Then Return dMaxDate
        If oTree.moBlock.SettingsDate > dMaxDate Then dMaxDate = oTree.moBlock.SettingsDate

        ' Analyze children
        For i As Integer = 0 To oTree.maoTree.Length - 1
            ' Analyze child
            dMaxDate = GetMaxSettingsDate(oTree.maoTree(i), dMaxDate)

        Next i

        Return dMaxDate

    End Function

    ''' <summary>
    ''' Walks the old tree and deletes the saved settings of each block whose UniqueID no longer
    ''' exists in the new tree; blocks kept in the new tree are left alone. Example: old blocks A,
    ''' B, C and new blocks A, C delete only B's settings.
    ''' </summary>
    Private Sub CleanupSettings(ByVal oPreviousTree As CVotingTree, ByVal oNewTree As CVotingTree, ByVal sPath As String)

        If oNewTree Is Nothing Then Exit Sub
        If oPreviousTree Is Nothing Then Exit Sub
        If oPreviousTree.moBlock Is Nothing Then Exit Sub

        Dim sBlockID As String

        sBlockID = oPreviousTree.moBlock.UniqueID

        If Not oNewTree.Exists(sBlockID) Then oPreviousTree.moBlock.DeleteSettings(sPath)

        ' Analyze children
        For i As Integer = 0 To oPreviousTree.maoTree.Length - 1
            CleanupSettings(oPreviousTree.maoTree(i), oNewTree, sPath)

        Next i

    End Sub

    ''' <summary>
    ''' Folds the block flags over the tree: mechanical exits and no-optimization by AND,
    ''' uses-options by OR. The caller's starting values take part, so True, True, False are the
    ''' neutral starts. Unlike many walks here, an empty node does not stop the descent into its
    ''' children.
    ''' </summary>
    Private Sub GetStrategyInfoFromTree(ByVal oTree As CVotingTree, _
                                        ByRef bMechanicalExits As Boolean, _
                                        ByRef bNoOptimization As Boolean, _
                                        ByRef bUsesOptions As Boolean)

        ' Analysise block
        If oTree.moBlock IsNot Nothing Then
            bMechanicalExits = bMechanicalExits And oTree.moBlock.MechanicalExits
            bNoOptimization = bNoOptimization And oTree.moBlock.NoOptimization
            bUsesOptions = bUsesOptions Or oTree.moBlock.UsesOptions
        End If

        ' Analyze children
        For i As Integer = 0 To oTree.maoTree.Length - 1
            GetStrategyInfoFromTree(oTree.maoTree(i), bMechanicalExits, bNoOptimization, bUsesOptions)

        Next i

    End Sub

    ''' <summary>
    ''' Gives every block in the tree the same timeframe arrays, parent before children; an empty
    ''' node ends its subtree.
    ''' </summary>
    Private Sub SetTimeFramesTree(ByVal oTree As CVotingTree, ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)

        If oTree Is Nothing Then Exit Sub

        ' Skip empty trees
        If oTree.moBlock Is Nothing Then Exit Sub

        ' Set timeframes
        oTree.moBlock.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)

        ' Analyze children
        For i As Integer = 0 To oTree.maoTree.Length - 1
            SetTimeFramesTree(oTree.maoTree(i), nNumPCs, anPeriodicity, anCompression)

        Next i

    End Sub

#End Region

#Region " Block Symbols "

    ''' <summary>
    ''' Returns unique added symbols used in the strategy, might include foreign currencies.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBlockSymbols() As String()

        Dim sNativeInfo As String = String.Empty

        Try

            ' The result is an empty array when no block names a symbol.
            Dim asSymbols() As String = New String() {}
            Dim sSymbol As String = GetBlockSymbol(moTree)
            If sSymbol.Length > 0 Then
                ' A child whose own symbol is empty returns text starting with "|", which doubles
                ' the separator when joined. Example: root "A", a child with no symbol and a
                ' grandchild "B" give "A||B", reduced here to "A|B".
                Do While sSymbol.IndexOf("||") >= 0
                    sSymbol = sSymbol.Replace("||", "|")
                Loop

                ' Drops the leading separator, present when the root block has no symbol
                ' of its own. Example: "|EURUSD|GBPUSD" gives {"EURUSD",
                ' "GBPUSD"}.
                sSymbol = sSymbol.TrimStart("|"c)
                ' Repeated symbols are not removed; a symbol named by two blocks appears twice in
                ' the array.
                asSymbols = sSymbol.Split("|"c)
            End If

            Return asSymbols

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns unique added symbols used in the tree, might include foreign currencies.
    ''' </summary>
    ''' <param name="oTree"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBlockSymbol(ByVal oTree As CVotingTree) As String

        ' Filter and confirmation blocks report SymbolEx, other blocks Symbol; child texts are
        ' appended in pre-order, each after a "|" separator, and empty child texts are skipped.
        Dim sSymbol As String = ""
        Dim sSubSymbol As String = ""

        ' Skip empty trees
        If oTree.moBlock Is Nothing Then Return ""

        If TypeOf (oTree.moBlock) Is CBlockFilter Then
            sSymbol = DirectCast(oTree.moBlock, CBlockFilter).SymbolEx
        ElseIf TypeOf (oTree.moBlock) Is CBlockClassicConfirmation Then
            sSymbol = DirectCast(oTree.moBlock, CBlockClassicConfirmation).SymbolEx
        Else
            sSymbol = oTree.moBlock.Symbol
        End If

        ' Analyze children
        For i As Integer = 0 To oTree.maoTree.Length - 1
            sSubSymbol = GetBlockSymbol(oTree.maoTree(i))
            If sSubSymbol.Length > 0 Then sSymbol &= "|" & sSubSymbol

        Next

        Return sSymbol

    End Function

#End Region

#Region " Multiple Timeframe Analysis "

    ''' <summary>
    ''' Returns True, if strategy has any analysis across multiple time frames.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasAnalysisAcrossMultipleTimeframes() As Boolean

        Dim sNativeInfo As String = String.Empty

        Try
            Return HasAnalysisAcrossMultipleTimeframes(moTree)

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns True, if strategy has any analysis across multiple time frames.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HasAnalysisAcrossMultipleTimeframes(ByVal oTree As CVotingTree) As Boolean

        ' Filter and confirmation blocks are judged by TimeframeEx, all others by Timeframe; any
        ' nonzero value, positive or negative, counts. The search is pre-order and stops at an
        ' empty node.
        If oTree.moBlock Is Nothing Then Return False
        If TypeOf oTree.moBlock Is CBlockFilter Then
            If CType(oTree.moBlock, CBlockFilter).TimeframeEx <> 0 Then Return True

        ElseIf TypeOf oTree.moBlock Is CBlockClassicConfirmation Then
            If CType(oTree.moBlock, CBlockClassicConfirmation).TimeframeEx <> 0 Then Return True

        ElseIf oTree.moBlock.Timeframe <> 0 Then
            Return True

        End If

        ' Analyze children
        For i As Integer = 0 To oTree.maoTree.Length - 1
            If HasAnalysisAcrossMultipleTimeframes(oTree.maoTree(i)) Then Return True

        Next

        Return False

    End Function

#End Region

#Region " Load/Save "

    ''' <summary>
    ''' Overload without an open database; passes Nothing for both the DAO database and the
    ''' connection.
    ''' </summary>
    Private Sub LoadSettingsTree(ByVal oTree As CVotingTree, _
                                 ByVal sStrategyPath As String, _
                                 ByVal sProfilePath As String, _
                                 ByVal sResultsPath As String, _
                                 ByVal sStrategyPassWord As String)


        LoadSettingsTree(oTree, sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Loads the block's settings before its children's, all from the same strategy file and with
    ''' the same database objects; an empty node ends the walk for its subtree.
    ''' </summary>
    Private Sub LoadSettingsTree(ByVal oTree As CVotingTree, _
                                       ByVal sStrategyPath As String, _
                                       ByVal sProfilePath As String, _
                                       ByVal sResultsPath As String, _
                                       ByVal sStrategyPassWord As String, _
                                       ByRef oDB As dao.Database, _
                                       ByRef oADOConn As OleDbConnection)


        ' Skip empty trees
        If oTree.moBlock Is Nothing Then Exit Sub

        ' Load settings for this tree
        oTree.moBlock.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)

        ' Load settings for children
        For i As Integer = 0 To oTree.maoTree.Length - 1
            LoadSettingsTree(oTree.maoTree(i), sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)

        Next i

    End Sub

    ''' <summary>
    ''' Public so callers can save any subtree; parent first, then children, each recursive call
    ''' with its own filtered catch.
    ''' </summary>
    Public Sub SaveSettingsTree(ByVal oTree As CVotingTree, ByVal sPath As String, ByVal bResave As Boolean)

        Dim sNativeInfo As String = String.Empty

        Try
            ' Skip empty trees
            If oTree.moBlock Is Nothing Then Exit Sub

            ' Save settings for this tree
            oTree.moBlock.SaveSettings(sPath, bResave)

            ' Save settings for children
            For i As Integer = 0 To oTree.maoTree.Length - 1
                SaveSettingsTree(oTree.maoTree(i), sPath, bResave)

            Next i

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

#End Region


#Region " IDisposable "

    ''' <summary>
    ''' Disposes every reachable block that implements IDisposable, then both results managers;
    ''' moTree itself keeps its reference.
    ''' </summary>
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose

        Dim sNativeInfo As String = String.Empty

        Try
            DisposeTree(moTree)

            If moResultsMgr IsNot Nothing Then moResultsMgr.Dispose()
            If moResultsMgrDSS IsNot Nothing Then moResultsMgrDSS.Dispose()

        Catch exc As System.Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Parent before children; an empty node stops the walk, so blocks below it are not reached.
    ''' </summary>
    Private Sub DisposeTree(ByVal oTree As CVotingTree)

        If oTree Is Nothing Then Exit Sub

        ' Skip empty trees
        If oTree.moBlock Is Nothing Then Exit Sub

        ' Dispose object

        If TypeOf oTree.moBlock Is IDisposable Then
            DirectCast(oTree.moBlock, IDisposable).Dispose()

        End If

        ' Dispose children
        For i As Integer = 0 To oTree.maoTree.Length - 1
            DisposeTree(oTree.maoTree(i))

        Next i

    End Sub

#End Region

End Class

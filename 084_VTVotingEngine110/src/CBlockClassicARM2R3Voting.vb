' Combines a voting block and an ARM2 Release 3 block into one strategy block, so the editor and
' engine treat the pair as a single unit. The voting block always runs first, and the ARM2R3 block
' runs second on the same signals and score arrays; the descriptive text says the second stage
' filters what voting produced. Almost every lifecycle call (load, save, delete, timeframes, plot,
' analyze) is forwarded to both children in that order. SynchronizeVoteProperties is called after
' each change of the children's settings, to copy the voting tolerance into the ARM2R3 block and
' force the voting method to enuAny. Each public member's error handler catches only exceptions
' for which FilterNativeException returns True; others propagate to the caller.
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports ZenveLor
Imports VelnoMex.modSignals
Imports VTGraphs110.modGraph
Imports VTReportingEngine110.modReportEngineAPI
Imports VTVotingEngine110.modMain
Imports VTDataStoreAPI110.modDataStoreAPI
Imports OleDb

<Serializable()>Public Class CBlockClassicARM2R3Voting
    Inherits CStrategyBlockBase
    Implements IDisposable
    Implements ISerializable

    ''' <summary>
    ''' Voting child. The constructors always create or restore it as a CBlockVoting, and the casts
    ''' in SynchronizeVoteProperties, EditSettingsEx and DoVoteProbe depend on that.
    ''' </summary>
    Private moVote As CStrategyBlockBase
    ''' <summary>
    ''' ARM2R3 child. It is always a CBlockARM2R3, which the same casts depend on. Its tolerance is
    ''' not edited on its own here; it is copied from moVote.
    ''' </summary>
    Private moARM2R3 As CStrategyBlockBase

    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
        ' The children are built before syncing, because SynchronizeVoteProperties casts and reads
        ' both and would fail on Nothing.
        moVote = New CBlockVoting
        moARM2R3 = New CBlockARM2R3
        SynchronizeVoteProperties()
    End Sub

    ''' <summary>
    ''' Deserialization constructor. It restores both children from the keys written by
    ''' GetObjectData, then re-applies the shared settings, since Tolerance and VoteMethod are
    ''' forced rather than trusted from the stream.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        ' The key names and the CBlockVoting and CBlockARM2R3 types must match those written in
        ' GetObjectData, or GetValue throws and the block cannot be restored.
        moVote = CType(oData.GetValue("moVote", GetType(CBlockVoting)), CBlockVoting)
        moARM2R3 = CType(oData.GetValue("moARM2R3", GetType(CBlockARM2R3)), CBlockARM2R3)
        SynchronizeVoteProperties()
    End Sub

    ''' <summary>
    ''' Writes only the two children. The block's own state, such as msUniqueID, is not stored here,
    ''' so after restore it exists only in whatever the children serialized themselves.
    ''' </summary>
    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)>Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        oData.AddValue("moVote", moVote, GetType(CBlockVoting))
        oData.AddValue("moARM2R3", moARM2R3, GetType(CBlockARM2R3))
    End Sub

    ''' <summary>
    ''' The interface member is implemented privately and forwards to the protected GetObjectData,
    ''' so both paths write the same two entries.
    ''' </summary>
    Private Sub iGetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
        GetObjectData(oData, oContext)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Const sPROC As String = "CVoteARM2R3.Dispose"
        Dim sEXMsg As String = String.Empty
        Try
            ' Each child is disposed only if it implements IDisposable. Voting is disposed before
            ' ARM2R3, and an exception from the first stops the second.
            If TypeOf moVote Is IDisposable Then CType(moVote, IDisposable).Dispose()
            If TypeOf moARM2R3 Is IDisposable Then CType(moARM2R3, IDisposable).Dispose()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    'Unique Name aka Label
    Public Overrides Function Name() As String
        Const sPROC As String = "CVoteARM2R3.Name"
        Dim sEXMsg As String = String.Empty
        Try
            Name = "ARM2R3"
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Function

    ''' <summary>
    ''' The getter returns the block's own msUniqueID. The setter also pushes the value into both
    ''' children, so all three always carry the same ID after any set.
    ''' </summary>
    Public Overrides Property UniqueID() As String
        Get
            Const sPROC As String = "CVoteARM2R3.get_UniqueID"
            Dim sEXMsg As String = String.Empty
            Try
                UniqueID = msUniqueID
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
            End Try
        End Get
        Set(ByVal sUniqueID As String)
            msUniqueID = sUniqueID
            moVote.UniqueID = sUniqueID
            moARM2R3.UniqueID = sUniqueID
        End Set
    End Property

    'Text Shown in Lists
    Public Overrides Function Description() As String
        Const sPROC As String = "CVoteARM2R3.Description"
        Dim sEXMsg As String = String.Empty
        Try
            Description = TL("ARM2 Release 3 Voting")
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Function

    'The text shown in tooltips
    Public Overrides Function LongDescription() As String
        Const sPROC As String = "CVoteARM2R3.LongDescription"
        Dim sEXMsg As String = String.Empty
        Try
            LongDescription = TL("Vote arrays of signals and generates a voteline. Then filter the signals using the ARM2 Release 3 Neural Networks.")
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns a fixed value and does not ask either child, so the combined block is not tied to a
    ''' single instrument.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Const sPROC As String = "CVoteARM2R3.Symbol"
            Dim sEXMsg As String = String.Empty
            Try
                Symbol = ""
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns a fixed 0 rather than either child's timeframe. The timeframes actually used are
    ''' pushed into the children through SetTimeFrames.
    ''' </summary>
    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Const sPROC As String = "CVoteARM2R3.get_Timeframe"
            Dim sEXMsg As String = String.Empty
            Try
                Timeframe = 0
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only the voting child decides whether several inputs may connect, since it is the stage that
    ''' receives the incoming signal arrays.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Const sPROC As String = "CVoteARM2R3.AcceptsMultipleConnections"
            Dim sEXMsg As String = String.Empty
            Try
                AcceptsMultipleConnections = moVote.AcceptsMultipleConnections
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Const sPROC As String = "CVoteARM2R3.HasTracks"
            Dim sEXMsg As String = String.Empty
            Try
                ' VB Or does not short-circuit, so both children's properties are always read. The
                ' result is True if either child has tracks; the same applies to HasVote and
                ' HasFilters below.
                HasTracks = moVote.HasTracks Or moARM2R3.HasTracks
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Const sPROC As String = "CVoteARM2R3.HasVote"
            Dim sEXMsg As String = String.Empty
            Try
                HasVote = moVote.HasVote Or moARM2R3.HasVote
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Const sPROC As String = "CVoteARM2R3.HasFilters"
            Dim sEXMsg As String = String.Empty
            Try
                HasFilters = moVote.HasFilters Or moARM2R3.HasFilters
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
            End Try
        End Get
    End Property
    '******************** DIRTY?? **************************************************************************************
    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            Const sPROC As String = "CVoteARM2R3.Dirty"
            Dim sEXMsg As String = String.Empty
            Try
                ' The block counts as changed when either child reports unsaved changes, so saving
                ' is offered if only one of the two stages was edited.
                Dirty = (moVote.Dirty Or moARM2R3.Dirty)
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property SettingsDate() As Date
        Get
            Const sPROC As String = "CVoteARM2R3.SettingsDate"
            Dim sEXMsg As String = String.Empty
            Try
                ' Reports the newer of the two children's settings dates by comparing OLE
                ' Automation values. For example, 40000.5 for voting and 40002.0 for ARM2R3 gives
                ' 40002.0. If the getter's error handler fires, the property returns the default
                ' Date.
                SettingsDate = Date.FromOADate(Math.Max(moVote.SettingsDate.ToOADate, moARM2R3.SettingsDate.ToOADate))
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Stand-alone variant. It passes Nothing for both the DAO database and the OLE DB connection
    ''' to the full overload, so each child opens its own storage.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Const sPROC As String = "CVoteARM2R3.LoadSettings"
        Dim sEXMsg As String = String.Empty
        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg)
        End Try
    End Sub

    'Load Settings meant for the Strategy file (which share the same connection/file/etc with other components of the strategy)
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDbConnection)
        Const sPROC As String = "CVoteARM2R3.LoadSettings"
        Dim sEXMsg As String = String.Empty
        Try
            ' Voting loads before ARM2R3 so that the sync below copies the freshly loaded voting
            ' tolerance over whatever tolerance the ARM2R3 block loaded for itself.
            moVote.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
            moARM2R3.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
            ' This must run after both loads. Otherwise ARM2R3 keeps its own stored tolerance and
            ' the voting method may not be enuAny.
            SynchronizeVoteProperties()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Const sPROC As String = "CVoteARM2R3.SaveSettings"
        Dim sEXMsg As String = String.Empty
        Try
            ' Both children save to the same path and reuse flag. The sync afterwards changes only
            ' in-memory values, not what was just written.
            moVote.SaveSettings(sPath, bReSave)
            moARM2R3.SaveSettings(sPath, bReSave)
            SynchronizeVoteProperties()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the rules that link the two children: ARM2R3 always uses the voting block's Tolerance,
    ''' and voting always uses enuAny. It has no error handler of its own, so a failed cast goes to
    ''' the caller's handler.
    ''' </summary>
    Private Sub SynchronizeVoteProperties()
        Dim oARM2R3 As CBlockARM2R3
        Dim oVote As CBlockVoting

        oARM2R3 = CType(moARM2R3, CBlockARM2R3)
        oVote = CType(moVote, CBlockVoting)

        oARM2R3.Tolerance = oVote.Tolerance

        oVote.VoteMethod = CBlockVoting.enuVoteMethod.enuAny
    End Sub

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Const sPROC As String = "CVoteARM2R3.DeleteSettings"
        Dim sEXMsg As String = String.Empty
        Try
            ' Removes both children's stored settings from the same path, in the same order used
            ' for saving.
            moVote.DeleteSettings(sPath)
            moARM2R3.DeleteSettings(sPath)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to EditSettingsEx with Nothing for both delegates, so the parameter refusal in
    ''' EditSettingsEx is never triggered from here and delAddBlock is not passed on.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Const sPROC As String = "CVoteARM2R3.EditSettings"
        Dim sEXMsg As String = String.Empty
        Try
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg)
        End Try
    End Function

    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Const sPROC As String = "CVoteARM2R3.EditSettingsEx"
        Dim sEXMsg As String = String.Empty
        Try
            Dim bReturn As Boolean
            Dim frm As frmBlockClassicARM2R3Voting
            Dim oARM2R3 As CBlockARM2R3
            Dim oVote As CBlockVoting

            oVote = CType(moVote, CBlockVoting)
            oARM2R3 = CType(moARM2R3, CBlockARM2R3)

            ' The dialog opens if any one of the three ARM2 licences (stocks, futures, funds) is
            ' held. Analyze checks again per symbol type, so editing can be allowed where running
            ' is not.
            If Not (goSecurity.AuthorizedARM2Stocks Or goSecurity.AuthorizedARM2Futures Or goSecurity.AuthorizedARM2Funds) Then
                MsgBox(TL("You're not authorized to use ARM2."), MsgBoxStyle.Exclamation, "Not Authorized")
                Return False
            End If

            ' This block exposes no tunable parameters (GetParameterList adds none), so any
            ' request from the Strategy Wizard is refused with False before any UI is built.
            If delAddParam IsNot Nothing Then
                MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."),
                    MsgBoxStyle.Information,
                    TL("Strategy Wizard"))
                Return False
            End If

            frm = New frmBlockClassicARM2R3Voting
            ' The read-only flag is copied to the form before the child controls are initialised,
            ' so both sub-editors start in the right mode.
            frm.BlockReadOnly = BlockReadOnly

            ' Each child fills its own control embedded in the shared form. The voting control
            ' gets fixed flags, and the ARM2R3 control gets the strategy path.
            oVote.InitUI(frm.ctlBlockVoting1, False, False, True, Nothing)
            oARM2R3.InitUI(frm.ctlBlockARM2R31, sPath)

            ' Values are read back and re-synced only when the user confirms with OK. On cancel
            ' both children keep their previous settings, and the result is False.
            bReturn = frm.ShowDialog = System.Windows.Forms.DialogResult.OK
            If bReturn Then
                oVote.GetValuesFromUI(frm.ctlBlockVoting1)
                oARM2R3.GetValuesFromUI(frm.ctlBlockARM2R31)
                SynchronizeVoteProperties()
            End If
            ' The ARM2R3 control is terminated, and the form disposed, whether the dialog was
            ' accepted or cancelled.
            frm.ctlBlockARM2R31.Terminate()
            frm.Dispose()

            EditSettingsEx = bReturn
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Function

    ''' <summary>
    ''' The same ByRef arrays go to voting first and then ARM2R3, so any change the voting block
    ''' makes to them is what the ARM2R3 block receives.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Const sPROC As String = "CVoteARM2R3.SetTimeFrames"
        Dim sEXMsg As String = String.Empty
        Try
            moVote.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
            moARM2R3.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds nothing to colList, which matches the Strategy Wizard refusal in EditSettingsEx.
    ''' SetParameters and SetBlocks below likewise change nothing.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As System.Collections.SortedList)
        Const sPROC As String = "CVoteARM2R3.GetParameterList"
        Dim sEXMsg As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As System.Collections.SortedList)
        Const sPROC As String = "CVoteARM2R3.SetParameters"
        Dim sEXMsg As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        Const sPROC As String = "CVoteARM2R3.SetBlocks"
        Dim sEXMsg As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        Const sPROC As String = "CVoteARM2R3.Plot"
        Dim sEXMsg As String = String.Empty
        Try
            ' Both children draw into the same plot object with identical arguments, voting first.
            moVote.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
            moARM2R3.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Const sPROC As String = "CVoteARM2R3.ClickVote"
        Dim sEXMsg As String = String.Empty
        Try
            ' Left button (1) with no modifier opens the voting assistant, and left button with
            ' modifier 1 opens the combined probe. Every other button or modifier combination is
            ' ignored.
            If nButton = 1 And nShift = 0 Then
                DoAssistant(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, tSettings, nPeriodicity, nCompression, lRec, sStrategyPath)
            ElseIf nButton = 1 And nShift = 1 Then
                ' The probe receives the backtest end date from tSettings, which only the ARM2R3
                ' probe setup uses.
                DoVoteProbe(oSignals, tSettings.dBTEndDate, oDP, lRec, oSymbol)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        Const sPROC As String = "CVoteARM2R3.ClickTrack"
        Dim sEXMsg As String = String.Empty
        Try
            ' Track clicks go only to the voting child. The ARM2R3 child never sees them.
            moVote.ClickTrack(nButton, nShift, sUniqueID, oDP, oResult, oSignals, nPeriodicity, nCompression, tSettings, sName, nType)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Const sPROC As String = "CVoteARM2R3.Analyze"
        Dim sEXMsg As String = String.Empty
        Try
            ' Authorisation is checked for the data's symbol type. If it fails, the method returns
            ' silently, and oSignals and both score arrays are left exactly as the caller passed
            ' them.
            If Not goSecurity.AuthorizedARM2(oDP.SymbolType) Then
                Exit Sub
            End If

            ' Voting must run first. oSignals and the score arrays are ByRef and shared, so ARM2R3
            ' receives them already voted; swapping the two calls would filter unvoted data.
            moVote.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, anScoreLong, anScoreShort)
            moARM2R3.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, anScoreLong, anScoreShort)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sEXMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEXMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reuses the voting child's own click handling for the assistant and passes Nothing for the
    ''' symbol. The ARM2R3 child takes no part in this.
    ''' </summary>
    Private Sub DoAssistant(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        moVote.ClickVote(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, tSettings, Nothing, nPeriodicity, nCompression, lRec, sStrategyPath)
    End Sub

    Private Sub DoVoteProbe(ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As Date, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal oSymbol As INSSymbol)
        Dim nOption As enuSigSign
        Dim ctlARM2R3Probe As ctlBlockARM2R3Probe
        Dim ctlVotingProbe As ctlBlockVotingProbe
        Dim frm As frmBlockClassicARM2R3Probe
        Dim oARM2R3 As CBlockARM2R3
        Dim oVote As CBlockVoting

        ' Exits without showing anything when nRec is outside 0 through NumRec-1. For example,
        ' with NumRec = 500, nRec = 500 or -1 exits, while 499 opens the probe.
        If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub

        ' The form is constructed with the two probe-control variables, which are then given to
        ' the two children's SetupVoteProbe calls below.
        frm = New frmBlockClassicARM2R3Probe(ctlVotingProbe, ctlARM2R3Probe)

        oVote = CType(moVote, CBlockVoting)
        oARM2R3 = CType(moARM2R3, CBlockARM2R3)

        ' Voting is set up first, and the same nOption variable is then passed to the ARM2R3
        ' setup. The ARM2R3 setup also receives the backtest end date and the symbol.
        oVote.SetupVoteProbe(ctlVotingProbe, oSignals, oDP, nRec, nOption)
        oARM2R3.SetupVoteProbe(ctlARM2R3Probe, oSignals, dBTEndDate, oDP, nRec, oSymbol, nOption)

        ' The probe is modal. The form is disposed as soon as it closes, and nothing from it is
        ' read back into either child.
        frm.ShowDialog()
        frm.Dispose()
    End Sub

End Class

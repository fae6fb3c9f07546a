' Combines two inner blocks into one "Confirm" strategy block: a system-testing block that
' produces voted signals and a confirmation block that then works on those signals. Most members
' forward the call to the systems block first and then to the confirmation block, or join their
' two answers with Or. Analyze is the core. It may run the systems block on a different symbol, or
' on a relative timeframe taken from mcolTimeframes, and convert the resulting tracks back onto
' the caller's bars. It then runs the confirmation block on the caller's original inputs.
' SetTimeFrames must have filled mcolTimeframes before any timeframe-shifted analysis can succeed,
' and HigherTimeframesMethod is copied from the systems block into the confirmation block on load
' and after editing. Public members log exceptions that FilterNativeException accepts and do not
' rethrow them, so the caller then gets the member's default value.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex
Imports VelnoMex.CStrategyBlockUtils

''' <summary>
''' Serialization is custom (ISerializable), so only the values written in GetObjectData survive a
''' round trip.
''' </summary>
<Serializable()> _
Public Class CBlockClassicConfirmation
    Inherits CStrategyBlockBase
    Implements ISerializable

    ''' <summary>
    ''' Inner block that owns the trading systems. It supplies Symbol, Timeframe, Description,
    ''' NoOptimization and the signals that the confirmation step works on.
    ''' </summary>
    Private moSystems As CBlockSystemTesting
    ''' <summary>
    ''' Inner block that confirms the systems' signals. It holds HigherTimeframesMethod and the
    ''' ToleranceBefore/ToleranceAfter values used when tracks are converted.
    ''' </summary>
    Private moConfirmation As CBlockConfirmation

    ''' <summary>
    ''' Passed to moSystems.InitUI when the edit dialog opens. It is not among the serialized
    ''' values, so a deserialized block has it False.
    ''' </summary>
    Private mbHigherTimeframesEnteringBlock As Boolean


#Region " Serialization "
    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
        ' Both inner blocks exist from construction on, because the forwarding members dereference
        ' them without checking for Nothing (Description is the one that checks).
        moSystems = New CBlockSystemTesting
        moConfirmation = New CBlockConfirmation
    End Sub

    ''' <summary>
    ''' Reads the two inner blocks under the same keys GetObjectData writes; renaming a key on one
    ''' side breaks loading of saved blocks. mcolTimeframes and the higher-timeframe flag are not
    ''' restored here.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)

        moSystems = DirectCast(oData.GetValue("moSystems", GetType(CBlockSystemTesting)), CBlockSystemTesting)
        moConfirmation = DirectCast(oData.GetValue("moConfirmation", GetType(CBlockConfirmation)), CBlockConfirmation)


    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, _
            SerializationFormatter:=True)> _
    Protected Overloads Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

        ' The type passed to AddValue must match the type the deserialization constructor asks
        ' GetValue for.
        oData.AddValue("moSystems", moSystems, GetType(CBlockSystemTesting))
        oData.AddValue("moConfirmation", moConfirmation, GetType(CBlockConfirmation))

    End Sub
#End Region


    ''' <summary>
    ''' Fixed display name, also returned as VBAScriptNotifyName. The Try/When pattern used here
    ''' recurs in every public member: the filter collects native exception details into sNativeInfo
    ''' for LogError.
    ''' </summary>
    Public Overrides Function Name() As String
        Dim sNativeInfo As String = String.Empty

        Try
            Name = "Confirm"
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The getter returns the ID stored in the base field msUniqueID.
    ''' </summary>
    Public Overrides Property UniqueID() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                UniqueID = msUniqueID
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal vData As String)



            ' The setter stores the ID and pushes the same value into both inner blocks, so all
            ' three share one ID for settings and tracks. Unlike the getter, it has no exception
            ' handler.
            msUniqueID = vData
            moSystems.UniqueID = vData
            moConfirmation.UniqueID = vData


        End Set
    End Property

    Public Overrides Function Description() As String
        Dim sNativeInfo As String = String.Empty

        Try
            ' Falls back to a translated generic text only when the systems block is missing.
            If Not moSystems Is Nothing Then
                Description = moSystems.Description()
            Else
                Description = TL("Confirms signals")
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function LongDescription() As String
        Dim sNativeInfo As String = String.Empty

        Try
            LongDescription = TL("Performs signal's confirmaton between different signals lines, that can be the same periodicity or different periodicities")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' At this outer level the block reports no symbol of its own. Code in the same assembly reads
    ''' the inner one through SymbolEx.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Symbol = ""
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Exposes the systems block's symbol. Analyze treats a non-blank value as a request to run the
    ''' systems on that other symbol.
    ''' </summary>
    Friend ReadOnly Property SymbolEx() As String
        Get
            SymbolEx = moSystems.Symbol
        End Get
    End Property

    ''' <summary>
    ''' Reported as 0 outwardly. The real relative timeframe lives in the systems block and is read
    ''' through TimeframeEx.
    ''' </summary>
    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Timeframe = 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Relative timeframe of the systems block. Analyze treats 0 as the strategy's own timeframe,
    ''' positive as a step up in mcolTimeframes, and negative as its own case for tolerance and
    ''' alignment.
    ''' </summary>
    Friend ReadOnly Property TimeframeEx() As Integer
        Get
            TimeframeEx = moSystems.Timeframe
        End Get
    End Property

    ''' <summary>
    ''' Read from the confirmation block, which gets it from the systems block in LoadSettings and
    ''' EditSettingsEx and may have it forced to enuAlign in Analyze.
    ''' </summary>
    Public ReadOnly Property HigherTimeframesMethod() As enuHigherTimeframesMethod
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                HigherTimeframesMethod = moConfirmation.HigherTimeframesMethod
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only stored here; EditSettingsEx hands it to the systems block's UI.
    ''' </summary>
    Public Property HigherTimeframesEnteringBlock() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                HigherTimeframesEnteringBlock = mbHigherTimeframesEnteringBlock
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bVal As Boolean)
            mbHigherTimeframesEnteringBlock = bVal
        End Set
    End Property

    ''' <summary>
    ''' Only the confirmation block decides whether several inputs may connect.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                AcceptsMultipleConnections = moConfirmation.AcceptsMultipleConnections
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' VB Or here is not short-circuit, so both inner blocks are always queried; the
                ' same holds for HasVote, HasFilters and Dirty.
                HasTracks = (moSystems.HasTracks Or moConfirmation.HasTracks)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                HasVote = (moSystems.HasVote Or moConfirmation.HasVote)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                HasFilters = (moSystems.HasFilters Or moConfirmation.HasFilters)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' The composite needs saving as soon as either inner block has changes.
                Dirty = (moSystems.Dirty Or moConfirmation.Dirty)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property SettingsDate() As Date
        Get

            Dim dDate As Date
            Dim sNativeInfo As String = String.Empty

            Try
                dDate = moSystems.SettingsDate
                ' Takes the later of the two inner dates by comparing OLE automation values. For
                ' example, if the systems block was set on a Monday and the confirmation block on
                ' the Tuesday after, the Tuesday is returned.
                SettingsDate = Date.FromOADate(System.Math.Max(dDate.ToOADate, moConfirmation.SettingsDate.ToOADate))
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Convenience overload with no open DAO database or OLE DB connection; it passes Nothing for
    ''' both.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sNativeInfo As String = String.Empty

        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDb.OleDbConnection)
        Dim sNativeInfo As String = String.Empty

        Try
            ' The systems block loads first, because the two lines after the confirmation block's
            ' load copy its HigherTimeframesMethod and read its Timeframe.
            moSystems.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)

            moConfirmation.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
            moConfirmation.HigherTimeframesMethod = moSystems.HigherTimeframesMethod
            ' A negative systems timeframe overrides any saved ToleranceAfter. For example, with
            ' Timeframe -1 the confirmation block always ends up with ToleranceAfter 0.
            If moSystems.Timeframe < 0 Then moConfirmation.ToleranceAfter = 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Both inner blocks write to the same strategy file, each under its own entries.
            moSystems.SaveSettings(sPath, bReSave)
            moConfirmation.SaveSettings(sPath, bReSave)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Removes both inner blocks' entries from the given settings file, systems block
            ' first.
            moSystems.DeleteSettings(sPath)
            moConfirmation.DeleteSettings(sPath)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Plain edit entry point. It drops delAddBlock and passes Nothing for both delegates, so no
    ''' finder parameters are registered from this path.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ' 1.1.12 used for the new MAKER Facility
    ' 1.1.8: new 2nd parameter to pass the Strategy's Path 
    ' NEW v11.1.17: AddBlock delegate 
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean


        ' Opens one modal form that hosts a control for each inner block. The inner blocks' values
        ' are written back only when the dialog returns OK.
        Dim bAns As Boolean
        Dim dsTracks As DataSet
        Dim dtFilters As DataTable
        Dim dtVotes As DataTable
        Dim frmT As frmBlockClassicConfirmation
        Dim oNewIni As VelnoMex.CIni
        Dim sNativeInfo As String = String.Empty

        Dim delAddParameter As DelegateAddStrategyFinderParameter = Nothing

        Try
            frmT = New frmBlockClassicConfirmation
            ' The caller's delegate is kept in the base field, and a local wrapper pointing at
            ' AddStrategyFinderParameters is made only when one was supplied. Otherwise both inner
            ' UIs get Nothing.
            mdelAddParam = delAddParam

            frmT.BlockReadOnly = BlockReadOnly
            If Not mdelAddParam Is Nothing Then delAddParameter = New DelegateAddStrategyFinderParameter(AddressOf AddStrategyFinderParameters)


            ' The same dtVotes, dtFilters, dsTracks and oNewIni variables are handed to InitUI and
            ' later back to GetValuesFromUI, so the systems control's working data carries across
            ' the dialog.
            moSystems.InitUI(frmT.ctlBlockSystemTesting1, sPath, True, mbHigherTimeframesEnteringBlock, delAddParameter, dtVotes, dtFilters, dsTracks, oNewIni)
            ' The confirmation control is told the systems timeframe before its UI is built.
            moConfirmation.SignalsTimeframe = moSystems.Timeframe
            moConfirmation.InitUI(frmT.ctlBlockConfirmation1, delAddParameter)

            ' Cancel or close leaves both inner blocks untouched.
            bAns = (frmT.ShowDialog = Windows.Forms.DialogResult.OK)

            If bAns Then
                moSystems.GetValuesFromUI(frmT.ctlBlockSystemTesting1, dtVotes, dtFilters, dsTracks, oNewIni)

                moConfirmation.GetValuesFromUI(frmT.ctlBlockConfirmation1)

                ' The user may have changed the systems block's method or timeframe in the dialog,
                ' so the confirmation block is resynchronised, as LoadSettings does.
                moConfirmation.HigherTimeframesMethod = moSystems.HigherTimeframesMethod
                moConfirmation.SignalsTimeframe = moSystems.Timeframe
            End If

            ' The form is disposed on both OK and Cancel; on an exception this line is skipped.
            frmT.Dispose()

            EditSettingsEx = bAns
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Stores the strategy's list of timeframes in sorted order and passes the same arrays to both
    ''' inner blocks. Analyze and PrepareAlignedSignals later find relative timeframes by index in
    ''' this list.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)


        Dim i As Integer

        Dim oPC As VelnoMex.CPeriod
        Dim sNativeInfo As String = String.Empty

        Try
            ' A SortedList ordered by the CPeriod comparer, with each period used as both key and
            ' value. A repeated periodicity/compression pair makes Add throw, and the inner blocks
            ' are then not updated.
            mcolTimeframes = New SortedList(New VelnoMex.CPeriod, nNumPCs)
            For i = 0 To nNumPCs - 1
                ' Both arrays must hold at least nNumPCs entries; index i of each array describes
                ' the same period.
                oPC = New VelnoMex.CPeriod(anPeriodicity.GetValue(i), CShort(anCompression.GetValue(i)))
                mcolTimeframes.Add(oPC, oPC)
            Next i


            moSystems.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
            moConfirmation.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Both inner blocks add their parameters into the one shared list, so parameter keys
            ' are expected not to clash between them.
            moSystems.GetParameterList(colList)
            moConfirmation.GetParameterList(colList)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Each inner block picks its own parameters out of the shared list.
            moSystems.SetParameters(colList)
            moConfirmation.SetParameters(colList)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    ' NEW v11.1.37: SetBlocks
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)


        Dim sStrategyPath As String
        Dim sNativeInfo As String = String.Empty

        Try
            ' The inner blocks are told not to save (False). The composite saves once below so
            ' that both blocks end up in the same file.
            moSystems.SetBlocks(sBaseStrategy, asBaseUniqueID, asStrategy, asUniqueID, nIndex, False)
            moConfirmation.SetBlocks(sBaseStrategy, asBaseUniqueID, asStrategy, asUniqueID, nIndex, False)

            If bSaveSettings Then
                ' The base strategy's file sits in the Strategies folder under the application
                ' path with the .ots extension.
                sStrategyPath = AppPath() & "\Strategies\" & sBaseStrategy & ".ots"

                ' Old entries are deleted before saving so that entries no longer produced by the
                ' inner blocks do not remain in the file.
                DeleteSettings(sStrategyPath)
                SaveSettings(sStrategyPath, True)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Both inner blocks draw onto the same plot with identical arguments, systems first.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        Dim sNativeInfo As String = String.Empty

        Try
            moSystems.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
            moConfirmation.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim sNativeInfo As String = String.Empty

        Try
            ' A left click (button 1) with no modifier calls DoAssistant. A left click with shift
            ' state 1 opens the vote probe at the clicked record. Every other combination does
            ' nothing.
            If nButton = 1 And nShift = 0 Then
                DoAssistant()
            ElseIf nButton = 1 And nShift = 1 Then
                DoVoteProbe(oSignals, tSettings.dBTEndDate, oDP, lRec)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Track clicks are answered only by the systems block.
            moSystems.ClickTrack(nButton, nShift, sUniqueID, oDP, oResult, oSignals, nPeriodicity, nCompression, tSettings, sName, nType)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the systems block, possibly on another symbol or timeframe, maps its tracks back to the
    ''' caller's bars, then runs the confirmation block on the caller's own inputs.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)

        Dim bSymbolChanged As Boolean

        Dim oMySymbol As INSSymbol
        Dim oMyDP As CNSDPBase
        Dim oMyResult As CVotingResultBase

        Dim tSettingsEx As TypeAnalyzeSettings

        Dim bMyOptimize As Boolean

        Dim nStartRec2 As Integer
        Dim nNumRec2 As Integer

        Dim sNativeInfo As String = String.Empty

        Try
            ' The local copies may be replaced below by another symbol's data. The untouched
            ' parameters are still needed for moConfirmation.Analyze and for ConvertTracks.
            oMySymbol = oSymbol
            oMyResult = oResult
            oMyDP = oDP

            tSettingsEx = tSettings
            bMyOptimize = bOptimize
            nStartRec2 = nStartRec
            nNumRec2 = nNumRec


            'If the symbol is set for this block, check it here:
            If moSystems.Symbol.Trim.Length > 0 Then
                'FInd out if the Symbol has changed and get the new one
                If oSymbol.Symbol.CompareTo(moSystems.Symbol) Then
                    ' Identity of the symbol being analysed, passed so GetConfirmSymbol can
                    ' resolve the systems block's symbol in relation to it.
                    Dim tSym As tSymbol

                    tSym.sSymbol = oSymbol.Symbol
                    tSym.sCountry = oSymbol.Country
                    tSym.sExchange = oSymbol.Exchange
                    tSym.nSymbolType = oSymbol.SymbolType

                    ' A Nothing result ends the analysis before any signals are touched.
                    oMySymbol = oSymbol.GetConfirmSymbol(moSystems.Symbol, "", "", -1, tSym, True, "CBlockClassicConfirmation.Analyze")

                    If oMySymbol Is Nothing Then
                        Exit Sub
                    End If

                    ' Optimization on the other symbol runs only when its last recorded backtest
                    ' run date is earlier than the requested backtest end date. The optimized flag
                    ' is reset so this run can report its own result.
                    tSettingsEx.dLastOptimized = oMySymbol.GetDate("BTRunDate", True)
                    bMyOptimize = tSettingsEx.dLastOptimized < tSettings.dBTEndDate
                    tSettingsEx.bOptimized = False

                    ' Loads the other symbol's data at the caller's periodicity and compression.
                    oMyDP = oDP.GetDPEx(oMySymbol.Symbol, oMySymbol.Country, oMySymbol.Exchange, oMySymbol.SymbolType, nPeriodicity, nCompression)

                    ' AndAlso binds tighter than OrElse, so this exits when the data is Nothing,
                    ' or when it is empty while the systems block has enabled systems. Tracks and
                    ' vote line are cleared first.
                    If oMyDP Is Nothing OrElse oMyDP.NumRec = 0 AndAlso moSystems.HasSystemsEnabled Then
                        oMySymbol.Dispose()
                        oSignals.ClearTracks(nPeriodicity, nCompression)
                        oSignals.SetVoteLine(nPeriodicity, nCompression, 0, 0, Nothing, Nothing, Nothing, Nothing)
                        Exit Sub
                    End If

                    ' The other symbol's series is analysed in full, from record 0.
                    nStartRec2 = 0
                    nNumRec2 = oMyDP.NumRec

                    ' CLASSIC RESULT FACILITY
                    'NEW 1.1.67 Param! The Block's UniqueID configured for Voting!
                    oMyResult = oResult.GetResult(moSystems.UniqueID, oMyDP.Symbol, oMyDP.Country, oMyDP.Exchange, oMyDP.SymbolType)


                    If oMyResult Is Nothing Then
                        oMySymbol.Dispose()
                        Exit Sub
                    End If

                    ' From here on this method owns oMySymbol and oMyResult and disposes them on
                    ' every later exit.
                    bSymbolChanged = True
                End If
            End If


            Dim oPeriodicity As New VelnoMex.CPeriod(nPeriodicity, nCompression)
            Dim bTimeFrameChanged As Boolean 'TimeFrames of the Signals and the Strategy are not the same, and the Blocks are marked as POSTSystem
            ' Aligned path: with a positive relative timeframe and the align method, the systems
            ' block runs per voted bar on the higher timeframe instead of once on a converted
            ' series.
            If moSystems.Timeframe > 0 AndAlso _
               HigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign Then
                'Higher Timeframes Against:
                'This means that we deliver the DP to the Block, but the signals might be aligned to a different DP

                If Not PrepareAlignedSignals(moSystems.Timeframe, _
                        oMyDP, nPeriodicity, _
                        nCompression, oSignals, bMyOptimize, _
                        tSettingsEx, oMySymbol, oMyResult) Then
                    ' If aligned signals cannot be prepared, this periodicity's tracks are
                    ' cleared, and any symbol and result loaded above are released.
                    oSignals.ClearTracks(nPeriodicity, nCompression)
                    If bSymbolChanged Then oMySymbol.Dispose() : oMyResult.Dispose()
                    Exit Sub
                End If

                ' The caller's optimized flag reflects what the aligned runs did.
                tSettings.bOptimized = tSettingsEx.bOptimized
            End If

            ' Normal path, taken whenever the aligned path above was not.
            If HigherTimeframesMethod <> enuHigherTimeframesMethod.enuAlign OrElse _
                moSystems.Timeframe <= 0 Then
                'NORMAL
                'Adjust TimeFrame:
                If moSystems.Timeframe <> 0 Then
                    'use new Adjust Timeframe function, that returns a compareed DP!
                    If Not AdjustTimeFrame(oMyDP, mcolTimeframes, moSystems.Timeframe, oPeriodicity, oMyDP) Then
                        oSignals.ClearTracks(nPeriodicity, nCompression)
                        If bSymbolChanged Then oMySymbol.Dispose() : oMyResult.Dispose()
                        Exit Sub
                    End If


                    ' Same empty-data rule as for a changed symbol, applied to the
                    ' timeframe-adjusted series.
                    If oMyDP Is Nothing OrElse oMyDP.NumRec = 0 AndAlso moSystems.HasSystemsEnabled Then
                        oSignals.ClearTracks(nPeriodicity, nCompression)
                        If bSymbolChanged Then oMySymbol.Dispose() : oMyResult.Dispose()
                        oSignals.SetVoteLine(nPeriodicity, nCompression, 0, 0, Nothing, Nothing, Nothing, Nothing)
                        Exit Sub
                    End If

                    ' A converted series is analysed from its first record, and bTimeFrameChanged
                    ' makes its tracks be mapped back later.
                    nStartRec2 = 0
                    nNumRec2 = oMyDP.NumRec

                    bTimeFrameChanged = True
                End If

                ' The systems write straight into the shared oSignals; the confirmation block
                ' reads them from there.
                moSystems.Analyze(oMyDP, nPeriodicity, _
                                    nCompression, nStartRec2, _
                                    nNumRec2, bMyOptimize, _
                                    tSettingsEx, oMySymbol, _
                                    oMyResult, oSignals, Nothing, Nothing)
                ' With a zero or negative relative timeframe, the confirmation block is switched
                ' to align. This stays in effect until LoadSettings or EditSettingsEx copies the
                ' systems block's method back.
                If moSystems.Timeframe <= 0 Then
                    moConfirmation.HigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign
                End If

            End If


            ' Tracks produced on another symbol or timeframe are converted onto the caller's bars.
            ' The last three arguments are the negative-timeframe flag and the confirmation
            ' block's tolerances.
            If bSymbolChanged Or bTimeFrameChanged Then
                tSettings.bOptimized = tSettingsEx.bOptimized


                oSignals.ConvertTracks(nPeriodicity, nCompression, oMyDP, oDP, _
                                       (HigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign OrElse _
                                        HigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign), _
                                       moSystems.Timeframe < 0, moConfirmation.ToleranceBefore, moConfirmation.ToleranceAfter)
            End If

            ' Run dates are stored on the other symbol only when optimization actually happened,
            ' so the next call's date check skips it until the requested end date moves.
            If bSymbolChanged Then
                If tSettingsEx.bOptimized Then
                    oMySymbol.BeginUpdate()
                    oMySymbol.SetDate("BTRunDate", True, Now)
                    oMySymbol.SetDate("BTEnd", True, tSettingsEx.dBTEndDate)
                    oMySymbol.EndUpdate()
                End If

                oMySymbol.Dispose()
                oMyResult.Dispose()
            End If


            ' Gets the caller's original data, range, symbol, result and settings, not the
            ' substitutes used for the systems block.
            moConfirmation.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, Nothing, Nothing)


            ' With the align method and a non-zero timeframe, this periodicity's tracks are
            ' cleared once confirmation has run.
            If HigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign AndAlso _
                    moSystems.Timeframe <> 0 Then
                ' Restore Time Frame
                ' NEW v1.2.35 Changed Set_Period to ClearTracks so as to keep consistency of received tracks
                oSignals.ClearTracks(nPeriodicity, nCompression)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub



    ''' <summary>
    ''' For each voted bar on the caller's series, builds a set of systems signals on the higher
    ''' timeframe and stores it in oSignals. It returns False when no such set can be made, so
    ''' Analyze clears the tracks.
    ''' </summary>
    Private Function PrepareAlignedSignals(ByVal nTimeframe As Integer, _
            ByVal oDP As CDP, ByVal nPeriodicity As enuPeriodicity, _
            ByVal nCompression As Short, ByVal oSignals As CVotingSignalsBase, _
            ByVal bOptimize As Boolean, _
            ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, _
            ByVal oResult As CVotingResultBase) As Boolean

        Dim anVoteRecNum() As Integer
        Dim anVotes() As Integer
        Dim nLastVotedSignal As Integer
        Dim nNumSignals As Integer
        Dim oAlignPeriod As VelnoMex.CPeriod

        Dim oPeriodicity As New VelnoMex.CPeriod(nPeriodicity, nCompression)

        ' mcolTimeframes exists only after SetTimeFrames has run.
        If mcolTimeframes Is Nothing Then
            'if I haven't drawn any PC yet, do not let the Determine System run, so nobody gets confused...
            Return False
        End If
        ' The target period is the current period's position plus the relative timeframe. For
        ' example, in a list daily, weekly, monthly (indexes 0 to 2), daily with nTimeframe 1
        ' gives index 1, weekly; monthly with 1 gives 3, which fails the range test.
        nNumSignals = mcolTimeframes.IndexOfKey(oPeriodicity) + nTimeframe
        If nNumSignals < 0 Or nNumSignals >= mcolTimeframes.Count Then
            Return False
        End If

        oAlignPeriod = CType(mcolTimeframes.GetByIndex(nNumSignals), VelnoMex.CPeriod)
        ' Only a time-based target period can be aligned to the vote dates.
        If Not oAlignPeriod.TimeBased Then
            Return False
        End If

        ' nNumSignals is reused here as the count of voted signals. anVotes and anVoteRecNum are
        ' filled with each vote and its record number.
        nNumSignals = CType(oSignals, CVotingSignals).VotedSignals(nPeriodicity, nCompression, anVotes, anVoteRecNum, Nothing, Nothing)
        If nNumSignals = 0 Then
            Return False
        End If

        ' Earlier aligned sets are dropped so only the current votes' sets remain.
        CType(oSignals, CVotingSignals).ClearAlignedSignals()

        For nLastVotedSignal = 0 To nNumSignals - 1
            ' NOTE: only supports PRE- System Blocks
            If SigSign(anVotes(nLastVotedSignal)) Then
                CreateAlignedSignals(oDP, oSignals, _
                    oDP.Date(anVoteRecNum(nLastVotedSignal)), oAlignPeriod, _
                    bOptimize, tSettings, _
                    oSymbol, oResult)
            End If

        Next nLastVotedSignal

        ' Returns True whenever votes exist, even if no set was built for any of them.
        Return True
    End Function

    Private Sub CreateAlignedSignals(ByVal oDP As CDP, ByVal oSignals As CVotingSignalsBase, _
                                     ByVal dAlignToDate As Date, ByVal oAlignPeriod As VelnoMex.CPeriod, _
                                     ByVal bOptimize As Boolean, _
                                     ByRef tSettings As TypeAnalyzeSettings, _
                                     ByVal oSymbol As INSSymbol, _
                                     ByVal oResult As CVotingResultBase)
        ' Filled by CalcAlignedDateOffset with the index of the higher-timeframe bar that contains
        ' the vote date.
        Dim nAlignToIndex As Integer
        Dim oAlignDP As CDP
        Dim nAlignDateOffset As Integer

        Dim oAlignedSignals As CVotingSignalsBase
        Dim sCorrespondingUniqueAlignID As String


        ' see if this date of the original DP is linked to any aligned date (e.g. weekly) 
        '    then the system will redirect the MAKER to the LAST bar inside that week (e.g.)
        nAlignDateOffset = CDP.CalcAlignedDateOffset(oDP, dAlignToDate, oAlignPeriod, True, nAlignToIndex, sCorrespondingUniqueAlignID)

        ' Several votes inside the same higher-timeframe bar share one set, so a bar already
        ' present is not rebuilt.
        If CType(oSignals, CVotingSignals).ContainsAlignedSignals(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nAlignToIndex) Then
            Exit Sub
        End If

        ' Builds the higher-timeframe data ending at the computed offset. If that fails, the vote
        ' is silently skipped.
        If Not CStrategyMain.CreateAlignedDP(oDP, nAlignDateOffset, oAlignPeriod, False, True, oAlignDP) Then
            Exit Sub
        End If

        ' The offset is shifted by one, so offset 0 becomes 1 and offset 4 becomes 5.
        tSettings.nDynamicConfirmId = nAlignDateOffset + 1

        ' A fresh container for this bar's signals, carrying this block's ID.
        oAlignedSignals = New CVotingSignals(msUniqueID, False, True, False, 0)

        ' NOTE MANY MORE PARAMETERS COULD CONSIDERED
        '    - just find any way for the TimeFrame version to behave like the non-TimeFrame version
        moSystems.Analyze(oAlignDP, oDP.Periodicity, _
                oDP.Compression, 0, _
                oAlignDP.NumRec, bOptimize, tSettings, oSymbol, _
                oResult, oAlignedSignals, Nothing, Nothing)


        ' Maps the new tracks onto the caller's bars, with no tolerances.
        oAlignedSignals.ConvertTracks(oDP.Periodicity, oDP.Compression, _
                oAlignDP, oDP, True, False, 0, 0)


        ' restore corresponding uniqueID for adjusted track
        CType(oAlignedSignals, CVotingSignals).SetUniqueId(sCorrespondingUniqueAlignID)
        ' Tracks are renamed to the ID matching this aligned bar, so sets from different bars stay
        ' distinguishable.
        CType(oAlignedSignals, CVotingSignals).RenameTracks(oDP.Periodicity, oDP.Compression, sCorrespondingUniqueAlignID)

        ' Stored under the aligned period and bar index, the same key ContainsAlignedSignals
        ' checks above.
        CType(oSignals, CVotingSignals).AddAlignedSignals(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nAlignToIndex, oAlignedSignals)

    End Sub


    Public Overrides Function NoOptimization() As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' Only the systems block decides whether optimization is disabled.
            NoOptimization = moSystems.NoOptimization()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                VBAScriptNotifyName = Name()
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Script notifications from this block always carry medium priority.
                VBAScriptNotifyPriority = enumNotifyPriority.enuMedium
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Each script notification goes to both inner blocks in the same order.
            moSystems.VBAScriptDeleted(nType, sProgID)
            moConfirmation.VBAScriptDeleted(nType, sProgID)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)
        Dim sNativeInfo As String = String.Empty

        Try
            moSystems.VBAScriptChanged(anType, asProgID)
            moConfirmation.VBAScriptChanged(anType, asProgID)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub VBAScriptChangedFinalCall()
        Dim sNativeInfo As String = String.Empty

        Try
            ' Sent after the VBAScriptChanged calls, to the systems block first and then the
            ' confirmation block.
            moSystems.VBAScriptChangedFinalCall()
            moConfirmation.VBAScriptChangedFinalCall()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub DoAssistant()
    End Sub


    Private Sub DoVoteProbe(ByVal oSignals As CVotingSignalsBase, _
                            ByVal dBTEndDate As Date, _
                            ByVal oDP As CNSDPBase, _
                            ByVal nRec As Integer)
        Dim frmP As frmBlockClassicConfirmationProbe
        Dim ctlP As ctlBlockConfirmationProbe
        Dim nStartRec As Integer
        Dim nMaxit As Integer

        ' A record outside 0 to NumRec - 1 opens nothing.
        If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub


        ' ctlP is handed to the form's constructor and then, as the same variable, to
        ' SetupVoteProbe.
        frmP = New frmBlockClassicConfirmationProbe(ctlP)

        ' SetupVoteProbe fills nStartRec and nMaxit for the probe at nRec.
        moConfirmation.SetupVoteProbe(ctlP, oSignals, dBTEndDate, oDP, nRec, nStartRec, nMaxit)

        ' The dialog appears only when the clicked record is at or after nStartRec. For example,
        ' with nRec 50 and nStartRec 60, 50 - 60 is negative and the form is disposed unseen.
        If nRec - nStartRec >= 0 Then
            frmP.ShowDialog()
        End If
        frmP.Dispose()

    End Sub
End Class

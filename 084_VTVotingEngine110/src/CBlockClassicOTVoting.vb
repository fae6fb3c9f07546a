' Builds a composite strategy block that wraps a voting block and an advisor-filtering block and
' presents them to the strategy engine as one block named "Vote". Nearly every member forwards to
' the two children in a fixed order: voting first, then the filter, so the filter works on the
' signals and scores the vote has already produced. The filter's VoteMethod and Tolerance are
' copied from the voting block after construction, deserialization, loading, saving and editing,
' so the filter always follows the vote's settings. Most members catch exceptions that
' FilterNativeException accepts, log them with native stack information, and return default values
' instead of rethrowing.
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Serialization is custom: only the two child blocks are written and read back by key, and the
''' child settings are re-synchronized after deserialization.
''' </summary>
<Serializable()> Public Class CBlockClassicOTVoting : Inherits CStrategyBlockBase : Implements ISerializable

#Region "ISerialize"

  ''' <summary>
  ''' A new block with its default settings (the strategy editor creates blocks so, by name).
  ''' </summary>
  Public Sub New()
    ' Both children must exist before SynchronizeVoteProperties runs, because it reads from the
    ' vote and writes to the filter.
    moVote = New CBlockVoting
    moAdvisorFilter = New CBlockAdvisorFiltering
    SynchronizeVoteProperties()
  End Sub

  ''' <summary>
  ''' Deserialization constructor. The keys "moVote" and "moAdvisorFilter" must match the ones
  ''' GetObjectData writes, or GetValue will not find the stored child blocks.
  ''' </summary>
  Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
    moVote = CType(oData.GetValue("moVote", GetType(CBlockVoting)), CBlockVoting)
    moAdvisorFilter = CType(oData.GetValue("moAdvisorFilter", GetType(CBlockAdvisorFiltering)), CBlockAdvisorFiltering)

    ' Re-applies the vote's VoteMethod and Tolerance to the filter. A restored filter therefore
    ' matches its vote even if the two were stored out of step.
    SynchronizeVoteProperties()
  End Sub

  <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)>
  Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

    ' GetObjectData stores only the two child blocks. Any state that should survive serialization
    ' has to reach one of them or be added here under a new key, which the constructor must also
    ' read.
    oData.AddValue("moVote", moVote, GetType(CBlockVoting))
    oData.AddValue("moAdvisorFilter", moAdvisorFilter, GetType(CBlockAdvisorFiltering))
  End Sub

#End Region

#Region " Class Declarations "

  ''' <summary>
  ''' Declared as the base type but always holds a CBlockVoting, because both constructors only ever
  ''' assign that type. Code here that casts it to CBlockVoting depends on this.
  ''' </summary>
  Private moVote As CStrategyBlockBase

  ''' <summary>
  ''' Always holds a CBlockAdvisorFiltering, because both constructors only ever assign that type.
  ''' Code here that casts it relies on this.
  ''' </summary>
  Private moAdvisorFilter As CStrategyBlockBase


#End Region

#Region " Interface "

  Public Overrides Function Name() As String
    Dim sNativeInfo As String = String.Empty

    Try
      ' The name is fixed. If the filter throws an exception that it accepts, the error is logged
      ' and the function returns Nothing.
      Name = "Vote"
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Overrides Property UniqueID() As String
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        UniqueID = msUniqueID
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal Value As String)
      ' The setter has no Try block, so exceptions propagate. It pushes the same ID to both
      ' children so that the composite and its parts are identified alike.
      msUniqueID = Value
      moVote.UniqueID = Value
      moAdvisorFilter.UniqueID = Value
    End Set
  End Property

  Public Overrides Function Description() As String
    Dim sNativeInfo As String = String.Empty

    Try
      ' The voting block's description takes precedence. The fixed fallback text is used only
      ' while moVote is Nothing.
      If moVote IsNot Nothing Then
        Description = moVote.Description
        Exit Function
      End If
      Description = TL("Classic OT")
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Overrides Function LongDescription() As String
    Dim sNativeInfo As String = String.Empty

    Try
      LongDescription = TL("Vote arrays of signals and generates a voteline. Then filter the signals using the advisor ratings and specific cutoff values.")
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Overrides ReadOnly Property Symbol() As String
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        ' The composite has no own symbol or timeframe; both properties return empty or zero
        ' values.
        Symbol = ""
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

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

  Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        ' Connection, track, vote and filter capabilities all come from the voting block alone;
        ' the filter is not consulted.
        AcceptsMultipleConnections = moVote.AcceptsMultipleConnections
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property HasTracks() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        HasTracks = moVote.HasTracks
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property HasVote() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        HasVote = moVote.HasVote
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property HasFilters() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        HasFilters = moVote.HasFilters
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property Dirty() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        ' Uses Or, not OrElse, so both children are always evaluated. The composite is dirty when
        ' either child is dirty.
        Dirty = moVote.Dirty Or moAdvisorFilter.Dirty
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property SettingsDate As Date
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        Dim dtVoteDate As Date = moVote.SettingsDate
        ' Takes the later of the two settings dates by comparing OLE Automation date values. For
        ' example, OA values 10.5 for the vote and 12.0 for the filter give the filter's date.
        SettingsDate = Date.FromOADate(Math.Max(dtVoteDate.ToOADate, moAdvisorFilter.SettingsDate.ToOADate))
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
    Dim sNativeInfo As String = String.Empty

    Try
      ' Delegates to the full overload with no DAO database and no OLE DB connection, leaving both
      ' children to load without them.
      Me.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDb.OleDbConnection)
    Dim sNativeInfo As String = String.Empty

    Try
      moVote.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
      moAdvisorFilter.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)

      ' Loading can replace the vote's VoteMethod and Tolerance, so they are copied to the filter
      ' again after both children have loaded.
      SynchronizeVoteProperties()
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
    Dim sNativeInfo As String = String.Empty

    Try
      moVote.SaveSettings(sPath, bReSave)
      moAdvisorFilter.SaveSettings(sPath, bReSave)

      ' Re-syncs after saving so the in-memory filter reflects the vote's current settings.
      SynchronizeVoteProperties()
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' The only place the filter's VoteMethod and Tolerance are set from this class. It depends on
  ''' both fields being non-null and of their concrete types, since the assignments convert the
  ''' base-typed fields implicitly.
  ''' </summary>
  Private Sub SynchronizeVoteProperties()
    Dim oVote As CBlockVoting
    Dim oAdvisorFilter As CBlockAdvisorFiltering

    oVote = moVote
    oAdvisorFilter = moAdvisorFilter

    oAdvisorFilter.VoteMethod = oVote.VoteMethod
    oAdvisorFilter.Tolerance = oVote.Tolerance
  End Sub

  Public Overrides Sub DeleteSettings(ByVal sPath As String)
    Dim sNativeInfo As String = String.Empty

    Try
      ' Both children delete their settings from the same path. SetBlocks relies on this to clear
      ' the file before a resave.
      moVote.DeleteSettings(sPath)
      moAdvisorFilter.DeleteSettings(sPath)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      ' Passes no parameter or block delegates, so the editor opens in normal OK/Cancel mode and
      ' the Strategy Wizard check never blocks it.
      EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      Dim frmSettings As frmBlockClassicOTVoting
      Dim oVote As CBlockVoting
      Dim oAdvisorFilter As CBlockAdvisorFiltering
      Dim delAddParamLocal As DelegateAddStrategyFinderParameter
      Dim bSaved As Boolean

      oVote = moVote
      oAdvisorFilter = moAdvisorFilter

      ' If a parameter delegate is supplied for the Strategy Wizard but wizard access is not
      ' authorized, the user sees a message and the editor returns False without opening.
      If Not goSecurity.AuthorizedStrategyWizard3 AndAlso delAddParam IsNot Nothing Then
        MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information, TL("Strategy Wizard"))
        Return False
      End If

      frmSettings = New frmBlockClassicOTVoting
      frmSettings.BlockReadOnly = Me.BlockReadOnly

      ' Stores the caller's delegate in mdelAddParam. AddStrategyFinderParameters, passed to the
      ' children below, can then reach it.
      mdelAddParam = delAddParam

      If mdelAddParam IsNot Nothing Then
        delAddParamLocal = AddressOf AddStrategyFinderParameters
      End If

      ' In parameter-picking mode, OK becomes Close and Cancel is hidden. Both child editors also
      ' receive the callback that lets the user add parameters to an experiment.
      If delAddParam IsNot Nothing Then
        frmSettings.cmdOK.Text = TL("&Close")
        frmSettings.cmdCancel.Visible = False

        oVote.InitUI(frmSettings.ctlBlockVoting1, False, True, False, AddressOf AddStrategyFinderParameters)
        oAdvisorFilter.InitUI(frmSettings.ctlAdvisorFiltering1, AddressOf AddStrategyFinderParameters)
      Else
        oVote.InitUI(frmSettings.ctlBlockVoting1, False, True, False, Nothing)
        oAdvisorFilter.InitUI(frmSettings.ctlAdvisorFiltering1, Nothing)
      End If

      ' Only a DialogResult of OK counts as saved. Any other result leaves both children
      ' untouched.
      bSaved = (frmSettings.ShowDialog = Windows.Forms.DialogResult.OK)

      If bSaved Then
        ' The values are read back from the two embedded controls. Then the vote's settings are
        ' pushed to the filter, because the user may have changed VoteMethod or Tolerance.
        oVote.GetValuesFromUI(frmSettings.ctlBlockVoting1)
        oAdvisorFilter.GetValuesFromUI(frmSettings.ctlAdvisorFiltering1)
        SynchronizeVoteProperties()
      End If

      frmSettings.Dispose()

      EditSettingsEx = bSaved
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
    Dim sNativeInfo As String = String.Empty

    Try
      ' The same timeframe arrays are passed ByRef to the vote first and then to the filter. Any
      ' change the vote makes to them is visible to the filter.
      moVote.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
      moAdvisorFilter.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Sub GetParameterList(ByVal colList As System.Collections.SortedList)
    Dim sNativeInfo As String = String.Empty

    Try
      ' Both children add their parameters to the same sorted list, so their parameter keys share
      ' one namespace.
      moVote.GetParameterList(colList)
      moAdvisorFilter.GetParameterList(colList)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Sub SetParameters(ByVal colList As System.Collections.SortedList)
    Dim sNativeInfo As String = String.Empty

    Try
      ' Each child reads its own values from the shared list.
      moVote.SetParameters(colList)
      moAdvisorFilter.SetParameters(colList)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
    Dim sNativeInfo As String = String.Empty

    Try
      ' The children are told not to save themselves; the composite saves once below.
      moAdvisorFilter.SetBlocks(sBaseStrategy, asBaseUniqueID, asStrategy, asUniqueID, nIndex, False)
      moVote.SetBlocks(sBaseStrategy, asBaseUniqueID, asStrategy, asUniqueID, nIndex, False)

      If bSaveSettings Then
        ' The settings file is AppPath\Strategies\<base strategy>.ots. Old settings are deleted
        ' first, then the file is rewritten with bReSave set to True.
        Dim sPath As String = AppPath & "\Strategies\" & sBaseStrategy & ".ots"
        Me.DeleteSettings(sPath)
        Me.SaveSettings(sPath, True)
      End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
    Dim sNativeInfo As String = String.Empty

    Try
      ' The vote plots first, then the filter draws onto the same plot using the same result and
      ' signals.
      moVote.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
      moAdvisorFilter.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    Dim sNativeInfo As String = String.Empty

    Try
      ' Uses And, not AndAlso; both comparisons are cheap. Button 1 with shift 0 runs DoAssistant,
      ' button 1 with shift 1 opens the probe, and every other combination is ignored.
      If nButton = 1 And nShift = 0 Then

        DoAssistant()

      ElseIf nButton = 1 And nShift = 1 Then

        DoVoteProbe(oSignals, oResult, oDP, lRec, tSettings)

      End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
    Dim sNativeInfo As String = String.Empty

    Try
      ' Track clicks are handled only by the voting block, which owns the tracks according to
      ' HasTracks.
      moVote.ClickTrack(nButton, nShift, sUniqueID, oDP, oResult, oSignals, nPeriodicity, nCompression, tSettings, sName, nType)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
    Dim sNativeInfo As String = String.Empty

    Try
      ' Order matters here. oSignals and the score arrays are ByRef and shared, so the filter
      ' analyzes the vote's output. Reversing the two calls would make the filter run on signals
      ' that have not been voted yet.
      moVote.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, anScoreLong, anScoreShort)
      moAdvisorFilter.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, anScoreLong, anScoreShort)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Overrides Function NoOptimization() As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      ' Optimization availability is decided by the filter alone.
      NoOptimization = moAdvisorFilter.NoOptimization()
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

#End Region

  Private Sub DoAssistant()

  End Sub

  ''' <summary>
  ''' Builds a probe dialog for one record and fills it from both children. The voting probe is set
  ''' up first, then the filter probe, which also receives the result and the analysis settings.
  ''' </summary>
  Private Sub DoVoteProbe(ByVal oSignals As CVotingSignalsBase, oResult As CVotingResultBase, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal tSettings As TypeAnalyzeSettings)
    Dim frmProbe As frmBlockClassicOTVotingProbe
    Dim enSigSign As enuSigSign
    Dim ctlOTBlockProbe As ctlBlockAdvisorFilteringProbe
    Dim ctlVotingProbe As ctlBlockVotingProbe

    ' Valid records run from 0 to NumRec - 1. With NumRec 100, nRec 100 or -1 exits without
    ' opening the dialog. The check uses Or, so both comparisons are evaluated.
    If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub

    frmProbe = New frmBlockClassicOTVotingProbe(ctlVotingProbe, ctlOTBlockProbe)
    CType(moVote, CBlockVoting).SetupVoteProbe(ctlVotingProbe, oSignals, oDP, nRec, enSigSign)
    CType(moAdvisorFilter, CBlockAdvisorFiltering).SetupVoteProbe(ctlOTBlockProbe, oSignals, oResult, oDP, nRec, tSettings)
    ' The dialog is modal. It is disposed right after it closes, since this method owns it.
    frmProbe.ShowDialog()
    frmProbe.Dispose()
  End Sub

  Friend Function AdvisorCutOff() As Single
    ' Exposes the filter's cutoff to code in the same assembly. The cast depends on
    ' moAdvisorFilter always holding a CBlockAdvisorFiltering.
    Return CType(moAdvisorFilter, CBlockAdvisorFiltering).AdvisorCutOff
  End Function


End Class

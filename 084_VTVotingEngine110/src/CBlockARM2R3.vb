' Strategy block that filters voted signals with the ARM2 network files loaded into a shared
' CARM2R3 and a per-category CARM2KB. Analyze hands a period to DoAnalyze, which first gathers
' each track's signal records, trimmed system names and statistics. It then picks the network file
' pair and CARM2KB for the symbol type through GetKBAndNetwork and runs AnalyzeDay on every voted
' signal inside the requested range. AnalyzeDay keeps the best predictor hit ratio among the
' systems that agree with the vote, and DoAnalyze turns the kept records and scores into the vote
' line. SetupVoteProbe reuses the same path with a probe record, which leaves the vote line alone
' and returns one day's output to the probe control. Settings persist only a settings date, and
' the network, the CARM2KB objects and the network-name lists are Shared by all instances.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization

<Serializable()> Partial Public Class CBlockARM2R3
Inherits ZenveLor.CStrategyBlockBase
Implements IDisposable, ISerializable


  ''' <summary>
  ''' Minimum hit ratio, in percent, for a day to be recorded outside optimization. With nGHits 6
  ''' and nLHits 4, AnalyzeDay gets 60, which passes. With 11 and 9 it gets 55, which passes only
  ''' when bOptimize is set.
  ''' </summary>
  Const ADVISORCUTOFF As Short = 60

  Private Shared mbInitialized As Boolean
  ''' <summary>
  ''' Shared network-name lists, one per category, that InitUI hands to the settings control.
  ''' LoadNetWorks is the routine that fills such a list with sorted names, putting the default
  ''' first.
  ''' </summary>
  Private Shared mcolStocks As ArrayList
  Private Shared mcolFutures As ArrayList
  Private Shared mcolFunds As ArrayList

  ''' <summary>
  ''' Shared CARM2KB objects, one per symbol category. GetKBAndNetwork returns one of them ByRef,
  ''' and AnalyzeDay calls CalcKey on it.
  ''' </summary>
  Private Shared moStocksKB As CARM2KB
  Private Shared moFundsKB As CARM2KB
  Private Shared moFuturesKB As CARM2KB
  ''' <summary>
  ''' One network object shared by every instance. GetKBAndNetwork loads file pairs into it,
  ''' DoAnalyze resets it before each run, and AnalyzeDay queries it through MICROPREDITOR, so
  ''' blocks analyzing different categories reload this same object in turn.
  ''' </summary>
  Private Shared moLastNetwork As New CARM2R3

  ''' <summary>
  ''' Tolerance that AnalyzeDay passes to GetSignal when reading each system's signal at a bar.
  ''' SaveINISettings does not write it, so it is not carried through settings files or
  ''' serialization.
  ''' </summary>
  Private mnTolerance As Integer

  ''' <summary>
  ''' A new block with its default settings (the strategy editor creates blocks so, by name).
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Deserialization constructor that rebuilds the block from the CIni that GetObjectData stored
  ''' under "oIni". ApplySettings reads the saved settings date, but the copy is then marked dirty
  ''' and stamped with the current time, so the stored date does not survive the round trip.
  ''' </summary>
  Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
    MyClass.New()
    Dim oIni As VelnoMex.CIni

    oIni = oData.GetValue("oIni", GetType(VelnoMex.CIni))
    ApplySettings(oIni)
    mbDirty = True
    mdSettingsDate = Now
  End Sub

  <Security.Permissions.SecurityPermissionAttribute(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
  Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
    Dim oIni As VelnoMex.CIni
    oIni = New VelnoMex.CIni
    SaveINISettings(oIni)
    oData.AddValue("oIni", oIni, GetType(VelnoMex.CIni))
  End Sub

  ''' <summary>
  ''' Explicit interface implementation, so formatters calling through ISerializable reach the
  ''' protected GetObjectData.
  ''' </summary>
  Private Sub ISerializable_GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
    Me.GetObjectData(oData, oContext)
  End Sub

  Friend Property Tolerance() As Integer
    Get
      Tolerance = mnTolerance
    End Get
    Set(ByVal Value As Integer)
      mnTolerance = Value
    End Set
  End Property

  ''' <summary>
  ''' moLastNetwork is Shared, so the object disposed here is the one every instance of the class
  ''' uses, not one owned by this block alone.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dim sNativeError As String = String.Empty

    ' The exception filter runs before the stack unwinds, while Marshal.GetExceptionPointers still
    ' describes the fault. Only exceptions FilterNativeException accepts are logged, with
    ' sNativeError appended to the stack text; all others propagate. Every Overrides member below
    ' uses the same pattern, and a logged exception leaves a function's result at its default of
    ' Nothing, False or 0.
    Try
      Call moLastNetwork.Dispose()
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Function Name() As String
    Dim sNativeError As String = String.Empty

    Try
      Name = "ARM2R3NN"
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Function

  Public Overrides Function Description() As String
    Dim sNativeError As String = String.Empty

    Try
      Description = "ARM2 Release3 Neural Network"
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Function

  Public Overrides Function LongDescription() As String
    Dim sNativeError As String = String.Empty

    Try
      LongDescription = "Filter signals using the ARM2 neural networks."
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Function

  Public Overrides ReadOnly Property Symbol() As String
    Get
      Dim sNativeError As String = String.Empty

      Try
        Symbol = ""
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
        ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property Timeframe() As Integer
    Get
      Dim sNativeError As String = String.Empty

      Try
        Timeframe = 0
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
        ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
    Get
      Dim sNativeError As String = String.Empty

      Try
        AcceptsMultipleConnections = False
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
        ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property HasTracks() As Boolean
    Get
      Dim sNativeError As String = String.Empty

      Try
        HasTracks = False
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
        ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property HasVote() As Boolean
    Get
      Dim sNativeError As String = String.Empty

      Try
        HasVote = False
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
        ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
      End Try
    End Get
  End Property

  Public Overrides ReadOnly Property HasFilters() As Boolean
    Get
      Dim sNativeError As String = String.Empty

      Try
        ' Of the capability flags this block reports, only HasFilters returns True.
        HasFilters = True
      Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
        ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Convenience overload that passes Nothing for both the DAO database and the OLE DB connection.
  ''' </summary>
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
    Dim sNativeError As String = String.Empty

    Try
      Call LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDb.OleDbConnection)
    Dim sNativeError As String = String.Empty

    Try
      Dim oIni As VelnoMex.CIni

      ' The CIni is opened on the strategy path under this block's msUniqueID, with the strategy
      ' password and the optional DAO database.
      oIni = New VelnoMex.CIni(sStrategyPath, msUniqueID, sStrategyPassWord, oDB)
      ApplySettings(oIni)
      ' ApplySettings returns #1/1/1970# as its default when no date is stored. A block loaded for
      ' the first time therefore gets the current time written back at once.
      If mdSettingsDate = #1/1/1970# Then
        mdSettingsDate = Now
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
      End If
      oIni.Dispose()
      ' Loading leaves the block clean, so SaveSettings refreshes the date only after something
      ' sets mbDirty again.
      mbDirty = False
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
    Dim sNativeError As String = String.Empty

    Try
      Dim oIni As VelnoMex.CIni

      oIni = New VelnoMex.CIni(sPath, msUniqueID)
      ' The date advances only when the block is dirty, so saving unchanged settings writes the
      ' same date back.
      If mbDirty Then mdSettingsDate = Now
      SaveINISettings(oIni)
      mbDirty = False
      oIni.Dispose()
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  ''' <summary>
  ''' The settings date is the only value persisted. ApplySettings reads the same
  ''' General/SettingsDate entry.
  ''' </summary>
  Friend Sub SaveINISettings(ByVal oIni As VelnoMex.CIni)
    oIni.SaveData("General", "SettingsDate", mdSettingsDate)
  End Sub

  Private Sub ApplySettings(ByVal oIni As VelnoMex.CIni)
    mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
  End Sub

  Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
    Dim sNativeError As String = String.Empty

    Try
      ' Forwards to EditSettingsEx with Nothing for both delegates.
      EditSettings = Me.EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Function

  Public Overrides Function EditSettingsEx(sProfileName As String, sPath As String, delAddParam As ZenveLor.CStrategyBlockbase.DelegateAddStrategyFinderParameter, delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
    Dim sNativeError As String = String.Empty

    Try
      ' Or does not short-circuit, so all three authorization checks run. Any one category is
      ' enough to open the editor; with none, the user is warned and False is returned without
      ' showing the form.
      If Not (goSecurity.AuthorizedARM2Stocks() Or goSecurity.AuthorizedARM2Futures() Or goSecurity.AuthorizedARM2Funds()) Then
        MsgBox(ZenveLor.modLocalize.TL("You're not authorized to use ARM2."), MsgBoxStyle.Exclamation, "Not Authorized")
        EditSettingsEx = False
        Exit Function
      End If

      Dim bOK As Boolean
      Dim frmBlock As frmBlockARM2R3

      frmBlock = New frmBlockARM2R3

      ' InitUI gives the control the shared network-name lists. Values are pulled back only when
      ' the dialog closes with OK, but the control is terminated and the form disposed whether or
      ' not OK was chosen.
      Call InitUI(frmBlock.ctlBlockARM2R31, sPath)
      bOK = (frmBlock.ShowDialog = System.Windows.Forms.DialogResult.OK)
      If bOK Then GetValuesFromUI(frmBlock.ctlBlockARM2R31)
      frmBlock.ctlBlockARM2R31.Terminate()
      frmBlock.Dispose()

      EditSettingsEx = bOK
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Function

  Public Overrides Sub DeleteSettings(ByVal sPath As String)
    Dim sNativeError As String = String.Empty

    Try
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As ZenveLor.enuPeriodicity, ByRef anCompression() As Short)
    Dim sNativeError As String = String.Empty

    Try
      Dim i As Integer
      Dim oPeriod As VelnoMex.CPeriod

      ' The CPeriod instance serves as the comparer, so entries are kept in its order. nNumPCs is
      ' only the initial capacity.
      mcolTimeframes = New SortedList(New VelnoMex.CPeriod, nNumPCs)

      ' Each pair is read by position from the two arrays, which must each hold at least nNumPCs
      ' elements. A period the comparer finds equal to one already added makes SortedList.Add
      ' throw, keeping the earlier entries. With nNumPCs 0 the list stays empty.
      For i = 0 To nNumPCs - 1
        oPeriod = New VelnoMex.CPeriod(anPeriodicity.GetValue(i), anCompression.GetValue(i))
        mcolTimeframes.Add(oPeriod, oPeriod)
      Next i
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    Dim sNativeError As String = String.Empty

    Try
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub SetParameters(ByVal colList As SortedList)
    Dim sNativeError As String = String.Empty

    Try
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
    Dim sNativeError As String = String.Empty

    Try
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As ZenveLor.INSSymbol, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oDisplaySettings As ZenveLor.INSDisplaySettings, ByRef tSettings As ZenveLor.TypeAnalyzeSettings)
    Dim sNativeError As String = String.Empty

    Try
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal oSymbol As ZenveLor.INSSymbol, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    Dim sNativeError As String = String.Empty

    Try
      ' Only the clicked record number is shown; the other arguments are not read.
      MsgBox("Click voteline: " & lRec.ToString)
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal sName As String, ByVal nType As ZenveLor.enuTrackType)
    Dim sNativeError As String = String.Empty

    Try
      MsgBox("Click " & nType.ToString & ": " & sName)
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  Public Overrides Sub Analyze(ByVal oDP As ZenveLor.CNSDPBase, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal oSymbol As ZenveLor.INSSymbol, ByVal oResult As ZenveLor.CVotingResultBase, ByRef oSignals As ZenveLor.CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
    Dim sNativeError As String = String.Empty

    Try
      Dim oPeriod As VelnoMex.CPeriod

      oPeriod = New VelnoMex.CPeriod(nPeriodicity, nCompression)
      ' Nothing as the probe and -1 as the probe record mark a normal run, in which DoAnalyze
      ' writes the vote line. The back-test end date bounds the per-system statistics.
      Call DoAnalyze(oDP, oPeriod, lStartRec, lNumRec, bOptimize, oSymbol, oSignals, Nothing, -1, tSettings.dBTEndDate)
    Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
      ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
    End Try
  End Sub

  ''' <summary>
  ''' Loads the _L and _S network file pair for the symbol's category into the shared moLastNetwork
  ''' and returns that category's CARM2KB through oARM2KB. Returns True for every listed type and
  ''' False for any other value.
  ''' </summary>
  Friend Function GetKBAndNetwork( _
      ByVal nSymbolType As ZenveLor.enuSymbolType, _
    ByRef oARM2KB As CARM2KB, _
    ByVal sCommodity As String) As Boolean

    Dim sPath As String

    ' Each category has its own subfolder under ARM2Networks in the application folder.
    sPath = AppPath() & "\ARM2Networks\"
    Select Case nSymbolType
    Case ZenveLor.enuSymbolType.enuSymbolTypeIndex, _
         ZenveLor.enuSymbolType.enuSymbolTypeStock, _
         ZenveLor.enuSymbolType.enuSymbolTypeComposite
      sPath = sPath & "Stocks\"
      ' The pair is reloaded only when moLastNetwork.NetWorkType is not already Stocks, so
      ' repeated stock analyses reuse the loaded files. In every case the third argument is 0 for
      ' the _L file and 1 for the _S file.
      If (moLastNetwork.NetWorkType <> CARM2R3.enuNetworkType.enuNetworkTypeStocks) Then
        moLastNetwork.LoadNetwork(sPath & "stocks_L.net", CARM2R3.enuNetworkType.enuNetworkTypeStocks, 0)
        moLastNetwork.LoadNetwork(sPath & "stocks_S.net", CARM2R3.enuNetworkType.enuNetworkTypeStocks, 1)
      End If
      oARM2KB = moStocksKB

    Case ZenveLor.enuSymbolType.enuSymbolTypeFund
      sPath = sPath & "Funds\"
      If (moLastNetwork.NetWorkType <> CARM2R3.enuNetworkType.enuNetworkTypeFunds) Then
        moLastNetwork.LoadNetwork(sPath & "funds_L.net", CARM2R3.enuNetworkType.enuNetworkTypeFunds, 0)
        moLastNetwork.LoadNetwork(sPath & "funds_S.net", CARM2R3.enuNetworkType.enuNetworkTypeFunds, 1)
      End If
      oARM2KB = moFundsKB

    Case ZenveLor.enuSymbolType.enuSymbolTypeFuture, _
      ZenveLor.enuSymbolType.enuSymbolTypeCommodity, _
      ZenveLor.enuSymbolType.enuSymbolTypeCommodity
      sPath = sPath & "Futures\"
      ' Futures reload on every call, with no NetWorkType check. A commodity with its own pair,
      ' such as XYZ_L.net and XYZ_S.net, uses that pair; if either file is missing, both fall back
      ' to Futures_L.net and Futures_S.net.
      If Not FileExists(sPath & sCommodity & "_L.net") Or Not FileExists(sPath & sCommodity & "_S.net") Then sCommodity = "Futures"
      moLastNetwork.LoadNetwork(sPath & sCommodity & "_L.net", CARM2R3.enuNetworkType.enuNetworkTypeFutures, 0)
      moLastNetwork.LoadNetwork(sPath & sCommodity & "_S.net", CARM2R3.enuNetworkType.enuNetworkTypeFutures, 1)
      oARM2KB = moFuturesKB

    Case ZenveLor.enuSymbolType.enuSymbolTypeInvalid, _
         ZenveLor.enuSymbolType.enuSymbolTypeForex, _
         ZenveLor.enuSymbolType.enuSymbolTypeForexBase, _
         ZenveLor.enuSymbolType.enuSymbolTypeGroup
      ' These types have no folder of their own, so they use the stock networks and moStocksKB.
      sPath = sPath & "Stocks\"
      If (moLastNetwork.NetWorkType <> CARM2R3.enuNetworkType.enuNetworkTypeStocks) Then
        moLastNetwork.LoadNetwork(sPath & "stocks_L.net", CARM2R3.enuNetworkType.enuNetworkTypeStocks, 0)
        moLastNetwork.LoadNetwork(sPath & "stocks_S.net", CARM2R3.enuNetworkType.enuNetworkTypeStocks, 1)
      End If
      oARM2KB = moStocksKB

    Case Else
      ' Any other symbol type returns False without loading a network or setting oARM2KB.
      GetKBAndNetwork = False
      Exit Function

    End Select
    GetKBAndNetwork = True
  End Function

  Friend Sub InitUI(ByVal oCtl As ctlBlockARM2R3, ByVal sPath As String)

    Call oCtl.Initialize(sPath, msUniqueID, mcolStocks, mcolFutures, mcolFunds)

  End Sub

  Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockARM2R3)
    Call oCtl.GetValues()

  End Sub

  ''' <summary>
  ''' Adds to colNetWorks the base names of complete network sets found in sDirectory. A missing
  ''' directory leaves the list untouched.
  ''' </summary>
  Private Sub LoadNetWorks(ByVal colNetWorks As ArrayList, ByVal sDirectory As String, ByVal sDefaultNetWork As String)
    Dim sNetWorkFile As String
    Dim oFileInfo As System.IO.FileInfo
    Dim sNetWork As String
    Dim bIncludeDefault As Boolean

    If Not DirectoryExists(sDirectory) Then Exit Sub

    ' Dir called with a pattern starts the enumeration; Dir() with no arguments returns the next
    ' match and ends with an empty string.
    sNetWorkFile = Dir(sDirectory & "\*_L.NET")
    Do Until Len(sNetWorkFile) = 0
      oFileInfo = New System.IO.FileInfo(sDirectory & "\" & sNetWorkFile)
      ' Strips the six-character "_L.NET" suffix, so "ABC_L.NET" gives "ABC".
      sNetWork = Left(oFileInfo.Name, Len(oFileInfo.Name) - 6)
      ' A name counts only when all four files exist: _L.NET, _S.NET, _L.CFG and _S.CFG.
      If FileExists(sDirectory & sNetWork & "_L.NET") And FileExists(sDirectory & sNetWork & "_S.NET") And FileExists(sDirectory & sNetWork & "_L.CFG") And FileExists(sDirectory & sNetWork & "_S.CFG") Then
        ' The default name is matched without regard to case and held back so it can go first
        ' after sorting. Every other name is stored upper-cased.
        If StrComp(sDefaultNetWork, sNetWork, CompareMethod.Text) = 0 Then
          bIncludeDefault = True
        Else
          colNetWorks.Add(UCase(sNetWork))
        End If
      End If
      sNetWorkFile = Dir()
    Loop
    colNetWorks.Sort()

    ' The default is inserted at index 0 after the sort, in the casing the caller passed. It
    ' therefore heads the list only if its files were found.
    If bIncludeDefault Then colNetWorks.Insert(0, sDefaultNetWork)
  End Sub

  ''' <summary>
  ''' Runs the filter over one period and analyzes each voted signal between lStartRec and lStartRec
  ''' + lNumRec - 1. When nProbeRec is -1 it writes the vote line. Any other nProbeRec is a probe
  ''' run that leaves the vote line alone and copies that record's output into tARM2Probe.
  ''' </summary>
  Private Sub DoAnalyze( _
      ByVal oDP As ZenveLor.COTDPBase, _
      ByVal oPeriod As VelnoMex.CPeriod, _
      ByVal lStartRec As Integer, _
      ByVal lNumRec As Integer, _
      ByVal bOptimize As Boolean, _
      ByVal oSymbol As ZenveLor.INSSymbol, _
      ByRef oSignals As ZenveLor.CVotingSignalsBase, _
      ByRef tARM2Probe As CARM2KB.ARM2_KBOutput, _
      ByVal nProbeRec As Integer, _
      ByVal dBTEndDate As Date)

    Dim afOpen() As Single
    Dim afClose() As Single
    Dim afHigh() As Single
    Dim afLow() As Single
    Dim afVolume() As Single
    Dim alPivotPoints() As Integer
    Dim anShortPPivots() As Integer
    Dim anMediumPPivots() As Integer
    Dim anLongPPivots() As Integer
    Dim anShortVPivots() As Integer
    Dim anMediumVPivots() As Integer
    Dim anLongVPivots() As Integer
    Dim anSysStartEndRec() As Integer
    Dim anSysRec() As Integer
    Dim anSysSig()() As Integer
    Dim asSystem() As String
    Dim atSysStats() As ZenveLor.TypeSysStats
    Dim lNumSystems As Integer
    Dim lSysRec As Integer
    Dim lSystem As Integer
    Dim lSystems As Integer
    Dim lSignal As Integer
    Dim lSig As Integer
    Dim lStkRec As Integer
    Dim alSystems() As Integer
    Dim sSystem As String
    Dim oTrack As CVotingSignals.TypeTrack
    Dim lTrack As Integer
    Dim oARM2KB As CARM2KB
    Dim afParam() As Single
    Dim arm2outputup As CARM2KB.ARM2_KBOutput
    Dim lEndRec As Integer
    Dim alRecs() As Integer
    Dim anSysBars() As Short

    'AnalyzeARM2 from ARM Object
    ReDim afParam(0)
    ' A single parameter of 1 is passed to every pivot calculation below.
    afParam(0) = 1

    ' These two early exits leave any existing vote line unchanged, unlike the exit after
    ' GetKBAndNetwork.
    If Not goSecurity.AuthorizedARM2(oDP.SymbolType) Then Exit Sub
    If Not VelnoMex.CPeriod.IsTimeBased(oPeriod.Periodicity) Then Exit Sub

    ' oTrack.anRec gives each voted signal's record and oTrack.anSig its signal value. When no
    ' signal exists, the method returns before any work. alSystems is still Nothing here.
    oTrack = New CVotingSignals.TypeTrack(oSignals, oPeriod, alSystems, alSystems)
    If oTrack.nNumSignals = 0 Then Exit Sub

    ' Last record analyzed, inclusive: lStartRec 100 and lNumRec 50 give 149.
    lEndRec = lStartRec + lNumRec - 1

    lNumSystems = oSignals.NumTracks(oPeriod.Periodicity, oPeriod.Compression)
    ' anSysBars is indexed by absolute record up to lEndRec, where AnalyzeDay writes each kept
    ' day's score. The other three arrays get one slot per track.
    ReDim anSysBars(lStartRec + lNumRec - 1)
    ReDim anSysSig(lNumSystems - 1)
    ReDim asSystem(lNumSystems - 1)
    ReDim atSysStats(lNumSystems - 1)

    ' Tracks with no signals from record 0 to lStartRec + lNumRec are skipped, and the rest are
    ' packed from index 0. So lSystems, not lNumSystems, counts the filled entries that AnalyzeDay
    ' loops over.
    For lSystem = 0 To lNumSystems - 1
      lSig = oSignals.TrackSignalsRange(oPeriod.Periodicity, oPeriod.Compression, CShort(lSystem), 0, lStartRec + lNumRec, sSystem, False, False, Nothing, Nothing, alRecs, 0)
      If lSig > 0 Then
        anSysSig(lSystems) = alRecs
        ' The system name loses everything from its last '-' and then from its last ':', so
        ' "ABC:Fast-3" becomes "ABC:Fast" and then "ABC". The trimmed name is the key into
        ' gcolAllSystemObjects and is passed to the network in AnalyzeDay.
        lSysRec = sSystem.LastIndexOf("-"c)
        If lSysRec < 0 Then
          asSystem(lSystems) = sSystem
        Else
          asSystem(lSystems) = Mid$(sSystem, 1, sSystem.LastIndexOf("-"c))
        End If
        lSysRec = sSystem.LastIndexOf(":"c)
        If lSysRec >= 0 Then
          sSystem = asSystem(lSystems)
          asSystem(lSystems) = Mid$(sSystem, 1, sSystem.LastIndexOf(":"c))
        End If
        ' Statistics run up to dBTEndDate. AnalyzeDay reads their resParm array for the optimized
        ' parameter.
        oSignals.TrackStatistics(oPeriod.Periodicity, oPeriod.Compression, CShort(lSystem), dBTEndDate, atSysStats(lSystems))
        lSystems = lSystems + 1
      End If
    Next lSystem

    ' When the symbol type has no network, only a normal run (nProbeRec -1) sets a vote line with
    ' zero entries and stops here.
    If Not GetKBAndNetwork(oDP.SymbolType, oARM2KB, oSymbol.Commodity) And nProbeRec = -1 Then
      oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
      Exit Sub
    End If

    ' The shared network is reset before the day loop so each run starts from the same state.
    Call moLastNetwork.Reset()

      afOpen = oDP.ArrOpen
      afClose = oDP.ArrClose
      afHigh = oDP.ArrHigh
      afLow = oDP.ArrLow
      afVolume = oDP.ArrVolume

      ' For each term, the pivot calculation yields two integer arrays: element 0 goes to the
      ' ...PPivots variable and element 1 to the ...VPivots variable. AnalyzeDay passes them in
      ' matching pairs to GetPivotPionts.
      anShortPPivots = oDP.GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePivotPoints, ZenveLor.enuTerm.enuTermShort, afParam).ArrayIntegerData(0)            'get pivotpoints
      anMediumPPivots = oDP.GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePivotPoints, ZenveLor.enuTerm.enuTermMedium, afParam).ArrayIntegerData(0)
      anLongPPivots = oDP.GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePivotPoints, ZenveLor.enuTerm.enuTermLong, afParam).ArrayIntegerData(0)
    anShortVPivots = oDP.GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePivotPoints, ZenveLor.enuTerm.enuTermShort, afParam).ArrayIntegerData(1)
    anMediumVPivots = oDP.GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePivotPoints, ZenveLor.enuTerm.enuTermMedium, afParam).ArrayIntegerData(1)
    anLongVPivots = oDP.GetDPCalculation(ZenveLor.enuDPCalculationType.enuDPCalculationTypePivotPoints, ZenveLor.enuTerm.enuTermLong, afParam).ArrayIntegerData(1)

    For lTrack = 0 To oTrack.nNumSignals - 1
      'day by day execution ------------------------------------
      lStkRec = oTrack.anRec(lTrack)
      ' Voted signals before lStartRec or after lEndRec are skipped, even though signal history
      ' from record 0 was gathered above.
      If lStartRec <= lStkRec And lStkRec <= lEndRec Then
        ' Cleared each day so the probe copy holds only the probed record's analysis.
        arm2outputup = Nothing
        ' Through ByRef, AnalyzeDay appends each kept day's record to anSysStartEndRec and its
        ' voted signal value to alPivotPoints, and writes the day's score into anSysBars.
        Call AnalyzeDay(oDP.Date(lStkRec), afOpen, afClose, afHigh, afLow, afVolume, lStkRec, lEndRec, anShortPPivots, anMediumPPivots, anLongPPivots, anShortVPivots, anMediumVPivots, anLongVPivots, bOptimize, oSymbol, oSignals, oARM2KB, _
                     oTrack.anSig(lTrack), anSysSig, asSystem, atSysStats, lSystems, anSysStartEndRec, alPivotPoints, anSysBars, arm2outputup)
        If nProbeRec = lStkRec Then tARM2Probe = arm2outputup
      End If
    Next lTrack

    'setvotelines and get markers to match best result
    If nProbeRec = -1 Then
      ' alPivotPoints stays Nothing when no day was kept, which gives an empty vote line.
      ' Otherwise the kept records are copied and passed with their signal values, and anSysBars
      ' is given for both of the last two arguments.
      If alPivotPoints Is Nothing Then
        oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
      Else
        ReDim anSysRec(anSysStartEndRec.Length - 1)
        For lSignal = 0 To anSysStartEndRec.Length - 1
          anSysRec(lSignal) = anSysStartEndRec(lSignal)
        Next lSignal
        oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, alPivotPoints.GetLength(0), alPivotPoints, anSysRec, anSysBars, anSysBars)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Scores one voted signal at record nToday. Each system whose own signal at that bar has the
  ''' vote's sign is fed through CalcKey and MICROPREDITOR, and the highest hit ratio decides
  ''' whether the day is kept. A kept day is appended to anARMRec and anARMSig, and its ratio is
  ''' stored in anARMScore(nToday).
  ''' </summary>
  Private Sub AnalyzeDay( _
      ByVal dToday As Date, _
      ByVal afOpen() As Single, _
      ByVal afClose() As Single, _
      ByVal afHigh() As Single, _
      ByVal afLow() As Single, _
      ByVal afVolume() As Single, _
      ByVal nToday As Integer, _
      ByVal nEnd As Integer, _
      ByVal anShortPPivots() As Integer, _
      ByVal anMediumPPivots() As Integer, _
      ByVal anLongPPivots() As Integer, _
      ByVal anShortVPivots() As Integer, _
      ByVal anMediumVPivots() As Integer, _
      ByVal anLongVPivots() As Integer, _
      ByVal bOptimize As Boolean, _
      ByVal oSymbol As ZenveLor.INSSymbol, _
      ByRef oSignals As ZenveLor.CVotingSignalsBase, _
      ByVal oARM2KB As CARM2KB, _
  ByVal nVotedSig As Integer, _
      ByVal anSysSig()() As Integer, _
      ByVal asSystem() As String, _
      ByVal atSysStats() As ZenveLor.TypeSysStats, _
      ByVal nNumSystems As Integer, _
      ByRef anARMRec() As Integer, _
      ByRef anARMSig() As Integer, _
      ByRef anARMScore() As Short, _
      ByRef kboutput As CARM2KB.ARM2_KBOutput)

    Dim cSignal As Char
    Dim skbInfo As String
    Dim arm2input As CARM2KB.ARM2_CalcKeyOutput
    Dim nOptParam As Single
    Dim nOptHitRatio As Single
    Dim nHitRatio As Single
    Dim lSys As Integer
    Dim eSignalSign As VelnoMex.modSignals.enuSigSign
    Dim eVotedSignalSign As VelnoMex.modSignals.enuSigSign
    Dim oPivotPoints As CARM2KB.ARM2_PivotPoint = Nothing
    Dim pdOptParam() As Single
    Dim oBestOutput As CARM2KB.ARM2_KBOutput = Nothing

    nOptHitRatio = 0
    nHitRatio = 0

    arm2input = New CARM2KB.ARM2_CalcKeyOutput
    eVotedSignalSign = VelnoMex.modSignals.SigSign(nVotedSig)
    For lSys = 0 To nNumSystems - 1
      ' GetSignal reads the system's signal at nToday from its record list using mnTolerance. Its
      ' sign becomes 'L', 'S' or a blank that is passed to the network.
      eSignalSign = VelnoMex.modSignals.SigSign(VelnoMex.modSignals.GetSignal(nToday, anSysSig(lSys), Me.mnTolerance, False))
      Select Case eSignalSign
      Case VelnoMex.modSignals.enuSigSign.enuLong : cSignal = "L"c
      Case VelnoMex.modSignals.enuSigSign.enuShort : cSignal = "S"c
      Case Else : cSignal = " "c
      End Select

      ' Systems are compared by sign only, so a system with no signal matches just when the voted
      ' sign is also neither long nor short.
      If eVotedSignalSign = eSignalSign Then

        'Need to detect pivots only once when first signal is found and re-use it for all other lopping
        If oPivotPoints Is Nothing Then
          oPivotPoints = New CARM2KB.ARM2_PivotPoint
          ' Pivots span nToday to nEnd for the short, medium and long terms, each built from the
          ' matching pair of arrays.
          oPivotPoints.GetPivotPionts(nToday, nEnd, afClose, afHigh, afLow, anShortPPivots, anShortVPivots, ZenveLor.enuTerm.enuTermShort)      'day pivots
          oPivotPoints.GetPivotPionts(nToday, nEnd, afClose, afHigh, afLow, anMediumPPivots, anMediumVPivots, ZenveLor.enuTerm.enuTermMedium)      'week pivots
          oPivotPoints.GetPivotPionts(nToday, nEnd, afClose, afHigh, afLow, anLongPPivots, anLongVPivots, ZenveLor.enuTerm.enuTermLong)    'months pivots
        End If

        ' The first optimized parameter is used only when the system's first parameter name
        ' contains "Periods", compared without regard to case; otherwise nOptParam stays 0. The
        ' system is looked up by the name trimmed in DoAnalyze.
        pdOptParam = atSysStats(lSys).resParm
        Dim oSystem As ZenveLor.CSystemBase = gcolAllSystemObjects(asSystem(lSys))
        nOptParam = 0
        If (oSystem.NumParameters > 0) Then
          If (InStr(oSystem.ParameterName(0), "Periods", CompareMethod.Text) <> 0) Then
            nOptParam = pdOptParam(0)
          End If
        End If

        'CALCKEY()
        arm2input = oARM2KB.CalcKey(nToday, dToday, nOptParam, afOpen, afClose, afHigh, afLow, afVolume, oPivotPoints)
        ' A missing key ends the day early, and the day is not recorded.
        If arm2input Is Nothing Then Exit Sub

        ' The prediction always uses the TERM_2 horizon. kboutput is ByRef, so it keeps the best
        ' system's predictor result for the probe, or else the last one.
        kboutput = moLastNetwork.MICROPREDITOR(asSystem(lSys), cSignal, ZenveLor.enuTerm.enuTermMedium, arm2input)

        ' A Nothing result or one with no hits is skipped, which also avoids dividing by zero.
        If kboutput Is Nothing Then
        Else
          If (kboutput.nGHits + kboutput.nLHits) = 0 Then
          Else
            ' Hit ratio in percent: nGHits 2 and nLHits 1 give 66.67. Only a strictly higher ratio
            ' replaces the best, so on a tie the earlier system's output is kept.
            nHitRatio = kboutput.nGHits / (CShort(kboutput.nGHits + kboutput.nLHits)) * 100
            If nHitRatio > nOptHitRatio Then
              nOptHitRatio = nHitRatio
              skbInfo = kboutput.skbInfo
              oBestOutput = kboutput
            End If
          End If
        End If
      End If
    Next lSys
    If Not oBestOutput Is Nothing Then kboutput = oBestOutput

    'Record results so far ---------------------------------------
    If (nOptHitRatio > 0 And bOptimize) Or (nOptHitRatio >= ADVISORCUTOFF) Then
      If anARMRec Is Nothing Then
        ReDim anARMRec(0)
        ReDim anARMSig(0)
      Else
        ' ReDim Preserve with the old length as the new upper bound grows each array by one
        ' element, keeping anARMRec and anARMSig the same length.
        ReDim Preserve anARMRec(anARMRec.GetLength(0))
        ReDim Preserve anARMSig(anARMSig.GetLength(0))
      End If
      anARMRec(anARMRec.GetLength(0) - 1) = nToday
      anARMSig(anARMSig.GetLength(0) - 1) = nVotedSig
      ' The ratio converts to Short by rounding, so 66.67 is stored as 67. DoAnalyze sizes this
      ' array to lEndRec + 1, so index nToday is always within it.
      anARMScore(nToday) = CType(nOptHitRatio, Short)
    End If

  End Sub

  Private Sub DoAssistant()

  End Sub

  Private Sub DoVoteProbe()

  End Sub

  ''' <summary>
  ''' Fills the probe control for record nRec by re-running DoAnalyze over records 0 to nRec without
  ''' optimization. Because nRec is passed as the probe record, the vote line is not rewritten.
  ''' </summary>
  Friend Sub SetupVoteProbe(ByRef oARMR3Probe As ctlBlockARM2R3Probe, _
                            ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                            ByVal dBTEndDate As Date, _
                            ByVal oDP As ZenveLor.CNSDPBase, _
                            ByVal nRec As Integer, _
                            ByVal oSymbol As ZenveLor.INSSymbol, _
                            ByVal nVotedSignal As VelnoMex.modSignals.enuSigSign)


    Dim oPeriod As VelnoMex.CPeriod
    Dim oARM2R3ProbeDetails As CARM2KB.ARM2_KBOutput
    ' The period comes from the data provider's own periodicity and compression.
    oPeriod = New VelnoMex.CPeriod(oDP.Periodicity, oDP.Compression)

    ' oARM2R3ProbeDetails is set only when nRec is one of the voted signal records and the
    ' analysis reaches that day; otherwise it stays Nothing when handed to the control.
    Call DoAnalyze(oDP, oPeriod, 0, nRec + 1, False, oSymbol, oSignals, oARM2R3ProbeDetails, nRec, dBTEndDate)

    Call oARMR3Probe.SetupVoteProbe(oDP, oSignals, nRec, oARM2R3ProbeDetails, nVotedSignal)
  End Sub

End Class

' Implements a strategy block that keeps the signals of a main signal line only when other signal
' lines in the same strategy agree with them within a window of bars before and after each signal.
' Analyze passes the period to AnalyzePC. AnalyzePC reads the main line from child 0 and gathers
' one confirming series per track or voted child, each with its own timeframe and tolerance. It
' then calls ConfirmSignals, which uses FindSignal and ConfirmSignal on each signal and writes the
' surviving signals back as this block's vote line. Settings live in a CIni section "General",
' which is used for file storage, for binary serialization and for detecting edits in the editor
' dialog.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports VelnoMex.CStrategyBlockUtils
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The block's editable settings are the two tolerances, the confirmation method and the
''' percentage. Each change through the UI sets mbDirty, and mdSettingsDate records when the
''' settings last changed.
''' </summary>
<Serializable()> Public Class CBlockConfirmation
  Inherits CStrategyBlockBase
  Implements ISerializable


  ''' <summary>
  ''' Internal voting block set to the Any method. It is used only in GetSignalsToConfirmWith under
  ''' enuUseCurrentBar, where it merges the aligned signals into one voted line.
  ''' </summary>
  Private moVote As CBlockVoting
  ''' <summary>
  ''' ConfirmSignal decides with this enum: Any needs at least one agreeing line, All needs every
  ''' slot to agree, and Percentage needs an agreeing share that beats the opposite share and
  ''' reaches mfConfirmPct.
  ''' </summary>
  Public Enum enuConfirmationMethod
    enuAny = 0
    enuAll = 1
    enuPercentage = 2
  End Enum

  ''' <summary>
  ''' Number of bars before a signal, including its own bar, that are searched for confirmation.
  ''' ApplySettings loads it with a default of 1, and AnalyzePC forces it to 0 for finer confirming
  ''' timeframes.
  ''' </summary>
  Private mnToleranceBefore As Integer
  ''' <summary>
  ''' Number of bars after a signal that are searched. A confirmation found there moves the signal
  ''' forward to the confirming bar. The default is 1.
  ''' </summary>
  Private mnToleranceAfter As Integer
  Private mnConfirmMethod As enuConfirmationMethod
  ''' <summary>
  ''' Fraction compared against the share of agreeing lines under enuPercentage. The default is 0.6.
  ''' </summary>
  Private mfConfirmPct As Single
  ''' <summary>
  ''' Controls whether confirming signals come from each line's own data timeframe or from one vote
  ''' over signals aligned to the current bar. This field and mnSignalsTimeframe are neither written
  ''' by SaveINISettings nor read by ApplySettings.
  ''' </summary>
  Private mnHigherTimeframesMethod As enuHigherTimeframesMethod
  Private mnSignalsTimeframe As Integer

  ''' <summary>
  ''' A new block with its default settings (the strategy editor creates blocks so, by name).
  ''' </summary>
  Public Sub New()
    ' The Any method lets the merged vote in GetSignalsToConfirmWith emit a signal whenever any
    ' aligned line does.
    moVote = New CBlockVoting
    moVote.VoteMethod = CBlockVoting.enuVoteMethod.enuAny
  End Sub

  ''' <summary>
  ''' Deserialization restores settings from the CIni stored under "oIni". The voting block is
  ''' rebuilt because it is not part of the serialized data, and it takes this block's unique id.
  ''' The block is marked dirty with a fresh settings date, so a later SaveSettings writes it out.
  ''' </summary>
  Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)

    Dim oIni As CIni

    oIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)
    ApplySettings(oIni)
    moVote = New CBlockVoting
    moVote.VoteMethod = CBlockVoting.enuVoteMethod.enuAny
    moVote.UniqueID = msUniqueID
    mbDirty = True
    mdSettingsDate = Now

  End Sub

  ''' <summary>
  ''' Serializes only the settings snapshot produced by SaveINISettings, so the inner voting block
  ''' and any connected signals are not carried along.
  ''' </summary>
  <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

    Dim oIni As CIni

    oIni = New CIni
    SaveINISettings(oIni)
    oData.AddValue("oIni", oIni, GetType(CIni))

  End Sub


  ''' <summary>
  ''' Fixed identifier for the block type. Each member below using this Try pattern logs through
  ''' LogError only when the FilterNativeException filter accepts the exception. Otherwise, by the
  ''' language rules, the exception propagates to the caller.
  ''' </summary>
  Public Overrides Function Name() As String

    Dim sNativeInfo As String = String.Empty

    Try
      Name = "SimpleConfirmation"
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  Public Overrides Function Description() As String

    Dim sNativeInfo As String = String.Empty

    Try
      Description = "Confirms signals"
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  Public Overrides Function LongDescription() As String

    Dim sNativeInfo As String = String.Empty

    Try
      LongDescription = "Performs signal's confirmaton between different signals lines, that can be the same periodicity or different periodicities"
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function
  ''' <summary>
  ''' This block reports no symbol of its own, and the Timeframe property below reports 0.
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
  ''' The block accepts several input connections, and they become the child signal lines that
  ''' AnalyzePC reads. HasVote True with no tracks or filters means its output is a single vote
  ''' line.
  ''' </summary>
  Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        AcceptsMultipleConnections = True
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property


  Public Overrides ReadOnly Property HasTracks() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        HasTracks = False
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides ReadOnly Property HasVote() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        HasVote = True
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides ReadOnly Property HasFilters() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty

      Try
        HasFilters = False
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property
  ''' <summary>
  ''' Delegates to the full overload without a DAO database or ADO connection, so settings are read
  ''' from the strategy file path.
  ''' </summary>
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)

    Dim sNativeInfo As String = String.Empty

    Try
      LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  ''' <summary>
  ''' When a DAO database is supplied, its Name becomes the storage path instead of sStrategyPath.
  ''' If the stored settings date is still the fallback default from ApplySettings, the current time
  ''' is stamped and written back, so later NeedToOptimize checks have a real date to compare. The
  ''' block ends clean because the loaded values match storage.
  ''' </summary>
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDb.OleDbConnection)

    Dim oIni As CIni
    Dim sPath As String
    Dim sNativeInfo As String = String.Empty

    Try
      If oDB Is Nothing Then
        sPath = sStrategyPath
      Else
        sPath = oDB.Name
      End If
      goProcess.ProcessMajor = TL("Loading: %1: %2", Path.GetFileNameWithoutExtension(sPath), msUniqueID)

      oIni = New CIni(sPath, msUniqueID, sStrategyPassWord, oDB)
      ApplySettings(oIni)
      If mdSettingsDate = #1/1/1970# Then
        mdSettingsDate = Now
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
      End If
      oIni.Dispose()
      mbDirty = False
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  ''' <summary>
  ''' The settings date is refreshed only when the block is dirty, so saving unchanged settings
  ''' keeps the old date. bReSave is not consulted.
  ''' </summary>
  Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)

    Dim oIni As CIni
    Dim sNativeInfo As String = String.Empty

    Try
      oIni = New CIni(sPath, msUniqueID)
      goProcess.ProcessMajor = TL("Saving: %1: %2", Path.GetFileNameWithoutExtension(sPath), msUniqueID)
      If mbDirty = True Then
        mdSettingsDate = Now
      End If
      SaveINISettings(oIni)
      mbDirty = False
      oIni.Dispose()
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  ''' <summary>
  ''' delAddBlock is dropped, and no optimizer-parameter delegate is passed, so the dialog opens
  ''' without offering parameters to the finder.
  ''' </summary>
  Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean

    Dim sNativeInfo As String = String.Empty

    Try
      EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' The form starts with the current settings. Settings change only when the user confirms with
  ''' OK, and then GetValuesFromUI decides whether they really differ. A parameter delegate is
  ''' handed to the control only when the caller supplied one, and it is routed through
  ''' AddStrategyFinderParameters with the caller's delegate kept in mdelAddParam.
  ''' </summary>
  Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean

    Dim bVal As Boolean
    Dim ofrmBlockConfirmation As frmBlockConfirmation
    Dim delParam As DelegateAddStrategyFinderParameter = Nothing
    Dim sNativeInfo As String = String.Empty

    Try
      ofrmBlockConfirmation = New frmBlockConfirmation
      ofrmBlockConfirmation.BlockReadOnly = BlockReadOnly
      mdelAddParam = delAddParam
      If mdelAddParam IsNot Nothing Then
        delParam = AddressOf AddStrategyFinderParameters
      End If
      InitUI(ofrmBlockConfirmation.ctlBlockConfirmation1, delParam)

      bVal = (ofrmBlockConfirmation.ShowDialog = System.Windows.Forms.DialogResult.OK)
      If bVal = True Then
        GetValuesFromUI(ofrmBlockConfirmation.ctlBlockConfirmation1)
      End If

      ofrmBlockConfirmation.Dispose()

      EditSettingsEx = bVal
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Each block's settings sit in a table named after its unique id inside the strategy's Jet
  ''' database. Dropping that table removes them. The Finally closes and disposes the connection
  ''' even when the existence check or the drop throws.
  ''' </summary>
  Public Overrides Sub DeleteSettings(ByVal sPath As String)

    Dim oADOConn As VelnoMex.CADOConnection
    Dim sDriver As String
    Dim sNativeInfo As String = String.Empty

    Try
      sDriver = "Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" _
        & "Jet OLEDB:Compact Without Replica Repair=False;" _
        & "Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;" _
        & "Jet OLEDB:Don't Copy Locale on Compact=False;" _
        & "Jet OLEDB:Encrypt Database=False;" _
        & "Jet OLEDB:Global Bulk Transactions=1;" _
        & "Jet OLEDB:Global Partial Bulk Ops=2;" _
        & "Jet OLEDB:Registry Path=;" _
        & "Jet OLEDB:SFP=False;" _
        & "Jet OLEDB:System database=;" _
        & "Extended Properties=;Mode=Share Deny None;" _
        & "Persist Security Info=False;Data Source=" & sPath
      oADOConn = New CADOConnection(sDriver)
      oADOConn.Open()
      Try
        If oADOConn.TableExists(msUniqueID) = True Then
          ' Closing brackets in the id are doubled so it stays one bracketed identifier; for
          ' example, id a]b becomes [a]]b].
          oADOConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID.Replace("]", "]]") & "]")
        End If
      Finally
        oADOConn.Close()
        oADOConn.Dispose()
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  ''' <summary>
  ''' Rebuilds the set of timeframes from parallel arrays, using a CPeriod instance as the comparer
  ''' of the SortedList. The first nNumPCs entries of both arrays are read. A period that appears
  ''' twice makes SortedList.Add throw on the duplicate key.
  ''' </summary>
  Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)

    Dim n As Integer
    Dim oPC As CPeriod
    Dim sNativeInfo As String = String.Empty

    Try
      mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
      For n = 0 To nNumPCs - 1
        oPC = New CPeriod(CType(anPeriodicity.GetValue(n), enuPeriodicity), CType(anCompression.GetValue(n), Short))
        mcolTimeframes.Add(oPC, oPC)
      Next
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  ''' <summary>
  ''' The names listed here must match the keys that SetParameters looks up. ConfirmMethod travels
  ''' as a long holding the enum's integer value.
  ''' </summary>
  Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    'This function adds parameters to the optimizer list, for multi-objective optimization

    Dim sNativeInfo As String = String.Empty

    Try
      colList.Add("ToleranceBefore", enuFieldType.enuFieldTypeLong)
      colList.Add("ToleranceAfter", enuFieldType.enuFieldTypeLong)
      colList.Add("ConfirmMethod", enuFieldType.enuFieldTypeLong)
      colList.Add("ConfirmPct", enuFieldType.enuFieldTypeSingle)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  ''' <summary>
  ''' Only keys present in the list overwrite settings, and absent ones keep their current values.
  ''' The settings date is stamped even when no key matched.
  ''' </summary>
  Public Overrides Sub SetParameters(ByVal colList As SortedList)
    'This function receives parameters from the optimizer, for multi-objective optimization

    Dim sNativeInfo As String = String.Empty

    Try
      If colList.Contains("ToleranceBefore") = True Then
        mnToleranceBefore = CType(colList.Item("ToleranceBefore"), Integer)
      End If

      If colList.Contains("ToleranceAfter") = True Then
        mnToleranceAfter = CType(colList.Item("ToleranceAfter"), Integer)
      End If

      If colList.Contains("ConfirmMethod") = True Then
        mnConfirmMethod = CType(colList.Item("ConfirmMethod"), enuConfirmationMethod)
      End If

      If colList.Contains("ConfirmPct") = True Then
        mfConfirmPct = CType(colList.Item("ConfirmPct"), Single)
      End If

      mdSettingsDate = Now
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  ''' <summary>
  ''' The settings source is the base strategy with asBaseUniqueID(nIndex) when asStrategy is
  ''' Nothing, and otherwise the strategy and id at nIndex in the parallel arrays. Files are
  ''' resolved as AppPath\Strategies\&lt;name&gt;.ots.
  ''' </summary>
  Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)

    Dim oIni As CIni
    Dim sPath As String
    Dim sStrategyPath As String
    Dim sUniqueID As String
    Dim sNativeInfo As String = String.Empty

    Try
      If asStrategy Is Nothing Then
        sStrategyPath = sBaseStrategy
        sUniqueID = asBaseUniqueID(nIndex)
      Else
        sStrategyPath = asStrategy(nIndex)
        sUniqueID = asUniqueID(nIndex)
      End If
      sPath = AppPath() & "\Strategies\" & sStrategyPath & ".ots"
      oIni = New CIni(sPath, sUniqueID, "", Nothing)
      ApplySettings(oIni)
      oIni.Dispose()

      ' The existing table is dropped before saving so the base strategy file ends up holding just
      ' the settings applied above. Both calls use this block's own msUniqueID, not sUniqueID.
      If bSaveSettings Then
        sPath = AppPath() & "\Strategies\" & sBaseStrategy & ".ots"
        DeleteSettings(sPath)
        SaveSettings(sPath, True)
      End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  ''' <summary>
  ''' The only inputs used are the period, the data, the record range, the settings and the signals.
  ''' Without a signals object there is nothing to confirm, so the method returns quietly.
  ''' </summary>
  Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)

    Dim oPC As CPeriod
    Dim sNativeInfo As String = String.Empty

    Try
      oPC = New CPeriod(nPeriodicity, nCompression)

      If oSignals Is Nothing Then Exit Sub

      AnalyzePC(oPC, oDP, lStartRec, lNumRec, oSignals, tSettings)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)

    Dim sNativeInfo As String = String.Empty

    Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)

    Dim sNativeInfo As String = String.Empty

    Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)

    Dim sNativeInfo As String = String.Empty

    Try
      ' A left click with no shift goes to DoAssistant, and a left click with shift value 1 goes
      ' to DoVoteProbe. Other combinations do nothing.
      If nButton = 1 And nShift = 0 Then
        Call DoAssistant()
      ElseIf nButton = 1 And nShift = 1 Then
        Call DoVoteProbe()
      End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  ''' <summary>
  ''' Friend accessors let the editor control and other code in the assembly read and change fields
  ''' that have no public surface. ToleranceBefore is exposed read-only.
  ''' </summary>
  Friend Property HigherTimeframesMethod() As enuHigherTimeframesMethod
    Get
      HigherTimeframesMethod = mnHigherTimeframesMethod
    End Get
    Set(ByVal nValue As enuHigherTimeframesMethod)
      mnHigherTimeframesMethod = nValue
    End Set
  End Property
  Friend Property ToleranceAfter() As Integer
    Get
      ToleranceAfter = mnToleranceAfter
    End Get
    Set(ByVal nValue As Integer)
      mnToleranceAfter = nValue
    End Set
  End Property
  Friend ReadOnly Property ToleranceBefore() As Integer
    Get
      ToleranceBefore = mnToleranceBefore
    End Get
  End Property
  Friend Property SignalsTimeframe() As Integer
    Get
      SignalsTimeframe = mnSignalsTimeframe
    End Get
    Set(ByVal nValue As Integer)
      mnSignalsTimeframe = nValue
    End Set
  End Property

  ''' <summary>
  ''' Fills the control from the current fields, including the signals timeframe, which
  ''' GetValuesFromUI does not read back.
  ''' </summary>
  Friend Sub InitUI(ByVal oCtl As ctlBlockConfirmation, ByVal delAddParam As DelegateAddStrategyFinderParameter)

    oCtl.Initialize(mnToleranceBefore, mnToleranceAfter, mnSignalsTimeframe, mnConfirmMethod, mfConfirmPct, delAddParam)

  End Sub

  ''' <summary>
  ''' Takes an INI snapshot before and after pulling values from the control, and sets dirty only if
  ''' they compare different. A dialog confirmed without real edits therefore leaves the block
  ''' clean, and an earlier dirty state is kept by the Or.
  ''' </summary>
  Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockConfirmation)

    Dim oOldIni As CIni
    Dim oNewIni As CIni

    oOldIni = New CIni
    oNewIni = New CIni

    SaveINISettings(oOldIni)
    oCtl.GetValues(mnToleranceBefore, mnToleranceAfter, mnConfirmMethod, mfConfirmPct)
    SaveINISettings(oNewIni)
    mbDirty = mbDirty Or (oNewIni.CompareTo(oOldIni) <> 0)

  End Sub
  ''' <summary>
  ''' Builds parallel per-slot arrays describing every confirming series, then confirms the main
  ''' line read from child 0 and writes the result as this block's vote line. Each slot holds a
  ''' signal array, its count, a timeframe, before and after tolerances, a stop-on-exit flag and a
  ''' track index, with -1 meaning a voted line. nNumSigPeriods sizes the arrays, and
  ''' nConfirmSignalsTotal counts the slots actually filled.
  ''' </summary>
  Private Sub AnalyzePC(ByVal oPeriod As CPeriod, ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings)

    Dim abStopOnExit() As Boolean
    Dim anToleranceBefore() As Integer
    Dim anToleranceAfter() As Integer
    Dim anCompression() As Short
    Dim anPeriodicity() As enuPeriodicity
    Dim anConfirmTradeIndex() As Short
    Dim aanConfirmSig()() As Integer
    Dim anNumConfirmSig() As Integer
    Dim anSig() As Integer
    Dim anConfirmSig() As Integer
    Dim nConfirmSignalsTotal As Integer
    Dim bNoTolerance As Boolean
    Dim nNumSig As Integer
    Dim i As Integer
    Dim nNumConfirm As Integer
    Dim oPeriod2 As CPeriod
    Dim nNumSigPeriods As Integer
    Dim n As Integer
    Dim anScoreLong() As Short
    Dim anScoreShort() As Short
    Dim anNewSig() As Integer

    ' Empty data or an empty range, or no main signals in the range, leaves the signals untouched.
    If oDP.NumRec = 0 Or nNumRec = 0 Then Exit Sub

    nNumSig = oSignals.ChildSignals(0).VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, anSig, anScoreLong, anScoreShort)
    If nNumSig = 0 Then Exit Sub

    If NeedToOptimize(tSettings, mdSettingsDate, tSettings.bForceFullOptimization) = True Then
      tSettings.bOptimized = True
    End If

    ' The first pass only counts slots. The block's own tracks contribute 1 under enuUseCurrentBar
    ' and otherwise one slot per track. Each further child contributes 1 if it has a vote, or else
    ' its track count. For example, two tracks on the block plus one voting child give 3 slots.
    If oSignals.HasTracks = True Then
      If Me.mnHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar Then
        nNumSigPeriods = nNumSigPeriods + 1
      Else
        nNumSigPeriods = nNumSigPeriods + oSignals.NumTracks(oPeriod.Periodicity, oPeriod.Compression)
      End If
    End If
    For n = 1 To oSignals.NumChildSignals - 1
      If oSignals.ChildSignals(n).HasVote = True Then
        nNumSigPeriods = nNumSigPeriods + 1
      ElseIf oSignals.ChildSignals(n).HasTracks = True Then
        nNumSigPeriods = nNumSigPeriods + oSignals.ChildSignals(n).NumTracks(oPeriod.Periodicity, oPeriod.Compression)
      End If
    Next

    ' With no confirming line, the main line is copied to this block's signals as is, so the block
    ' passes signals through unchanged.
    If nNumSigPeriods = 0 Then
      oSignals.ChildSignals(0).CopyTo(oSignals, False, True, False)
      Exit Sub
    End If

    ReDim aanConfirmSig(nNumSigPeriods - 1)
    ReDim anNumConfirmSig(nNumSigPeriods - 1)
    ReDim anToleranceAfter(nNumSigPeriods - 1)
    ReDim anToleranceBefore(nNumSigPeriods - 1)

    ReDim abStopOnExit(nNumSigPeriods - 1)

    ReDim anPeriodicity(nNumSigPeriods - 1)
    ReDim anCompression(nNumSigPeriods - 1)
    ReDim anConfirmTradeIndex(nNumSigPeriods - 1)


    ' Under enuUseCurrentBar, one merged series from the aligned vote stands in for all of the
    ' block's tracks. Its tolerances apply unconditionally because it is on the current period.
    If oSignals.HasTracks = True Then
      If Me.mnHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar Then
        anNumConfirmSig(nConfirmSignalsTotal) = GetSignalsToConfirmWith(oDP, oPeriod, -1, nStartRec, nNumRec, oSignals, tSettings, anPeriodicity(nConfirmSignalsTotal), anCompression(nConfirmSignalsTotal), anConfirmSig)
        If anNumConfirmSig(nConfirmSignalsTotal) > 0 Then
          anPeriodicity(nConfirmSignalsTotal) = oPeriod.Periodicity
          anCompression(nConfirmSignalsTotal) = oPeriod.Compression
          anConfirmTradeIndex(nConfirmSignalsTotal) = -1
          aanConfirmSig(nConfirmSignalsTotal) = anConfirmSig
          anToleranceBefore(nConfirmSignalsTotal) = Me.mnToleranceBefore
          anToleranceAfter(nConfirmSignalsTotal) = Me.mnToleranceAfter
          nConfirmSignalsTotal = nConfirmSignalsTotal + 1
        End If
      Else
        ' Each track of the block with signals fills its own slot. The track's data timeframe
        ' replaces the current period when the signals object reports one.
        nNumConfirm = oSignals.NumTracks(oPeriod.Periodicity, oPeriod.Compression)
        For i = 0 To nNumConfirm - 1
          anNumConfirmSig(nConfirmSignalsTotal) = GetSignalsToConfirmWith(oDP, oPeriod, i, nStartRec, nNumRec, oSignals, tSettings, anPeriodicity(nConfirmSignalsTotal), anCompression(nConfirmSignalsTotal), anConfirmSig)
          If anNumConfirmSig(nConfirmSignalsTotal) > 0 Then
            oPeriod2 = CType(oSignals, CVotingSignals).TrackSignalsDataTimeframe(oPeriod.Periodicity, oPeriod.Compression, i)
            If oPeriod2 IsNot Nothing Then
              anPeriodicity(nConfirmSignalsTotal) = oPeriod2.Periodicity
              anCompression(nConfirmSignalsTotal) = oPeriod2.Compression
            Else
              anPeriodicity(nConfirmSignalsTotal) = oPeriod.Periodicity
              anCompression(nConfirmSignalsTotal) = oPeriod.Compression
            End If
            anConfirmTradeIndex(nConfirmSignalsTotal) = i
            aanConfirmSig(nConfirmSignalsTotal) = anConfirmSig
            ' Tolerance applies only when the confirming timeframe is at least as coarse as the
            ' current one: a larger periodicity value, or the same periodicity with a compression
            ' at least as large. For example, with the current compression 5, a confirming
            ' compression of 15 in the same periodicity keeps the tolerances, while compression 1
            ' sets both to 0.
            bNoTolerance = Not (oPeriod.Periodicity <= anPeriodicity(nConfirmSignalsTotal) AndAlso (oPeriod.Periodicity <> anPeriodicity(nConfirmSignalsTotal) OrElse oPeriod.Compression <= anCompression(nConfirmSignalsTotal)))
            anToleranceBefore(nConfirmSignalsTotal) = TIIf(bNoTolerance, 0, mnToleranceBefore)
            anToleranceAfter(nConfirmSignalsTotal) = TIIf(bNoTolerance, 0, mnToleranceAfter)
            nConfirmSignalsTotal = nConfirmSignalsTotal + 1
          End If
        Next
      End If
    End If

    ' Further children fill slots in child order. Under enuUseCurrentBar the parent signals are
    ' passed instead of the child, so each such slot receives the same aligned vote.
    For n = 1 To oSignals.NumChildSignals - 1
      If oSignals.ChildSignals(n).HasVote = True Then
        If Me.mnHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar Then
          anNumConfirmSig(nConfirmSignalsTotal) = GetSignalsToConfirmWith(oDP, oPeriod, -1, nStartRec, nNumRec, oSignals, tSettings, anPeriodicity(nConfirmSignalsTotal), anCompression(nConfirmSignalsTotal), anConfirmSig)
        Else
          anNumConfirmSig(nConfirmSignalsTotal) = GetSignalsToConfirmWith(oDP, oPeriod, -1, nStartRec, nNumRec, oSignals.ChildSignals(n), tSettings, anPeriodicity(nConfirmSignalsTotal), anCompression(nConfirmSignalsTotal), anConfirmSig)
        End If
        If anNumConfirmSig(nConfirmSignalsTotal) > 0 Then
          aanConfirmSig(nConfirmSignalsTotal) = anConfirmSig
          ' Only voted child lines stop the search at an exit signal on their own line. Track
          ' slots keep this flag False.
          abStopOnExit(nConfirmSignalsTotal) = True
          oPeriod2 = CType(oSignals.ChildSignals(n), CVotingSignals).VotedSignalsDataTimeframe(oPeriod.Periodicity, oPeriod.Compression)
          If oPeriod2 IsNot Nothing Then
            anPeriodicity(nConfirmSignalsTotal) = oPeriod2.Periodicity
            anCompression(nConfirmSignalsTotal) = oPeriod2.Compression
          Else
            anPeriodicity(nConfirmSignalsTotal) = oPeriod.Periodicity
            anCompression(nConfirmSignalsTotal) = oPeriod.Compression
          End If
          bNoTolerance = Not (oPeriod.Periodicity <= anPeriodicity(nConfirmSignalsTotal) AndAlso (oPeriod.Periodicity <> anPeriodicity(nConfirmSignalsTotal) OrElse oPeriod.Compression <= anCompression(nConfirmSignalsTotal)))
          anToleranceBefore(nConfirmSignalsTotal) = TIIf(bNoTolerance, 0, mnToleranceBefore)
          anToleranceAfter(nConfirmSignalsTotal) = TIIf(bNoTolerance, 0, mnToleranceAfter)
          anConfirmTradeIndex(nConfirmSignalsTotal) = -1
          nConfirmSignalsTotal = nConfirmSignalsTotal + 1
        End If

      ElseIf oSignals.ChildSignals(n).HasTracks = True Then
        ' Unlike the other branches, each child track fills a slot even when
        ' GetSignalsToConfirmWith returns no signals or -1. ConfirmSignals then skips slots whose
        ' count is not positive.
        nNumConfirm = oSignals.ChildSignals(n).NumTracks(oPeriod.Periodicity, oPeriod.Compression)
        For i = 0 To nNumConfirm - 1
          If Me.mnHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar Then
            anNumConfirmSig(nConfirmSignalsTotal) = GetSignalsToConfirmWith(oDP, oPeriod, i, nStartRec, nNumRec, oSignals, tSettings, anPeriodicity(nConfirmSignalsTotal), anCompression(nConfirmSignalsTotal), anConfirmSig)
          Else
            anNumConfirmSig(nConfirmSignalsTotal) = GetSignalsToConfirmWith(oDP, oPeriod, i, nStartRec, nNumRec, oSignals.ChildSignals(n), tSettings, anPeriodicity(nConfirmSignalsTotal), anCompression(nConfirmSignalsTotal), anConfirmSig)
          End If
          oPeriod2 = CType(oSignals.ChildSignals(n), CVotingSignals).TrackSignalsDataTimeframe(oPeriod.Periodicity, oPeriod.Compression, i)
          If oPeriod2 IsNot Nothing Then
            anPeriodicity(nConfirmSignalsTotal) = oPeriod2.Periodicity
            anCompression(nConfirmSignalsTotal) = oPeriod2.Compression
          Else
            anPeriodicity(nConfirmSignalsTotal) = oPeriod.Periodicity
            anCompression(nConfirmSignalsTotal) = oPeriod.Compression
          End If
          aanConfirmSig(nConfirmSignalsTotal) = anConfirmSig
          bNoTolerance = Not (oPeriod.Periodicity <= anPeriodicity(nConfirmSignalsTotal) AndAlso (oPeriod.Periodicity <> anPeriodicity(nConfirmSignalsTotal) OrElse oPeriod.Compression <= anCompression(nConfirmSignalsTotal)))
          anToleranceBefore(nConfirmSignalsTotal) = TIIf(bNoTolerance, 0, mnToleranceBefore)
          anToleranceAfter(nConfirmSignalsTotal) = TIIf(bNoTolerance, 0, mnToleranceAfter)
          anConfirmTradeIndex(nConfirmSignalsTotal) = i
          nConfirmSignalsTotal = nConfirmSignalsTotal + 1
        Next
      End If
    Next

    Call ConfirmSignals(oDP, CType(oSignals, CVotingSignals), nStartRec, nNumRec, anSig, anScoreLong, anScoreShort, anNewSig, nConfirmSignalsTotal, aanConfirmSig, anNumConfirmSig, anToleranceBefore, anToleranceAfter, abStopOnExit, anPeriodicity, anCompression, anConfirmTradeIndex, Me.mnConfirmMethod, Me.mfConfirmPct)

    ' Stores the confirmed signals and any moved scores as the vote line for this period and
    ' range.
    Call oSignals.SetVoteLineRange(oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, anNewSig, anScoreLong, anScoreShort)


  End Sub
  ''' <summary>
  ''' Returns the number of confirming signals placed in anSignals, or -1 when there are none. Under
  ''' enuUseCurrentBar, the aligned signals become the children of a temporary voting set, moVote
  ''' votes them with the Any method, and the voted range of that set is returned while nTrack is
  ''' ignored. Otherwise nTrack &lt; 0 reads the voted line of oSignals and a track index reads that
  ''' track, which also reports the track's periodicity and compression through the ByRef arguments.
  ''' </summary>
  Private Function GetSignalsToConfirmWith(ByVal oDP As CNSDPBase, ByVal oPeriod As CPeriod, ByVal nTrack As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSignals As CVotingSignalsBase, ByVal tSettings As TypeAnalyzeSettings, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, ByRef anSignals() As Integer) As Integer

    Dim aoSignals() As CVotingSignalsBase
    Dim nNumSigs As Integer
    Dim i As Integer
    Dim oSignals2 As CVotingSignalsBase

    If Me.mnHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar Then
      nNumSigs = oSignals.GetAlignedSignals(aoSignals)

      If nNumSigs = 0 Then Return -1

      oSignals2 = New CVotingSignals("Dynamic", True, False, False, nNumSigs)
      For i = 0 To nNumSigs - 1
        oSignals2.ChildSignals(i) = aoSignals(i)
      Next
      Call moVote.Analyze(oDP, oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, False, tSettings, Nothing, Nothing, oSignals2, Nothing, Nothing)
      If oSignals2.NumVotedSignals(oPeriod.Periodicity, oPeriod.Compression) = 0 Then Return -1
      Return oSignals2.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, anSignals, Nothing, Nothing)

    Else
      If nTrack < 0 Then
        Return oSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, anSignals, Nothing, Nothing)
      Else
        Return oSignals.TrackSignalsRange(oPeriod.Periodicity, oPeriod.Compression, nTrack, nStartRec, nNumRec, Nothing, False, False, nPeriodicity, nCompression, anSignals, 0)
      End If
    End If

  End Function

  ''' <summary>
  ''' Walks the main signals in the range and writes only the confirmed ones into anSigDst, which is
  ''' reallocated so that every unconfirmed record is 0. Counts for each signal are accumulated by
  ''' FindSignal across all filled slots. A signal confirmed by lines found at or before its bar
  ''' stays where it is. One that needs lines found after its bar moves forward to the latest such
  ''' confirming bar.
  ''' </summary>
  Private Function ConfirmSignals(ByVal oDP As COTDPBase, ByVal oSignals As CVotingSignals, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal anSig() As Integer, ByVal anLongScore As Array, ByVal anShortScore As Array, ByRef anSigDst() As Integer, ByVal nNumConfirm As Integer, ByVal aanSigWith()() As Integer, ByVal anNumSigWith() As Integer, ByVal anToleranceBefore() As Integer, ByVal anToleranceAfter() As Integer, ByVal abStopOnExit() As Boolean, ByVal anPeriodicity() As enuPeriodicity, ByVal anCompression() As Short, ByVal anTrackIndex() As Short, ByVal nConfirmMethod As enuConfirmationMethod, ByVal fConfirmPct As Single) As Boolean

    Dim i As Integer
    Dim nSigRecLong As Integer
    Dim nSigRecShort As Integer
    Dim nNumLongsBefore As Integer
    Dim nNumShortsBefore As Integer
    Dim nNumLongsAfter As Integer
    Dim nNumShortsAfter As Integer
    Dim nSig As Integer
    Dim anSigWith() As Integer

    ReDim anSigDst(nStartRec + nNumRec - 1)

    For i = nStartRec To nStartRec + nNumRec - 1
      nSig = anSig(i)
      If nSig <> 0 Then
        nNumLongsBefore = 0
        nNumLongsAfter = 0
        nSigRecLong = 0
        nNumShortsBefore = 0
        nNumShortsAfter = 0
        nSigRecShort = 0
        ' Each slot adds at most one before count and one after count per direction, because
        ' FindSignal stops at its first directional match on each side.
        For j As Integer = 0 To nNumConfirm - 1
          If anNumSigWith(j) > 0 Then
            anSigWith = aanSigWith(j)
            Call FindSignal(i, nStartRec + nNumRec, nSig, anSig, anSigWith, anToleranceBefore(j), anToleranceAfter(j), abStopOnExit(j), nSigRecLong, nSigRecShort, nNumLongsBefore, nNumShortsBefore, nNumLongsAfter, nNumShortsAfter)
          End If
        Next
        ' The total passed to ConfirmSignal is the length of the slot array, that is, the slot
        ' count sized in AnalyzePC. Under enuAll with 3 slots, all 3 must agree.
        If ConfirmSignal(nSig, aanSigWith.Length, nNumLongsBefore, nNumShortsBefore, nConfirmMethod, fConfirmPct) Then
          anSigDst(i) = nSig
        ElseIf ConfirmSignal(nSig, aanSigWith.Length, nNumLongsBefore + nNumLongsAfter, nNumShortsBefore + nNumShortsAfter, nConfirmMethod, fConfirmPct) Then
          ' The signal and its score are copied to the confirming bar. Setting the loop index
          ' there makes the scan resume after it, so main signals between the original bar and
          ' that bar are not examined.
          If SigSign(nSig) = enuSigSign.enuLong Then
            anSigDst(nSigRecLong) = nSig
            anLongScore.SetValue(anLongScore.GetValue(i), nSigRecLong)
            i = nSigRecLong
          Else
            anSigDst(nSigRecShort) = nSig
            anShortScore.SetValue(anShortScore.GetValue(i), nSigRecShort)
            i = nSigRecShort
          End If
        End If
      End If
    Next

    Return True

  End Function
  Private Function CalcConfirmationOffset(ByVal oDP As COTDPBase, ByVal oDPConfirm As COTDPBase) As Integer

    Dim dt As DateTime
    Dim dtConfirm As DateTime

    If oDPConfirm.NumRec <= 0 Then Return -1

    dt = oDPConfirm.Date(oDPConfirm.NumRec - 1)
    dtConfirm = oDPConfirm.TradePeriodPC.PrevTradeDate(dt)

    Return oDP.TradePeriodPC.NumTradeBarsBetween(dtConfirm, dt)

  End Function

  Private Function ConvertDPRecordToConfirmRecord(ByVal nRec As Integer, ByVal oDP As COTDPBase, ByVal oDPConfirm As COTDPBase, ByVal bUsePreviousFullBar As Boolean) As Integer

    Dim dt As DateTime

    dt = oDP.Date(nRec)

    dt = oDPConfirm.TradePeriodPC.MakeTradeDate(dt)
    If bUsePreviousFullBar = True Then
      dt = oDPConfirm.TradePeriodPC.PrevTradeDate(dt)
    End If

    Return oDP.FindRecordByDate(dt)

  End Function
  ''' <summary>
  ''' Applies the chosen method to the counts of agreeing lines for the signal's direction. Under
  ''' Percentage with a total of 4, 3 longs and 1 short, a long gets 0.75 against 0.25, and with
  ''' fPercent 0.6 it is confirmed. With 2 longs and 2 shorts, 0.5 is not greater than 0.5, so it
  ''' fails whatever the threshold. A signal with no direction fails every method.
  ''' </summary>
  Private Function ConfirmSignal(ByVal nSig As Integer, ByVal nTotalConfirm As Integer, ByVal nNumLongs As Integer, ByVal nNumShorts As Integer, ByVal nMethod As enuConfirmationMethod, ByVal fPercent As Single) As Boolean

    Dim nPctLong As Double
    Dim nPctShort As Double
    Dim nSigSign As enuSigSign

    nSigSign = SigSign(nSig)
    Select Case nMethod
      Case enuConfirmationMethod.enuAny
        If (nSigSign = enuSigSign.enuLong And nNumLongs > 0) Or (nSigSign = enuSigSign.enuShort And nNumShorts > 0) Then
          Return True
        End If
      Case enuConfirmationMethod.enuAll
        If (nSigSign = enuSigSign.enuLong And nNumLongs = nTotalConfirm) Or (nSigSign = enuSigSign.enuShort And nNumShorts = nTotalConfirm) Then
          Return True
        End If
      Case enuConfirmationMethod.enuPercentage
        nPctLong = nNumLongs / nTotalConfirm
        nPctShort = nNumShorts / nTotalConfirm
        If nSigSign = enuSigSign.enuLong Then
          If nPctLong > nPctShort And CSng(nPctLong) >= fPercent Then
            Return True
          End If
        ElseIf nSigSign = enuSigSign.enuShort Then
          If nPctShort > nPctLong And CSng(nPctShort) >= fPercent Then
            Return True
          End If
        End If
    End Select

    Return False
  End Function

  ''' <summary>
  ''' Searches one confirming line around record nRec. The backward scan covers nRec down to nRec -
  ''' nToleranceBefore, clamped at 0, and includes the signal's own bar. The forward scan covers
  ''' nRec+1 to nRec + nToleranceAfter, clamped at nNumRec - 1, where nNumRec is the exclusive end
  ''' record. Either scan stops early at a main-line signal of the opposite direction or a main-line
  ''' exit. For example, with nRec 10 and tolerances 2 and 3, bars 10, 9 and 8 are checked back and
  ''' 11 to 13 ahead. A long at 12 with nothing at 8 to 10 adds one after-long and sets nSigRecLong
  ''' to 12.
  ''' </summary>
  Private Sub FindSignal(ByVal nRec As Integer, ByVal nNumRec As Integer, ByVal nSig As Integer, ByVal anMainSig() As Integer, ByVal anSig() As Integer, ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer, ByVal bStopOnExit As Boolean, ByRef nSigRecLong As Integer, ByRef nSigRecShort As Integer, ByRef nNumLongsBefore As Integer, ByRef nNumShortsBefore As Integer, ByRef nNumLongsAfter As Integer, ByRef nNumShortsAfter As Integer)

    Dim bSigLongBefore As Boolean
    Dim bSigShortBefore As Boolean
    Dim i As Integer
    Dim nPosStart As Integer
    Dim nPosEnd As Integer
    Dim nSignBase As enuSigSign
    Dim nSignLine As enuSigSign

    nPosStart = nRec - nToleranceBefore
    If nPosStart < 0 Then nPosStart = 0

    nSignBase = SigSign(nSig)
    For i = nRec To nPosStart Step -1
      If anMainSig(i) <> 0 Then
        nSignLine = SigSign(anMainSig(i))
        If nSignLine <> enuSigSign.enuNone Then
          If nSignLine <> nSignBase Then
            Exit For
          End If
        ElseIf IsExitSignal(anMainSig(i)) = True Then
          Exit For
        End If
      End If
      If anSig(i) <> 0 Then
        nSignLine = SigSign(anSig(i))
        If nSignLine = enuSigSign.enuLong Then
          nNumLongsBefore = nNumLongsBefore + 1
          bSigLongBefore = True
          Exit For
        ElseIf nSignLine = enuSigSign.enuShort Then
          nNumShortsBefore = nNumShortsBefore + 1
          bSigShortBefore = True
          Exit For
        ElseIf bStopOnExit = True AndAlso IsExitSignal(anSig(i)) = True Then
          Exit For
        End If
      End If
    Next

    nPosEnd = nRec + nToleranceAfter
    If nPosEnd > nNumRec - 1 Then nPosEnd = nNumRec - 1

    ' A direction already counted before the signal ends the forward scan without a second count,
    ' so a line agreeing on both sides counts once. The opposite direction can still be counted
    ' after.
    For i = nRec + 1 To nPosEnd
      If anMainSig(i) <> 0 Then
        nSignLine = SigSign(anMainSig(i))
        If nSignLine <> enuSigSign.enuNone Then
          If nSignLine <> nSignBase Then
            Exit For
          End If
        ElseIf IsExitSignal(anMainSig(i)) = True Then
          Exit For
        End If
      End If
      If anSig(i) <> 0 Then
        nSignLine = SigSign(anSig(i))
        If nSignLine = enuSigSign.enuLong Then
          If bSigLongBefore = True Then
            Exit For
          Else
            nNumLongsAfter = nNumLongsAfter + 1
            ' nSigRecLong and nSigRecShort keep the furthest confirming bar across all lines for
            ' the current signal, and ConfirmSignals resets them to 0 for each signal.
            If i > nSigRecLong Then
              nSigRecLong = i
            End If
            Exit For
          End If
        ElseIf nSignLine = enuSigSign.enuShort Then
          If bSigShortBefore = True Then
            Exit For
          Else
            nNumShortsAfter = nNumShortsAfter + 1
            If i > nSigRecShort Then
              nSigRecShort = i
            End If
            Exit For
          End If
        ElseIf bStopOnExit = True AndAlso IsExitSignal(anSig(i)) = True Then
          Exit For
        End If
      End If
    Next

  End Sub
  ''' <summary>
  ''' Tests flag bits of a signal value. It reports an exit when the bits in mask 496 are partly but
  ''' not wholly set, or when bit value 4 is set. For example, 16 gives 16 And 496 = 16, which is
  ''' neither 0 nor 496, so it counts as an exit.
  ''' </summary>
  Public Function IsExitSignal(ByVal nSig As Integer) As Boolean

    Dim nRoundTop As Integer
    Dim sNativeInfo As String = String.Empty

    Try
      nRoundTop = nSig And 496
      IsExitSignal = (nRoundTop <> 0 And nRoundTop <> 496) Or ((nSig And 4) <> 0)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' Writes the settings that ApplySettings reads back, plus the settings date. The same key set
  ''' feeds file storage, serialization and the snapshot comparison in GetValuesFromUI.
  ''' </summary>
  Friend Sub SaveINISettings(ByVal oIni As CIni)

    'Save Parameters
    oIni.SaveData("General", "ToleranceBefore", mnToleranceBefore)
    oIni.SaveData("General", "ToleranceAfter", mnToleranceAfter)
    oIni.SaveData("General", "ConfirmMethod", CInt(mnConfirmMethod))
    oIni.SaveData("General", "ConfirmPct", mfConfirmPct)
    oIni.SaveData("General", "SettingsDate", mdSettingsDate)

  End Sub

  ''' <summary>
  ''' Missing keys fall back to tolerances of 1, method 0 (Any), 0.6 and a fixed default date.
  ''' LoadSettings treats that date as not yet stamped.
  ''' </summary>
  Private Sub ApplySettings(ByVal oIni As CIni)

    mnToleranceBefore = oIni.LoadData("General", "ToleranceBefore", 1)
    mnToleranceAfter = oIni.LoadData("General", "ToleranceAfter", 1)
    mnConfirmMethod = oIni.LoadData("General", "ConfirmMethod", 0)
    mfConfirmPct = oIni.LoadData("General", "ConfirmPct", 0.6F)
    mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)

  End Sub

  Private Sub DoAssistant()

  End Sub

  Private Sub DoVoteProbe()

  End Sub


  ''' <summary>
  ''' Gives the probe control the current settings and the period of the supplied data. It also
  ''' returns the tolerances as the look-back and look-ahead bar counts, so the caller can size the
  ''' window it shows around record nRec.
  ''' </summary>
  Friend Sub SetupVoteProbe(ByRef oConfirmationProbe As ctlBlockConfirmationProbe, ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As DateTime, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByRef nLookBack As Integer, ByRef nLookAhead As Integer)

    Dim oPC As CPeriod

    oPC = New CPeriod(oDP.Periodicity, oDP.Compression)

    nLookBack = mnToleranceBefore
    nLookAhead = mnToleranceAfter

    oConfirmationProbe.SetupVoteProbe(oDP, oSignals, dBTEndDate, nRec, oPC, mnToleranceBefore, mnToleranceAfter, mnConfirmMethod, mfConfirmPct)

  End Sub

End Class

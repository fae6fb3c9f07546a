' Implements a voting-engine strategy block that gates trade signals with four optional filters: a
' time-of-day window, a minimum pivot-swing size, a pivot-based trend direction on the chart's own
' bars, and the same trend test on a higher timeframe picked from the list SetTimeFrames builds.
' Settings live in private fields that ApplySettings fills from a CIni store and SaveINISettings
' writes back. LoadSettings, SaveSettings, EditSettingsEx, SetBlocks and serialization all route
' through that pair, while SetParameters writes the fields directly. Analyze runs the enabled
' filters in a fixed order, each clearing bars in shared cumulative long and short arrays while
' also publishing its own column, then passes the voted signals that survive every filter to the
' signal set. SetTimeFrames must run before Analyze whenever the higher-timeframe filter is on,
' because that filter looks the chart's period up in the list it builds.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTDataStoreAPI110
Imports VelnoMex

<Serializable>
Partial Public Class CBlockRTTrading : Inherits CStrategyBlockBase
  Implements IDisposable, System.Runtime.Serialization.ISerializable

  ''' <summary>
  ''' Describes one filter: its name, enable and optimize flags, long and short condition strings
  ''' with their paths, two CVBAFilter objects, and per-parameter arrays of names, optimize flags,
  ''' minimum, maximum, increment, optimized and default values, with nNumParameter as the count.
  ''' </summary>
  Private Structure TypeFilterInfo
    Dim sName As String
    Dim bEnabled As Boolean
    Dim bOptimize As Boolean
    Dim sLongCondition As String
    Dim sShortCondition As String
    Dim sLongPath As String
    Dim sShortPath As String
    Dim oLongVBAFunc As VTVBA110.CVBAFilter
    Dim oShortVBAFunc As VTVBA110.CVBAFilter
    Dim nNumParameter As Integer
    Dim asParamNames() As String
    Dim abOptimize() As Boolean
    Dim afMinParam() As Single
    Dim afMaxParam() As Single
    Dim afIncParam() As Single
    Dim afOptParam() As Single
    Dim afDefParam() As Single

    Public Sub New(ByVal sName As String)
      Me.sName = sName
    End Sub
    ''' <summary>
    ''' Copies every field except sName from the source into the destination. The destination is
    ''' ByRef because the structure is a value type, so a ByVal copy would be thrown away. Arrays
    ''' are assigned by reference, so afterwards both structures share the same array instances and
    ''' an element changed through one is seen through the other. The two filter objects move only
    ''' when bWithVBADelegate is True.
    ''' </summary>
    Public Shared Sub CopyFilter(ByVal oFromFilter As TypeFilterInfo, ByRef oToFilter As TypeFilterInfo, bWithVBADelegate As Boolean)
      oToFilter.nNumParameter = oFromFilter.nNumParameter
      oToFilter.sLongCondition = oFromFilter.sLongCondition
      oToFilter.sLongPath = oFromFilter.sLongPath
      oToFilter.sShortCondition = oFromFilter.sShortCondition
      oToFilter.sShortPath = oFromFilter.sShortPath
      oToFilter.abOptimize = oFromFilter.abOptimize
      oToFilter.afDefParam = oFromFilter.afDefParam
      oToFilter.afIncParam = oFromFilter.afIncParam
      oToFilter.afMaxParam = oFromFilter.afMaxParam
      oToFilter.afMinParam = oFromFilter.afMinParam
      oToFilter.afOptParam = oFromFilter.afOptParam
      oToFilter.asParamNames = oFromFilter.asParamNames
      oToFilter.bEnabled = oFromFilter.bEnabled
      oToFilter.bOptimize = oFromFilter.bOptimize
      If bWithVBADelegate = True Then
        ' Before being overwritten, the destination's existing filter object is disposed unless it
        ' is the very same instance the source holds. Disposing a shared instance would leave the
        ' source pointing at a disposed object. After the assignments below, both structures hold
        ' one object, so only one owner should dispose it later.
        If oToFilter.oLongVBAFunc Is Nothing = False AndAlso oToFilter.oLongVBAFunc IsNot oFromFilter.oLongVBAFunc Then oToFilter.oLongVBAFunc.Dispose()
        If oToFilter.oShortVBAFunc Is Nothing = False AndAlso oToFilter.oShortVBAFunc IsNot oFromFilter.oShortVBAFunc Then oToFilter.oShortVBAFunc.Dispose()
        oToFilter.oLongVBAFunc = oFromFilter.oLongVBAFunc
        oToFilter.oShortVBAFunc = oFromFilter.oShortVBAFunc
      End If
    End Sub
  End Structure

  ''' <summary>
  ''' Describes one optimizable parameter of a named filter: its range, step, default value and
  ''' whether it takes part in optimization.
  ''' </summary>
  Public Structure FilterParameters
    Public sFilterName As String
    Public sName As String
    Public fMin As Single
    Public fMax As Single
    Public fIncrement As Single
    Public fDefault As Single
    Public bOptimize As Boolean
  End Structure

#Region "Member Variables"
  'Filter variables
  Private mbTimeControls As Boolean
  ''' <summary>
  ''' Start of the allowed window, expressed as an offset that Analyze adds to the date
  ''' MakeTradeDate returns for each bar.
  ''' </summary>
  Private mnStartHour As Integer
  Private mnStartMinute As Integer
  ''' <summary>
  ''' End of the allowed window, expressed as an offset that Analyze subtracts from the date
  ''' MakeCloseDate returns for each bar.
  ''' </summary>
  Private mnEndHour As Integer
  Private mnEndMinute As Integer
  Private mbSignalQuality As Boolean
  ''' <summary>
  ''' Stored in tenths: Analyze divides by 10, so the default 40 means the pivot swing must exceed 4
  ''' times the 40-bar ATR.
  ''' </summary>
  Private mnQuality As Integer
  Private mbTrendConfirmation As Boolean
  ''' <summary>
  ''' Stored in tenths: the default 20 becomes 2.0, which Analyze passes to indWTPivots as the
  ''' minimum-size argument for the trend filter.
  ''' </summary>
  Private mnTrendConfirmationValue As Integer
  ''' <summary>
  ''' Enables the higher-timeframe trend filter, and is saved and loaded under the key "HTCTrend"
  ''' rather than a key that matches its name.
  ''' </summary>
  Private mbTimeframe As Boolean
  ''' <summary>
  ''' Number of positions to step forward from the chart's own period in the sorted mcolTimeframes
  ''' list; the default 1 selects the next entry in sort order.
  ''' </summary>
  Private mnTimeframe As Integer
  ''' <summary>
  ''' Stored in tenths like the other confirmation values; the default 15 gives a minimum-size
  ''' argument of 1.5 on the higher timeframe.
  ''' </summary>
  Private mnTimeframeConfValue As Integer

  'Block variables
  Private msSymbol As String
  ''' <summary>
  ''' Set by LoadSettings to either the passed strategy path or the database file name.
  ''' </summary>
  Private msStrategyPath As String
  ''' <summary>
  ''' File name of the strategy without folder or extension, used in progress messages.
  ''' </summary>
  Private msStrategyDisplayName As String

#End Region

  ''' <summary>
  ''' A new block with its default settings (the strategy editor creates blocks so, by name).
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Rebuilds a block from the single CIni that GetObjectData stored under "oIni". Me.New() runs
  ''' first so base initialization happens before settings are applied. The copy is then marked
  ''' dirty and its settings date is stamped with the current time, so a restored block counts as
  ''' changed.
  ''' </summary>
  Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
    Me.New()

    Dim oIni As CIni
    oIni = oData.GetValue("oIni", GetType(CIni))
    Me.ApplySettings(oIni)
    mbDirty = True
    mdSettingsDate = Now
  End Sub

  ''' <summary>
  ''' Snapshots all settings into a fresh CIni and stores it as one value. The key "oIni" must match
  ''' the one read by the deserialization constructor. The SecurityPermission attribute demands
  ''' serialization-formatter permission from callers.
  ''' </summary>
  <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
  Protected Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    Dim oIni As New CIni

    Me.SaveINISettings(oIni)

    oData.AddValue("oIni", oIni, GetType(CIni))
  End Sub

#Region " CStrategyBlockBase Interface "

  ''' <summary>
  ''' Every member in this class wraps its body in a Try whose catch is guarded by
  ''' FilterNativeException; that call fills sSource before LogError records it. When an exception
  ''' is caught, the member falls through End Try and returns its type's default: Nothing, False or
  ''' 0.
  ''' </summary>
  Public Overrides Function Name() As String
    Dim sSource As String = String.Empty

    Try

      Return "RT Trading"

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Function

  ''' <summary>
  ''' Builds one line per enabled filter in a fixed order, each ending with a line break. For
  ''' example, with only time controls and trend confirmation on, the result is "Time Controls", a
  ''' break, "Trend Confirm" and a break.
  ''' </summary>
  Public Overrides Function Description() As String
    Dim sSource As String = String.Empty

    Try

      Dim sDescription As String = Nothing

      If mbTimeControls = True Then
        sDescription = "Time Controls" & vbCrLf
      End If
      If mbSignalQuality = True Then
        sDescription = sDescription & "Signal Quality" & vbCrLf
      End If
      If mbTrendConfirmation = True Then
        sDescription = sDescription & "Trend Confirm" & vbCrLf
      End If
      If mbTimeframe = True Then
        sDescription = sDescription & "HT Trend Confirm" & vbCrLf
      End If

      ' When all four filters are on, the whole list is replaced by a single short phrase instead
      ' of four lines.
      If mbTimeControls = True AndAlso _
         mbSignalQuality = True AndAlso _
         mbTrendConfirmation = True AndAlso _
         mbTimeframe = True Then

        sDescription = "All filters"

      End If

      ' sDescription stays Nothing only when no filter is enabled, because each enabled filter
      ' appends to it.
      If sDescription Is Nothing Then
        Return "No filters"
      Else
        Return sDescription
      End If

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Function
  Public Overrides Function LongDescription() As String
    Dim sSource As String = String.Empty

    Try

      Return "RT Trading"


    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Function
  ''' <summary>
  ''' Reports an empty symbol to the engine; the symbol loaded from settings is exposed separately
  ''' through SymbolEx.
  ''' </summary>
  ReadOnly Public Overrides Property Symbol() As String
    Get
      Dim sSource As String = String.Empty

      Try

        Return ""


      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
        LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
      End Try
    End Get
  End Property
  Friend ReadOnly Property SymbolEx() As String
    Get
      Return msSymbol
    End Get
  End Property
  ''' <summary>
  ''' Reports 0 rather than a fixed timeframe; the higher-timeframe filter picks its period from
  ''' mcolTimeframes at run time.
  ''' </summary>
  ReadOnly Public Overrides Property Timeframe() As Integer
    Get
      Dim sSource As String = String.Empty

      Try

        Return 0


      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
        LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
      End Try
    End Get
  End Property
  Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
    Get
      Dim sSource As String = String.Empty

      Try

        'Indicates whether can have multiple connections.
        Return False


      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
        LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
      End Try
    End Get
  End Property
  Public Overrides ReadOnly Property HasTracks() As Boolean
    Get
      Dim sSource As String = String.Empty

      Try

        'Indicates whether can be treated as a track.
        Return False

      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
        LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
      End Try
    End Get
  End Property
  ''' <summary>
  ''' True because Analyze builds a vote line through SetVoteLine.
  ''' </summary>
  Public Overrides ReadOnly Property HasVote() As Boolean
    Get
      Dim sSource As String = String.Empty

      Try

        Return True

      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
        LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
      End Try
    End Get
  End Property
  ''' <summary>
  ''' True because Analyze publishes a filter column through AddFilter for each enabled filter.
  ''' </summary>
  Public Overrides ReadOnly Property HasFilters() As Boolean
    Get
      Dim sSource As String = String.Empty

      Try

        Return True

      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
        LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Passes Nothing for both the database and the connection, so the target overload always takes
  ''' the file-path branch.
  ''' </summary>
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
    Dim sSource As String = String.Empty
    Try
      'Helper method for Altitude mode (VT Pro or greater).  When running in Altitude mode a strategy
      '  name may be passed in place of the strategy path.  As such, this method should internally 
      '  derive the full strategy path and call the next ("target") routine.
      Me.LoadSettings(sStrategyPath, _
                      sProfilePath, _
                      sResultsPath, _
                      sStrategyPassWord, _
                      Nothing, Nothing)

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDb.OleDbConnection)
    Dim sSource As String = String.Empty

    Try
      Dim sPath As String
      Dim oADO As CADOConnection
      Dim oINI As CIni

      ' Or evaluates both sides. The passed path is used unless both a database and a connection
      ' are supplied, in which case the file name comes from oDB.Name. For example, a database
      ' given without a connection still uses sStrategyPath.
      If oDB Is Nothing Or oADOConn Is Nothing Then
        sPath = sStrategyPath
      Else
        sPath = oDB.Name
      End If

      msStrategyPath = sPath
      ' A path ending in Trend.ots gives the display name Trend.
      msStrategyDisplayName = System.IO.Path.GetFileNameWithoutExtension(sPath)


      goProcess.ProcessMajor = TL("Loading: %1: %2", msStrategyDisplayName, msUniqueID)

      ' The CIni is bound to the strategy file and this block's unique ID. DeleteSettings uses the
      ' same ID as the name of the table it drops.
      oINI = New CIni(sPath, msUniqueID, sStrategyPassWord, oDB)
      If oDB Is Nothing Or oADOConn Is Nothing Then
        ' Without a caller-supplied database and connection, a new connection to the file is built
        ' with the strategy password; otherwise the caller's connection is wrapped.
        oADO = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath, sStrategyPassWord)
      Else
        oADO = New CADOConnection(oADOConn)
      End If
      ' The connection is opened only when it is closed, so a wrapped connection that is already
      ' open is used as it stands.
      If oADO.State = ConnectionState.Closed Then oADO.Open()

      'Apply loaded settings.
      Me.ApplySettings(oINI)


      ' 1/1/1970 is the fallback ApplySettings uses when no SettingsDate is stored, so this test
      ' detects settings that were never stamped. They are stamped now and the date is written
      ' back, so later loads read a real date.
      If Me.mdSettingsDate = #1/1/1970# Then
        'This following code is here to force the date/time for NON-stale date/time values for settings loaded from a designed strategy.
        Me.mdSettingsDate = Now
        oINI.SaveData("General", "SettingsDate", Me.mdSettingsDate)
      End If

      ' The connection is held open only across ApplySettings and the date write-back.
      oADO.Close()
      oADO.Dispose()
      oADO = Nothing
      ' Freshly loaded settings count as unchanged.
      Me.mbDirty = False

      oINI.Dispose()


    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub
  ''' <summary>
  ''' Writes all settings to the file under this block's unique ID.
  ''' </summary>
  Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
    Dim sSource As String = String.Empty

    Try

      'Save values.
      Dim oINI As New CIni(sPath, msUniqueID)
      goProcess.ProcessMajor = TL("Saving: %1: %2", System.IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)

      ' The date moves only when something changed, so saving an untouched block keeps its earlier
      ' settings date.
      If Me.mbDirty = True Then Me.mdSettingsDate = Now

      ' A re-save only writes. A normal save writes and then reads back from the same CIni, so the
      ' fields hold exactly what the store returns, including the saved date.
      If bReSave = True Then
        'RE-SAVE
        'Don't call ApplySettings() , just save them to the strategy
        Me.SaveINISettings(oINI)
      Else
        Me.SaveINISettings(oINI)
        'Apply the saved settings so their date's are consistent with the saved date.
        Me.ApplySettings(oINI)
      End If

      'DON'T CLOSE OBJECTS SINCE WE'RE SAVING TO AN EXISTING DB'S CONNECTION!!!!!!!!!
      Me.mbDirty = False
      oINI.Dispose()

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub
  ''' <summary>
  ''' Forwards with Nothing as the finder delegate, so the editor opens fully editable; delAddBlock
  ''' is not passed on. The result is whatever EditSettingsEx returns.
  ''' </summary>
  Public Overrides Function EditSettings(ByVal sProfileName As String, _
                                         ByVal sStrategyPath As String, _
                                         ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
    Dim sSource As String = String.Empty

    Try
      Return Me.EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Function
  ''' <summary>
  ''' Returns True only when the user closes the editor with OK. Returns False when the user is not
  ''' authorized or cancels.
  ''' </summary>
  Public Overloads Overrides Function EditSettingsEx(ByVal sProfileName As String, _
                                         ByVal sPath As String, _
                                         ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter, _
                                         ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
    Dim sSource As String = String.Empty

    Try
      'Edit values in general form.. Return True if user clicks OK.
      Dim oEditor As New frmBlockRTTrading
      Dim bResult As Boolean
      Dim oPreINI As New CIni
      Dim oPostINI As New CIni
      Dim delFinderParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter = Nothing

      ' The authorization check runs before any field, delegate or editor is touched, so a refused
      ' user leaves the block unchanged.
      If goSecurity.AuthorizedRTX3 = False Then
        MsgBox(TL("You're not authorized to use RT Trading."), MsgBoxStyle.Exclamation, TL("Not Authorized"))
        Return False
      End If


      'Define "read-only" or "design-time" mode (i.e. user is locked into the 
      ' BlockRecord they clicked on the VotingEngine.
      ' By defining design-time, this will grey any fields that user should 
      ' not be able to change after they've already added / clicked the design block.
      mdelAddParam = delAddParam
      ' A finder delegate puts the editor in read-only mode. The delegate is also kept in
      ' mdelAddParam for later use.
      oEditor.BlockReadOnly = mdelAddParam IsNot Nothing

      'Before launching editor dialog, save off PreEditorState.
      ' Then after editor dialog done, we will save off PostEditorState. 
      ' Finally, compare the two to determine if anything is dirty.
      Me.SaveINISettings(oPreINI)

      ' In finder mode, the editor receives this block's AddStrategyFinderParameters as its
      ' callback; otherwise it receives Nothing.
      If mdelAddParam IsNot Nothing Then
        delFinderParam = New CStrategyBlockBase.DelegateAddStrategyFinderParameter(AddressOf Me.AddStrategyFinderParameters)
      End If
      ' Hands the editor every current setting. After OK, GetValues receives the same fields in
      ' the same order to take the edited values.
      oEditor.Initialize(sPath, msUniqueID, _
                         mbTimeControls, mnStartHour, mnStartMinute, mnEndHour, mnEndMinute, _
                         mbSignalQuality, mnQuality, _
                         mbTrendConfirmation, mnTrendConfirmationValue, _
                         mbTimeframe, mnTimeframe, mnTimeframeConfValue, _
                         delFinderParam)
      ' ShowDialog is modal, so the code below runs only after the user closes the editor.
      bResult = (oEditor.ShowDialog = Windows.Forms.DialogResult.OK)

      If bResult = True Then
        'Get values.
        oEditor.GetValues(mbTimeControls, mnStartHour, mnStartMinute, mnEndHour, mnEndMinute, _
                         mbSignalQuality, mnQuality, _
                         mbTrendConfirmation, mnTrendConfirmationValue, _
                         mbTimeframe, mnTimeframe, mnTimeframeConfValue)

        'First save PostEditorState, and then compare with Pre.
        If Me.mbDirty = False Then
          ' The snapshot comparison runs only when the block is not already dirty. An earlier
          ' pending change therefore stays flagged even if this edit puts the values back to what
          ' they were.
          Me.SaveINISettings(oPostINI)

          'Track whether anything dirty (changed) in editor.  If not, no need to 
          ' trigger a strategy update.
          Me.mbDirty = (oPreINI.CompareTo(oPostINI) <> 0)
        End If
        ' The settings date is stamped on every OK, even when the comparison finds no change.
        Me.mdSettingsDate = Now
      End If

      oEditor.Dispose()

      Return bResult

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Function
  ''' <summary>
  ''' Removes this block's stored settings by dropping the table named after its unique ID from the
  ''' strategy file. The inner Finally closes and disposes the connection even when the drop fails;
  ''' the outer catch then logs the error.
  ''' </summary>
  Public Overrides Sub DeleteSettings(ByVal sPath As String)
    Dim sSource As String = String.Empty

    Try
      Dim oADO As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
      oADO.Open()
      Try
        ' Checking TableExists first means that deleting a block that was never saved is not an
        ' error. The brackets let the ID be used as a table name even if it contains characters a
        ' bare name would not allow.
        If oADO.TableExists(msUniqueID) = True Then
          oADO.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "]")
        End If
      Finally
        oADO.Close()
        oADO.Dispose()
      End Try

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub

  ''' <summary>
  ''' Builds mcolTimeframes, ordered by CPeriod's own comparison, with the same CPeriod used as both
  ''' key and value. Only the first nNumPCs entries of the two arrays are read. A repeated
  ''' periodicity and compression pair makes SortedList.Add throw. Analyze's higher-timeframe filter
  ''' steps through this sorted order.
  ''' </summary>
  Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, _
                                     ByRef anPeriodicity() As ZenveLor.enuPeriodicity, _
                                     ByRef anCompression() As Short)
    Dim sSource As String = String.Empty

    Try
      Dim nIndex As Integer
      Dim oPeriod As CPeriod

      mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
      For nIndex = 0 To nNumPCs - 1
        oPeriod = New CPeriod(anPeriodicity.GetValue(nIndex), anCompression.GetValue(nIndex))
        mcolTimeframes.Add(oPeriod, oPeriod)
      Next nIndex

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub

#End Region

#Region " Optimization Routines "
  ''' <summary>
  ''' Lists the names and types the optimizer may set. The keys must match exactly those that
  ''' SetParameters reads. The three value entries are typed Single because SetParameters scales
  ''' them into tenths.
  ''' </summary>
  Public Overrides Sub GetParameterList(colList As SortedList)
    Dim sSource As String = String.Empty

    Try
      colList.Add("Time Controls", enuFieldType.enuFieldTypeBoolean)
      colList.Add("Start Hour", enuFieldType.enuFieldTypeLong)
      colList.Add("Start Minute", enuFieldType.enuFieldTypeLong)
      colList.Add("End Hour", enuFieldType.enuFieldTypeLong)
      colList.Add("End Minute", enuFieldType.enuFieldTypeLong)
      colList.Add("Signal Quality", enuFieldType.enuFieldTypeBoolean)
      colList.Add("Signal Quality Value", enuFieldType.enuFieldTypeSingle)
      colList.Add("Trend Confirmation", enuFieldType.enuFieldTypeBoolean)
      colList.Add("Trend Confirmation Value", enuFieldType.enuFieldTypeSingle)
      colList.Add("Higher Timeframe Trend Confirmation", enuFieldType.enuFieldTypeBoolean)
      colList.Add("Timeframe", enuFieldType.enuFieldTypeLong)
      colList.Add("Higher Timeframe Trend Confirmation Value", enuFieldType.enuFieldTypeSingle)

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub

  ''' <summary>
  ''' Only keys present in colList change a setting; every other field keeps its current value.
  ''' </summary>
  Public Overrides Sub SetParameters(ByVal colList As SortedList)
    Dim sSource As String = String.Empty

    Try

      If colList.Contains("Time Controls") = True Then mbTimeControls = colList.Item("Time Controls")
      If colList.Contains("Start Hour") = True Then mnStartHour = colList.Item("Start Hour")
      If colList.Contains("Start Minute") = True Then mnStartMinute = colList.Item("Start Minute")
      If colList.Contains("End Hour") = True Then mnEndHour = colList.Item("End Hour")
      If colList.Contains("End Minute") = True Then mnEndMinute = colList.Item("End Minute")
      If colList.Contains("Signal Quality") = True Then mbSignalQuality = colList.Item("Signal Quality")
      ' Optimizer values arrive in display units and are stored in tenths. For example, 4.5
      ' becomes 45, and Analyze later divides by 10 to get 4.5 ATR. The implicit conversion to
      ' Integer rounds, so 4.56 becomes 46.
      If colList.Contains("Signal Quality Value") = True Then mnQuality = CSng(colList.Item("Signal Quality Value")) * 10
      If colList.Contains("Trend Confirmation") = True Then mbTrendConfirmation = colList.Item("Trend Confirmation")
      If colList.Contains("Trend Confirmation Value") = True Then mnTrendConfirmationValue = CSng(colList.Item("Trend Confirmation Value")) * 10
      If colList.Contains("Higher Timeframe Trend Confirmation") = True Then mbTimeframe = colList.Item("Higher Timeframe Trend Confirmation")
      If colList.Contains("Timeframe") = True Then mnTimeframe = colList.Item("Timeframe")
      If colList.Contains("Higher Timeframe Trend Confirmation Value") = True Then mnTimeframeConfValue = CSng(colList.Item("Higher Timeframe Trend Confirmation Value")) * 10

      ' The settings date is stamped, but mbDirty is left as it was.
      Me.mdSettingsDate = Now

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub
  ''' <summary>
  ''' Loads this block's settings from another strategy. When asStrategy is Nothing, they come from
  ''' the base strategy under asBaseUniqueID(nIndex); otherwise they come from asStrategy(nIndex)
  ''' under asUniqueID(nIndex).
  ''' </summary>
  Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, _
                                 ByVal asStrategy() As String, ByVal asUniqueID() As String, _
                                 ByVal nIndex As Integer, _
                                 ByVal bSaveSettings As Boolean)
    Dim sSource As String = String.Empty

    Try
      Dim oINI As CIni
      Dim sStrategyPath As String
      Dim sStrategy As String
      Dim sUniqueId As String

      If asStrategy Is Nothing Then
        sStrategy = sBaseStrategy
        sUniqueId = asBaseUniqueID(nIndex)
      Else
        sStrategy = asStrategy(nIndex)
        sUniqueId = asUniqueID(nIndex)
      End If

      ' Strategy files live under AppPath in a Strategies folder with the .ots extension; for
      ' example, the name Alpha maps to Strategies\Alpha.ots.
      sStrategyPath = AppPath & "\Strategies\" & sStrategy & ".ots"
      oINI = New CIni(sStrategyPath, sUniqueId, "", Nothing)
      Me.ApplySettings(oINI)
      oINI.Dispose()

      ' When saving, the loaded settings are copied into the base strategy under this block's own
      ' msUniqueID. The old table is dropped first, then the settings are written as a re-save so
      ' ApplySettings does not run again.
      If bSaveSettings = True Then
        sStrategyPath = AppPath & "\Strategies\" & sBaseStrategy & ".ots"
        Me.DeleteSettings(sStrategyPath)
        Me.SaveSettings(sStrategyPath, True)
      End If

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub
#End Region

#Region " Plot / Click Routines "
  ''' <summary>
  ''' Draws nothing for this block; only the exception handler is present.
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
                              ByRef tSettings As ZenveLor.TypeAnalyzeSettings)
    Dim sSource As String = String.Empty

    Try

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub

  ''' <summary>
  ''' A left click (nButton 1) with nShift 0 routes to DoAssistant, and with nShift 1 routes to
  ''' DoVoteProbe for the clicked record lRec. Any other button and shift combination does nothing.
  ''' </summary>
  Public Overrides Sub ClickVote(ByVal nButton As Short, _
                                 ByVal nShift As Short, _
                                 ByVal sStrategyID As String, _
                                 ByVal sBlockID As String, _
                                 ByVal oDP As CNSDPBase, _
                                 ByVal oResult As CVotingResultBase, _
                                 ByVal oSignals As CVotingSignalsBase, _
                                 ByRef tSettings As ZenveLor.TypeAnalyzeSettings, _
                                 ByVal oSymbol As INSSymbol, _
                                 ByVal nPeriodicity As enuPeriodicity, _
                                 ByVal nCompression As Short, _
                                 ByVal lRec As Integer, _
                                 ByVal sStrategyPath As String)
    Dim sSource As String = String.Empty

    Try
      If nButton = 1 And nShift = 0 Then
        'Display Assistant
        DoAssistant()
      ElseIf nButton = 1 And nShift = 1 Then
        'Display VoteProbe
        DoVoteProbe(oDP, oSignals, lRec)
      End If

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub
  ''' <summary>
  ''' Returns Nothing, so a right-clicked item gets no parameter values; bValidParams is left
  ''' untouched.
  ''' </summary>
  Public Overloads Overrides Function GetParametersOfRightClickedItem(ByVal sUniqueId As String, _
                                                                      ByVal sName As String, _
                                                                      ByVal nPeriodicity As enuPeriodicity, _
                                                                      ByVal nCompression As Short, _
                                                                      ByVal oResults As CVotingResultBase, _
                                                                      ByVal oSignals As CVotingSignalsBase, _
                                                                      ByVal bSystem As Boolean, _
                                                                      ByRef tSettings As TypeAnalyzeSettings, _
                                                                      ByRef bValidParams As Boolean) As Single()
    Dim sSource As String = String.Empty

    Try

      Return Nothing

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Function

  ''' <summary>
  ''' Takes no action because HasTracks reports False.
  ''' </summary>
  Public Overrides Sub ClickTrack(ByVal nButton As Short, _
                                  ByVal nShift As Short, _
                                  ByVal sUniqueID As String, _
                                  ByVal oDP As CNSDPBase, _
                                  ByVal oResult As CVotingResultBase, _
                                  ByVal oSignals As CVotingSignalsBase, _
                                  ByVal nPeriodicity As enuPeriodicity, _
                                  ByVal nCompression As Short, _
                                  ByRef tSettings As ZenveLor.TypeAnalyzeSettings, _
                                  ByVal sName As String, _
                                  ByVal nType As enuTrackType)
    Dim sSource As String = String.Empty

    Try

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub

#End Region

#Region " Analyze Route "
  ''' <summary>
  ''' Uses two pairs of per-bar arrays. abInitLongFilter and abInitShortFilter are reset to True
  ''' before each filter, so they hold only that filter's verdict for its AddFilter column.
  ''' abLongFilter and abShortFilter are never reset, so they hold the AND of every filter run so
  ''' far. Those cumulative arrays then decide which voted signals reach the vote line.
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
    Dim sSource As String = String.Empty

    Try
      Dim abLongFilter() As Boolean
      Dim abShortFilter() As Boolean
      Dim abInitLongFilter() As Boolean
      Dim abInitShortFilter() As Boolean
      Dim adDate() As Date
      Dim adATR() As Single
      Dim afHigh() As Single
      Dim afLow() As Single
      Dim afClose() As Single
      Dim fPivotHigh As Single
      Dim fPivotLow As Single
      Dim pivotsLow() As Single
      Dim pivotsHigh() As Single
      Dim HighBarIndex As Integer
      Dim HighSwingRetraceIndex As Single
      Dim LowSwingRetraceIndex As Integer
      Dim PivotIndexHigh() As Integer
      Dim PivotIndexLow() As Integer
      Dim logicSignal As Single
      Dim bPivot As Boolean

      Dim dStartDate As Date
      Dim dEndDate As Date
      Dim lRec As Integer
      Dim lStartTime As TimeSpan
      Dim lEndTime As TimeSpan
      Dim anVotedRec() As Integer
      Dim anVotedDir() As Integer
      Dim i As Integer
      Dim anSignalRec() As Integer
      Dim anSignalDir() As Integer
      Dim nStrength As Integer

      Dim oTradePeriod As INSTradePeriodPC

      ' A new indicator library instance is created for each call, so no indicator state carries
      ' over between calls.
      Dim oIndi As New VTIndi110.CIndicatorLib

      ' An unauthorized user leaves oSignals and both score arrays untouched.
      If goSecurity.AuthorizedRTX3 = False Then
        Exit Sub
      End If

      ' All arrays are sized to the chart's bar count and start True, so a disabled filter blocks
      ' nothing.
      ReDim abInitLongFilter(oDP.NumRec - 1)
      ReDim abInitShortFilter(oDP.NumRec - 1)
      ReDim abLongFilter(oDP.NumRec - 1)
      ReDim abShortFilter(oDP.NumRec - 1)
      ReDim adATR(oDP.NumRec - 1)
      For i = 0 To oDP.NumRec - 1
        abInitLongFilter(i) = True
        abInitShortFilter(i) = True
        abLongFilter(i) = True
        abShortFilter(i) = True
      Next i


      'TIME CONTROLS
      If mbTimeControls = True Then
        ' The trade period is taken at 1-minute periodicity and is used to derive each bar's own
        ' window.
        oTradePeriod = oDP.TradePeriod(enuPeriodicity.enuPeriodMinutes, 1)
        lStartTime = New TimeSpan(mnStartHour, mnStartMinute, 0)
        lEndTime = New TimeSpan(mnEndHour, mnEndMinute, 0)
        adDate = oDP.ArrDate

        For lRec = 0 To oDP.NumRec - 1
          ' The window runs from the bar's trade date plus the start offset to its close date
          ' minus the end offset. With the defaults of 1:00 for both, the first hour after the
          ' trade date and the last hour before the close are blocked. The comparison is strict,
          ' so a bar exactly on either edge passes.
          dStartDate = oTradePeriod.MakeTradeDate(adDate(lRec)).Add(lStartTime)
          dEndDate = oTradePeriod.MakeCloseDate(adDate(lRec)).Subtract(lEndTime)
          If adDate(lRec) < dStartDate OrElse adDate(lRec) > dEndDate Then
            abInitLongFilter(lRec) = False
            abLongFilter(lRec) = False
            abInitShortFilter(lRec) = False
            abShortFilter(lRec) = False
          End If
        Next lRec

        ' The time filter needs no reset first because it is the first filter to run and the
        ' per-filter arrays are still fresh.
        oSignals.AddFilter(nPeriodicity, nCompression, "Time Controls", "Time", lNumRec, abInitLongFilter, abInitShortFilter)
      End If


      ' The chart's price arrays are read once here. The higher-timeframe section later overwrites
      ' these variables with its own series.
      afHigh = oDP.ArrHigh
      afLow = oDP.ArrLow
      afClose = oDP.ArrClose

      'SIGNAL QUALITY
      If mbSignalQuality = True Then
        Dim nLength As Integer
        Dim nDevAvgLength As Integer
        Dim BeginVotesRec As Integer
        Dim minHLMult As Single

        ' A 40-bar Wilder volatility, a pivot history length of 0, and votes starting at bar 81 (2
        ' × 40 + 1). The filter needs at least 82 bars to run, and bars before 81 keep True in
        ' this filter's column.
        nLength = 40
        nDevAvgLength = 0
        minHLMult = 1
        BeginVotesRec = (2 * nLength) + 1

        ' Resetting the per-filter arrays makes this filter's column show only the quality test,
        ' not the time window.
        For lRec = 0 To oDP.NumRec - 1
          abInitLongFilter(lRec) = True
          abInitShortFilter(lRec) = True
        Next lRec

        If BeginVotesRec <= oDP.NumRec - 1 Then
          ' The pivot arrays are sized nDevAvgLength + 1, which gives indices 0 and 1 here.
          ReDim PivotIndexHigh(nDevAvgLength + 1)
          ReDim PivotIndexLow(nDevAvgLength + 1)
          ReDim pivotsHigh(nDevAvgLength + 1)
          ReDim pivotsLow(nDevAvgLength + 1)
          ' If the volatility calculation returns False, the filter is skipped and its column
          ' stays all True.
          If oIndi.indWildersVolatility(0, oDP.NumRec, afHigh, afLow, afClose, nLength, adATR) = True Then

            oIndi.indInitializeWTPivots(afHigh, afLow, afClose, HighBarIndex, HighSwingRetraceIndex, LowSwingRetraceIndex, PivotIndexHigh, pivotsHigh, PivotIndexLow, pivotsLow, bPivot, nDevAvgLength, BeginVotesRec)

            For lRec = BeginVotesRec To oDP.NumRec - 1

              oIndi.indWTPivots(afHigh(lRec), _
                                afLow(lRec), _
                                afClose(lRec), _
                                afClose, _
                                lRec, _
                                HighBarIndex, _
                                HighSwingRetraceIndex, _
                                LowSwingRetraceIndex, _
                                PivotIndexHigh, _
                                pivotsHigh, _
                                PivotIndexLow, _
                                pivotsLow, _
                                minHLMult, _
                                bPivot, _
                                adATR)

              If bPivot = True Then

                ' When indWTPivots reports a new pivot, the latest pivot pair is read from index
                ' nDevAvgLength and the flag is cleared. The two values are then held until the
                ' next pivot.
                fPivotLow = pivotsLow(nDevAvgLength)
                fPivotHigh = pivotsHigh(nDevAvgLength)
                bPivot = False

              End If

              ' A bar is blocked when the swing between the last pivot high and low is at most
              ' ATREx(lRec, 40) × mnQuality / 10. For example, with mnQuality 40 and an ATR of 2.5
              ' the threshold is 10, so pivots at 110 and 101 (range 9) block the bar. Before the
              ' first pivot both values are 0, so bars are blocked whenever the threshold is
              ' non-negative.
              If fPivotHigh - fPivotLow <= oDP.ATREx(lRec, 40) * (mnQuality / 10) Then
                abInitLongFilter(lRec) = False
                abLongFilter(lRec) = False
                abInitShortFilter(lRec) = False
                abShortFilter(lRec) = False
              End If

            Next lRec
          End If
        End If
        oSignals.AddFilter(nPeriodicity, nCompression, "Signal Quality", "Sig Quality", lNumRec, abInitLongFilter, abInitShortFilter)
      End If

      'TREND CONFIRMATION
      If mbTrendConfirmation = True Then
        Dim BeginVotesRec As Integer
        Dim DevAvgLength As Integer
        Dim Length As Integer
        Dim minATR As Single


        For lRec = 0 To oDP.NumRec - 1
          abInitLongFilter(lRec) = True
          abInitShortFilter(lRec) = True
        Next lRec

        ' A 100-bar volatility with a pivot history length of 3, and votes starting at bar 201, so
        ' the chart needs more than 201 bars. minATR takes the place of the quality filter's fixed
        ' multiplier of 1.
        Length = 100
        DevAvgLength = 3
        minATR = mnTrendConfirmationValue / 10
        BeginVotesRec = 2 * Length + 1


        If BeginVotesRec < oDP.NumRec Then
          ReDim PivotIndexHigh(DevAvgLength + 1)
          ReDim PivotIndexLow(DevAvgLength + 1)
          ReDim pivotsHigh(DevAvgLength + 1)
          ReDim pivotsLow(DevAvgLength + 1)
          ' Overwrites adATR with the 100-bar volatility.
          If oIndi.indWildersVolatility(0, oDP.NumRec, afHigh, afLow, afClose, Length, adATR) = True Then

            oIndi.indInitializeWTPivots(afHigh, afLow, afClose, HighBarIndex, HighSwingRetraceIndex, LowSwingRetraceIndex, PivotIndexHigh, pivotsHigh, PivotIndexLow, pivotsLow, bPivot, DevAvgLength, BeginVotesRec)
            For lRec = BeginVotesRec To oDP.NumRec - 1

              oIndi.indWTPivots(afHigh(lRec), _
                                afLow(lRec), _
                                afClose(lRec), _
                                afClose, _
                                lRec, _
                                HighBarIndex, _
                                HighSwingRetraceIndex, _
                                LowSwingRetraceIndex, _
                                PivotIndexHigh, _
                                pivotsHigh, _
                                PivotIndexLow, _
                                pivotsLow, _
                                minATR, _
                                bPivot, _
                                adATR)

              ' HighBarIndex 1 sets the direction to -1 and HighBarIndex -1 sets it to 1. Any
              ' other value leaves both logicSignal and bPivot as they were.
              If bPivot = True Then
                If HighBarIndex = 1 Then
                  logicSignal = -1
                  bPivot = False

                ElseIf HighBarIndex = -1 Then
                  logicSignal = 1
                  bPivot = False
                End If

              End If

              ' Long passes only while the direction is -1, and short passes only while it is 1.
              ' While it is still 0, both sides are blocked, so bars from 201 up to the first
              ' qualifying pivot pass neither way.
              If logicSignal <> -1 Then
                abInitLongFilter(lRec) = False
                abLongFilter(lRec) = False
              End If

              If logicSignal <> 1 Then
                abInitShortFilter(lRec) = False
                abShortFilter(lRec) = False
              End If
            Next
          End If
        End If
        oSignals.AddFilter(nPeriodicity, nCompression, "Trend Confirmation", "Trend Conf", lNumRec, abInitLongFilter, abInitShortFilter)
      End If

      'HIGHER TIMEFRAME TREND CONFIRMATION
      If mbTimeframe = True Then

        Dim oDPSelectedPeriod As CNSDPBase
        Dim oPeriodToUse As CPeriod
        Dim lNextLoweRec As Integer
        Dim BeginVotesRec As Integer
        Dim DevAvgLength As Integer
        Dim Length As Integer
        Dim minATR As Single
        Dim nCurrentIndex As Integer

        ' Resetting here makes this column show only the higher-timeframe verdict. If the filter
        ' is skipped below, the column is published all True and the cumulative arrays are
        ' unchanged.
        For lRec = 0 To oDP.NumRec - 1
          abInitLongFilter(lRec) = True
          abInitShortFilter(lRec) = True
        Next lRec

        ' IndexOfKey gives the chart period's position in the sorted list, or -1 when the period
        ' is not in the list.
        nCurrentIndex = mcolTimeframes.IndexOfKey(New CPeriod(oDP.Periodicity, oDP.Compression))

        nCurrentIndex += mnTimeframe


        ' For example, with three periods and the chart at index 0, an offset of 1 selects index
        ' 1. With the chart at index 2, the target 3 is out of range. With the chart period
        ' absent, -1 + 1 gives 0, which the > 0 test rejects, so the filter is skipped.
        If nCurrentIndex > 0 AndAlso nCurrentIndex < mcolTimeframes.Count Then
          oPeriodToUse = mcolTimeframes.GetByIndex(nCurrentIndex)
          ' Only time-based periods are used. The same symbol, country, exchange and symbol type
          ' are requested at the chosen period, and a Nothing result skips the filter.
          If oPeriodToUse.TimeBased = True Then
            oDPSelectedPeriod = oDP.GetDPEx(oDP.Symbol, _
                                            oDP.Country, _
                                            oDP.Exchange, _
                                            oDP.SymbolType, _
                                            oPeriodToUse.Periodicity, _
                                            oPeriodToUse.Compression)

            If oDPSelectedPeriod Is Nothing = False Then

              Length = 100
              DevAvgLength = 3
              minATR = mnTimeframeConfValue / 10
              BeginVotesRec = 2 * Length + 1

              ' The higher-timeframe series must have more than 201 bars.
              If BeginVotesRec < oDPSelectedPeriod.NumRec Then
                ReDim PivotIndexHigh(DevAvgLength + 1)
                ReDim PivotIndexLow(DevAvgLength + 1)
                ReDim pivotsHigh(DevAvgLength + 1)
                ReDim pivotsLow(DevAvgLength + 1)

                ' Replaces the price arrays with the higher-timeframe series. This section runs
                ' last, so the earlier filters already used the chart's data; a filter moved after
                ' this point would read the wrong series.
                afHigh = oDPSelectedPeriod.ArrHigh
                afLow = oDPSelectedPeriod.ArrLow
                afClose = oDPSelectedPeriod.ArrClose
                If oIndi.indWildersVolatility(0, oDPSelectedPeriod.NumRec, afHigh, afLow, afClose, Length, adATR) = True Then

                  oIndi.indInitializeWTPivots(afHigh, afLow, afClose, HighBarIndex, HighSwingRetraceIndex, LowSwingRetraceIndex, PivotIndexHigh, pivotsHigh, PivotIndexLow, pivotsLow, bPivot, DevAvgLength, BeginVotesRec)

                  ' logicSignal is reset so the chart-level trend direction does not carry into
                  ' the higher timeframe.
                  logicSignal = 0
                  lRec = 0
                  ' Chart bars dated before higher bar 202 (BeginVotesRec + 1) are blocked on both
                  ' sides, because no higher bar's result is yet usable for them.
                  Do While lRec < oDP.NumRec AndAlso oDP.Date(lRec) < oDPSelectedPeriod.Date(BeginVotesRec + 1)
                    abInitLongFilter(lRec) = False
                    abLongFilter(lRec) = False
                    abInitShortFilter(lRec) = False
                    abShortFilter(lRec) = False
                    lRec += 1
                  Loop

                  ' lRec carries on from the lead-in loop and only moves forward, so each chart
                  ' bar is set at most once.
                  For lNextLoweRec = BeginVotesRec To oDPSelectedPeriod.NumRec - 1

                    oIndi.indWTPivots(afHigh(lNextLoweRec), _
                                          afLow(lNextLoweRec), _
                                          afClose(lNextLoweRec), _
                                          afClose, _
                                          lNextLoweRec, _
                                          HighBarIndex, _
                                          HighSwingRetraceIndex, _
                                          LowSwingRetraceIndex, _
                                          PivotIndexHigh, _
                                          pivotsHigh, _
                                          PivotIndexLow, _
                                          pivotsLow, _
                                          minATR, _
                                          bPivot, _
                                          adATR)

                    If bPivot = True Then
                      If HighBarIndex = 1 Then
                        logicSignal = -1
                        bPivot = False
                      ElseIf HighBarIndex = -1 Then
                        logicSignal = 1
                        bPivot = False
                      End If

                    End If

                    ' Chart bars dated from Date(n + 1) up to but not including Date(n + 2) take
                    ' the direction known after higher bar n, so a finished higher bar's result
                    ' applies from the start of the next higher bar. For example, with higher bars
                    ' at 10:00, 11:00 and 12:00, chart bars from 11:00 up to 12:00 use the 10:00
                    ' result. For the last two higher bars the bounds are dropped, so every
                    ' remaining chart bar takes the final direction.
                    Do While lRec < oDP.NumRec AndAlso _
                            (lNextLoweRec >= (oDPSelectedPeriod.NumRec - 1) OrElse oDP.Date(lRec) >= oDPSelectedPeriod.Date(lNextLoweRec + 1)) AndAlso _
                            (lNextLoweRec >= (oDPSelectedPeriod.NumRec - 2) OrElse oDP.Date(lRec) < oDPSelectedPeriod.Date(lNextLoweRec + 2))
                      ' Uses the same direction rule as the chart-level trend filter: long needs
                      ' -1 and short needs 1.
                      If logicSignal <> -1 Then
                        abInitLongFilter(lRec) = False
                        abLongFilter(lRec) = False
                      End If

                      If logicSignal <> 1 Then
                        abInitShortFilter(lRec) = False
                        abShortFilter(lRec) = False
                      End If
                      lRec += 1
                    Loop
                  Next

                End If
              End If
            End If
          End If
        End If

        ' The column is published even when the filter was skipped, in which case it is all True.
        oSignals.AddFilter(nPeriodicity, nCompression, "Higher Timeframe Trend Confirmation", "HTTC", lNumRec, abInitLongFilter, abInitShortFilter)
      End If

      ' Fetches the voted signal records, their directions and the long and short scores for the
      ' chart's own period.
      oSignals.VotedSignals(oDP.Periodicity, oDP.Compression, anSignalRec, anSignalDir, anScoreLong, anScoreShort)
      ' The voted filter and the vote line are set only when signals come back.
      If anSignalRec Is Nothing = False AndAlso anSignalDir.Length > 0 Then

        'Sets VoteLons / VotedFilters
        For lRec = 0 To oDP.NumRec - 1
          ' Long is checked first, and short is considered only when the long side is blocked, so
          ' a bar open both ways can cast only a long vote. Each vote that passes is collected
          ' into anVotedRec and anVotedDir through AddSignal.
          If abLongFilter(lRec) = True Then
            'LONG VOTE
            If IsVotedRec(lRec, anSignalRec, anSignalDir, True) = True Then
              AddSignal(lRec, True, anVotedRec, anVotedDir, nStrength)
            End If
          ElseIf abShortFilter(lRec) = True Then
            If IsVotedRec(lRec, anSignalRec, anSignalDir, False) = True Then
              'SHORT VOTE
              AddSignal(lRec, False, anVotedRec, anVotedDir, nStrength)
            End If
          End If
        Next lRec

        ' Publishes the cumulative arrays, which are the AND of every enabled filter.
        Call oSignals.SetVotedFilter(nPeriodicity, nCompression, lNumRec, abLongFilter, abShortFilter)

        ' anVotedRec stays Nothing when no voted bar passed the filters, so the vote line is set
        ' with a count of 0.
        If anVotedRec Is Nothing Then
          oSignals.SetVoteLine(nPeriodicity, oDP.Compression, oDP.NumRec, 0, Nothing, Nothing, anScoreLong, anScoreShort)
        Else
          oSignals.SetVoteLine(nPeriodicity, oDP.Compression, oDP.NumRec, anVotedDir.Length, anVotedRec, anVotedDir, anScoreLong, anScoreShort)
        End If
      End If


    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub

  Public Overrides Function NoOptimization() As Boolean
    Dim sSource As String = String.Empty

    Try
      ' Reports that this block takes no part in optimization.
      Return True


    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Function

#End Region

#Region " VBAScript Notification Routines "
  Public Overrides ReadOnly Property VBAScriptNotifyName() As String
    Get
      Dim sSource As String = String.Empty

      Try
        ' Uses the block's display name as its script notification name.
        Return Name()

      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
        LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
      End Try
    End Get
  End Property
  Public Overrides ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority
    Get
      Dim sSource As String = String.Empty

      Try

        Return enumNotifyPriority.enuHighest2

      Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
        LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
      End Try
    End Get
  End Property
#End Region

#Region " Formula Specific Private Function "
  ''' <summary>
  ''' Writes every setting under the General section. The keys must match ApplySettings exactly;
  ''' note that mbTimeframe is stored as "HTCTrend" and mnTimeframeConfValue as
  ''' "HTCConfirmationValue". The settings date is included, so both editor snapshots carry the same
  ''' date.
  ''' </summary>
  Friend Sub SaveINISettings(ByVal oIni As CIni)
    oIni.SaveData("General", "TimeControls", mbTimeControls)
    oIni.SaveData("General", "StartHour", mnStartHour)
    oIni.SaveData("General", "StartMinute", mnStartMinute)
    oIni.SaveData("General", "EndHour", mnEndHour)
    oIni.SaveData("General", "EndMinute", mnEndMinute)
    oIni.SaveData("General", "SignalQuality", mbSignalQuality)
    oIni.SaveData("General", "Quality", mnQuality)
    oIni.SaveData("General", "TrendConfirmation", mbTrendConfirmation)
    oIni.SaveData("General", "TrendConfirmationValue", mnTrendConfirmationValue)
    oIni.SaveData("General", "HTCTrend", mbTimeframe)
    oIni.SaveData("General", "HTCConfirmationValue", mnTimeframeConfValue)
    oIni.SaveData("General", "TimeFrame", mnTimeframe)
    oIni.SaveData("General", "Symbol", msSymbol)
    oIni.SaveData("General", "SettingsDate", Me.mdSettingsDate)
  End Sub

  Friend ReadOnly Property HigherTimeframesMethod() As enuHigherTimeframesMethod
    Get
      ' Always reports the align method for higher timeframes.
      Return enuHigherTimeframesMethod.enuAlign
    End Get
  End Property

  ''' <summary>
  ''' Each missing key falls back to a default: all four filters on, one-hour offsets at both ends
  ''' of the window, quality 40, trend 20, higher-timeframe 15 and a step of 1. The SettingsDate
  ''' fallback of 1/1/1970 is the value LoadSettings tests to detect unstamped settings.
  ''' </summary>
  Private Sub ApplySettings(ByVal oIni As CIni)
    mbTimeControls = oIni.LoadData("General", "TimeControls", True)
    mnStartHour = oIni.LoadData("General", "StartHour", 1)
    mnStartMinute = oIni.LoadData("General", "StartMinute", 0)
    mnEndHour = oIni.LoadData("General", "EndHour", 1)
    mnEndMinute = oIni.LoadData("General", "EndMinute", 0)
    mbSignalQuality = oIni.LoadData("General", "SignalQuality", True)
    mnQuality = oIni.LoadData("General", "Quality", 40)
    mbTrendConfirmation = oIni.LoadData("General", "TrendConfirmation", True)
    mnTrendConfirmationValue = oIni.LoadData("General", "TrendConfirmationValue", 20)
    mbTimeframe = oIni.LoadData("General", "HTCTrend", True)
    mnTimeframeConfValue = oIni.LoadData("General", "HTCConfirmationValue", 15)
    mnTimeframe = oIni.LoadData("General", "TimeFrame", 1)
    msSymbol = oIni.LoadData("General", "Symbol", "")
    Me.mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
  End Sub

  Private Sub DoAssistant()

  End Sub

  Private Sub DoVoteProbe(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer)
  End Sub

#End Region

#Region " IDisposable Code "

  Public Sub Dispose() Implements System.IDisposable.Dispose
    Dim sSource As String = String.Empty

    Try

    Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
      LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
    End Try
  End Sub

#End Region

End Class

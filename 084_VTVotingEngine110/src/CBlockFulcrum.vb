' Turns the voted signals of a strategy's child blocks into fulcrum trades, and stores the
' settings that drive them. Settings live in two places. Fulcrum parameters, position expressions,
' entry type and a settings date go into a CIni store scoped by msUniqueID. The trade-plan
' template goes into the strategy file through moTradePlanBlock. Binary serialization carries the
' same data. LoadSettings, EditSettingsEx and SetBlocks each rebuild moTemplate and moFulcrum,
' delete and regenerate the block's two position scripts, and compile. Analyze then walks the
' entry ticks, arms a fulcrum inside an active window, asks the fulcrum manager for an order
' action, and applies the trade plan to build orders.
#Region "Imports"

Imports System
Imports System.Collections
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports dao
Imports OleDb
Imports ZenveLor
Imports VTReportingEngine110
Imports VTVBA110
Imports QuareRo
Imports VelnoMex
Imports VTDataStoreAPI110
Imports VTEditor110
Imports VTLanguage110
Imports VTGraphs110
Imports VTStops110
Imports System.Math
Imports VTIndicators110
Imports VTConsensusMatrixSolver110
Imports VTGeneticAlgorithmSolver110
Imports VTNeuralNetworkSolver110
Imports C1.Win.C1TrueDBGrid
#End Region

#Region "Prolog"

' Name:		CBlockFulcrum
' Function:	This module contains the Fulcrum implemented as a Strategy Making Block


' SUMMARY 2009_06_18
' All strategy block classes are derived from CStrategyBlockBase
#End Region

<Serializable()>
Partial Public Class CBlockFulcrum
  Inherits ZenveLor.CStrategyBlockBase
  Implements ISerializable

  'Note to Developer:  If you add a local member to the class, go to the serialization region
  'and add code to save/load your data.

  ''' <summary>
  ''' A new block with its default settings (the strategy editor creates blocks so, by name).
  ''' </summary>
  Public Sub New()
    ' Builds private voting and trade-plan helpers and takes the shared global fulcrum and
    ' trade-plan managers. moTemplate and moFulcrum stay Nothing until LoadSettings, SetBlocks or
    ' deserialization fills them, which is why Description, SetParameters, MechanicalExits and
    ' NoOptimization test for Nothing.
    moVote = New CBlockVoting
    moTradePlanBlock = New CBlockTradePlans
    moFulcrumMgr = goFulcrumManager
    moTradePlanMgr = goTradePlanManager
  End Sub

  ''' <summary>
  ''' Deserialization constructor. The key names must match those written by GetObjectData exactly,
  ''' including the spelling "mbTradingSCushionActive"; renaming a key on either side breaks reading
  ''' streams written with the old name.
  ''' </summary>
  Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
    ' Runs first so moTradePlanBlock and both managers exist before TemplateFromBinary and
    ' InitializeFulcrum are called on them.
    Me.New() 'call the standard constructor for shared setup
    'Return value in list with key
    Dim abTradePlan() As Byte = DirectCast(oData.GetValue("manTradePlan", GetType(Byte())), Byte())
    ' Rebuilds the trade-plan template from the byte array that TemplateToBinary produced in
    ' GetObjectData.
    moTemplate = moTradePlanBlock.TemplateFromBinary(msUniqueID, moTradePlanMgr, msStrategyDisplayName, abTradePlan)
    ' Starts from a fresh fulcrum object from the manager, then overwrites each stored property in
    ' turn.
    moFulcrum = moFulcrumMgr.InitializeFulcrum
    moFulcrum.TradePlan = DirectCast(oData.GetValue("msTradePlan", GetType(String)), String)
    moFulcrum.ArmedRule = DirectCast(oData.GetValue("mnArmedRule", GetType(ZenveLor.IFulcrum.enuFulcrumArmedRule)), ZenveLor.IFulcrum.enuFulcrumArmedRule)
    moFulcrum.TradeRule = DirectCast(oData.GetValue("mnTradeRule", GetType(ZenveLor.IFulcrum.enuFulcrumTradeRule)), ZenveLor.IFulcrum.enuFulcrumTradeRule)
    moFulcrum.PeriodsActive = DirectCast(oData.GetValue("mnPeriodsActive", GetType(Integer)), Integer)
    moFulcrum.AlwaysActive = DirectCast(oData.GetValue("mbAlwaysActive", GetType(Boolean)), Boolean)
    moFulcrum.ReActivateCount = DirectCast(oData.GetValue("mnReactivateCount", GetType(Integer)), Integer)
    moFulcrum.TradingCushionActive = DirectCast(oData.GetValue("mbTradingSCushionActive", GetType(Boolean)), Boolean)
    moFulcrum.TradingCushion = DirectCast(oData.GetValue("mfTradingCushion", GetType(Single)), Single)
    moFulcrum.TradingCushionUnit = DirectCast(oData.GetValue("mnCushionUnit", GetType(IOrder.enuOffsetUnit)), IOrder.enuOffsetUnit)
    moFulcrum.FulcrumCushionActive = DirectCast(oData.GetValue("mbFulcrumCushionActive", GetType(Boolean)), Boolean)
    moFulcrum.FulcrumCushion = DirectCast(oData.GetValue("mfFulcrumCushion", GetType(Single)), Single)
    moFulcrum.FulcrumCushionUnit = DirectCast(oData.GetValue("mnFulcrumCushionUnit", GetType(IOrder.enuOffsetUnit)), IOrder.enuOffsetUnit)
    moFulcrum.ATRPeriods = DirectCast(oData.GetValue("mnATRPeriods", GetType(Integer)), Integer)
    moFulcrum.ArmWithinZone = DirectCast(oData.GetValue("mbArmWithinZone", GetType(Boolean)), Boolean)
    msPositionLong = DirectCast(oData.GetValue("msPositionLong", GetType(String)), String)
    msPositionShort = DirectCast(oData.GetValue("msPositionShort", GetType(String)), String)
    'add base settings
    Dim oIni As CIni = DirectCast(oData.GetValue("oIni", GetType(CIni)), CIni)
    ' From the INI, the entry type, settings date, account, quantity, adjust-position and
    ' respect-direction settings are applied here. The date is then replaced with Now.
    ApplySettings(oIni)
    ' These four values have no key of their own in the stream, so they come from the embedded
    ' CIni, with the same defaults that LoadFulcrumData uses.
    moFulcrum.AccountName = oIni.LoadData("Settings", "AccountName", "Default")
    moFulcrum.InitialQuantity = oIni.LoadData("Settings", "InitialQuantity", 100)
    moFulcrum.AdjustPosition = oIni.LoadData("Settings", "AdjustPosition", False)
    moFulcrum.RespectSignalDirection = oIni.LoadData("Settings", "RespectDirection", False)
    ' Marks the block dirty and stamps the current time, so the next SaveSettings writes the
    ' restored settings and a new date.
    mbDirty = True
    mdSettingsDate = Now
  End Sub

  ''' <summary>
  ''' Writes most fulcrum properties under separate keys and also embeds a CIni filled by
  ''' SaveINISettings. The deserializing constructor reads the separate keys first and takes the
  ''' remaining values from that CIni. The order of the AddValue calls doesn't matter; the key names
  ''' do.
  ''' </summary>
  <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)>
  Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

    'Setting Value associates with key: First item of Value is data and the second is value type
    Dim abTradePlan() As Byte
    ' An in-memory CIni that only collects the settings for embedding; it isn't tied to a strategy
    ' file.
    Dim oIni As New CIni

    ' TemplateToBinary fills abTradePlan from the current template; the constructor feeds these
    ' bytes back to TemplateFromBinary.
    moTradePlanBlock.TemplateToBinary(moTemplate, abTradePlan)
    oData.AddValue("manTradePlan", abTradePlan, GetType(Byte()))
    oData.AddValue("msTradePlan", moFulcrum.TradePlan, GetType(String))
    oData.AddValue("mnArmedRule", moFulcrum.ArmedRule, GetType(ZenveLor.IFulcrum.enuFulcrumArmedRule))
    oData.AddValue("mnTradeRule", moFulcrum.TradeRule, GetType(ZenveLor.IFulcrum.enuFulcrumTradeRule))
    oData.AddValue("mnPeriodsActive", moFulcrum.PeriodsActive, GetType(Integer))
    oData.AddValue("mbAlwaysActive", moFulcrum.AlwaysActive, GetType(Boolean))
    oData.AddValue("mnReactivateCount", moFulcrum.ReActivateCount, GetType(Integer))
    oData.AddValue("mbTradingSCushionActive", moFulcrum.TradingCushionActive, GetType(Boolean))
    oData.AddValue("mfTradingCushion", moFulcrum.TradingCushion, GetType(Single))
    oData.AddValue("mnCushionUnit", moFulcrum.TradingCushionUnit, GetType(IOrder.enuOffsetUnit))
    oData.AddValue("mbFulcrumCushionActive", moFulcrum.FulcrumCushionActive, GetType(Boolean))
    oData.AddValue("mfFulcrumCushion", moFulcrum.FulcrumCushion, GetType(Single))
    oData.AddValue("mnFulcrumCushionUnit", moFulcrum.FulcrumCushionUnit, GetType(IOrder.enuOffsetUnit))
    oData.AddValue("mnATRPeriods", moFulcrum.ATRPeriods, GetType(Integer))
    oData.AddValue("mbArmWithinZone", moFulcrum.ArmWithinZone, GetType(Boolean))
    oData.AddValue("msPositionLong", msPositionLong, GetType(String))
    oData.AddValue("msPositionShort", msPositionShort, GetType(String))

    'save base settings
    SaveINISettings(oIni)
    ' The whole CIni object is stored, so the formatter must be able to serialize it for this call
    ' to succeed.
    oData.AddValue("oIni", oIni, GetType(VelnoMex.CIni))
  End Sub

#Region "Interface"

#Region "Global System Information"

  ''' <summary>
  ''' Returns the fixed block name, which VBAScriptNotifyName also reuses. Like every guarded member
  ''' here, the When filter calls FilterNativeException, which fills sNativeStack. Only when the
  ''' filter returns True is the exception caught and logged with that native stack appended. The
  ''' member then falls through and returns its type's default value.
  ''' </summary>
  Public Overrides Function Name() As String
    Dim sNativeStack As String = String.Empty
    Try
      Return "Fulcrum"
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  ''' <summary>
  ''' The result is assigned to the function name rather than returned. If an error is logged,
  ''' whatever was assigned last is returned.
  ''' </summary>
  Public Overrides Function Description() As String
    Dim sNativeStack As String = String.Empty
    Try
      Dim sDesc As String = TL("No Trade Plan")

      ' Falls back to the no-plan text while no fulcrum has been loaded, or while its TradePlan is
      ' Nothing.
      If moFulcrum Is Nothing OrElse moFulcrum.TradePlan Is Nothing Then
        Description = sDesc
      Else
        Description = TL("Based on: %1", moFulcrum.TradePlan)
      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  Public Overrides Function LongDescription() As String
    Dim sNativeStack As String = String.Empty
    Try
      Return "Evaluates signals and executes fulcrums."
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function


  ''' <summary>
  ''' Returns an empty symbol; the block reports no symbol of its own.
  ''' </summary>
  Public Overrides ReadOnly Property Symbol() As String
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return ""
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns timeframe 0; the block reports no timeframe of its own.
  ''' </summary>
  Public Overrides ReadOnly Property Timeframe() As Integer
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return 0
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Reports that this block takes only one connection.
  ''' </summary>
  Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return False
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

#End Region

#Region "Global Information Parameters"

  ''' <summary>
  ''' Reports no tracks. Analyze does produce a vote line, hence HasVote below.
  ''' </summary>
  Public Overrides ReadOnly Property HasTracks() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return False
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Reports a vote, which matches Analyze writing a vote line through SetVoteLine and
  ''' SetVoteLineRange.
  ''' </summary>
  Public Overrides ReadOnly Property HasVote() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return True
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Reports that the block has no filters.
  ''' </summary>
  Public Overrides ReadOnly Property HasFilters() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return False
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Reports that the block may be the last one in a strategy.
  ''' </summary>
  Public Overrides ReadOnly Property AllowedAsLastBlock() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return True
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

#End Region

#Region "Strategy Block Settings"

  ''' <summary>
  ''' Passes Nothing for both the DAO database and the OleDb connection, so the full overload builds
  ''' its own connection from sStrategyPath.
  ''' </summary>
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
    Dim sNativeStack As String = String.Empty
    Try
      LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Order matters. The version is upgraded before the template is read, and the fulcrum data must
  ''' be loaded before SaveScripts turns the position strings into scripts. The date check comes
  ''' after ApplySettings has read the stored date. Finally disposes the CIni and the connection
  ''' wrapper on success and on error.
  ''' </summary>
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As Database, ByVal oADOConn As OleDbConnection)
    Dim sNativeStack As String = String.Empty
    Dim oADOSysConn As CADOConnection = Nothing, oIni As CIni = Nothing
    Try
      Dim sVBARootName As String, sTradePlanName As String

      ' Uses Or, so both tests are evaluated. The path argument is used unless both a database and
      ' a connection are supplied; otherwise the DAO database name becomes the strategy path.
      If oDB Is Nothing Or oADOConn Is Nothing Then
        msStrategyPath = sStrategyPath
      Else
        msStrategyPath = oDB.Name
      End If

      ' The display name is the file name without folder or extension, for example "Trend" for a
      ' path ending in "\Trend.ots".
      msStrategyDisplayName = Path.GetFileNameWithoutExtension(msStrategyPath)

      ' Sets the major progress text shown while loading.
      goProcess.ProcessMajor = TL("Loading: %1: %2", msStrategyDisplayName, msUniqueID)

      ' Opens the settings store on the strategy file, scoped to this block's unique ID and using
      ' the password. oDB is passed even when the path branch above was taken.
      oIni = New CIni(msStrategyPath, msUniqueID, sStrategyPassWord, oDB)

      If oADOConn Is Nothing Then
        ' With no connection supplied, opens the strategy file through the Jet OLEDB provider in
        ' share-deny-none mode, using the strategy password. Otherwise the supplied connection is
        ' wrapped.
        oADOSysConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath, sStrategyPassWord)
      Else
        oADOSysConn = New CADOConnection(oADOConn)
      End If

      ' Opens only a closed connection, so a caller's connection that is already open is used as
      ' it is.
      If oADOSysConn.State = ConnectionState.Closed Then oADOSysConn.Open()
      ' Must run before LoadTemplateData so that the template tables are read in their upgraded
      ' form.
      CheckVersion(oIni, oADOSysConn)
      ' Reads the block's template from the strategy file through the open connection.
      moTemplate = moTradePlanBlock.LoadTemplateData(moTradePlanMgr, msStrategyDisplayName, msUniqueID, oADOSysConn)
      moTradePlanBlock.TemplateValid(moTemplate)
      LoadFulcrumData(oIni)

      ' Builds the script prefix "<strategy>_<uniqueID>_" and passes it through ScriptNameFix. For
      ' example, strategy "Trend" with ID "B7" gives "Trend_B7_" before the fix. SaveScripts
      ' appends "PositionLong" or "PositionShort" to it.
      sVBARootName = Path.GetFileNameWithoutExtension(msStrategyPath)
      sTradePlanName = CIDE.ScriptNameFix(sVBARootName & "_" & msUniqueID & "_")

      ' Removes this block's scripts from an earlier load, so position expressions that are no
      ' longer set don't linger before SaveScripts writes the current ones.
      CStrategyManager.DeleteScriptsOfThisBlock(sVBARootName, sTradePlanName)
      ' Reads the entry type and the stored settings date into the fields.
      ApplySettings(oIni)
      SaveScripts(sTradePlanName)

      ' The sentinel date is ApplySettings' default for "no date stored", so a block with no
      ' stored date gets one now, and it is written back.
      If mdSettingsDate = #1/1/1970# Then
        mdSettingsDate = Now
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
      End If

      ' Refreshes the trade-plan manager's collections after the new scripts have been compiled.
      moTradePlanMgr.UpdateSDKCollections()

      ' Cleared only when the whole load succeeds; a logged exception leaves mbDirty unchanged.
      mbDirty = False
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    Finally
      ' Runs on both success and error, so neither the settings store nor the connection wrapper
      ' outlives the call.
      If oIni IsNot Nothing Then oIni.Dispose()
      If oADOSysConn IsNot Nothing Then
        oADOSysConn.Dispose()
        oADOSysConn = Nothing
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Entry type defaults to both directions. The date defaults to the sentinel that LoadSettings
  ''' treats as unset.
  ''' </summary>
  Private Sub ApplySettings(ByVal oIni As CIni)
    mnEntryType = oIni.LoadData("TradePlanExecution", "EnterTrades", ITradePlan.enuEntryType.enuBoth)
    mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
  End Sub

  ''' <summary>
  ''' With bReSave the template table is created first and the strategy version is stamped. That is
  ''' the path SetBlocks takes after DeleteSettings has dropped the tables. Without it, the template
  ''' and INI settings are rewritten and then read back. The date advances only when the block is
  ''' dirty.
  ''' </summary>
  Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
    Dim sNativeStack As String = String.Empty
    Dim oADOSysConn As CADOConnection = Nothing, oIni As CIni = Nothing
    Try
      ' Opens the target file with the same Jet OLEDB options as LoadSettings, but without a
      ' password argument.
      oADOSysConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
      ' The settings store is scoped to this block's unique ID in the target file.
      oIni = New CIni(sPath, msUniqueID)

      goProcess.ProcessMajor = TL("Saving: %1: %2", System.IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)
      ' A clean block keeps its old settings date, so saving without changes doesn't move the
      ' date.
      If mbDirty Then mdSettingsDate = Now
      If bReSave Then
        oADOSysConn.Open()

        'Create sTemplateTable, if no table already exists
        moTradePlanBlock.CreateTradePlanTable(msUniqueID, oADOSysConn)
        ' Writes the current template rows under msUniqueID into the table created just above.
        moTradePlanBlock.SaveTemplateData(oADOSysConn, moTemplate, msUniqueID)

        oADOSysConn.Close()
        SaveINISettings(oIni)
        ' Stamping VERSION means CheckVersion skips every upgrade step the next time this file is
        ' loaded.
        oIni.SaveData("General", "StrategyVersion", VERSION)
      Else
        oADOSysConn.Open()
        moTradePlanBlock.SaveTemplateData(oADOSysConn, moTemplate, msUniqueID)
        oADOSysConn.Close()
        SaveINISettings(oIni)
        ' Reads back what SaveINISettings just wrote, so mnEntryType and mdSettingsDate match the
        ' stored values.
        ApplySettings(oIni)
      End If

      mbDirty = False
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    Finally
      If oIni IsNot Nothing Then oIni.Dispose()
      If oADOSysConn IsNot Nothing Then oADOSysConn.Dispose()
    End Try
  End Sub


  ''' <summary>
  ''' Forwards with no parameter or block delegates; delAddBlock is not passed on.
  ''' </summary>
  Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  ''' <summary>
  ''' Returns True only when the editor reports a modification and something actually differs: the
  ''' INI snapshot, the template, or the entry type. Only then is moTemplate replaced, compiled and
  ''' its scripts regenerated. A cancelled or unchanged edit leaves the template alone.
  ''' </summary>
  Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
    Dim bRet As Boolean, sError As String
    Dim fnAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter
    Dim sNativeStack As String = String.Empty
    Try
      Dim bMod As Boolean, oOldIni As New CIni, oNewIni As New CIni
      Dim oNewPlanTemplate As ITradePlanTemplate, oOldPlanTemplate As ITradePlanTemplate, nOldPlanComponents As ITradePlan.enuEntryType

      ' An unauthorized user gets a message and False, before any state is touched.
      If Not goSecurity.AuthorizedFulcrumBlock() Then
        MsgBox(TL("You're not authorized to use the Fulcrum block."), vbExclamation, TL("Not Authorized"))
        Return False
      End If

      ' Stored for AddStrategyFinderParameters, which the editor calls through fnAddParam.
      mdelAddParam = delAddParam
      ' Snapshots the current settings into an in-memory CIni for the change comparison after
      ' editing.
      SaveINISettings(oOldIni)

      If moTemplate IsNot Nothing Then
        ' Each plan is reset against itself before cloning, so both clones start from the reset
        ' state.
        moTradePlanBlock.ResetPlan(moTemplate.LongPlan, moTemplate.LongPlan)
        moTradePlanBlock.ResetPlan(moTemplate.ShortPlan, moTemplate.ShortPlan)
        ' Two clones: one stays as the "before" copy for comparison, the other goes to the editor,
        ' so moTemplate itself is never edited directly.
        oOldPlanTemplate = moTradePlanMgr.CloneTemplate(moTemplate)
        oNewPlanTemplate = moTradePlanMgr.CloneTemplate(moTemplate)
      Else
        oOldPlanTemplate = Nothing
        ' With no template loaded, the editor starts from the manager's default template, and
        ' there is no "before" copy.
        oNewPlanTemplate = moTradePlanMgr.TradePlanTemplate(moTradePlanMgr.DefaultTemplate)
      End If

      ' Remembers the entry type, so a change made through the editor can be detected below.
      nOldPlanComponents = mnEntryType

      If mdelAddParam IsNot Nothing Then
        ' fnAddParam is assigned only when a parameter delegate was supplied.
        fnAddParam = AddressOf Me.AddStrategyFinderParameters
      End If

      ' The editor works on moFulcrum, the cloned template, the entry type and both position
      ' strings, along with the path and ID. Its Boolean result says whether the user changed
      ' anything.
      bMod = moFulcrumMgr.EditStrategyFulcrum(moFulcrum, oNewPlanTemplate, mnEntryType, msPositionLong, msPositionShort, msStrategyPath, msUniqueID, fnAddParam, BlockReadOnly)

      If bMod Then
        Dim sScriptName As String
        SaveINISettings(oNewIni)

        ' Checks in order: settings, then template, then entry type. SaveINISettings also writes
        ' EnterTrades, so changing only the entry type from both to longs already makes the INI
        ' comparison non-zero. When there was no old template, any non-Nothing new template counts
        ' as a change.
        bRet = Not oOldIni.CompareTo(oNewIni) = 0
        If Not bRet Then
          If oOldPlanTemplate IsNot Nothing Then
            bRet = Not oOldPlanTemplate.CompareTo(oNewPlanTemplate) = 0
          Else
            bRet = Not oNewPlanTemplate Is Nothing
          End If
        End If
        If Not bRet Then
          bRet = Not mnEntryType.CompareTo(nOldPlanComponents) = 0
        End If

        If bRet Then
          Dim sVBAStrategyRoot As String
          'create new trade plan from scratch
          moTemplate = moTradePlanMgr.CloneTemplate(oNewPlanTemplate)
          ' A compile failure is only reported; the new template stays in place.
          If Not moTradePlanBlock.CompileTemplate(msStrategyDisplayName, msUniqueID, moTemplate, sError) Then
            MsgBox(TL("A compiler error was encountered with your VBA Script: '%1'", sError), MsgBoxStyle.Information, TL("VBA Compiler Error"))
          End If

          'Save this trade plan
          sVBAStrategyRoot = Path.GetFileNameWithoutExtension(msStrategyPath)
          ' Same prefix scheme as LoadSettings, so these scripts replace the ones written there.
          sScriptName = CIDE.ScriptNameFix(sVBAStrategyRoot & "_" & msUniqueID & "_")
          CStrategyManager.DeleteScriptsOfThisBlock(sVBAStrategyRoot, sScriptName)
          SaveScripts(sScriptName)
        End If
      End If

      ' Once dirty, the block stays dirty until a successful save or load.
      mbDirty = mbDirty Or bRet
      Return bRet
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  ''' <summary>
  ''' Drops the block's two tables, "&lt;id&gt;_TradePlans" and "&lt;id&gt;_Data", if they exist. A
  ''' "]" in the ID is doubled so the bracketed name stays intact; an ID "a]b" gives
  ''' [a]]b_TradePlans].
  ''' </summary>
  Public Overrides Sub DeleteSettings(ByVal sPath As String)
    Dim sNativeStack As String = String.Empty
    Try
      Dim oADOSysConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)

      oADOSysConn.Open()
      Try
        If oADOSysConn.TableExists(msUniqueID & "_TradePlans") Then
          oADOSysConn.ExecuteNonQuery("DROP TABLE [" & Replace(msUniqueID, "]", "]]") & "_TradePlans]")
        End If

        If oADOSysConn.TableExists(msUniqueID & "_Data") Then
          oADOSysConn.ExecuteNonQuery("DROP TABLE [" & Replace(msUniqueID, "]", "]]") & "_Data]")
        End If
      Finally
        ' The inner Finally closes and disposes the connection even when a DROP fails.
        oADOSysConn.Close()
        oADOSysConn.Dispose()
      End Try
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

#End Region

#Region "Global Timeframe Information"

  ''' <summary>
  ''' Builds a SortedList keyed and compared by CPeriod, sized to nNumPCs. nNumPCs must not exceed
  ''' the length of either array. A repeated periodicity and compression pair makes SortedList.Add
  ''' throw.
  ''' </summary>
  Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As ZenveLor.enuPeriodicity, ByRef anCompression() As Short)
    Dim sNativeStack As String = String.Empty
    Try
      Dim lIndex As Integer, oPeriod As CPeriod

      mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
      For lIndex = 0 To nNumPCs - 1
        oPeriod = New CPeriod(CInt(anPeriodicity.GetValue(lIndex)), CShort(anCompression.GetValue(lIndex)))
        mcolTimeframes.Add(oPeriod, oPeriod)
      Next
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Lists the fourteen optimizable parameters with their field types. The names must match the
  ''' keys that SetParameters reads. SortedList.Add throws if colList already holds one of these
  ''' names.
  ''' </summary>
  Public Overrides Sub GetParameterList(ByVal colList As System.Collections.SortedList)
    Dim sNativeStack As String = String.Empty
    Try
      colList.Add("ArmRule", ZenveLor.enuFieldType.enuFieldTypeLong)
      colList.Add("TradeRule", ZenveLor.enuFieldType.enuFieldTypeLong)
      colList.Add("Indefinite", ZenveLor.enuFieldType.enuFieldTypeBoolean)
      colList.Add("ActiveFor", ZenveLor.enuFieldType.enuFieldTypeLong)
      colList.Add("ReactivateCount", ZenveLor.enuFieldType.enuFieldTypeLong)
      colList.Add("AdjustPosition", ZenveLor.enuFieldType.enuFieldTypeBoolean)
      colList.Add("UseTradeCushion", ZenveLor.enuFieldType.enuFieldTypeBoolean)
      colList.Add("TradeCushion", ZenveLor.enuFieldType.enuFieldTypeSingle)
      colList.Add("TradeCushionUnit", ZenveLor.enuFieldType.enuFieldTypeLong)
      colList.Add("UseFulcrumZone", ZenveLor.enuFieldType.enuFieldTypeBoolean)
      colList.Add("FulcrumZone", ZenveLor.enuFieldType.enuFieldTypeSingle)
      colList.Add("FulcrumZoneUnit", ZenveLor.enuFieldType.enuFieldTypeLong)
      colList.Add("ATRPeriods", ZenveLor.enuFieldType.enuFieldTypeLong)
      colList.Add("ArmWhenInZone", ZenveLor.enuFieldType.enuFieldTypeBoolean)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Applies only the keys present in colList, converting each value implicitly to the property
  ''' type; absent keys keep their current values. Without a loaded fulcrum nothing happens. The
  ''' settings date is stamped, but mbDirty is not set.
  ''' </summary>
  Public Overrides Sub SetParameters(ByVal colList As SortedList)
    Dim sNativeStack As String = String.Empty
    Try
      If moFulcrum Is Nothing Then Exit Sub

      If colList.Contains("ArmRule") Then moFulcrum.ArmedRule = colList("ArmRule")
      If colList.Contains("TradeRule") Then moFulcrum.TradeRule = colList("TradeRule")
      If colList.Contains("Indefinite") Then moFulcrum.AlwaysActive = colList("Indefinite")
      If colList.Contains("ActiveFor") Then moFulcrum.PeriodsActive = colList("ActiveFor")
      If colList.Contains("ReactivateCount") Then moFulcrum.ReActivateCount = colList("ReactivateCount")
      If colList.Contains("AdjustPosition") Then moFulcrum.AdjustPosition = colList("AdjustPosition")
      If colList.Contains("UseTradeCushion") Then moFulcrum.TradingCushionActive = colList("UseTradeCushion")
      If colList.Contains("TradeCushion") Then moFulcrum.TradingCushion = colList("TradeCushion")
      If colList.Contains("TradeCushionUnit") Then moFulcrum.TradingCushionUnit = colList("TradeCushionUnit")
      If colList.Contains("UseFulcrumZone") Then moFulcrum.FulcrumCushionActive = colList("UseFulcrumZone")
      If colList.Contains("FulcrumZone") Then moFulcrum.FulcrumCushion = colList("FulcrumZone")
      If colList.Contains("FulcrumZoneUnit") Then moFulcrum.FulcrumCushionUnit = colList("FulcrumZoneUnit")
      If colList.Contains("ATRPeriods") Then moFulcrum.ATRPeriods = colList("ATRPeriods")
      If colList.Contains("ArmWhenInZone") Then moFulcrum.ArmWithinZone = colList("ArmWhenInZone")
      mdSettingsDate = Now
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

#End Region

#End Region

#Region "Trade Block Operational"

#Region "Collection Management"

  ''' <summary>
  ''' Loads the template and fulcrum of another block, given by strategy name and unique ID, into
  ''' this instance. It then rewrites the scripts under the base strategy's name and ID. With
  ''' bSaveSettings it also replaces the stored settings in the base strategy file.
  ''' </summary>
  Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
    Dim sNativeStack As String = String.Empty
    ' msUniqueID is swapped temporarily so the loaders read the source block's rows. It is
    ' restored here and again in Finally, so even on error the block keeps its own ID.
    Dim sSaveUniqueID As String = msUniqueID 'backup unique id and reset later
    Try
      Dim sStrategy As String, sStrategyPath As String, oADOSysConn As CADOConnection, sUniqueID As String
      Dim oIni As CIni, sScriptName As String

      ' Without a strategy list, the source is the base strategy itself, with the ID taken from
      ' asBaseUniqueID at nIndex.
      If asStrategy Is Nothing Then
        sStrategy = sBaseStrategy
        sUniqueID = asBaseUniqueID(nIndex)
      Else
        sStrategy = asStrategy(nIndex)
        sUniqueID = asUniqueID(nIndex)
      End If

      ' For strategy "Trend" this is AppPath & "\Strategies\Trend.ots".
      sStrategyPath = AppPath & "\Strategies\" & sStrategy & ".ots"
      ' The source file is opened with an empty password.
      oADOSysConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sStrategyPath, "")

      msUniqueID = sUniqueID

      ' base hierarchy holds the empty VBA block for strategies - read block-level VBA code
      'From Current strategy get unique ID and old VBA Name, and replace by Unique ID and VBA Name from Base Strategy
      oADOSysConn.Open()
      ' The source strategy name is passed as the display name here, not msStrategyDisplayName.
      moTemplate = moTradePlanBlock.LoadTemplateData(moTradePlanMgr, sStrategy, msUniqueID, oADOSysConn)
      oADOSysConn.Close()
      oADOSysConn.Dispose()

      oIni = New CIni(sStrategyPath, msUniqueID, "", Nothing)
      LoadFulcrumData(oIni)
      ' The script prefix uses the base strategy and base ID, so the generated scripts belong to
      ' the base block, not the source.
      sScriptName = CIDE.ScriptNameFix(sBaseStrategy & "_" & asBaseUniqueID(nIndex) & "_")
      CStrategyManager.DeleteScriptsOfThisBlock(sBaseStrategy, sScriptName)
      ApplySettings(oIni)
      SaveScripts(sScriptName)
      ApplySettings(oIni)
      oIni.Dispose()
      ' Restored before saving, so SaveSettings writes under this block's own ID.
      msUniqueID = sSaveUniqueID

      'we need to save the changes, otherwise they don't survive between opens
      If bSaveSettings Then
        sStrategyPath = AppPath & "\Strategies\" & sBaseStrategy & ".ots"
        ' Drops the old tables, then SaveSettings with bReSave recreates the table and stamps the
        ' version, so no stale rows survive.
        DeleteSettings(sStrategyPath)
        SaveSettings(sStrategyPath, True)
      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    Finally
      msUniqueID = sSaveUniqueID
    End Try
  End Sub
#End Region

#Region "Evaluation"

  ''' <summary>
  ''' Child 0 (or the signals themselves) provides the entry ticks and scores. The remaining
  ''' children give the exit signal line. For each entry tick a fulcrum window opens, is armed
  ''' against bar highs and lows, and each resulting buy or sell-short is run through the trade
  ''' plan. The output direction line, the scores and the orders are written back into oSignals.
  ''' </summary>
  Public Overrides Sub Analyze(ByVal oDP As ZenveLor.CNSDPBase, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal oSymbol As ZenveLor.INSSymbol, ByVal oResult As ZenveLor.CVotingResultBase, ByRef oSignals As ZenveLor.CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
    Dim sNativeStack As String = String.Empty
    Try
      Dim lNumVotedTicks As Integer, lNumNewVotedTicks As Integer, lNumNewSignals As Integer, sScriptName As String
      Dim anNewTickNumber() As Integer, anNewScoreShort() As Short, anNewScoreLong() As Short, anNewVBAStopsCalculated() As Integer
      Dim aoPlanOrders() As COrderStrategy, aoMechOrders() As COrderStrategy, bNoData As Boolean
      Dim bLongFulcrum As Boolean, bShortFulcrum As Boolean, fFulcrumPriceLong As Single, fFulcrumPriceShort As Single
      Dim afFulcrumPriceLong() As Single, afFulcrumPriceShort() As Single
      Dim nFulcrumEntrySig As Short, nFulcrumExitSig As Short, lFulcrumStartRec As Integer
      Dim oPeriod As New CPeriod(nPeriodicity, nCompression), oChildSignals As ZenveLor.CVotingSignalsBase = New CVotingSignals("", False, False, False, 0)
      Dim lFulcrumCount As Integer, lNumFulcrums As Integer
      Dim anNewSigs() As Integer, anNewScoreShortTemp() As Short
      Dim bSig As Boolean, bLongFulcrumArmed As Boolean, bShortFulcrumArmed As Boolean
      Dim bLongExecutionAllowed As Boolean, bShortExecutionAllowed As Boolean
      Dim nFulcrumTradeDirection As Integer, nNewOrderAction As ZenveLor.IOrder.enuOrderAction
      Dim anNewSigsLine() As Integer, nFulcrumSig As Integer, lIndex As Integer, lJndex As Integer
      Dim oOTDP As ZenveLor.COTDPBase
      Dim lPlanOrderCount As Integer
      Dim startTicks As Long
      ' Start time for the timing trace written at the end.
      startTicks = Now.Ticks

      ' Set on every run, so a value assigned earlier through OneOrderOnly does not survive an
      ' Analyze call.
      mbOneOrderOnly = True

      'GET LINE SIGNALS SCORES FOR CURRENT POTENTIAL FULCRUM ENTRY
      If oSignals.NumChildSignals > 1 Then
        ' With more than one child, child 0 holds the entry votes, and the loop below starts at
        ' child 1. The tick flags and the long and short scores come back through the array
        ' arguments.
        lNumVotedTicks = oSignals.ChildSignals(0).VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, 0, oDP.NumRec, anNewTickNumber, anNewScoreLong, anNewScoreShort)
      Else
        lNumVotedTicks = oSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, 0, oDP.NumRec, anNewTickNumber, anNewScoreLong, anNewScoreShort)
      End If

      ' Any one of these stops the block: no records, nothing requested, no template, no voted
      ' ticks, or no authorization.
      bNoData = (oDP.NumRec <= 0 OrElse nNumRec <= 0)
      bNoData = bNoData OrElse moTemplate Is Nothing
      bNoData = bNoData OrElse lNumVotedTicks <= 0
      bNoData = bNoData OrElse Not goSecurity.AuthorizedFulcrumBlock()

      ' No setup, no data, no Fulcrum
      If bNoData Then
        'clear vote, so another block does not use votes
        oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
        Exit Sub
      End If

      oOTDP = DirectCast(oDP, ZenveLor.COTDPBase)
      ' For an options template, option data is loaded on first use. A provider that doesn't
      ' support options then clears the vote and leaves.
      If moTemplate.Target = ZenveLor.ITradePlanTemplate.enuTemplateTarget.enuOptions AndAlso oOTDP.OptionData Is Nothing Then
        oOTDP.OptionData = VelnoMex.modUtilityMain.goOptionsDataManager.LoadOptionable(oOTDP.Symbol, oOTDP.Country, oOTDP.Exchange, ZenveLor.enuSymbolType.enuSymbolTypeOption)
      End If

      If moTemplate.Target = ZenveLor.ITradePlanTemplate.enuTemplateTarget.enuOptions AndAlso Not oDP.SupportsOptions Then
        oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
        Exit Sub
      End If

      'COPY SIGNALS FROM THE CHILDREN THAT HAVE VOTES, OR THAT ONLY HAVE TRACKS
      'WE ONLY NEED TAKE THE LONG SIGNAL LINE FOR THE TIMEFRAME, SINCE THE CHILD OPERATES ON THE BASE TIMEFRAME FOR NOW
      For lIndex = 1 To oSignals.NumChildSignals - 1
        ' Children that already vote are shared by reference. Children with tracks only are first
        ' run through moVote so that they get a vote line.
        If oSignals.ChildSignals(lIndex).HasVote Then
          oChildSignals.NumChildSignals += 1
          oChildSignals.ChildSignals(oChildSignals.NumChildSignals - 1) = oSignals.ChildSignals(lIndex)
        Else
          If oSignals.ChildSignals(lIndex).HasTracks Then
            'we need to call Analyze of any child, that has no vote, but only tracks, in order to get a vote
            moVote.Analyze(oDP, oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals.ChildSignals(lIndex), Nothing, Nothing)
            oChildSignals.NumChildSignals += 1
            oChildSignals.ChildSignals(oChildSignals.NumChildSignals - 1) = oSignals.ChildSignals(lIndex)
          End If
        End If
      Next

      'GET LINE SIGNALS SCORES FOR CHILDREN SIGNALS

      'GET SIGNALS SCORES FOR FULCRUMS BASED ON THE GIVEN TRADE PLAN
      If oChildSignals.NumChildSignals > 0 Then
        ' Several exit children are combined by moVote first; a single child's line is read
        ' directly. anNewScoreShortTemp receives both score arrays because only the signal line
        ' anNewSigs is used later.
        If oChildSignals.NumChildSignals > 1 Then
          moVote.Analyze(oDP, oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oChildSignals, Nothing, Nothing)
          lNumNewVotedTicks = oChildSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, 0, oDP.NumRec, anNewSigs, anNewScoreShortTemp, anNewScoreShortTemp)
        Else
          lNumNewVotedTicks = oChildSignals.ChildSignals(0).VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, 0, oDP.NumRec, anNewSigs, anNewScoreShortTemp, anNewScoreShortTemp)
        End If
      End If
      'clear the array
      If lNumNewVotedTicks = 0 Then anNewSigs = Nothing

      ' A copy of the entry flags. The loop reads from this copy while anNewVBAStopsCalculated
      ' collects the output. CopyTo throws if anNewTickNumber holds more than lNumVotedTicks
      ' elements.
      ReDim anNewSigsLine(0 To lNumVotedTicks - 1)

      anNewTickNumber.CopyTo(anNewSigsLine, 0)
      ' Output flags start at zero. Bit 1 records a long fulcrum trade and bit 2 a short one, both
      ' at the bar where the trade is taken.
      ReDim anNewVBAStopsCalculated(0 To lNumVotedTicks - 1)

      ' The template must be set before CalculateFulcrumPosition. That call fills per-bar long and
      ' short fulcrum prices and says which sides exist; False ends Analyze before any vote line
      ' or orders are written.
      moTradePlanBlock.BaseTemplate = moTemplate
      sScriptName = Path.GetFileNameWithoutExtension(msStrategyPath)

      If Not moTradePlanBlock.CalculateFulcrumPosition(sScriptName, msUniqueID, oDP, afFulcrumPriceLong, afFulcrumPriceShort, bLongFulcrum, bShortFulcrum) Then
        Exit Sub
      End If

      ' Starts at bar 1, so bar 0 never opens a fulcrum. lIndex is also advanced inside the body,
      ' which skips bars already covered by a trade.
      For lIndex = 1 To lNumVotedTicks - 1
        nFulcrumSig = anNewSigsLine(lIndex)

        ' Only ticks carrying the long bit, the short bit, or both open a fulcrum window.
        If (nFulcrumSig And 1) <> 0 OrElse (nFulcrumSig And 2) <> 0 Then
          'only take a signal if no existing also covers the desired directions
          If anNewVBAStopsCalculated(lIndex) = 0 OrElse (anNewVBAStopsCalculated(lIndex) And &H3800) <> 0 Then
            ' The scores of the opening bar are kept and later copied onto the trade bar, so the
            ' trade plan sees the scores that opened the fulcrum.
            nFulcrumEntrySig = anNewScoreLong(lIndex)
            nFulcrumExitSig = anNewScoreShort(lIndex)
            lFulcrumCount = 0

            ' Fulcrum prices are taken from the opening bar; they move later only with
            ' AdjustPosition.
            If bLongFulcrum Then fFulcrumPriceLong = afFulcrumPriceLong(lIndex)
            If bShortFulcrum Then fFulcrumPriceShort = afFulcrumPriceShort(lIndex)

            'INITIALIZE LOCAL VARIABLES
            bSig = False
            bLongFulcrumArmed = False
            bShortFulcrumArmed = False

            'FIND THE FIRST VOTE MEETING THE ARMED CONDITION
            'IN THE CASE OF REACTIVATE COUNTS, THE TRADE VOTE AND FULCRUM POSITION MUST BE KEPT
            'RELATIVE TO THE ORIGINAL FULCRUM POINT.
            lNumFulcrums = CInt(IIf(moFulcrum.AlwaysActive, lNumVotedTicks - 1, lIndex + moFulcrum.PeriodsActive - 1))
            lNumFulcrums = Min(lNumVotedTicks - 1, lNumFulcrums)

            'negative fulcrums when going short only short side
            'negative fulcrums when entering both
            bLongExecutionAllowed = bLongFulcrum AndAlso mnEntryType <> ITradePlan.enuEntryType.enuShorts AndAlso CBool(IIf(moFulcrum.RespectSignalDirection, nFulcrumSig <> 2, True))
            bShortExecutionAllowed = bShortFulcrum AndAlso mnEntryType <> ITradePlan.enuEntryType.enuLongs AndAlso CBool(IIf(moFulcrum.RespectSignalDirection, nFulcrumSig <> 1, True))

            'RESET ARRAYS (ADD NEW ORDER STRATEGY OBJECT TO EACH ARRAY MEMBER)
            PrepareNextFulcrum(lIndex, lNumFulcrums, nFulcrumSig, lNumNewSignals, aoPlanOrders)

            'Assigns the trade direction of the new order.
            DetermineDirection(bLongExecutionAllowed, bShortExecutionAllowed, aoPlanOrders(lNumNewSignals))

            'Check for a fulcrum signal for this fulcrum
            For lJndex = lIndex To lNumFulcrums
              'IF NO LONG FULCRUM START POSITION IS FOUND, THEN DETERMINE THE POSITION AND CHARACTERISTICS (POSTION VARIABLES)
              'OF THE FULCRUM  FROM THE INITIAL FULCRUM CREATION RECORD(ARR REC RECORD),TO THE LAST FULCRUM CREATION POSSIBLE.
              If Not bSig Then
                'DEFINE THE LONG FULCRUM'S INITAL PRICE POINT
                moFulcrumMgr.EstablishFulcrumLevels(oDP, lIndex, fFulcrumPriceLong, fFulcrumPriceShort, moFulcrum)
              End If
              'LOOK FOR ARMING OF FULCRUM and assign variables accordingly.
              If bLongExecutionAllowed Then
                If Not bLongFulcrumArmed Then
                  ' Without an active fulcrum cushion a side is armed at once. Otherwise the
                  ' manager tests the bar's high (long side) or low (short side) against the
                  ' cushion levels. Once armed, a side stays armed for the rest of the window.
                  bLongFulcrumArmed = (Not moFulcrum.FulcrumCushionActive OrElse moFulcrumMgr.Armed(moFulcrum, oDP.ArrHigh()(lJndex), moFulcrum.FulcrumLowerCushionLevel, moFulcrum.FulcrumUpperCushionLevel, True))
                End If
              End If
              If bShortExecutionAllowed Then
                If Not bShortFulcrumArmed Then
                  bShortFulcrumArmed = (Not moFulcrum.FulcrumCushionActive OrElse moFulcrumMgr.Armed(moFulcrum, oDP.ArrLow()(lJndex), moFulcrum.FulcrumLowerCushionLevel, moFulcrum.FulcrumUpperCushionLevel, False))
                End If
              End If

              '  IDENTIFY A LONG OR SHORT FULCRUM SIGNAL(first vote that is armed) AFTER THE FULCRUM HAS BEEN ARMED
              'Look for the fulcrum trade signal after the fulcrum has been armed
              bSig = bSig OrElse bLongFulcrumArmed OrElse bShortFulcrumArmed
              'A FULCRUM TRADE SIGNAL HAS BEEN IDENTIFIED.
              If bSig Then

                ' Asks the fulcrum manager what the armed side or sides would do at this bar.
                nNewOrderAction = DetermineOrderAction(bLongFulcrumArmed, bShortFulcrumArmed, lIndex, lJndex, oDP, fFulcrumPriceLong, fFulcrumPriceShort)

                'IF A LONG OR SHORT ORDER OR BOTH IS FOUND ************************************
                'if nNewOrderAction = 0 then we have a stop loss - in this case we need to keep lIndex and lFulcrumAction,
                'otherwise we reset both to lNumFulcrums + 1 in order to avoid a potential fulcrum start within this stop loss
                If (nNewOrderAction = ZenveLor.IOrder.enuOrderAction.enuBuy) Or (nNewOrderAction = ZenveLor.IOrder.enuOrderAction.enuSellShort) Then
                  ' 1 marks a buy and 2 a sell short, matching the signal bits read at the top of
                  ' the loop.
                  nFulcrumTradeDirection = CInt(IIf(nNewOrderAction = ZenveLor.IOrder.enuOrderAction.enuBuy, 1, 2))
                  'get the entry/exit signal going forward
                  anNewVBAStopsCalculated(lJndex) = anNewVBAStopsCalculated(lJndex) Or nFulcrumTradeDirection

                  ' Puts the opening bar's scores on the trade bar before the plan reads the score
                  ' arrays.
                  anNewScoreLong(lJndex) = nFulcrumEntrySig
                  anNewScoreShort(lJndex) = nFulcrumExitSig
                  'invoke trade Plan to determine order

                  oOTDP = DirectCast(oDP, ZenveLor.COTDPBase)
                  ' Runs the trade plan from the trade bar lJndex to the last requested record.
                  ' Only the first returned order, aoMechOrders(0), is used below.
                  lPlanOrderCount = moTradePlanBlock.ApplyPlan(oDP, oOTDP, oOTDP.ArrTBO, oOTDP.ArrClose(), oOTDP.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, anNewScoreLong, anNewScoreShort, anNewVBAStopsCalculated, anNewSigs, lNumVotedTicks, aoMechOrders, lJndex, nStartRec + nNumRec - 1, MechanicalExits(), True, moTemplate, msUniqueID, msStrategyDisplayName, mnEntryType)
                  If aoMechOrders IsNot Nothing AndAlso aoMechOrders.Length > 0 Then
                    With aoMechOrders(0)
                      ' The first trade of a window, or any trade with AdjustPosition, is tied to
                      ' the current lIndex. Later re-activations without it stay tied to the first
                      ' trade's bar.
                      If moFulcrum.AdjustPosition Or lFulcrumCount = 0 Then
                        .nFulcrumRec = lIndex
                        lFulcrumStartRec = lIndex
                      Else
                        .nFulcrumRec = lFulcrumStartRec
                      End If

                      .nFulcrumEndRec = .nExitRec
                      .bMechanical = True

                      'PROCESS NEXT FULCRUM
                      'INCREMENT LOCAL VARIABLES
                      ReDim Preserve aoPlanOrders(0 To lNumNewSignals)
                      aoPlanOrders(lNumNewSignals) = aoMechOrders(0)
                      DetermineDirection(bLongExecutionAllowed, bShortExecutionAllowed, aoPlanOrders(lNumNewSignals))
                      lNumNewSignals += 1
                      lFulcrumCount += 1

                      'Get rid of the signal, if the order doesn't work
                      If .nExitRec = 0 Then
                        anNewVBAStopsCalculated(lJndex) = anNewVBAStopsCalculated(lJndex) And Not nFulcrumTradeDirection
                      End If

                      ' Both indices jump to the bar before the exit. With the increments that
                      ' follow, scanning resumes at the exit bar: an exit at 18 sets lJndex to 17,
                      ' and Next moves it to 18.
                      If .nExitRec > lIndex Then
                        lIndex = .nExitRec - 1
                      End If
                      If .nExitRec > lJndex Then
                        lJndex = .nExitRec - 1
                      End If
                      ' The window ends when the trade runs to the last tick or past the window's
                      ' end.
                      If .nExitRec = lNumVotedTicks - 1 OrElse .nExitRec > lNumFulcrums Then Exit For

                      ' A trade with a positive gross profit ends the window; only losing trades
                      ' are followed by re-activation.
                      If .fProfitPctGross > 0 Then
                        Exit For
                      End If

                      'stop once the reactivation count is used up
                      If moFulcrum.ReActivateCount < lFulcrumCount Then
                        Exit For
                      End If
                    End With
                  End If

                  ' RESET ARRAYS (ADD NEW ORDER STRATEGY OBJECT TO EACH ARRAY MEMBER) FOR UPCOMMING ENTRIES
                  'Get Stops - Fulcrum Trade Plan Exits, sets initial price movement beginning at current index
                  PrepareNextFulcrum(lIndex, lNumFulcrums, nFulcrumSig, lNumNewSignals, aoPlanOrders)
                  If moFulcrum.AdjustPosition Then
                    aoPlanOrders(lNumNewSignals).nFulcrumRec = lIndex + 1
                  Else
                    aoPlanOrders(lNumNewSignals).nFulcrumRec = lFulcrumStartRec
                  End If
                  DetermineDirection(bLongExecutionAllowed, bShortExecutionAllowed, aoPlanOrders(lNumNewSignals))
                  ' bSig is cleared so the levels are re-established, but the armed flags keep
                  ' their values. If either side was armed, bSig becomes true again on the next
                  ' bar.
                  bSig = False
                  lIndex += 1

                  'adjust the fulcrums to their new level
                  If moFulcrum.AdjustPosition AndAlso lIndex < lNumVotedTicks Then
                    If bLongFulcrum Then fFulcrumPriceLong = afFulcrumPriceLong(lIndex)
                    If bShortFulcrum Then fFulcrumPriceShort = afFulcrumPriceShort(lIndex)
                  End If
                End If
              End If
            Next
            ' Counts a pending placeholder, so it stays in the output rather than being
            ' overwritten by the next PrepareNextFulcrum.
            If aoPlanOrders.Length > lNumNewSignals Then lNumNewSignals += 1
            ' nNewOrderAction isn't reset per window, so it holds the last action computed in any
            ' window. When it is NoAction, lIndex becomes lNumFulcrums (lJndex exits the loop one
            ' past that), and the outer loop continues after the window.
            If nNewOrderAction = ZenveLor.IOrder.enuOrderAction.enuNoAction Then lIndex = lJndex - 1
          End If 'check if an order for this direction already exists
        End If
      Next

      ' Writes the output flags and the adjusted scores over the whole voted range.
      oSignals.SetVoteLineRange(oPeriod.Periodicity, oPeriod.Compression, 0, lNumVotedTicks, anNewVBAStopsCalculated, anNewScoreLong, anNewScoreShort)

      ' Now there is one entry per plan
      If aoPlanOrders Is Nothing Then Exit Sub
      ' Every order is passed, including placeholders that never became trades.
      oSignals.SetOrders(oPeriod.Periodicity, oPeriod.Compression, aoPlanOrders.Length, aoPlanOrders)

      ' Increments the tick count for this period after each completed analysis.
      oSignals.TickCount(oPeriod.Periodicity, oPeriod.Compression) = oSignals.TickCount(oPeriod.Periodicity, oPeriod.Compression) + 1
      modAppUtils.TraceTiming(startTicks, "Analyzing Fulcrums: ")
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' Plotting is delegated entirely to the trade-plan block with the same arguments.
  ''' </summary>
  Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As ZenveLor.INSSymbol, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oDisplaySettings As ZenveLor.INSDisplaySettings, ByRef tSettings As ZenveLor.TypeAnalyzeSettings)
    Dim sNativeStack As String = String.Empty
    Try
      moTradePlanBlock.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' The body is empty, so oStopInfo is left unchanged.
  ''' </summary>
  Public Overrides Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal oResult As ZenveLor.CVotingResultBase, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal oStopInfo As ZenveLor.CStopInfoBase)
    Dim sNativeStack As String = String.Empty
    Try
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

#End Region

#Region "Interactive Support"

  ''' <summary>
  ''' The body is empty; clicks on a track do nothing for this block.
  ''' </summary>
  Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal sName As String, ByVal nType As ZenveLor.enuTrackType)
    Dim sNativeStack As String = String.Empty
    Try
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' A left click without Shift opens the assistant dialog. A left click with Shift (nShift 1)
  ''' calls DoVoteProbe, whose body does nothing. Other combinations are ignored.
  ''' </summary>
  Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal oSymbol As ZenveLor.INSSymbol, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
    Dim sNativeStack As String = String.Empty
    Try
      If nButton = 1 And nShift = 0 Then
        DoAssistant(oDP, oResult)
      ElseIf nButton = 1 And nShift = 1 Then
        DoVoteProbe(oDP, oSignals, lRec)
      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

#End Region

#Region "Information"

  ''' <summary>
  ''' Returns False if any condition in any step of either plan uses a next-pivot-point stop;
  ''' otherwise True, including when no template is loaded. Analyze passes this value to ApplyPlan.
  ''' </summary>
  Public Overrides Function MechanicalExits() As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      'This method is also invoked when optimization is running.
      'A value of false is returned since Pivot Point exit is not supported by optimization.

      If moTemplate IsNot Nothing Then
        Dim oCondition As ZenveLor.ITradeCondition, oPlan As ZenveLor.ITradeStep

        For Each oPlan In moTemplate.LongPlan.Steps
          For Each oCondition In oPlan.Conditions
            If oCondition.Stop IsNot Nothing AndAlso TypeOf oCondition.Stop Is VTStops110.CStops_NextPivotPoint Then
              Return False
            End If
          Next
        Next

        For Each oPlan In moTemplate.ShortPlan.Steps
          For Each oCondition In oPlan.Conditions
            If oCondition.Stop IsNot Nothing AndAlso TypeOf oCondition.Stop Is VTStops110.CStops_NextPivotPoint Then
              Return False
            End If
          Next
        Next
      End If

      Return True
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

  ''' <summary>
  ''' Reports True when no re-activation is configured (ReActivateCount at or below zero), and False
  ''' when no fulcrum is loaded.
  ''' </summary>
  Public Overrides Function NoOptimization() As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      If moFulcrum Is Nothing Then Return False
      Return moFulcrum.ReActivateCount <= 0
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Function

#End Region

#Region "VBA Implementation"

  ''' <summary>
  ''' Returns the block's Name value as the script notification name.
  ''' </summary>
  Public Overrides ReadOnly Property VBAScriptNotifyName() As String
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return Me.Name
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Reports the enuHighest2 notification priority for this block.
  ''' </summary>
  Public Overrides ReadOnly Property VBAScriptNotifyPriority() As ZenveLor.enumNotifyPriority
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return ZenveLor.enumNotifyPriority.enuHighest2
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Only Boolean-function scripts matter here, which is the kind SaveScripts writes. Before
  ''' LoadSettings has set msStrategyPath the call does nothing.
  ''' </summary>
  Public Overrides Sub VBAScriptDeleted(ByVal nType As ZenveLor.enumVBAScriptType, ByVal sProgID As String)
    Dim sNativeStack As String = String.Empty
    Try
      If nType <> ZenveLor.enumVBAScriptType.enuBoolFunc Then Exit Sub
      If msStrategyPath Is Nothing Then Exit Sub

      moTradePlanMgr.UpdateSDKCollections()
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' A single Boolean-function entry in the change list is enough to refresh the manager's
  ''' collections and re-prepare the VBA stops of both plans.
  ''' </summary>
  Public Overrides Sub VBAScriptChanged(ByRef anType() As ZenveLor.enumVBAScriptType, ByRef asProgID() As String)
    Dim bModels As Boolean
    Dim sNativeStack As String = String.Empty
    Try
      Dim lIndex As Integer

      If msStrategyPath Is Nothing Then Exit Sub

      For lIndex = 0 To anType.Length - 1
        If CInt(anType.GetValue(lIndex)) = ZenveLor.enumVBAScriptType.enuBoolFunc Then
          bModels = True
          Exit For
        End If
      Next

      'THIS ONLY NEEDS TO GET PARAMETERS FROM BLOCKS
      If bModels Then
        moTradePlanMgr.UpdateSDKCollections()
        If moTemplate IsNot Nothing Then
          moTradePlanBlock.PrepareVBAStops(moTemplate.LongPlan)
          moTradePlanBlock.PrepareVBAStops(moTemplate.ShortPlan)
        End If
      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub


  ''' <summary>
  ''' The body is empty; nothing is done after all script-change events.
  ''' </summary>
  Public Overrides Sub VBAScriptChangedFinalCall()
    Dim sNativeStack As String = String.Empty
    Try
      'CALLED AFTER ALL SCRIPT CHANGED EVENTS ARE CALLED ON ALL BLOCKS
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' List and trade-plan compiles return early. Any other project re-prepares the VBA stops of both
  ''' plans when a template is loaded.
  ''' </summary>
  Public Overrides Sub DelegatesUpdated(ByVal nType As ZenveLor.enuVBACompileProject)
    Dim sNativeStack As String = String.Empty
    Try
      If nType = ZenveLor.enuVBACompileProject.enuCompileLists Then Exit Sub
      If nType = ZenveLor.enuVBACompileProject.enuCompileLists Then Exit Sub
      If nType = ZenveLor.enuVBACompileProject.enuCompileLists Then Exit Sub
      If nType = ZenveLor.enuVBACompileProject.enuCompileTradePlans Then Exit Sub

      If moTemplate IsNot Nothing Then
        moTradePlanBlock.PrepareVBAStops(moTemplate.LongPlan)
        moTradePlanBlock.PrepareVBAStops(moTemplate.ShortPlan)
      End If
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

#End Region

#End Region

#Region "Implementation"

#Region "Settings"

  ''' <summary>
  ''' Writes every fulcrum setting, both position strings, the entry type and the settings date.
  ''' SaveSettings, GetObjectData and EditSettingsEx's change check all rely on it, so a setting
  ''' left out here is neither saved nor seen as a change. moFulcrum must not be Nothing.
  ''' </summary>
  Friend Sub SaveINISettings(ByVal oIni As CIni)
    oIni.SaveData("Settings", "AccountName", moFulcrum.AccountName)
    oIni.SaveData("Settings", "InitialQuantity", moFulcrum.InitialQuantity)
    oIni.SaveData("Settings", "TradeCondition", CInt(moFulcrum.TradeCondition))
    oIni.SaveData("Settings", "TradePlan", moFulcrum.TradePlan)
    oIni.SaveData("Settings", "ArmedRule", CInt(moFulcrum.ArmedRule))
    oIni.SaveData("Settings", "TradeRule", CInt(moFulcrum.TradeRule))
    oIni.SaveData("Settings", "PeriodsActive", moFulcrum.PeriodsActive)
    oIni.SaveData("Settings", "AlwaysActive", moFulcrum.AlwaysActive)
    oIni.SaveData("Settings", "ReActivateCount", moFulcrum.ReActivateCount)
    oIni.SaveData("Settings", "AdjustPosition", moFulcrum.AdjustPosition)
    oIni.SaveData("Settings", "TradingCushionActive", moFulcrum.TradingCushionActive)
    oIni.SaveData("Settings", "TradingCushion", moFulcrum.TradingCushion)
    oIni.SaveData("Settings", "TradingCushionUnit", CInt(moFulcrum.TradingCushionUnit))
    oIni.SaveData("Settings", "FulcrumCushionActive", moFulcrum.FulcrumCushionActive)
    oIni.SaveData("Settings", "FulcrumCushion", moFulcrum.FulcrumCushion)
    oIni.SaveData("Settings", "FulcrumCushionUnit", CInt(moFulcrum.FulcrumCushionUnit))
    oIni.SaveData("Settings", "ATRPeriods", moFulcrum.ATRPeriods)
    oIni.SaveData("Settings", "ArmWithinZone", moFulcrum.ArmWithinZone)
    oIni.SaveData("Settings", "RespectDirection", moFulcrum.RespectSignalDirection)
    oIni.SaveData("Settings", "PositionLong", msPositionLong)
    oIni.SaveData("Settings", "PositionShort", msPositionShort)
    oIni.SaveData("TradePlanExecution", "EnterTrades", CInt(mnEntryType))
    oIni.SaveData("General", "SettingsDate", mdSettingsDate)
  End Sub

  ''' <summary>
  ''' Replaces moFulcrum with a fresh object, so no values from a previous load carry over. The keys
  ''' must match those in SaveINISettings; note the key "RespectDirection" for
  ''' RespectSignalDirection. Defaults include 5 active periods, 5 re-activations, a 0.75 fulcrum
  ''' cushion and 14 ATR periods.
  ''' </summary>
  Private Sub LoadFulcrumData(ByVal oIni As CIni)
    moFulcrum = moFulcrumMgr.InitializeFulcrum
    moFulcrum.AccountName = oIni.LoadData("Settings", "AccountName", "Default")
    moFulcrum.InitialQuantity = oIni.LoadData("Settings", "InitialQuantity", 100)
    moFulcrum.TradeCondition = oIni.LoadData("Settings", "TradeCondition", IFulcrum.enuFulcrumTradeCondition.enuBoth)
    moFulcrum.TradePlan = oIni.LoadData("Settings", "TradePlan", "Default")
    moFulcrum.ArmedRule = oIni.LoadData("Settings", "ArmedRule", 0)
    moFulcrum.TradeRule = oIni.LoadData("Settings", "TradeRule", 0)
    moFulcrum.PeriodsActive = oIni.LoadData("Settings", "PeriodsActive", 5)
    moFulcrum.AlwaysActive = oIni.LoadData("Settings", "AlwaysActive", False)
    moFulcrum.ReActivateCount = oIni.LoadData("Settings", "ReActivateCount", 5)
    moFulcrum.AdjustPosition = oIni.LoadData("Settings", "AdjustPosition", False)
    moFulcrum.TradingCushionActive = oIni.LoadData("Settings", "TradingCushionActive", True)
    moFulcrum.TradingCushion = oIni.LoadData("Settings", "TradingCushion", 1.0)
    moFulcrum.TradingCushionUnit = oIni.LoadData("Settings", "TradingCushionUnit", 1)
    moFulcrum.FulcrumCushionActive = oIni.LoadData("Settings", "FulcrumCushionActive", True)
    moFulcrum.FulcrumCushion = oIni.LoadData("Settings", "FulcrumCushion", 0.75)
    moFulcrum.FulcrumCushionUnit = oIni.LoadData("Settings", "FulcrumCushionUnit", 1)
    moFulcrum.ATRPeriods = oIni.LoadData("Settings", "ATRPeriods", 14)
    moFulcrum.ArmWithinZone = oIni.LoadData("Settings", "ArmWithinZone", True)
    moFulcrum.RespectSignalDirection = oIni.LoadData("Settings", "RespectDirection", False)
    msPositionLong = oIni.LoadData("Settings", "PositionLong", "C")
    msPositionShort = oIni.LoadData("Settings", "PositionShort", "C")
  End Sub
#End Region

#Region "Assistant Mechanics"
  ''' <summary>
  ''' Shows a modal assistant dialog titled with this block's unique ID, using the oscillator system
  ''' class.
  ''' </summary>
  Public Sub DoAssistant(ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase)
    Dim sNativeStack As String = String.Empty
    Try
      Dim oDlg As FrmSystemAssistant

      oDlg = New FrmSystemAssistant("Assistant for " & msUniqueID, Nothing, msUniqueID, "", "", "", "", False, enuSystemClass.enuSystemClassOscillator)
      oDlg.ShowDialog()
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

  ''' <summary>
  ''' The body is empty, so the Shift-click in ClickVote has no effect.
  ''' </summary>
  Public Sub DoVoteProbe(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal nRec As Integer)
    Dim sNativeStack As String = String.Empty
    Try
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
  End Sub

#End Region

#Region "Fulcrum Signal Construction"

  ''' <summary>
  ''' bLongOnly is always True, so the tests reduce to this: both sides allowed gives -8, long only
  ''' gives -1, short only gives -4. With neither side allowed, the order keeps its previous
  ''' direction value.
  ''' </summary>
  Private Sub DetermineDirection(ByVal bFulcrumLong As Boolean, ByVal bFulcrumShort As Boolean, ByRef oOrder As COrderStrategy)
    Dim bLongOnly As Boolean = True

    If bLongOnly = (bFulcrumLong And bFulcrumShort) Then
      oOrder.nFulcrumDirection = -8
    ElseIf bLongOnly = bFulcrumLong Then
      oOrder.nFulcrumDirection = -1
    ElseIf bLongOnly = bFulcrumShort Then
      oOrder.nFulcrumDirection = -4
    End If
  End Sub

  ''' <summary>
  ''' Grows aoOrders to nNumOrders + 1 elements, keeping earlier ones, and puts a new placeholder at
  ''' index nNumOrders. Called with 3, the array gets length 4 and index 3 is new. An element
  ''' already at that index is replaced. bLong comes from bit 1 of the signal.
  ''' </summary>
  Private Sub PrepareNextFulcrum(ByVal nRec As Integer, ByVal nFulcrumEndRec As Integer, ByVal nSig As Integer, ByVal nNumOrders As Integer, ByRef aoOrders() As ZenveLor.COrderStrategy)
    'START COUNTER WHEN NEW FULCRUM DETECTED

    ReDim Preserve aoOrders(0 To nNumOrders)
    aoOrders(nNumOrders) = New ZenveLor.COrderStrategy
    aoOrders(nNumOrders).nFulcrumRec = nRec
    aoOrders(nNumOrders).nFulcrumEndRec = nFulcrumEndRec
    aoOrders(nNumOrders).bMechanical = True
    aoOrders(nNumOrders).sSource = msUniqueID
    aoOrders(nNumOrders).bLong = (nSig And 1) <> 0
  End Sub

  ' Applies the trade plan and returns a number of orders in array
  Friend Function ApplyPlan(ByVal oDP As ZenveLor.CNSDPBase, ByVal oOTDP As ZenveLor.COTDPBase, ByVal anTBO() As Integer, ByVal afClose() As Single, ByVal nNumBarsPerYear As Integer, ByVal tCommissions As TypeTradeCommissions, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef anSig() As Integer, ByVal anExitSig() As Integer, ByVal nNumSig As Integer, ByRef aoOrders() As ZenveLor.COrderStrategy, ByVal nBeg As Integer, ByVal nEnd As Integer, ByVal bMechanicalExits As Boolean) As Integer
    ' Wrapper for other code in the assembly. It always passes True and the block's current
    ' template, ID, display name and entry type.
    Return moTradePlanBlock.ApplyPlan(oDP, oOTDP, anTBO, afClose, nNumBarsPerYear, tCommissions, anLongScore, anShortScore, anSig, anExitSig, nNumSig, aoOrders, nBeg, nEnd, bMechanicalExits, True, moTemplate, msUniqueID, msStrategyDisplayName, mnEntryType)
  End Function

#End Region

#Region "Calculate Trade Position"

  ''' <summary>
  ''' Marks the fulcrum as fired and analyzes each armed side, loading that side's price into Price1
  ''' and Price2. When both sides give a trade, the current bar decides: a close at or above the
  ''' open, such as 10.0 to 10.2, buys, and a lower close sells short. Otherwise a long buy wins,
  ''' and failing that the short result is returned, which is NoAction when the short side wasn't
  ''' armed.
  ''' </summary>
  Private Function DetermineOrderAction(ByVal bArmedLong As Boolean, ByVal bArmedShort As Boolean, ByVal nFulcrumRec As Integer, ByVal nCurrentRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal fLongPosition As Single, ByVal fShortPosition As Single) As ZenveLor.IOrder.enuOrderAction
    Dim fFulcrumExitPrice As Single
    Dim nStructureLong As ZenveLor.IOrder.enuOrderAction, nStructureShort As ZenveLor.IOrder.enuOrderAction

    nStructureLong = ZenveLor.IOrder.enuOrderAction.enuNoAction
    nStructureShort = ZenveLor.IOrder.enuOrderAction.enuNoAction

    ' setup the current state of the fulcrum as triggered
    moFulcrum.State = IFulcrum.enuFulcrumState.enuFired

    ' Runs before the short branch. When both sides are armed, moFulcrum is left holding the short
    ' side's condition and prices.
    If bArmedLong Then
      moFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.enuLong
      moFulcrum.TradeCondition = moFulcrum.ArmedCondition
      moFulcrum.Price1 = fLongPosition
      moFulcrum.Price2 = moFulcrum.Price1

      'Describes the desired order action - this should be strategy specific.
      nStructureLong = moFulcrumMgr.AnalyzeFulcrum(moFulcrum, oDP, nFulcrumRec, nCurrentRec, True, fFulcrumExitPrice)
    End If

    'This object setup for short signals
    If bArmedShort Then
      moFulcrum.ArmedCondition = IFulcrum.enuFulcrumTradeCondition.enuShort
      moFulcrum.TradeCondition = moFulcrum.ArmedCondition
      moFulcrum.Price1 = fShortPosition
      moFulcrum.Price2 = moFulcrum.Price1

      nStructureShort = moFulcrumMgr.AnalyzeFulcrum(moFulcrum, oDP, nFulcrumRec, nCurrentRec, True, fFulcrumExitPrice)
    End If

    'Assign the type of order to be created.
    If nStructureLong = ZenveLor.IOrder.enuOrderAction.enuBuy And nStructureShort = ZenveLor.IOrder.enuOrderAction.enuSellShort Then
      'LONG and SHORT for this index
      If oDP.Close(nCurrentRec) >= oDP.Open(nCurrentRec) Then
        Return ZenveLor.IOrder.enuOrderAction.enuBuy
      Else
        Return ZenveLor.IOrder.enuOrderAction.enuSellShort
      End If
    ElseIf nStructureLong = ZenveLor.IOrder.enuOrderAction.enuBuy Then
      'LONG only
      Return nStructureLong
    Else
      'SHORT only
      Return nStructureShort
    End If
  End Function

  ''' <summary>
  ''' Returns mbOneOrderOnly, which Analyze sets to True on every run.
  ''' </summary>
  Public Property OneOrderOnly() As Boolean
    Get
      Dim sNativeStack As String = String.Empty
      Try
        Return mbOneOrderOnly
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
      End Try
    End Get

    Set(ByVal value As Boolean)
      mbOneOrderOnly = value
    End Set
  End Property

#End Region

#Region "Save VBA"

  ''' <summary>
  ''' For each non-blank position string, writes a Boolean-function script named prefix +
  ''' "PositionLong" or "PositionShort" whose body is "Return " plus the string. The default "C"
  ''' gives "Return C". It then compiles the strategy's trade-plan project and returns True when the
  ''' compile error text is empty. Both position strings must be loaded, or Trim fails.
  ''' </summary>
  Private Function SaveScripts(ByVal sVBARootName As String) As Boolean
    Dim sError As String, sScriptPath As String
    Dim sVBAStrategyRoot As String, sName As String

    sVBAStrategyRoot = Path.GetFileNameWithoutExtension(msStrategyPath)

    'Create General Code VBA:  Code is static, no changes by user allowed
    If msPositionLong.Trim.Length > 0 Then
      sName = sVBARootName & "PositionLong"
      sScriptPath = CIDE.SaveScript(enumVBAScriptType.enuBoolFunc, sVBAStrategyRoot, sName, "Return " & msPositionLong, True)
    End If

    If msPositionShort.Trim.Length > 0 Then
      sName = sVBARootName & "PositionShort"
      sScriptPath = CIDE.SaveScript(enumVBAScriptType.enuBoolFunc, sVBAStrategyRoot, sName, "Return " & msPositionShort, True)
    End If

    'This compiles ALL VBA sections:  General Code, Custom Formulas and Trade Plan functions
    CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileTradePlans, sVBAStrategyRoot, False, False, False, False, Date.MinValue, sError)

    If sError Is Nothing OrElse sError.Length = 0 Then
      Return True
    End If

    Return False
  End Function
#End Region

#Region "CheckVersion"
  ''' <summary>
  ''' Runs UpdateVersion, then compares the stored version label with VERSION and stops if they
  ''' match. Otherwise the upgrade steps are tried in sequence, each saving sLabel after its call,
  ''' and each next step tests sLabel again. The chain therefore advances only as far as each call
  ''' changes sLabel. An unknown label matches no step and is left as it is.
  ''' </summary>
  Private Sub CheckVersion(ByVal oIni As CIni, ByVal oConn As CADOConnection)
    Dim sLabel As String

    UpdateVersion(oIni)

    sLabel = oIni.LoadData("General", "StrategyVersion", "")
    If StrComp(sLabel, VERSION, CompareMethod.Text) = 0 Then Exit Sub

    ' For the oldest label, a block with no "_Data" table gets no upgrade; it is stamped with
    ' VERSION directly and the rest of the chain is skipped.
    If StrComp(sLabel, "2005 R1", CompareMethod.Text) = 0 Then
      If oConn.TableExists(msUniqueID & "_Data") Then
        moTradePlanBlock.UpdateTo2010PR3G(oConn, msUniqueID, sLabel)
        oIni.SaveData("General", "StrategyVersion", sLabel)
      Else
        oIni.SaveData("General", "StrategyVersion", VERSION)
        Exit Sub
      End If
    End If

    If StrComp(sLabel, "2010 PR3G", CompareMethod.Text) = 0 Then
      moTradePlanBlock.UpdateTo2010PR3H(oConn, msUniqueID, sLabel)
      oIni.SaveData("General", "StrategyVersion", sLabel)
    End If

    If StrComp(sLabel, "2010 PR3H", CompareMethod.Text) = 0 Then
      moTradePlanBlock.UpdateTo2010PR3I(oConn, msUniqueID, sLabel)
      oIni.SaveData("General", "StrategyVersion", sLabel)
    End If

    If StrComp(sLabel, "2010 PR3I", CompareMethod.Text) = 0 Then
      moTradePlanBlock.UpdateTo2010PR3K(oConn, msUniqueID, sLabel)
      oIni.SaveData("General", "StrategyVersion", sLabel)
    End If

    If StrComp(sLabel, "2010 PR3K", CompareMethod.Text) = 0 Then
      moTradePlanBlock.UpdateTo2010PR3L(oConn, msUniqueID, sLabel)
      oIni.SaveData("General", "StrategyVersion", sLabel)
    End If

    If StrComp(sLabel, "2010 PR3L", CompareMethod.Text) = 0 Then
      moTradePlanBlock.UpdateTo2011PR3L(oConn, msUniqueID, sLabel)
      oIni.SaveData("General", "StrategyVersion", sLabel)
    End If

    If StrComp(sLabel, "2011 PR3L", CompareMethod.Text) = 0 Then
      moTradePlanBlock.UpdateTo2011PR3X(oConn, msUniqueID, sLabel)
      oIni.SaveData("General", "StrategyVersion", sLabel)
    End If

    If StrComp(sLabel, "2011 PR3X", CompareMethod.Text) = 0 Then
      moTradePlanBlock.UpdateTo2013PR2G(oConn, msUniqueID, sLabel)
      oIni.SaveData("General", "StrategyVersion", sLabel)
    End If
  End Sub

#End Region

#End Region

#Region "Private"

#Region "Private Constants"

  ''' <summary>
  ''' CheckVersion compares against this label, and SaveSettings writes it on a full save. A new
  ''' format needs a new step at the end of CheckVersion as well as a new label here.
  ''' </summary>
  Private Const VERSION As String = "2013 PR2G"

#End Region

#Region "Private Members"

  ''' <summary>
  ''' Nothing until LoadSettings sets it; the VBA script callbacks do nothing while it is Nothing.
  ''' </summary>
  Private msStrategyPath As String
  ''' <summary>
  ''' Strategy file name without extension, used for loading, compiling and messages.
  ''' </summary>
  Private msStrategyDisplayName As String

  'NON SERIALIZED MEMBERS
  Private moVote As CBlockVoting
  ''' <summary>
  ''' Handles template storage, conversion to bytes, compilation, plan application and plotting.
  ''' </summary>
  Private moTradePlanBlock As CBlockTradePlans
  ''' <summary>
  ''' Shared global managers taken in the constructor.
  ''' </summary>
  Private moFulcrumMgr As ZenveLor.IFulcrumManager
  Private moTradePlanMgr As ZenveLor.ITradePlanManager
  ''' <summary>
  ''' Nothing until loaded, in which case Analyze clears its vote and returns.
  ''' </summary>
  Private moTemplate As ITradePlanTemplate
  ''' <summary>
  ''' Replaced wholesale by LoadFulcrumData and by deserialization.
  ''' </summary>
  Private moFulcrum As ZenveLor.IFulcrum
  ''' <summary>
  ''' Expression text that SaveScripts turns into a "Return &lt;expression&gt;" Boolean script; it
  ''' defaults to "C".
  ''' </summary>
  Private msPositionLong As String
  Private msPositionShort As String
  ''' <summary>
  ''' Restricts Analyze to longs, shorts or both, and is stored under the EnterTrades key.
  ''' </summary>
  Private mnEntryType As ZenveLor.ITradePlan.enuEntryType
  Private mbOneOrderOnly As Boolean

#End Region

#End Region

End Class

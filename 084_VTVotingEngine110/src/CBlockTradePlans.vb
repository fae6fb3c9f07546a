' Holds one trade plan template for a strategy block in two forms: a saved base copy and a working
' clone made through the shared trade plan manager. LoadSettings, the serialization constructor
' and EditSettingsEx all set the base template first and then clone it into the working copy, so
' the two start out equal. SaveSettings and GetObjectData write only the base template, and
' SaveSettings re-clones the working copy afterwards. Entry type and settings date live in a CIni
' section beside the template table, and DeleteSettings drops the tables keyed by the block's
' unique ID. Most members log any exception that the native filter accepts, after which functions
' and properties return their type's default.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization
Imports VelnoMex
Imports ZenveLor
Imports System.IO
Imports System.Runtime.InteropServices
Imports VTReportingEngine110
<Serializable()> _
Partial Public Class CBlockTradePlans
    Inherits CStrategyBlockBase
    Implements ISerializable

    ''' <summary>
    ''' Name returns this fixed, untranslated string.
    ''' </summary>
    Private Const BLOCK_NAME As String = "TradePlans"

    Private Const INITIAL_TPORDER_SIZE As Integer = 10

    Private Const MIN_QUANTITY As Single = 0.000001!


    'Settings...
    Private msStrategyPath As String
    ''' <summary>
    ''' File name of msStrategyPath without its extension. It is used for progress text, for loading
    ''' and compiling the template, and for the editor caption.
    ''' </summary>
    Private msStrategyDisplayName As String

    '*************************************************************************************************
    'Member Variables (Local, not saved)...
    '*************************************************************************************************
    Private moVote As CBlockVoting
    ''' <summary>
    ''' Set once in New to the global manager. Every clone, edit and spread-plan call in this class
    ''' goes through it.
    ''' </summary>
    Private moTradePlanMgr As ITradePlanManager
    ''' <summary>
    ''' The persisted plan. It is what gets saved, serialized, compared during editing and
    ''' validated. The running code never uses it directly.
    ''' </summary>
    Private moBaseTemplate As ITradePlanTemplate
    ''' <summary>
    ''' Working clone of moBaseTemplate. It is compiled in EditSettingsEx and read by Stops and
    ''' TradePlanTemplate. It is rebuilt from the base after every load, edit and save, so changes
    ''' made to it are lost at those points.
    ''' </summary>
    Private moTemplate As ITradePlanTemplate
    ''' <summary>
    ''' Loaded from the INI key TradePlanExecution/EnterTrades, defaulting to enuBoth. It is handed
    ''' to the template editor.
    ''' </summary>
    Private mnEntryType As ITradePlan.enuEntryType
    Private mbOneOrderOnly As Boolean
    ''' <summary>
    ''' Only True when a base template exists and ValidateForStrategies accepts it. It is recomputed
    ''' whenever the base template is replaced.
    ''' </summary>
    Private mbTemplateValid As Boolean
    '*************************************************************************************************
    'Serialize Members...
    '*************************************************************************************************
    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
        moVote = New CBlockVoting
        ' Both constructors end up here, since the deserializing one chains to it with
        ' MyClass.New. The manager is therefore set before any template is rebuilt.
        moTradePlanMgr = goTradePlanManager
    End Sub

    ''' <summary>
    ''' Deserializing constructor. It reads the two keys written by GetObjectData, "manTradePlan"
    ''' and "oIni", which must stay in step with that method.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        MyClass.New()  'Default Initializer

        Dim abBytes() As Byte
        Dim oIni As CIni

        'TRADEPLAN...
        abBytes = CType(oData.GetValue("manTradePlan", GetType(Byte())), Byte())
        ' The bytes hold the base template only. The working copy on the next line is always a
        ' fresh clone of it.
        moBaseTemplate = TemplateFromBinary(msUniqueID, moTradePlanMgr, msStrategyDisplayName, abBytes)
        moTemplate = moTradePlanMgr.CloneTemplate(moBaseTemplate)
        ' Short-circuit AndAlso means a missing template just gives False instead of calling
        ' ValidateForStrategies on Nothing.
        Me.mbTemplateValid = Not Me.moBaseTemplate Is Nothing AndAlso moBaseTemplate.ValidateForStrategies(Nothing, Nothing)

        'SETTINGS...
        oIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)

        ' ApplySettings loads the settings date from the INI, but it is overwritten with Now two
        ' lines below.
        ApplySettings(oIni)

        ' A deserialized block counts as changed, so the next SaveSettings stamps a new date and
        ' persists it.
        Me.mbDirty = True
        Me.mdSettingsDate = Now()
    End Sub


    ''' <summary>
    ''' Serializes the base template as bytes plus the INI settings into a fresh CIni. The working
    ''' clone is not serialized; the constructor rebuilds it.
    ''' </summary>
    <Security.Permissions.SecurityPermissionAttribute(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
        Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

        Dim abBytes() As Byte
        Dim oIni As CIni
        oIni = New CIni

        'TRADEPLAN...
        TemplateToBinary(moBaseTemplate, abBytes)
        ' Key name must match the GetValue call in the deserializing constructor.
        oData.AddValue("manTradePlan", abBytes, GetType(Byte()))

        'SETTINGS...
        SaveINISettings(oIni)
        oData.AddValue("oIni", oIni, GetType(CIni))

    End Sub

    ' Returns a list of all stops in this blocks trade plan
    Friend ReadOnly Property Stops() As List(Of CStopBase)
        Get
            ' Collects stops from the working template, not the base. With no template the list
            ' comes back empty.
            Dim colStops As New List(Of CStopBase)
            If Not moTemplate Is Nothing Then
                ' The long plan is walked first, then the short plan, so long-side stops precede
                ' short-side ones in the result.
                For Each oStep As ITradeStep In moTemplate.LongPlan.Steps
                    For Each oCond As ITradeCondition In oStep.Conditions
                        ' Only virtual and order conditions carry stops considered here; every
                        ' other condition type is skipped.
                        If oCond.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or _
                            oCond.ConditionType = ITradeCondition.enuConditionType.enuOrder Then

                            ' Uncompiled stops are left out, so the list only has entries after
                            ' the working template has been compiled.
                            If Not oCond.Stop Is Nothing AndAlso oCond.Stop.Compiled Then
                                colStops.Add(oCond.Stop)
                            End If
                        End If
                    Next
                Next

                ' Same filter as the long-plan loop above, applied to the short plan's steps.
                For Each oStep As ITradeStep In moTemplate.ShortPlan.Steps
                    For Each oCond As ITradeCondition In oStep.Conditions
                        If oCond.ConditionType = ITradeCondition.enuConditionType.enuVirtual Or _
                            oCond.ConditionType = ITradeCondition.enuConditionType.enuOrder Then

                            If Not oCond.Stop Is Nothing AndAlso oCond.Stop.Compiled Then
                                colStops.Add(oCond.Stop)
                            End If
                        End If
                    Next
                Next
            End If

            Return colStops
        End Get
    End Property

    Public Overrides Function Name() As String
        Dim sProcName As String = "Name"
        Dim sTrace As String = String.Empty

        Try

            Return BLOCK_NAME

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' The result falls back to the "No Trade Plan" text when there is no base template or it has
    ''' no name. Otherwise BASED_ON and the template name are passed to TL.
    ''' </summary>
    Public Overrides Function Description() As String
        Dim sProcName As String = "Description"
        Dim sTrace As String = String.Empty
        Dim sName As String
        Const BASED_ON As String = "Based on: %1"
        Try
            sName = TL("No Trade Plan")
            Dim sDesc As String = ""

            If moBaseTemplate Is Nothing Then
                Return sName
            End If
            If moBaseTemplate.TemplateName Is Nothing Then
                Return sName
            Else
                sDesc = TL(BASED_ON, moBaseTemplate.TemplateName)
            End If

            Return sDesc

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        End Try

    End Function

    Public Overrides Function LongDescription() As String
        Dim sProcName As String = "LongDescription"
        Dim sTrace As String = String.Empty

        Try

            Return "Evaluates signals and executes trade plans."

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        End Try

    End Function

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sProcName As String = "Symbol property"
            Dim sTrace As String = String.Empty

            Try

                Return ""

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sProcName As String = "Timeframe property"
            Dim sTrace As String = String.Empty

            Try


                Return 0

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sProcName As String = "AcceptsMultipleConnections property"
            Dim sTrace As String = String.Empty

            Try

                Return True

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sProcName As String = "HasTracks property"
            Dim sTrace As String = String.Empty

            Try

                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sProcName As String = "HasVote property"
            Dim sTrace As String = String.Empty

            Try

                Return True

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sProcName As String = "HasFilters property"
            Dim sTrace As String = String.Empty

            Try

                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            Dim sProcName As String = "AllowedAsLastBlock property"
            Dim sTrace As String = String.Empty

            Try

                Return True

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Exposes the working clone, not the saved base. Changes made through it are discarded the
    ''' next time LoadSettings, EditSettingsEx or SaveSettings re-clones from the base.
    ''' </summary>
    Public ReadOnly Property TradePlanTemplate() As ITradePlanTemplate
        Get
            Dim sProcName As String = "Backing property"
            Dim sTrace As String = String.Empty

            Try

                Return moTemplate

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
            End Try

        End Get
    End Property

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sProcName As String = "LoadSettings"
        Dim sTrace As String = String.Empty

        Try

            ' Passing Nothing for both database objects makes the full overload use sStrategyPath
            ' and open its own connection.
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Loading order matters: connection, then version check, then the base template, then its
    ''' clone, then validation, then INI values. Each step relies on the one before it.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDb.OleDbConnection)
        Dim sProcName As String = "LoadSettings"
        Dim sTrace As String = String.Empty
        Dim oIni As CIni = Nothing
        Dim oConn As CADOConnection = Nothing
        Dim nError As ITradePlan.enuValidationError
        Dim sError As String

        Try
            ' Both oDB and oADOConn must be supplied for the database name to be used; if either
            ' is Nothing the given path wins.
            If oDB Is Nothing Or oADOConn Is Nothing Then
                'Just use the path...
                Me.msStrategyPath = sStrategyPath
            Else
                'Use the DB object...
                Me.msStrategyPath = oDB.Name
            End If

            ' For example, a strategy file Trend.mdb gives the display name Trend.
            Me.msStrategyDisplayName = Path.GetFileNameWithoutExtension(msStrategyPath)

            ZenveLor.modMain.goProcess.ProcessMajor = TL("Loading: %1: %2", Me.msStrategyDisplayName, msUniqueID)

            ' The INI wrapper reads this block's section, keyed by msUniqueID, from the same
            ' strategy store, with the password and optional DAO database.
            oIni = New CIni(msStrategyPath, msUniqueID, sStrategyPassWord, oDB)

            ' Without a caller connection, a new OLE DB connection string is built on
            ' msStrategyPath with the strategy password. Otherwise the caller's connection is
            ' wrapped.
            If oADOConn Is Nothing Then
                oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & Me.msStrategyPath, sStrategyPassWord)
            Else
                oConn = New CADOConnection(oADOConn)
            End If

            ' A wrapped caller connection may already be open, so Open is only called when it is
            ' closed.
            If oConn.State = ConnectionState.Closed Then oConn.Open()

            ' Runs before the template is read, so the stored data is checked against what
            ' LoadTemplateData expects.
            CheckVersion(oIni, oConn)

            Me.moBaseTemplate = LoadTemplateData(moTradePlanMgr, msStrategyDisplayName, msUniqueID, oConn)
            ' The working copy must be cloned after the base is loaded. Cloning first would leave
            ' moTemplate out of step with the stored plan.
            moTemplate = moTradePlanMgr.CloneTemplate(moBaseTemplate)

            ' nError and sError receive the validation details here, but only the Boolean outcome
            ' is kept.
            Me.mbTemplateValid = Not moBaseTemplate Is Nothing AndAlso moBaseTemplate.ValidateForStrategies(nError, sError)

            ApplySettings(oIni)

            ' 1/1/1970 is the default ApplySettings uses when no date is stored. A block with no
            ' saved date gets the current time written back at once, so later loads find a real
            ' date.
            If mdSettingsDate = #1/1/1970# Then
                mdSettingsDate = Now()
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            moTradePlanMgr.UpdateSDKCollections()

            ' Just loaded from storage, so nothing is pending to save.
            Me.mbDirty = False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        Finally
            ' Both the INI wrapper and connection wrapper are disposed on every path, including
            ' after a logged exception.
            If Not oIni Is Nothing Then oIni.Dispose()
            If Not oConn Is Nothing Then oConn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Reads only the entry type and settings date. Callers that need a fresh date must set it
    ''' after this call.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni)
        mnEntryType = CType(oIni.LoadData("TradePlanExecution", "EnterTrades", CInt(ITradePlan.enuEntryType.enuBoth)), ITradePlan.enuEntryType)
        Me.mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
    End Sub

    ''' <summary>
    ''' bReSave creates the trade plan table before writing, for a store that lacks it. Otherwise
    ''' the template is written into the existing table and the INI values are read back.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sProcName As String = "SaveSettings"
        Dim sTrace As String = String.Empty
        Dim oConn As CADOConnection = Nothing
        Dim oIni As CIni = Nothing

        Try
            ' The connection string is built on sPath with no password argument, unlike the one in
            ' LoadSettings.
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oIni = New CIni(sPath, Me.msUniqueID)

            ZenveLor.modMain.goProcess.ProcessMajor = TL("Saving: %1: %2", Path.GetFileNameWithoutExtension(sPath), msUniqueID)

            'Update date now...
            If Me.mbDirty Then mdSettingsDate = Now()

            If bReSave Then

                oConn.Open()

                ' Must run before SaveTemplateData, which writes into the table this creates.
                CreateTradePlanTable(Me.msUniqueID, oConn)
                SaveTemplateData(oConn, moBaseTemplate, msUniqueID)

                oConn.Close()

                SaveINISettings(oIni)

            Else
                oConn.Open()
                SaveTemplateData(oConn, moBaseTemplate, msUniqueID)
                oConn.Close()
                SaveINISettings(oIni)

                ' Reloads the entry type and date from what was just written, keeping the fields
                ' equal to the stored values.
                ApplySettings(oIni)
            End If

            ' Re-clones the working template from the saved base. Any state held only in the old
            ' working copy is dropped.
            moTemplate = moTradePlanMgr.CloneTemplate(moBaseTemplate)

            ' Only reached when every step above succeeded. After a logged exception the dirty
            ' flag keeps its previous value.
            mbDirty = False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        Finally
            If Not oIni Is Nothing Then oIni.Dispose()
            If Not oConn Is Nothing Then oConn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' The block delegate is not passed on. Nothing is passed for both delegates, so the editor
    ''' runs without the optimizer-parameter callback.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sProcName As String = "EditSettings"
        Dim sTrace As String = String.Empty

        Try


            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Edits a clone and commits it only when the editor returns True and something actually
    ''' changed. Cancelling leaves the base, the working copy and the dirty flag as they were.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Const TRADEPLAN_NOT_COMPILED As String = "A compiler error was encountered with your VBA Script: '%1'"
        Dim sProcName As String = "EditSettingsEx"
        Dim sTrace As String = String.Empty
        Dim bRetval As Boolean
        Dim bNewSettings As Boolean
        Dim nOldEntry As ITradePlan.enuEntryType
        Dim nError As ITradePlan.enuValidationError
        Dim oMyIni As CIni
        Dim oOldBase As ITradePlanTemplate

        Dim oNewMyIni As CIni
        Dim oNewBaseTemplate As ITradePlanTemplate
        Dim sError As String
        Dim sMsg As String
        Try

            ' oNewMyIni receives the settings as they stand before editing; oMyIni receives them
            ' after. The names are reversed from their roles.
            oNewMyIni = New CIni
            oMyIni = New CIni

            'Assign a delegate of the method to mdelAddStrategyAskOptimizeParam,
            mdelAddParam = delAddParam

            'get previous settings
            SaveINISettings(oNewMyIni)
            If Not Me.moBaseTemplate Is Nothing Then
                ' For spread templates, both sub plans are registered with the manager before
                ' cloning, so the editor can find them.
                If moBaseTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuSpreads Then
                    'Safety feature: If we have a spread plan (evil), then ensure that we have copies of our spread sub plans in the trade plan manager.
                    moTradePlanMgr.CreateSpreadPlan(moBaseTemplate.LongPlan, True)
                    moTradePlanMgr.CreateSpreadPlan(moBaseTemplate.ShortPlan, True)
                End If

                ' Two separate clones: oOldBase stays untouched for the later comparison, while
                ' oNewBaseTemplate is the one handed to the editor.
                oOldBase = moTradePlanMgr.CloneTemplate(Me.moBaseTemplate)

                oNewBaseTemplate = moTradePlanMgr.CloneTemplate(Me.moBaseTemplate)
            Else
                oOldBase = Nothing
                ' With no base yet, the editor starts from the manager's default template.
                ' oOldBase stays Nothing, and the comparison below treats any result as new.
                oNewBaseTemplate = moTradePlanMgr.TradePlanTemplate(moTradePlanMgr.DefaultTemplate)
            End If
            ' Saved so a change to mnEntryType made during EditTemplate can be detected below.
            nOldEntry = Me.mnEntryType

            ' The optimizer callback is only wired up when the caller supplied a parameter
            ' delegate.
            If delAddParam Is Nothing Then
                bRetval = moTradePlanMgr.EditTemplate(oNewBaseTemplate, Me.mnEntryType, Me.msStrategyDisplayName, False, Nothing, Me.BlockReadOnly)
            Else
                bRetval = moTradePlanMgr.EditTemplate(oNewBaseTemplate, Me.mnEntryType, Me.msStrategyDisplayName, False, AddressOf Me.AddStrategyFinderParameters, Me.BlockReadOnly)
            End If

            If bRetval Then
                SaveINISettings(oMyIni)

                ' Changes are checked in a fixed order: INI values, then templates, then entry
                ' type. The first difference found settles bNewSettings, and the later checks are
                ' skipped.
                bNewSettings = Not oNewMyIni.CompareTo(oMyIni) = 0

                'Compare the two base plans (non-compiled objects)...
                If Not bNewSettings Then
                    If Not oOldBase Is Nothing Then
                        ' CompareTo on the two uncompiled clones returns 0 when they match.
                        bNewSettings = (Not oOldBase.CompareTo(oNewBaseTemplate) = 0)
                    Else
                        ' Having no previous plan and now having one counts as a change.
                        bNewSettings = (Not oNewBaseTemplate Is Nothing)
                    End If
                End If

                If Not bNewSettings Then
                    bNewSettings = (Not mnEntryType.CompareTo(nOldEntry) = 0)
                End If

                If bNewSettings Then

                    ' The edited plan is cloned again rather than stored directly, so the base
                    ' holds no reference to the object the editor worked on.
                    Me.moBaseTemplate = moTradePlanMgr.CloneTemplate(oNewBaseTemplate)

                    'Update runninging object as well as clean base plan...

                    Me.moTemplate = moTradePlanMgr.CloneTemplate(moBaseTemplate)

                    ' A compile failure only shows a message; the new settings stay in place and
                    ' the block stays dirty.
                    If Not CompileTemplate(Me.msStrategyDisplayName, Me.msUniqueID, Me.moTemplate, sError) Then
                        MsgBox(TL(TRADEPLAN_NOT_COMPILED, sError), MsgBoxStyle.Information, TL("VBA Compiler Error"))
                    End If
                End If


            End If


            ' OR keeps an earlier unsaved change dirty even when this edit changed nothing.
            Me.mbDirty = bNewSettings Or Me.mbDirty

            If Me.mbDirty Then
                ' Validity is only recomputed when something is unsaved. A cancelled edit on a
                ' clean block keeps the previous flag.
                Me.mbTemplateValid = Not Me.moBaseTemplate Is Nothing AndAlso moBaseTemplate.ValidateForStrategies(nError, sError)
            End If
            ' Reports the editor's answer, which can be True even when no setting differed.
            Return bRetval


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Removes every table this block may own. For a unique ID B7 these are [B7], [B7_TradePlans]
    ''' and [B7_Data].
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sProcName As String = "DeleteSettings"
        Dim sTrace As String = String.Empty
        Dim oConn As CADOConnection = Nothing

        Try
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)

            oConn.Open()

            ' Each DROP is guarded by an existence check, so a store missing some or all of the
            ' tables is handled without error.
            If oConn.TableExists(Me.msUniqueID) Then
                oConn.ExecuteNonQuery("DROP TABLE [" & Me.msUniqueID & "]")
            End If

            If oConn.TableExists(Me.msUniqueID & "_TradePlans") Then
                oConn.ExecuteNonQuery("DROP TABLE [" & Me.msUniqueID & "_TradePlans]")
            End If

            If oConn.TableExists(Me.msUniqueID & "_Data") Then
                oConn.ExecuteNonQuery("DROP TABLE [" & Me.msUniqueID & "_Data]")
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        Finally
            If Not oConn Is Nothing Then oConn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the timeframe list entirely. With nNumPCs of 0, the list is left empty.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Dim sProcName As String = "SetTimeFrames"
        Dim sTrace As String = String.Empty
        Dim oVal As CPeriod
        Dim lIndex As Integer

        Try
            ' CPeriod is used as the comparer, so keys are ordered by CPeriod's comparison, and
            ' the capacity is preset to the count.
            mcolTimeframes = New SortedList(New CPeriod, CInt(nNumPCs))
            ' Both arrays must hold at least nNumPCs entries, or GetValue throws for the missing
            ' index.
            For lIndex = 0 To nNumPCs - 1

                oVal = New CPeriod(CType(anPeriodicity.GetValue(lIndex), enuPeriodicity), CShort(anCompression.GetValue(lIndex)))
                ' Key and value are the same CPeriod. A repeated periodicity and compression pair
                ' makes SortedList.Add throw, leaving the entries added so far in place.
                mcolTimeframes.Add(oVal, oVal)
            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, False)
        End Try

    End Sub

End Class

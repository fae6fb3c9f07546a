' Runs a configurable list of trading systems as one strategy block. Each system produces its own
' signal track, and the block can optimize the systems' numeric parameters per period. The list
' lives in two tables in the strategy database, named from msUniqueID with "_Systems" and
' "_Parameters" suffixes, plus INI-style settings read through CIni. LoadSettings creates,
' validates and reconciles those tables with the installed systems, then loads them and calls
' ApplySettings, which rebuilds mcolSystems. Analyze hands each period to RunSystems, which picks
' stored, freshly optimized or default parameters for every enabled, authorized system, generates
' signals, applies stops and records track statistics. Analysis, plotting and click handling read
' mcolSystems rather than the tables, so InitSystems must run again whenever mdtSystems or
' mdtParameters change.
Imports System
Imports Microsoft.VisualBasic
Imports OleDb
Imports System.Math
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System.Drawing
Imports System.Windows.Forms

Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modXMLUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.modNumericsUtils
Imports VelnoMex.modSubclass
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modAppUtils
Imports VTDataStoreAPI110.modDataStoreAPIUtils
Imports VTVBA110.modVBAScriptUtils
Imports ZenveLor.OTCommonTypes
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports ZenveLor.modSecurity
Imports ZenveLor.modMain

<Serializable()> Partial Public Class CBlockSystemTesting
    Inherits CStrategyBlockBase
    Implements ISerializable

    'FIELDS
    Private mcolSystems As Collection
    ''' <summary>
    ''' Indicator library created by the parameterless constructor. It is passed to each system's
    ''' CreateSignals during analysis and optimization, while Plot uses the global goIndiLib
    ''' instead.
    ''' </summary>
    Private moIndicators As VTIndi110.CIndicatorLib
#If TARGET <> "SFX" Then
    ''' <summary>
    ''' Stop set applied by RunSystems to every non-empty signal array and handed to the optimizer
    ''' by OptimizeSystem. ApplySettings loads it through ctlOptimizationMetrics together with the
    ''' two stops declared below.
    ''' </summary>
    Private moStops As CBlockStops
#End If
    ''' <summary>
    ''' Symbol filter. An empty string means any symbol; otherwise Plot skips data of other symbols,
    ''' and Description shows the symbol on its second line.
    ''' </summary>
    Private msSymbol As String
    ''' <summary>
    ''' Signed timeframe offset, shown by Description as "+n" or "-n". NoOptimization asks for
    ''' optimization when it is above zero and the higher-timeframe method is enuUseCurrentBar.
    ''' </summary>
    Private mnTimeframe As Integer
    ''' <summary>
    ''' Loaded from the INI key HigherTimeframesMethod, which defaults to 1 when missing, and
    ''' exposed through the HigherTimeframesMethod property.
    ''' </summary>
    Private mnHigherTimeframesMethod As enuHigherTimeframesMethod
    ''' <summary>
    ''' One row per configured system: Name (the key), System id, Description and the Enabled,
    ''' Optimize and Force flags. Row order drives GetParameterList, SetParameters and InitSystems.
    ''' </summary>
    Private mdtSystems As DataTable
    ''' <summary>
    ''' One row per system parameter, keyed by Name and Parameter index. LoadSystemsData reads it in
    ''' Parameter order so that each system's child rows line up with its parameter indexes.
    ''' </summary>
    Private mdtParameters As DataTable
    ''' <summary>
    ''' DataSet linking the two tables on Name under the relation named "Systems", which every
    ''' GetChildRows("Systems") call depends on. It has to be rebuilt whenever either table object
    ''' is replaced.
    ''' </summary>
    Private mdsData As DataSet
#If TARGET <> "SFX" Then
    ''' <summary>
    ''' Stops edited in the dialog and persisted through ctlOptimizationMetrics. NoOptimization
    ''' checks whether the NPP stop is enabled.
    ''' </summary>
    Private moStopNBar As CStopBase
    Private moStopNPP As CStopBase
#End If
    ''' <summary>
    ''' When False and the NPP stop is enabled, NoOptimization reports that optimization is needed.
    ''' </summary>
    Private mbReversingSignals As Boolean
    ''' <summary>
    ''' Calculation type the optimizer uses to rank parameter sets. It defaults to net profit when
    ''' no setting is stored.
    ''' </summary>
    Private mnOptimizeBy As enuCalculationType
    ''' <summary>
    ''' Restored by the serialization constructor and passed to the editor control. When True,
    ''' systems added by UpdateSystems are forced and not optimized, and a brand-new block starts
    ''' with them disabled.
    ''' </summary>
    Private mbUsedForConfirmation As Boolean
    ''' <summary>
    ''' Database path remembered by LoadSettings: the caller's path, or the DAO database's name when
    ''' a session is reused. VBAScript notifications reload from it, and it is Nothing until the
    ''' first load.
    ''' </summary>
    Private msStrategyPath As String
    ''' <summary>
    ''' File name without extension, used in the loading and optimization progress messages.
    ''' </summary>
    Private msStrategyDisplayName As String
    ''' <summary>
    ''' Password kept from the last LoadSettings so VBAScript notifications can reopen the database.
    ''' </summary>
    Private msStrategyPassWord As String
    ''' <summary>
    ''' Which signal directions the systems may emit. It is copied into every signals object before
    ''' CreateSignals and can be overridden through the optimizer parameter SignalDirection.
    ''' </summary>
    Private mnAcceptableSignals As CSignalsBase.enumAcceptableSignals
    ''' <summary>
    ''' True when at least one entry of mcolSystems is enabled. Each InitSystems recomputes it.
    ''' </summary>
    Private mbHasSystemsEnabled As Boolean

    'CONSTRUCTION
    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
        ' The serialization constructor chains here, so the indicator library also exists for
        ' deserialized blocks.
        moIndicators = New VTIndi110.CIndicatorLib
    End Sub

    ''' <summary>
    ''' Deserialization constructor. It reads back exactly the keys GetObjectData writes, so names
    ''' and types must stay in step with that method.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        Me.New()

        'Load fields
        mdtSystems = CType(oData.GetValue("mdtSystems", GetType(DataTable)), DataTable)
        mdtParameters = CType(oData.GetValue("mdtParameters", GetType(DataTable)), DataTable)
        ' The restored tables must be re-linked before ApplySettings, because InitSystems, which
        ' ApplySettings calls, reads parameter rows through the "Systems" relation.
        mdsData = CADOConnection.ConnectTables("Systems", mdtSystems, "Name", mdtParameters, "Name")

        mbUsedForConfirmation = oData.GetBoolean("mbUsedForConfirmation")

        'Get ini data
        Dim oIni As CIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)

        'Load lists and member variables
        ApplySettings(oIni)

        'If we have loaded the block then we need to mark as dirty 
        'so that we re-save the block settings when we save the profile.
        mbDirty = True
        ' RunSystems passes mdSettingsDate to NeedToOptimize, so a fresh date here changes what
        ' that check sees after deserialization.
        mdSettingsDate = Now

    End Sub
    ''' <summary>
    ''' Writes the two tables, the confirmation flag and a CIni holding all INI-style settings. The
    ''' security demand limits callers to those permitted to use serialization formatters.
    ''' </summary>
    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Overloads Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

        ' A new CIni filled by SaveINISettings and serialized whole, so the keys ApplySettings
        ' reads travel inside the serialized data.
        Dim oIni As New CIni()

        'Serialize reference-type fields
        oData.AddValue("mdtSystems", mdtSystems, GetType(DataTable))
        oData.AddValue("mdtParameters", mdtParameters, GetType(DataTable))

        'Serialize value-type fields
        oData.AddValue("mbUsedForConfirmation", mbUsedForConfirmation)

        'Save settings & serialize
        Call SaveINISettings(oIni)
        oData.AddValue("oIni", oIni, GetType(CIni))

    End Sub
    ''' <summary>
    ''' Runtime state of one configured system, built by InitSystems from a Systems row and its
    ''' child parameter rows. The six arrays are parallel, indexed by parameter number and sized to
    ''' NumParameters. Entries for string or timeframe parameters stay zero, as do all entries of a
    ''' system that is not compiled. Because this is a structure holding array references, every
    ''' copy taken from mcolSystems shares the same arrays, so writes into afOptParam through any
    ''' copy are seen by all.
    ''' </summary>
    Private Structure TypeSystemInfo
        ''' <summary>
        ''' System object taken from gcolAllSystemObjects. Being ReadOnly, it can only be set
        ''' through the constructor below.
        ''' </summary>
        Public ReadOnly oSystem As CSystemBase
        Public sName As String
        Public bEnabled As Boolean
        Public bAuthorized As Boolean
        Public bForce As Boolean
        Public bOptimize As Boolean
        ''' <summary>
        ''' abOptimize marks which parameters the optimizer may vary; min, max and increment bound
        ''' its search grid.
        ''' </summary>
        Public abOptimize() As Boolean
        Public afMinParam() As Single
        Public afMaxParam() As Single
        Public afIncParam() As Single
        ''' <summary>
        ''' afOptParam receives the optimizer's output, starting from a copy of afDefParam.
        ''' afDefParam holds the stored default values used when nothing optimized applies.
        ''' </summary>
        Public afOptParam() As Single
        Public afDefParam() As Single
        Public Sub New(ByVal oSystem As CSystemBase)
            Me.oSystem = oSystem
        End Sub
    End Structure

    ''' <summary>
    ''' Enabled systems whose object is set, in mcolSystems order. Authorization is not part of this
    ''' test, unlike the check RunSystems makes.
    ''' </summary>
    Friend ReadOnly Property Systems() As List(Of CSystemBase)
        Get
            With Me
                Dim oSysInfo As New TypeSystemInfo
                Dim oSystems As New List(Of CSystemBase)
                For Each oSysInfo In .mcolSystems
                    If oSysInfo.bEnabled AndAlso oSysInfo.oSystem IsNot Nothing Then
                        oSystems.Add(oSysInfo.oSystem)
                    End If
                Next
                Return oSystems
            End With
        End Get
    End Property
    ''' <summary>
    ''' Gives callers the stop list that moStops exposes.
    ''' </summary>
    Friend ReadOnly Property Stops() As List(Of CStopBase)
        Get
            With Me
                Return .moStops.Stops
            End With
        End Get
    End Property

    'PROPERTIES
    Public Overrides Function Name() As String
        ' Every overridable member wraps its body in the same Try. The exception filter fills
        ' sPrivateBag with native details before the handler logs them, and a function that ends
        ' in the handler returns its type's default value. The block's fixed name is also used as
        ' the VBAScript notify name.
        Dim sPrivateBag As String = String.Empty

        Try
            Return "Systems"

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Function
    ''' <summary>
    ''' Builds the two-line block caption. The first line is the count of enabled systems, or the
    ''' name of the only enabled one. The second line is the symbol and timeframe offset. Deleted
    ''' rows are skipped because their current values cannot be read.
    ''' </summary>
    Public Overrides Function Description() As String
        Dim sPrivateBag As String = String.Empty

        Try

            Dim lTot As Integer = 0
            Dim oRow As DataRow
            ' Caption used when the table is missing and when no system is enabled.
            Dim sTot1 As String = TL("%1 Systems", "0")
            Dim sTot2 As String = ""
            Dim sTimeframe As String = ""

            If (mdtSystems Is Nothing) Then
                Return sTot1
            End If

            For Each oRow In mdtSystems.Rows
                If Not oRow.RowState = DataRowState.Deleted Then
                    If CBool(oRow("Enabled")) Then lTot = lTot + 1
                End If
            Next oRow

            If (lTot > 1) Then
                sTot2 = TL("%1 Systems", lTot.ToString)
            ElseIf (lTot = 1) Then
                ' With exactly one enabled system, its Name replaces the count; the first enabled
                ' non-deleted row is used.
                For Each oRow In mdtSystems.Rows
                    If Not oRow.RowState = DataRowState.Deleted Then
                        If CBool(oRow("Enabled")) Then
                            sTot2 = CStr(oRow("Name"))
                            Exit For
                        End If
                    End If
                Next oRow
            Else
                sTot2 = sTot1
            End If

            ' Example: with no symbol and mnTimeframe = -2, TL receives " -2" and no leading comma
            ' is added. With a symbol set, ", " separates the symbol from the timeframe text.
            If (mnTimeframe <> 0) Then

                If Len(msSymbol) > 0 Then
                    sTimeframe = ", "
                End If

                sTimeframe = sTimeframe & TL("Current %1", CStr(IIf(mnTimeframe > 0, " +", " -")) & Abs(mnTimeframe).ToString)
            End If

            ' The second line is empty when there is no symbol and the offset is zero.
            sTot2 = sTot2 & vbNewLine & msSymbol & sTimeframe

            Return sTot2

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Function
    Public Overrides Function LongDescription() As String
        Dim sPrivateBag As String = String.Empty

        Try
            Return ("Performs System Testing generating signals for each individual system.")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Function
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sPrivateBag As String = String.Empty
            Try
                With Me
                    Return .msSymbol
                End With

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sPrivateBag As String = String.Empty
            Try
                With Me
                    Return .mnTimeframe
                End With

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Fixed capabilities: a single input connection, tracks produced, and no vote or filter
    ''' output.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sPrivateBag As String = String.Empty
            Try
                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sPrivateBag As String = String.Empty
            Try
                Return True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sPrivateBag As String = String.Empty
            Try
                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sPrivateBag As String = String.Empty
            Try
                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Reflects the mcolSystems built by the last InitSystems call.
    ''' </summary>
    Friend ReadOnly Property HasSystemsEnabled() As Boolean
        Get
            Return mbHasSystemsEnabled
        End Get
    End Property

    'METHODS
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, _
                                      ByVal sStrategyPassWord As String)
        ' Convenience overload. With no DAO database or connection, the full overload opens its
        ' own connection on sStrategyPath.
        Dim sPrivateBag As String = String.Empty
        Try

            Call LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub
    ''' <summary>
    ''' Loads the block in a fixed order: create missing tables, validate their schema, reconcile
    ''' them with the installed systems, read them into mdtSystems and mdtParameters, then apply the
    ''' INI settings. ApplySettings rebuilds mcolSystems from the tables, so the tables must be
    ''' loaded first. A schema mismatch raised by ValidateTables ends the load in the outer handler;
    ''' by then only the path, password and display name have changed.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, _
                                      ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDbConnection)
        Dim sPrivateBag As String = String.Empty
        Try
            Dim oIni As CIni
            Dim bNewlyCreated As Boolean
            Dim oConn As CADOConnection

            ' A session is reused only when both the DAO database and the OLE DB connection are
            ' given, and then the path comes from the DAO database name. Otherwise the caller's
            ' path is used.
            If oDB Is Nothing Or oADOConn Is Nothing Then
                msStrategyPath = sStrategyPath
            Else
                msStrategyPath = oDB.Name
            End If
            msStrategyPassWord = sStrategyPassWord
            msStrategyDisplayName = System.IO.Path.GetFileNameWithoutExtension(msStrategyPath)

            With goProcess
                .ProcessMajor = TL("Loading: %1: %2", msStrategyDisplayName, msUniqueID)
            End With

            'useful object to read ini file
            oIni = New CIni(msStrategyPath, msUniqueID, sStrategyPassWord, oDB)

            'We pass either nothing (create new connection) or pass database (old dataengine)
            If oDB Is Nothing Or oADOConn Is Nothing Then
                ' Jet OLE DB provider opened in shared mode, so other connections to the same file
                ' may stay open. The strategy password is passed separately.
                oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                           "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                           "Jet OLEDB:Create System Database=False;" & _
                                           "Jet OLEDB:Database Locking Mode=1;" & _
                                           "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                           "Jet OLEDB:Encrypt Database=False;" & _
                                           "Jet OLEDB:Global Bulk Transactions=1;" & _
                                           "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                           "Jet OLEDB:Registry Path=;" & _
                                           "Jet OLEDB:SFP=False;" & _
                                           "Jet OLEDB:System database=;" & _
                                           "Extended Properties=;" & _
                                           "Mode=Share Deny None;" & _
                                           "Persist Security Info=False;" & _
                                           "Data Source=" & msStrategyPath, _
                                           sStrategyPassWord)
            Else
                ' Wraps the caller's connection. Below, the wrapper is closed and disposed the
                ' same way as a newly created one.
                oConn = New CADOConnection(oADOConn)
            End If


            Try
            'open connection if closed
            If (oConn.State = ConnectionState.Closed) Then
                oConn.Open()
            End If

            'create tables if necessary
            bNewlyCreated = CreateAllTables(oConn)

            'check that tables are valid
            ValidateTables(oConn)
            ' UpdateSystems returns True when it removed an enabled system, deleted orphaned
            ' parameters or re-added parameter rows. The INI then records a new settings date.
            If (UpdateSystems(oConn, bNewlyCreated)) Then
                oIni.SaveData("General", "SettingsDate", Now)
            End If

            'refresh the data variables
            Call LoadSystemsData(oConn)

            ' Clearing oConn keeps the Finally block from closing it a second time on the normal
            ' path.
            oConn.Close()
            oConn.Dispose()
            oConn = Nothing

            'Load ini data
            ApplySettings(oIni)

            'Initialize the settings date if it's empty
            If (mdSettingsDate = #1/1/1970#) Then
                ' #1/1/1970# is the default ApplySettings uses when the INI has no SettingsDate. A
                ' block loaded for the first time therefore gets the current time, which is also
                ' written back.
                mdSettingsDate = Now
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            ' Memory now matches what is stored, so the block starts clean.
            mbDirty = False
            Finally
                ' If an error occurs before the normal close, the connection and the CIni are
                ' still released here.
                If oConn IsNot Nothing Then
                    oConn.Close()
                    oConn.Dispose()
                End If
                If oIni IsNot Nothing Then oIni.Dispose()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub
    ''' <summary>
    ''' Writes both tables and the INI settings to the database at sPath, then clears mbDirty.
    ''' bReSave=True is for a block new to that file: missing tables are created and
    ''' CADOConnection.CopyAdd copies of the tables are written. Otherwise the live tables are
    ''' written, and ApplySettings then reloads from the INI just saved, rebuilding mcolSystems.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sPrivateBag As String = String.Empty
        Try
            Dim oConn As CADOConnection
            Dim oIni As CIni = New CIni(sPath, msUniqueID)
            Dim sFilter As String

            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                        "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                        "Jet OLEDB:Create System Database=False;" & _
                                        "Jet OLEDB:Database Locking Mode=1;" & _
                                        "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                        "Jet OLEDB:Encrypt Database=False;" & _
                                        "Jet OLEDB:Global Bulk Transactions=1;" & _
                                        "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                        "Jet OLEDB:Registry Path=;" & _
                                        "Jet OLEDB:SFP=False;" & _
                                        "Jet OLEDB:System database=;" & _
                                        "Extended Properties=;" & _
                                        "Mode=Share Deny None;" & _
                                        "Persist Security Info=False;" & _
                                        "Data Source=" & sPath)

            With goProcess
                .ProcessMajor = TL("Saving: %1: %2", System.IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)
            End With

            'Set the settings date if necessary
            If (mbDirty) Then
                ' Only a changed block gets a new settings date; an unchanged block keeps its old
                ' date through the save.
                mdSettingsDate = Now
            End If

            'save INI settings
            If (bReSave) Then       'The block has either been created w/in this Strategy Maker (copied, moved, created, etc.)
                '                    or being copied to a new name
                oConn.Open()
                ' The connection is opened just for CreateAllTables and closed again before the
                ' Update calls.
                CreateAllTables(oConn)
                oConn.Close()
                sFilter = "SELECT * FROM [" & msUniqueID & "_Systems] ORDER BY Name ASC"
                oConn.Update(CADOConnection.CopyAdd(mdtSystems), sFilter)
                sFilter = "SELECT * FROM [" & msUniqueID & "_Parameters] ORDER BY Name ASC"
                oConn.Update(CADOConnection.CopyAdd(mdtParameters), sFilter)
                Call SaveINISettings(oIni)
            Else                    'The block has been edited, but not renamed, copied, moved, etc.
                sFilter = "SELECT * FROM [" & msUniqueID & "_Systems] ORDER BY Name ASC"
                oConn.Update(mdtSystems, sFilter)
                sFilter = "SELECT * FROM [" & msUniqueID & "_Parameters] ORDER BY Name ASC"
                oConn.Update(mdtParameters, sFilter)
                Call SaveINISettings(oIni)
                ' Re-applying rebuilds mcolSystems from the tables just written, so later runs use
                ' the edited systems and parameters.
                Call ApplySettings(oIni)
            End If
            mbDirty = False

            oIni.Dispose()
            oConn.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub
    ''' <summary>
    ''' Strategy Maker entry point. It delegates to EditSettingsEx with no finder-parameter
    ''' delegate, so delFinderParam stays Nothing there.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sPrivateBag As String = String.Empty
        Try

            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Function
    ''' <summary>
    ''' Shows the settings dialog on copies of the tables and settings made by InitUI. Only an OK
    ''' result copies the edits back through GetValuesFromUI, so Cancel leaves the block's fields
    ''' unchanged. Returns whether OK was pressed.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, _
                                             ByVal delAddParam As DelegateAddStrategyFinderParameter, _
                                             ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sPrivateBag As String = String.Empty
        Try
            Dim bOK As Boolean
            Dim delFinderParam As DelegateAddStrategyFinderParameter = Nothing
            Dim oDS As DataSet
            Dim dtSysCopy As DataTable, dtParamCopy As DataTable
            Dim oIniBefore As CIni
            Dim oFrmBlockSystemTesting As New frmBlockSystemTesting()

            mdelAddParam = delAddParam
            oFrmBlockSystemTesting.BlockReadOnly = BlockReadOnly
            If mdelAddParam IsNot Nothing Then
                'Define wrapper to Finder delegate because the type signature doesn't match
                delFinderParam = AddressOf AddStrategyFinderParameters
            End If

            ' The two False arguments are bEnableAlignTimeframes and bHigherTimeframesPresent.
            ' InitUI returns the copies and the INI snapshot through the ByRef arguments.
            Call InitUI(oFrmBlockSystemTesting.ctlBlockSystemTesting1, sPath, False, False, delFinderParam, dtSysCopy, dtParamCopy, oDS, oIniBefore)

            bOK = (oFrmBlockSystemTesting.ShowDialog() = DialogResult.OK)

            If (bOK) Then
                Call GetValuesFromUI(oFrmBlockSystemTesting.ctlBlockSystemTesting1, dtSysCopy, dtParamCopy, oDS, oIniBefore)
            End If

            oFrmBlockSystemTesting.Dispose()

            Return bOK

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Function
    ''' <summary>
    ''' Drops the block's tables from the database at sPath. Each table is tested for existence
    ''' first, so a partly saved block can still be removed, and the Finally block closes the
    ''' connection even if a DROP fails.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sPrivateBag As String = String.Empty
        Try

            Dim oConnection As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                           "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                           "Jet OLEDB:Create System Database=False;" & _
                                           "Jet OLEDB:Database Locking Mode=1;" & _
                                           "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                           "Jet OLEDB:Encrypt Database=False;" & _
                                           "Jet OLEDB:Global Bulk Transactions=1;" & _
                                           "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                           "Jet OLEDB:Registry Path=;" & _
                                           "Jet OLEDB:SFP=False;" & _
                                           "Jet OLEDB:System database=;" & _
                                           "Extended Properties=;" & _
                                           "Mode=Share Deny None;" & _
                                           "Persist Security Info=False;" & _
                                           "Data Source=" & sPath)

            oConnection.Open()
            Try
                If (oConnection.TableExists(msUniqueID & "_Systems")) Then
                    oConnection.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Systems]")
                End If
                If (oConnection.TableExists(msUniqueID & "_Parameters")) Then
                    oConnection.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Parameters]")
                End If
                'Remove the table whose name matches the UniqueID because Magnify v1.out would check this table...not sure there was a time
                'when the name matched the application version (i.e., branch), but just in case, drop this table too
                If (oConnection.TableExists(msUniqueID)) Then
                    oConnection.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "]")
                End If
            Finally
                oConnection.Close()
                oConnection.Dispose()
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds mcolTimeframes from the first nNumPCs entries of the two parallel arrays, with each
    ''' CPeriod as both key and value, ordered by the CPeriod comparer. Plot walks this list to
    ''' match track names, so it has to be filled before plotting. A period the comparer finds equal
    ''' to one already added makes SortedList.Add throw.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Dim sPrivateBag As String = String.Empty
        Try
            Dim oPeriod As CPeriod
            Dim nEnabledTimeframeIdx As Integer

            Me.mcolTimeframes = New SortedList(New CPeriod(), nNumPCs)

            For nEnabledTimeframeIdx = 0 To nNumPCs - 1
                ' GetValue reads the arrays as Object, hence the explicit conversions.
                oPeriod = New CPeriod(CType(CInt(anPeriodicity.GetValue(nEnabledTimeframeIdx)), enuPeriodicity), CShort(anCompression.GetValue(nEnabledTimeframeIdx)))
                mcolTimeframes.Add(oPeriod, oPeriod)
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub

    ''' <summary>
    ''' Describes every tunable setting as nested SortedLists for an outside optimizer. The top
    ''' level holds SignalDirection and one entry per system row whose System id is installed. Each
    ''' system entry holds the Enabled, Force and Optimize flags plus one sub-list per parameter
    ''' name with its five fields. SetParameters reads the same shape back, so both must change
    ''' together.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)

        Dim sPrivateBag As String = String.Empty

        Try
            Dim lRow As Integer, lParam As Integer
            Dim oSystemRows() As DataRow
            Dim colParamList As SortedList
            Dim colSystemList As SortedList
            Dim sName As String, sSystem As String

            colList.Add("SignalDirection", enuFieldType.enuFieldTypeLong)

            'Add all param
            For lRow = 0 To mdtSystems.Rows.Count - 1
                ' Rows whose System id is no longer installed are left out here and in
                ' SetParameters alike.
                sSystem = CStr(mdtSystems.Rows(lRow).Item("System"))
                sName = CStr(mdtSystems.Rows(lRow).Item("Name"))

                If gcolAllSystems.Contains(sSystem) Then

                    colSystemList = New SortedList
                    colSystemList.Add("Enabled", enuFieldType.enuFieldTypeBoolean)
                    colSystemList.Add("Force", enuFieldType.enuFieldTypeBoolean)
                    colSystemList.Add("Optimize", enuFieldType.enuFieldTypeBoolean)
                    oSystemRows = mdtSystems.Rows(lRow).GetChildRows("Systems")
                    For lParam = 0 To oSystemRows.Length - 1

                        colParamList = New SortedList
                        colParamList.Add("DefaultValue", enuFieldType.enuFieldTypeSingle)
                        colParamList.Add("MinValue", enuFieldType.enuFieldTypeSingle)
                        colParamList.Add("MaxValue", enuFieldType.enuFieldTypeSingle)
                        colParamList.Add("Increment", enuFieldType.enuFieldTypeSingle)
                        colParamList.Add("Optimize", enuFieldType.enuFieldTypeBoolean)

                        ' Example: a row named Abc with parameters P1 and P2 yields colList("Abc")
                        ' = {Enabled, Force, Optimize, P1: {...}, P2: {...}}, keyed by the
                        ' ParameterName column.
                        colSystemList.Add(CStr(oSystemRows(lParam).Item("ParameterName")), colParamList)

                    Next lParam

                    colList.Add(sName, colSystemList)

                End If
            Next lRow

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub
    ''' <summary>
    ''' Writes values back from the nested lists GetParameterList describes. Only keys that are
    ''' present are applied, so a partial list changes only what it names. InitSystems then rebuilds
    ''' mcolSystems so the next analysis uses the new values.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim sPrivateBag As String = String.Empty
        Try
            Dim lRow As Integer, lParam As Integer
            Dim oSystemRows() As DataRow
            Dim colParamList As SortedList
            Dim colSystemList As SortedList
            Dim sName As String, sSystem As String

            If colList.Contains("SignalDirection") Then
                ' Goes straight into mnAcceptableSignals, which RunSystems, SystemOptimizator and
                ' Plot copy into every signals object.
                mnAcceptableSignals = CType(colList.Item("SignalDirection"), CSignalsBase.enumAcceptableSignals)
            End If

            'write the parameters into the systems array
            For lRow = 0 To mdtSystems.Rows.Count - 1
                sSystem = CStr(mdtSystems.Rows(lRow).Item("System"))
                sName = CStr(mdtSystems.Rows(lRow).Item("Name"))

                ' A system is updated only when it is installed and named in the list.
                If gcolAllSystems.Contains(sSystem) And colList.Contains(sName) Then
                    colSystemList = CType(colList.Item(sName), SortedList)

                    If colSystemList.Contains("Enabled") Then mdtSystems.Rows(lRow).Item("Enabled") = CBool(colSystemList.Item("Enabled"))
                    If colSystemList.Contains("Force") Then mdtSystems.Rows(lRow).Item("Force") = CBool(colSystemList.Item("Force"))
                    If colSystemList.Contains("Optimize") Then mdtSystems.Rows(lRow).Item("Optimize") = CBool(colSystemList.Item("Optimize"))
                    oSystemRows = mdtSystems.Rows(lRow).GetChildRows("Systems")
                    For lParam = 0 To oSystemRows.Length - 1
                        If colSystemList.Contains(CStr(oSystemRows(lParam).Item("ParameterName"))) Then
                            colParamList = CType(colSystemList.Item(CStr(oSystemRows(lParam).Item("ParameterName"))), SortedList)
                            If colParamList.Contains("DefaultValue") Then oSystemRows(lParam).Item("DefaultValue") = CSng(colParamList.Item("DefaultValue"))
                            If colParamList.Contains("MinValue") Then oSystemRows(lParam).Item("MinValue") = CSng(colParamList.Item("MinValue"))
                            If colParamList.Contains("MaxValue") Then oSystemRows(lParam).Item("MaxValue") = CSng(colParamList.Item("MaxValue"))
                            If colParamList.Contains("Increment") Then oSystemRows(lParam).Item("Increment") = CSng(colParamList.Item("Increment"))
                            If colParamList.Contains("Optimize") Then oSystemRows(lParam).Item("Optimize") = CBool(colParamList.Item("Optimize"))
                        End If
                    Next lParam

                End If
            Next lRow

            ' Without this rebuild, mcolSystems would keep the previous flags and parameter
            ' arrays.
            Call InitSystems()

            'Because these are set within the system testing block setup they need to be marked as dirty so that
            'the setttings will be updated.
            mdSettingsDate = Now

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub
    ''' <summary>
    ''' Loads this block's tables and INI settings from a stored strategy profile under another
    ''' block id. It can then rewrite them into the base strategy under this block's own id. When
    ''' asStrategy is Nothing, the source is the base strategy itself, with the id taken from
    ''' asBaseUniqueID. Profiles live under AppPath()\Strategies with the .ots extension.
    ''' </summary>
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, _
                                   ByVal asStrategy() As String, ByVal asUniqueID() As String, _
                                   ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        Dim sPrivateBag As String = String.Empty
        Try
            Dim oConn As CADOConnection
            Dim oIni As CIni
            Dim sStrategy As String, sProfile As String, sUniqueID As String

            If asStrategy Is Nothing Then
                sStrategy = sBaseStrategy
                sUniqueID = asBaseUniqueID(nIndex)
            Else
                sStrategy = asStrategy(nIndex)
                sUniqueID = asUniqueID(nIndex)
            End If
            sProfile = AppPath() & "\Strategies\" & sStrategy & ".ots"

            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                        "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                        "Jet OLEDB:Create System Database=False;" & _
                                        "Jet OLEDB:Database Locking Mode=1;" & _
                                        "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                        "Jet OLEDB:Encrypt Database=False;" & _
                                        "Jet OLEDB:Global Bulk Transactions=1;" & _
                                        "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                        "Jet OLEDB:Registry Path=;" & _
                                        "Jet OLEDB:SFP=False;" & _
                                        "Jet OLEDB:System database=;" & _
                                        "Extended Properties=;" & _
                                        "Mode=Share Deny None;" & _
                                        "Persist Security Info=False;" & _
                                        "Data Source=" & sProfile, _
                                        "")
            ' msUniqueID names both the tables and the INI section. It is switched to the source
            ' id for loading and restored in Finally, even if loading fails.
            Dim sSaveUniqueID As String = msUniqueID

            msUniqueID = sUniqueID
            Try
            'refresh the data variables
            LoadSystemsData(oConn)

            oConn.Close()
            oConn.Dispose()

            oIni = New CIni(sProfile, msUniqueID, "", Nothing) 'populate the settings
            ' ApplySettings also rebuilds mcolSystems from the tables just loaded.
            ApplySettings(oIni)
            oIni.Dispose()

            Finally
            'Used below to save the settings to the profile
            msUniqueID = sSaveUniqueID
            End Try

            ' DeleteSettings followed by SaveSettings with bReSave=True replaces any old tables
            ' for this id with new ones holding the loaded rows.
            If (bSaveSettings) Then
                sProfile = AppPath() & "\Strategies\" & sBaseStrategy & ".ots"
                DeleteSettings(sProfile)
                SaveSettings(sProfile, True)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub

    ''' <summary>
    ''' Draws one system's signals on a chart. It returns early for non-system plots, for data of
    ''' another symbol when msSymbol is set, for a name matching no configured system, and for a
    ''' system whose library is not authorized. A plottable instance is created from the ProgID in
    ''' gcolAllSystems and given either the stored optimized parameters or the defaults. It is then
    ''' either plotted on the chart's own period or run on the requested period's data and re-added
    ''' as price-zone signals.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, _
                              ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, _
                              ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, _
                              ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        Dim sPrivateBag As String = String.Empty
        Try
            Dim nParam As Integer, oSystem As CSystemBase, sPeriod As String
            Dim oPeriod As CPeriod, sTotalName As String, sSystemName As String
            Dim oSignals2 As CSignalsExBase, oSignals3 As CSignalsExBase, tSysInfo As TypeSystemInfo
            Dim anParam() As Single
            Dim oSysInfo As TypeSystemInfo

            tSysInfo = Nothing

            If oPlot.PlotType <> enuPlotType.enuPlotTypeSystem Then Exit Sub

            If (msSymbol.Length > 0 And oDP.Symbol <> msSymbol) Then Exit Sub

            sPeriod = CProfile.GetPeriod(nPeriodicity, nCompression).XShortDescription
            For Each oPeriod In mcolTimeframes.Values
                sPeriod = oPeriod.XShortDescription
                ' A name matches as "system-period" for any timeframe in mcolTimeframes, or as the
                ' bare system name. Example: a system Abc with periods P1 and P2 matches "Abc-P1",
                ' "Abc-P2" or "Abc". Exit For leaves only the inner loop, so later periods are
                ' still scanned.
                For Each oSysInfo In mcolSystems
                    sTotalName = oSysInfo.sName & "-" & sPeriod
                    If sTotalName = sName Then
                        tSysInfo = oSysInfo
                        Exit For
                    Else
                        sSystemName = sName & "-" & sPeriod
                        If sTotalName = sSystemName Then
                            tSysInfo = oSysInfo
                        End If
                    End If
                Next oSysInfo

            Next oPeriod

            ' A default structure has oSystem Nothing, which means no match was found.
            If tSysInfo.oSystem Is Nothing Then Exit Sub

            'Normally, load ProgID from the INI file set by the SDK
            oPlot.ProgID = CStr(gcolAllSystems.Item(tSysInfo.oSystem.ShortName))
            ' The plotted object comes from the ProgID, not from mcolSystems, and its LibraryID is
            ' checked against goSecurity before it is used.
            oSystem = CType(CVotingEngineLib.CreatePlottableObject(oPlot.ProgID), CSystemBase)

            If (oSystem.LibraryID <> 0) Then
                If (Not goSecurity.AuthorizedSystem(oSystem.LibraryID)) Then
                    Exit Sub
                End If
            End If

            oPlot.Name = oSystem.ShortNameParam
            oPlot.SetChild(oSystem)

            oSystem.RightClickGraph = True
            ' Stored results are looked up only for an optimizable system with parameters, as in
            ' ClickTrack and GetParametersOfRightClickedItem. tSettings is refreshed by
            ' GetAnalyzeSettings before LoadResult reads it, and the defaults apply when no result
            ' is found.
            If tSysInfo.oSystem.NumParameters > 0 And tSysInfo.bOptimize Then

                'load the parameters -> automatically write these parameters into the system that we're calling
                Call goProfile.GetAnalyzeSettings(Nothing, enuPeriodicity.enuPeriodInvalid, 0, tSettings)

                If Not CStrategyBlockUtils.LoadResult(oResult, nPeriodicity, nCompression, tSettings.dBTEndDate, "Systems", tSysInfo.sName, tSettings, anParam) Then
                    anParam = tSysInfo.afDefParam
                End If
            Else
                anParam = tSysInfo.afDefParam
            End If

            ' String parameters keep the system's own values; all others take anParam by index, so
            ' anParam needs NumParameters entries.
            For nParam = 0 To oSystem.NumParameters - 1
                If oSystem.ParameterType(nParam) <> enuParamType.enuParamTypeString Then
                    oSystem.ParameterValue(nParam) = anParam(nParam)
                End If
            Next nParam

            'Create the signal object
            oSignals2 = New CSignals

            'Set allowable signals
            oSignals2.AcceptableSignals = mnAcceptableSignals

            ' On the chart's own period the system plots directly. On any other period, signals
            ' are computed on a confirmation data set for that period, and each one is re-added to
            ' the price plot zone at its record number.
            If nPeriodicity = oDP.Periodicity And nCompression = oDP.Compression Then
                oSystem.CreatePlot(oDP, oSignals2, goIndiLib, oPlot)
                oPlot.PlotPriceSignals(oSignals2)
            Else
                oDP = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, nPeriodicity, nCompression)

                ' No data for that period means there is nothing to draw.
                If oDP Is Nothing Then Exit Sub

                oSystem.CreateSignals(0, oDP.NumRec - 1, oDP, oSignals2, goIndiLib)

                If oSignals2.NumberOfSignals > 0 Then
                    oSignals3 = New CSignals
                    For nParam = 0 To oSignals2.NumberOfSignals - 1
                        oSignals3.AddSignalToPlot(CType(oSignals2.ArrSignals.GetValue(nParam), enuSignals), _
                                                  CInt(oSignals2.ArrRecordNumbers.GetValue(nParam)), _
                                                  0, enuPCDChartZone.enuChartZonePricePlot)
                    Next nParam
                    oPlot.PlotPriceSignals(oSignals3)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub

    ''' <summary>
    ''' Shift plus left click opens the vote probe at record lRec; button combinations other than a
    ''' plain left click or shift plus left click are ignored.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, _
                                   ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, _
                                   ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, _
                                   ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, _
                                   ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim sPrivateBag As String = String.Empty
        Try

            If nButton = 1 And nShift = 0 Then '"left button, no shift"
                Call DoAssistant()
            ElseIf nButton = 1 And nShift = 1 Then 'left button, shift
                Call DoVoteProbe(oSignals, tSettings.dBTEndDate, oDP, lRec)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the parameter values a right-clicked track ran with: the stored optimization result
    ''' for an optimizable system with parameters, otherwise its defaults. bValidParams is True only
    ''' when a system matched and an array came back.
    ''' </summary>
    Public Overrides Function GetParametersOfRightClickedItem(ByVal sUniqueId As String, ByVal sName As String, _
                                                              ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                                              ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, _
                                                              ByVal bSystem As Boolean, ByRef tSettings As TypeAnalyzeSettings, _
                                                              ByRef bValidParams As Boolean) As Single()
        Dim sPrivateBag As String = String.Empty
        Try
            Dim anParam() As Single = Nothing
            Dim oSysInfo As TypeSystemInfo
            ' Track names have the form "system-period", so the text before the last hyphen is the
            ' system's ShortName. Example: in "Abc-P1" the last hyphen is at index 3, and
            ' Mid(sName, 1, 3) gives "Abc".
            Dim sSysName As String = Mid(sName, 1, sName.LastIndexOf("-"))

            For Each oSysInfo In mcolSystems
                ' Matching uses ShortName rather than the row Name, and the first match wins.
                If oSysInfo.oSystem.ShortName = sSysName Then
                    If oSysInfo.oSystem.NumParameters > 0 And oSysInfo.bOptimize Then 'it is optimizable
                        If Not CStrategyBlockUtils.LoadResult(oResult, nPeriodicity, nCompression, tSettings.dBTEndDate, "Systems", oSysInfo.sName, tSettings, anParam) Then
                            anParam = oSysInfo.afDefParam
                        End If
                    Else 'it's not optimized
                        anParam = oSysInfo.afDefParam
                    End If
                    bValidParams = True
                    Exit For
                End If
            Next oSysInfo

            If anParam Is Nothing Then bValidParams = False

            Return anParam

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Function

    ''' <summary>
    ''' Opens the system assistant for a clicked track. It shows the system's description, the
    ''' parameter values used (stored optimized or default) in aligned columns, and the track's
    ''' backtest statistics. If no system matches, the dialog still opens, without the parameter and
    ''' statistics sections.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, _
                                    ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, _
                                    ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, _
                                    ByVal sName As String, ByVal nType As enuTrackType)
        Dim sPrivateBag As String = String.Empty
        Try
            Dim oAssistant As FrmSystemAssistant
            Dim nPrint As Integer, sName2 As String, sPrintDescription As String
            Dim sTitle As String, sSystemName As String, sPeriodDescription As String
            Dim nMaxParamLen As Integer, sPrintParams As String
            Dim oSystemClass As enuSystemClass
            Dim anParam() As Single, oSysInfo As TypeSystemInfo
            Dim oSysStats As TypeSysStats
            Dim sTrackName As String, sPrintStats As String

            sPrintDescription = Nothing
            sPrintParams = Nothing
            sPrintStats = Nothing
            sSystemName = ""
            sName2 = Mid(sName, 1, sName.LastIndexOf("-"))
            sTitle = "Assistant for " & sName
            sPeriodDescription = sName2 & " " & CProfile.GetPeriodDescription(nPeriodicity, nCompression)

            For Each oSysInfo In mcolSystems
                If oSysInfo.oSystem.ShortName = sName2 Then
                    sPrintDescription = (oSysInfo.oSystem.Description)
                    sSystemName = oSysInfo.oSystem.Name
                    oSystemClass = oSysInfo.oSystem.Class

                    ' Tracks for the period are scanned by name to find the index TrackStatistics
                    ' needs.
                    For nPrint = 0 To oSignals.NumTracks(nPeriodicity, nCompression) - 1
                        oSignals.TrackSignals(nPeriodicity, nCompression, CShort(nPrint), sTrackName, Nothing, _
                                              Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        If sName = sTrackName Then
                            oSignals.TrackStatistics(nPeriodicity, nCompression, CShort(nPrint), tSettings.dBTEndDate, oSysStats)

                            ' Each value is padded with spaces to a 7-character column so it lines
                            ' up under the header built below. For example, "12" gets 5 spaces.
                            sPrintStats = CStr(oSysStats.nl) & New String(" "c, 7 - Len(CStr(oSysStats.nl))) & _
                                          CStr(oSysStats.pl) & New String(" "c, 7 - Len(CStr(oSysStats.pl))) & _
                                          CStr(oSysStats.ns) & New String(" "c, 7 - Len(CStr(oSysStats.ns))) & _
                                          CStr(oSysStats.ps) & New String(" "c, 7 - Len(CStr(oSysStats.ps))) & _
                                          CStr(oSysStats.nHitRate) & New String(" "c, 7 - Len(CStr(oSysStats.nHitRate))) & _
                                          CStr(Round(oSysStats.fNet, 2)) & New String(" "c, 7 - Len(CStr(Round(oSysStats.fNet, 2)))) & _
                                          CStr(oSysStats.nDaysInMarket) & New String(" "c, 7 - Len(CStr(oSysStats.nDaysInMarket))) & _
                                          CStr(oSysStats.fAPR)
                            Exit For
                        End If
                    Next nPrint

                    ' First pass finds the longest parameter name so every value sits 10 spaces
                    ' past it. Example: with names of lengths 3 and 7, the shorter is padded by 14
                    ' spaces and the longer by 10.
                    For nPrint = 0 To oSysInfo.oSystem.NumParameters - 1
                        If Len(oSysInfo.oSystem.ParameterName(nPrint)) > nMaxParamLen Then nMaxParamLen = Len(oSysInfo.oSystem.ParameterName(nPrint))
                    Next nPrint

                    If oSysInfo.oSystem.NumParameters > 0 And oSysInfo.bOptimize Then
                        If Not CStrategyBlockUtils.LoadResult(oResult, nPeriodicity, nCompression, tSettings.dBTEndDate, "Systems", oSysInfo.sName, tSettings, anParam) Then
                            anParam = oSysInfo.afDefParam
                        End If
                    Else
                        anParam = oSysInfo.afDefParam
                    End If

                    For nPrint = 0 To oSysInfo.oSystem.NumParameters - 1
                        sPrintParams = sPrintParams & oSysInfo.oSystem.ParameterName(nPrint) & New String(" "c, nMaxParamLen - Len(oSysInfo.oSystem.ParameterName(nPrint)) + 10) & CStr(anParam.GetValue(nPrint)) & vbNewLine
                        If Len(oSysInfo.oSystem.ParameterName(nPrint)) > nMaxParamLen Then nMaxParamLen = Len(oSysInfo.oSystem.ParameterName(nPrint))
                    Next nPrint
                    Exit For
                End If
            Next oSysInfo

            sPrintDescription = sPrintDescription & vbNewLine
            If sPrintParams <> "" Then sPrintParams = "Parameters:" & vbNewLine & sPrintParams
            ' Header order matches the fields concatenated above: nl, pl, ns, ps, nHitRate, fNet,
            ' nDaysInMarket, fAPR.
            If sPrintStats <> "" Then sPrintStats = "Backtest Results:" & vbNewLine & "NL     PL     NS     PS     HR%    P%     DAYS   APR%" & vbNewLine & sPrintStats

            oAssistant = New FrmSystemAssistant(sTitle, Nothing, sSystemName, _
                                                sPeriodDescription, sPrintDescription, sPrintParams, _
                                                sPrintStats, True, oSystemClass)
            oAssistant.ShowDialog()
            oAssistant.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub

    ''' <summary>
    ''' Analysis entry point for one period. It wraps the period in a CPeriod and leaves all the
    ''' work to RunSystems, which adds tracks to oSignals; anScoreLong and anScoreShort are left as
    ''' passed.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                                 ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, _
                                 ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, _
                                 ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, _
                                 ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Dim sPrivateBag As String = String.Empty
        Try
            Dim oPeriod As CPeriod

            oPeriod = New CPeriod(nPeriodicity, nCompression)
            RunSystems(oDP, oSymbol, lStartRec, lNumRec, bOptimize, tSettings, oResult, oSignals, _
                       oPeriod)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False as soon as something needs optimizing. That is an enabled, optimized, compiled
    ''' system with any optimized numeric (not string or timeframe) parameter; the NPP stop enabled
    ''' while signals are not reversing; or, under enuUseCurrentBar, a positive timeframe. Otherwise
    ''' it returns True. A missing table also returns False.
    ''' </summary>
    Public Overrides Function NoOptimization() As Boolean
        Dim sPrivateBag As String = String.Empty
        Try
            Dim oRow As DataRow, oRowChild As DataRow
            Dim oSys As CSystemBase, sID As String, nParam As Integer

            If mdtSystems Is Nothing Then Return False

            'Any enabled system with an optimized parameter needs optimization
            For Each oRow In mdtSystems.Rows
                If oRow.RowState <> DataRowState.Deleted AndAlso CBool(oRow("Enabled")) AndAlso CBool(oRow("Optimize")) Then
                    sID = CStr(oRow("System"))
                    oSys = CType(gcolAllSystemObjects.Item(sID), CSystemBase)
                    If oSys.Compiled Then
                        For nParam = 0 To oSys.NumParameters - 1
                            If Not oSys.ParameterType(nParam) = enuParamType.enuParamTypeString And Not oSys.ParameterType(nParam) = enuParamType.enuParamTypeTimeframe Then
                                ' Child rows are indexed by parameter number, which relies on the
                                ' Parameter ASC order set in LoadSystemsData.
                                oRowChild = oRow.GetChildRows("Systems")(nParam)
                                If CBool(oRowChild("Optimize")) Then Return False
                            End If
                        Next nParam
                    End If
                End If
            Next oRow

            If Not mbReversingSignals AndAlso moStopNPP.Enabled Then Return False

            If mnHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar Then Return mnTimeframe <= 0

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds mcolSystems from the current tables, then loads the INI-backed fields, each falling
    ''' back to its default when the key is missing. Callers must fill mdtSystems and mdtParameters
    ''' first, as LoadSettings, SetBlocks, SaveSettings and the serialization constructor all do.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni)

        'init the systems
        Call InitSystems()

        With Me

#If TARGET <> "SFX" Then
            ' Loads the stops, the reversing flag and the optimize-by type together, with net
            ' profit as the default calculation type.
            ctlOptimizationMetrics.LoadSettings(oIni, moStops, moStopNBar, moStopNPP, True, mbReversingSignals, True, _
                                                mnOptimizeBy, enuCalculationType.enuCalculationTypeNetProfit)
#End If

            .msSymbol = oIni.LoadData("General", "Symbol", "")
            .mnTimeframe = oIni.LoadData("General", "TimeFrame", 0)
            .mnHigherTimeframesMethod = CType(oIni.LoadData("General", "HigherTimeframesMethod", 1), enuHigherTimeframesMethod)

            .mnAcceptableSignals = CType(oIni.LoadData("General", "AcceptableSignals", 2), CSignalsBase.enumAcceptableSignals)
            ' #1/1/1970# is the no-date marker that LoadSettings replaces with the current time.
            .mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)

        End With

    End Sub

    Friend ReadOnly Property HigherTimeframesMethod() As enuHigherTimeframesMethod
        Get
            Return mnHigherTimeframesMethod
        End Get
    End Property

    ''' <summary>
    ''' Prepares the editor control with copies of the tables, a re-linked DataSet for those copies,
    ''' and a snapshot of the current INI settings in oIniBefore. The ByRef outputs are what
    ''' GetValuesFromUI later needs to detect changes and commit them; edits in the control touch
    ''' only the copies.
    ''' </summary>
    Friend Sub InitUI(ByVal oCtl As ctlBlockSystemTesting, ByVal sPath As String, _
                      ByVal bEnableAlignTimeframes As Boolean, ByVal bHigherTimeframesPresent As Boolean, _
                      ByVal delAddParam As DelegateAddStrategyFinderParameter, _
                      ByRef dtSysCopy As DataTable, ByRef dtParamCopy As DataTable, ByRef dsDataCopy As DataSet, _
                      ByRef oIniBefore As CIni)

        'This copies the DB objects into the User Interface controls
        Dim oConn As New CADOConnection

        oIniBefore = New CIni
        SaveINISettings(oIniBefore)

        'Copy the tables
        dtSysCopy = mdtSystems.Copy
        dtParamCopy = mdtParameters.Copy
        ' The copies need their own relation, since mdsData links the original tables.
        dsDataCopy = CADOConnection.ConnectTables("Systems", dtSysCopy, "Name", dtParamCopy, "Name")

        'ok now send for the copy all the Single DB objects
        oCtl.Initialize(sPath, msUniqueID, mbUsedForConfirmation, dtSysCopy, dtParamCopy, _
                        msSymbol, mnTimeframe, bEnableAlignTimeframes, bHigherTimeframesPresent, _
                        mnHigherTimeframesMethod, moStopNBar, moStopNPP, _
                        mbReversingSignals, mnOptimizeBy, mnAcceptableSignals, delAddParam)

        oConn.Dispose()

    End Sub

    ''' <summary>
    ''' Reads scalar settings back from the control into the fields, then decides mbDirty. A block
    ''' already dirty stays dirty. Otherwise it becomes dirty if the new INI snapshot differs from
    ''' the old one, or if either table or the DataSet has pending changes. Finally, the edited
    ''' copies replace the block's tables.
    ''' </summary>
    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockSystemTesting, _
                               ByVal dtSysCopy As DataTable, ByVal dtParamCopy As DataTable, ByVal dsDataCopy As DataSet, _
                               ByVal oIniBefore As CIni)
        'This copies the user interface values into the DB objects for later saving.
        Dim oIniAfter As New CIni

        oCtl.GetValues(msSymbol, mnTimeframe, mnHigherTimeframesMethod, moStopNBar, moStopNPP, _
                       mbReversingSignals, mnOptimizeBy, mnAcceptableSignals)

        If (Not mbDirty) Then
            SaveINISettings(oIniAfter)
            ' CompareTo returning 0 means the two snapshots hold the same settings.
            mbDirty = Not (oIniBefore.CompareTo(CObj(oIniAfter)) = 0)
        End If

        'Check datatables for changes
        If (Not mbDirty) Then mbDirty = (Not (dtSysCopy.GetChanges Is Nothing))
        If (Not mbDirty) Then mbDirty = (Not (dtParamCopy.GetChanges Is Nothing))
        If (Not mbDirty) Then mbDirty = (Not (dsDataCopy.GetChanges Is Nothing))
        'Overwrite the DB objects with the edited versions of the Datatable
        mdtSystems = dtSysCopy
        mdtParameters = dtParamCopy
        mdsData = dsDataCopy

    End Sub

    ''' <summary>
    ''' Runs every enabled and authorized system over the requested records and turns each run into
    ''' a signal track for the period. For each system it picks parameters: a stored result of the
    ''' right length, a fresh optimization when requested, due or missing, or the defaults. Signals
    ''' pass through moStops, become a track, and the track's statistics are stamped with the
    ''' parameters used. New results are saved along with the reused ones. The period's tick count
    ''' rises after a full run or when there are no records.
    ''' </summary>
    Private Sub RunSystems(ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                           ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oResult As CVotingResultBase, _
                           ByVal oSignals As CVotingSignalsBase, ByVal oPeriod As CPeriod)

        Dim afParam() As Single, anSig() As Integer, bOptimized As Boolean, lNow As Integer, oSys As CSystemBase
        Dim bSaveOptimize As Boolean
        ' One signals object is reused for all systems and reset before each one.
        Dim oSignalsEx As CSignalsExBase = New CSignals
        Dim asParam() As Single, alResult As SortedList, lProgress As Integer, lProgressNow As Integer
        Dim lStartOptimizationLoop As Integer, lNumOptimizationRec As Integer, lEndOptimizationLoop As Integer
        Dim lStartOptimizationDate As Integer, lNumOptimizationDates As Integer
        Dim lStartRec As Integer, lNumRec As Integer
        Dim tSysInfo As TypeSystemInfo, dvStats As TypeSysStats
        Dim nTrack As Short, sName As String, nParam As Integer
        Dim bOkOptimize As Boolean
        Dim bPerformOptimization As Boolean = False
        Dim colAllParams As SortedList
        Dim sPeriod As String
        Dim sDescription As String = Nothing

        'Nothing to save
        If oDP Is Nothing Then Exit Sub

        'init signals track
        oSignals.ClearTracks(oPeriod.Periodicity, oPeriod.Compression)

        ' With no records, the cleared tracks stay empty and only the tick count advances.
        If nNumRec = 0 Or oDP.NumRec = 0 Then
            oSignals.TickCount(oPeriod.Periodicity, oPeriod.Compression) = oSignals.TickCount(oPeriod.Periodicity, oPeriod.Compression) + 1
            Exit Sub
        End If

#If TARGET <> "SFX" Then
        ' Whether a re-optimization is due is decided from tSettings, the block's settings date
        ' and the force-full flag.
        bPerformOptimization = CStrategyBlockUtils.NeedToOptimize(tSettings, mdSettingsDate, tSettings.bForceFullOptimization)
#End If
        If Not oDP.ProfitData.IsValid Then Exit Sub
        ' Fills the record and date ranges used both for optimizing and for computing track
        ' statistics.
        Call CStrategyBlockUtils.GetOptimizationIntervals(oDP, tSettings, lStartOptimizationLoop, lNumOptimizationRec, lStartOptimizationDate, lNumOptimizationDates)
        ' Last record for statistics, found from tSettings.dStatsDate.
        lEndOptimizationLoop = oDP.FindRecordByDate(tSettings.dStatsDate)

        sPeriod = oDP.Period.XShortDescription
        ' Stored results are loaded only when at least one enabled system is optimizable and has
        ' parameters. alResult is read only under that same condition.
        For Each tSysInfo In mcolSystems
            If tSysInfo.bEnabled AndAlso tSysInfo.bOptimize AndAlso tSysInfo.oSystem.NumParameters > 0 Then
                bOptimized = True
                Exit For
            End If
        Next tSysInfo
        If bOptimized Then
            sDescription = oDP.Period.DescriptionTL
            Call CStrategyBlockUtils.LoadResults(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "Systems", tSettings, alResult)
        End If

        ' Collects name-to-parameter arrays for saving: fresh optimization results and reused
        ' stored ones alike, so SaveResults writes the whole set for this period.
        colAllParams = New SortedList(mcolSystems.Count)
        For lNow = 1 To mcolSystems.Count
            ' The Collection is 1-based, hence the loop from 1 to Count.
            tSysInfo = CType(mcolSystems.Item(lNow), TypeSystemInfo)
            If (tSysInfo.bEnabled AndAlso tSysInfo.bAuthorized) Then
                oSys = tSysInfo.oSystem
                ' Tracks are named "system-period", the form that Plot, ClickTrack and
                ' GetParametersOfRightClickedItem split on the last hyphen.
                sName = tSysInfo.sName & "-" & sPeriod
                Call oSignalsEx.Reset()

                If bOptimized AndAlso tSysInfo.bOptimize AndAlso oSys.NumParameters > 0 Then
                    If alResult.Contains(tSysInfo.sName) Then
                        afParam = CType(alResult.Item(tSysInfo.sName), Single())
                        ' A stored array of the wrong length, for instance after the system's
                        ' parameter count changed, is treated as missing.
                        If afParam.Length = oSys.NumParameters Then
                            asParam = afParam
                        Else
                            asParam = Nothing
                        End If
                    Else
                        asParam = Nothing
                    End If
                    ' Re-optimize when the caller asks, when a re-optimization is due, or when
                    ' nothing usable is stored. Without optimization records the defaults are used
                    ' and nothing is queued for saving.
                    If (bOptimize Or bPerformOptimization Or asParam Is Nothing) Then
                        If (lNumOptimizationRec > 0) Then
                            ' bOkOptimize stays True once any system optimizes successfully. It
                            ' turns on progress messages below and is ORed into
                            ' tSettings.bOptimized.
                            If OptimizeSystem(tSysInfo, oDP, oSymbol, lStartOptimizationLoop, lNumOptimizationRec) Then
                                bOkOptimize = True
                            End If
                            If asParam IsNot Nothing Then
                                alResult.Remove(tSysInfo.sName)
                            End If
                            ' afOptParam is the array shared with the copy held in mcolSystems, so
                            ' the optimizer's values are visible there too.
                            colAllParams.Add(tSysInfo.sName, tSysInfo.afOptParam)
                            bSaveOptimize = True
                            asParam = tSysInfo.afOptParam
                        Else
                            asParam = tSysInfo.afDefParam
                        End If
                    Else
                        colAllParams.Add(tSysInfo.sName, asParam)
                    End If
                Else
                    asParam = tSysInfo.afDefParam
                End If

                'now run the system
                lStartRec = nStartRec - oSys.WarmupPeriod(tSysInfo.afMaxParam)
                If lStartRec < 0 Then lStartRec = 0
                lNumRec = nNumRec + (nStartRec - lStartRec)
                If lStartRec + lNumRec > oDP.NumRec Then lNumRec = oDP.NumRec - lStartRec

                'parameters
                For nParam = 0 To oSys.NumParameters - 1
                    If oSys.ParameterType(nParam) <> enuParamType.enuParamTypeString Then
                        oSys.ParameterValue(nParam) = asParam(nParam)
                    End If
                Next nParam

                'Set allowable signals
                oSignalsEx.AcceptableSignals = mnAcceptableSignals

                oSys.CreateSignals(lStartRec, lStartRec + lNumRec - 1, oDP, oSignalsEx, moIndicators)

                ' A forced system gets a track even without signals, added empty through
                ' AddSystem; other systems get one only when they signal. nTrack advances only
                ' when a track is added, so it follows the order tracks are added in.
                If tSysInfo.bForce Or oSignalsEx.NumberOfSignals > 0 Then
                    If oSignalsEx.NumberOfSignals > 0 Then
                        With oSignalsEx
                            ' The signal list is converted, using the bound lStartRec + lNumRec,
                            ' into the array form that ApplyStops and AddSystemRange take.
                            anSig = ConvertSignalsToArray(.ArrSignals, .ArrRecordNumbers, .NumberOfSignals, lStartRec + lNumRec)
                        End With

                        'ApplyStops - STOP
                        moStops.ApplyStops(oDP, anSig, Nothing, Nothing, lStartRec + lNumRec, lStartRec, lStartRec + lNumRec - 1, True, False)

                        oSignals.AddSystemRange(oPeriod.Periodicity, oPeriod.Compression, sName, True, tSysInfo.bForce, Color.White.ToArgb, lStartRec, lNumRec, anSig)
                        Call oSignals.CalcTrackStatistics(oDP, CType(oDP, COTDPBase).TradePeriodPC.NumBarsPerYear, oSymbol, oDP.ProfitData, oPeriod.Periodicity, oPeriod.Compression, nTrack, tSettings.dBTEndDate, lEndOptimizationLoop, lStartOptimizationLoop, lNumOptimizationRec, lStartOptimizationDate, lNumOptimizationDates)
                    Else
                        oSignals.AddSystem(oPeriod.Periodicity, oPeriod.Compression, sName, True, tSysInfo.bForce, Color.White.ToArgb, 0, Nothing, Nothing)
                    End If

                    ' Statistics are read back, given the parameter values used, and written
                    ' again, so the track records which parameters produced it.
                    oSignals.TrackStatistics(oPeriod.Periodicity, oPeriod.Compression, nTrack, tSettings.dBTEndDate, dvStats)
                    ReDim dvStats.resParm(asParam.Length - 1)

                    asParam.CopyTo(dvStats.resParm, 0)
                    oSignals.SetTrackStatistics(oPeriod.Periodicity, oPeriod.Compression, nTrack, tSettings.dBTEndDate, dvStats)
                    nTrack = nTrack + CShort(1)
                End If

            End If  'tSysInfo.bEnabled

            'progress bar
            If bOkOptimize Then
                ' evitiamo che si pianti nella fase monte carlo dove la progress bar viene chiamata una sola volta dentro il motore di VE  
                ' e non seguentemente durante ogni system analyze come suddetto 

                lProgress = CInt((lNow / mcolSystems.Count) * 100)
                ' Progress shows on multiples of 10 or once it passes lProgressNow, which is set
                ' 10 above the last shown value. Example with 4 systems: 25 shows and sets 35; 50,
                ' 75 and 100 then show in turn.
                If lProgress Mod 10 = 0 Or lProgress > lProgressNow Then

                    ' The message depends on the pass: sample collection outside the analyze pass,
                    ' a dated message for floating dynamic backtests (with the time when
                    ' periodicity is 1 or less), and plain otherwise.
                    If (tSettings.nPass <> enuNeuralNetworkPass.enuAnalyze) Then
                        goProcess.ProcessMajor = String.Format("{0}: Collecting Samples...", oDP.Symbol)
                    ElseIf tSettings.bFloatingBacktest And tSettings.bDynamicBacktest Then
                        goProcess.ProcessMajor = String.Format("{0}: {1} - Optimizing {2} {3} {4} ({5})%...", oDP.Symbol, _
                                                                msStrategyDisplayName, msUniqueID, sDescription, TIIf(oDP.Periodicity <= 1, tSettings.dBTEndDate.ToString, tSettings.dBTEndDate.ToShortDateString), lProgress)
                    Else
                        goProcess.ProcessMajor = String.Format("{0}: {1} - Optimizing {2} {3} ({4})%...", oDP.Symbol, _
                                                                msStrategyDisplayName, msUniqueID, sDescription, lProgress)
                    End If
                    lProgressNow = lProgress + 10
                End If
            End If
            ' Lets the process UI update between systems, whether or not progress was shown.
            goProcess.DoEvents(False)

        Next lNow

        If bSaveOptimize Then
            ' Saved under the "Systems" key for this period and backtest end date, the same key
            ' LoadResults read above.
            Call CStrategyBlockUtils.SaveResults(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "Systems", tSettings, colAllParams)
        End If

        ' Only ORs in, so a True set earlier in tSettings is kept.
        tSettings.bOptimized = tSettings.bOptimized Or bOkOptimize Or bPerformOptimization

        ' Tick count for the data's own period is advanced after every full run.
        oSignals.TickCount(oDP.Periodicity, oDP.Compression) = oSignals.TickCount(oDP.Periodicity, oDP.Compression) + 1

    End Sub

    ''' <summary>
    ''' Searches one system's parameter grid with COptimizator.OptimizeMultiParams on a copy of the
    ''' data reaching the end of the optimization range. The system info reaches the
    ''' SystemOptimizator callback through the "SystemInfo" entry of oArgsList. afOptParam starts as
    ''' a copy of the defaults and receives the optimizer's result, and the optimizer's success flag
    ''' is returned.
    ''' </summary>
    Private Function OptimizeSystem(ByRef tSystemInfo As TypeSystemInfo, _
                                    ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, _
                                    ByVal nStartRec As Integer, ByVal nNumRec As Integer) As Boolean

        Dim bOptimize As Boolean, oOptimizeDP As COTDPBase, anSig() As Integer
        Dim oArgsList As SortedList, nTotRec As Integer
        Dim lStartRec As Integer, lNumRec As Integer

        'on optimize read the parameters values and then reset'em
        oArgsList = New SortedList
        oOptimizeDP = Nothing

        ' Same warmup extension and clipping as in RunSystems, so the first optimized record has
        ' enough history.
        lStartRec = nStartRec - tSystemInfo.oSystem.WarmupPeriod(tSystemInfo.afMaxParam)
        If lStartRec < 0 Then lStartRec = 0
        lNumRec = nNumRec + (nStartRec - lStartRec)
        If lStartRec + lNumRec > oDP.NumRec Then lNumRec = oDP.NumRec - lStartRec

        bOptimize = False
        nTotRec = lStartRec + lNumRec
        ' The data is copied up to nTotRec, the end of the optimization range, and anSig gets one
        ' slot per record up to there.
        oOptimizeDP = CType(CType(oDP, CDP).Copy(nTotRec), COTDPBase)
        ReDim anSig(nTotRec - 1)

        ' Adding the structure to the list stores a boxed copy, but its arrays and system object
        ' are still the same objects.
        oArgsList.Add("SystemInfo", tSystemInfo)
        tSystemInfo.afDefParam.CopyTo(tSystemInfo.afOptParam, 0)

        bOptimize = COptimizator.OptimizeMultiParams(moStops, False, oOptimizeDP, oSymbol, anSig, Nothing, Nothing, _
                                                     nTotRec, False, lStartRec, lNumRec, mnOptimizeBy, _
                                                     tSystemInfo.abOptimize, tSystemInfo.afMinParam, _
                                                     tSystemInfo.afMaxParam, tSystemInfo.afIncParam, tSystemInfo.afDefParam, _
                                                     tSystemInfo.afOptParam, tSystemInfo.oSystem.NumParameters, AddressOf SystemOptimizator, _
                                                     oArgsList)

        Return bOptimize

    End Function

    ''' <summary>
    ''' Evaluation callback for one candidate parameter set. It applies afParams to the shared
    ''' system object, runs it from nStartRec to nStartRec + nNumRec - 1, and returns the signal
    ''' array in anSig and its length in nNumSig. When the system emits no signal it returns False,
    ''' leaving anSig and nNumSig as they came in.
    ''' </summary>
    Private Function SystemOptimizator(ByRef anSig() As Integer, ByRef nNumSig As Integer, _
                                       ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                       ByVal oListArgs As SortedList, ByVal afParams() As Single) As Boolean

        Dim nParam As Integer, oSignals As CSignalsExBase, tSysInfo As TypeSystemInfo

        oSignals = New CSignals
        tSysInfo = CType(oListArgs.Item("SystemInfo"), TypeSystemInfo)
        For nParam = 0 To tSysInfo.oSystem.NumParameters - 1
            If tSysInfo.oSystem.ParameterType(nParam) <> enuParamType.enuParamTypeString Then
                tSysInfo.oSystem.ParameterValue(nParam) = afParams(nParam)
            End If
        Next nParam

        'Set allowable signals
        oSignals.AcceptableSignals = mnAcceptableSignals

        tSysInfo.oSystem.CreateSignals(nStartRec, nStartRec + nNumRec - 1, oDP, oSignals, moIndicators)
        If oSignals.NumberOfSignals = 0 Then Return False
        With oSignals
            anSig = ConvertSignalsToArray(.ArrSignals, .ArrRecordNumbers, .NumberOfSignals, nStartRec + nNumRec)
            nNumSig = anSig.Length
        End With

        Return nNumSig > 0

    End Function

    ''' <summary>
    ''' Checks the exact schema that CreateSystemsTable and CreateParametersTable build: field
    ''' types, sizes, primary keys and field counts of six and eight. Any mismatch raises an error,
    ''' which stops LoadSettings before either table is read.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Private Sub ValidateTables(ByVal oConn As CADOConnection)
        Dim bValid As Boolean

        'Validate Systems table schema
        bValid = oConn.FieldTypeCheck(msUniqueID & "_Systems", "Name", OleDbType.WChar, 255, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Systems", "System", OleDbType.WChar, 255, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Systems", "Description", OleDbType.WChar, 255, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Systems", "Enabled", OleDbType.Boolean, 0, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Systems", "Optimize", OleDbType.Boolean, 0, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Systems", "Force", OleDbType.Boolean, 0, True, False, Nothing)

        bValid = bValid And oConn.PrimaryKeyCheck(msUniqueID & "_Systems", New String() {"Name"})

        bValid = bValid And oConn.NumFieldCheck(msUniqueID & "_Systems", 6)

        'Validate Parameters table schema
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & "_Parameters", "Name", OleDbType.WChar, 255, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "Parameter", OleDbType.Integer, 0, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "ParameterName", OleDbType.WChar, 255, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "Optimize", OleDbType.Boolean, 0, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "MinValue", OleDbType.Single, 0, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "MaxValue", OleDbType.Single, 0, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "Increment", OleDbType.Single, 0, True, False, Nothing) And _
                            oConn.FieldTypeCheck(msUniqueID & "_Parameters", "DefaultValue", OleDbType.Single, 0, True, False, Nothing)

        bValid = bValid And oConn.PrimaryKeyCheck(msUniqueID & "_Parameters", New String() {"Name", "Parameter"})

        bValid = bValid And oConn.NumFieldCheck(msUniqueID & "_Parameters", 8)

        If (Not bValid) Then
            Err.Raise(-1, "CSystemTestingBlock.ValidateTables", "The strategy database has an incorrect schema, and cannot be loaded!")
        End If

    End Sub
    ''' <summary>
    ''' Creates whichever of the two tables is missing. It returns True only when the Systems table
    ''' was new, which LoadSettings passes to UpdateSystems as the marker of a brand-new block; a
    ''' missing Parameters table alone still returns False.
    ''' </summary>
    Private Function CreateAllTables(ByVal oConn As CADOConnection) As Boolean

        If (Not oConn.TableExists(msUniqueID & "_Systems")) Then
            Call CreateSystemsTable(oConn)
            CreateAllTables = True
        End If
        If (Not oConn.TableExists(msUniqueID & "_Parameters")) Then
            Call CreateParametersTable(oConn)
        End If

    End Function
    ''' <summary>
    ''' Columns must stay in step with ValidateTables and with the INSERT in AddSystem.
    ''' </summary>
    Private Sub CreateSystemsTable(ByVal oConn As CADOConnection)

        Dim sSQL As String
        sSQL = "CREATE TABLE [" & msUniqueID & "_Systems] (" & _
                    "[Name]             TEXT(255) NOT NULL, " & _
                    "[System]            TEXT(255) NOT NULL, " & _
                    "[Description]       TEXT(255) NOT NULL, " & _
                    "[Enabled]           BIT NOT NULL, " & _
                    "[Optimize]          BIT NOT NULL, " & _
                    "[Force]             BIT NOT NULL, " & _
                    "Primary Key ([Name]))"
        oConn.ExecuteNonQuery(sSQL)

    End Sub
    ''' <summary>
    ''' The key (Name, Parameter) allows one row per parameter index per system, and LoadSystemsData
    ''' reads the rows in Parameter order.
    ''' </summary>
    Private Sub CreateParametersTable(ByVal oConn As CADOConnection)

        Dim sSQL As String
        sSQL = "CREATE TABLE [" & msUniqueID & "_Parameters] (" & _
                "[Name]             TEXT(255) NOT NULL, " & _
                "[Parameter]         INT NOT NULL, " & _
                "[ParameterName]     TEXT(255) NOT NULL, " & _
                "[Optimize]          BIT NOT NULL, " & _
                "[MinValue]          SINGLE NOT NULL, " & _
                "[MaxValue]          SINGLE NOT NULL, " & _
                "[Increment]         SINGLE NOT NULL, " & _
                "[DefaultValue]      SINGLE NOT NULL, " & _
                "Primary Key ([Name], [Parameter]))"
        oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Reconciles the stored system list with the installed systems. For a new block it just adds
    ''' every non-proprietary system and returns True. Otherwise it deletes rows of uninstalled
    ''' systems, drops orphaned parameters, re-adds parameter rows of compiled systems whose count
    ''' changed, and adds installed systems not yet listed. It returns True after a removed enabled
    ''' system, deleted orphans or re-added parameters; new systems alone return False.
    ''' </summary>
    Private Function UpdateSystems(ByVal oConnection As CADOConnection, ByVal bNewlyCreating As Boolean) As Boolean

        Dim oReader As OleDbDataReader, oTable As DataTable, oData As DataView, nRow As Integer
        Dim nParam As Integer, nNumParam As Integer, oSystem As CSystemBase
        Dim sMsg As String, sName As String, sSystem As String, sSQL As String

        'New profiles don't require updating
        If bNewlyCreating Then
            'Automatically add the systems
            For Each oSystem In gcolAllSystemObjects.Values
                If Not oSystem.Proprietary Then
                    ' For a new block the flags follow mbUsedForConfirmation: normally enabled,
                    ' optimized and not forced; for confirmation, disabled, forced and not
                    ' optimized.
                    Call AddSystem(oConnection, oSystem, Not mbUsedForConfirmation, mbUsedForConfirmation, Not mbUsedForConfirmation)
                    Call AddSystemParameters(oConnection, oSystem, oSystem.ShortName)
                End If
            Next oSystem
            Return True
        End If

        'Get a list of names of stored systems
        oReader = oConnection.GetDataReader("SELECT [Name], System, Enabled FROM [" & msUniqueID & "_Systems] ORDER BY Name ASC")

        'This checks for renamed/removed systems
        While (oReader.Read)
            sName = oReader.GetString(0)
            sSystem = oReader.GetString(1)
            'remove systems that don't exist anymore
            If Not gcolAllSystems.ContainsKey(sSystem) Then
                ' Only removing an enabled system counts as a change; disabled ones are deleted
                ' without setting the result.
                If oReader.GetBoolean(2) Then UpdateSystems = True
                oConnection.ExecuteNonQuery("DELETE * FROM [" & msUniqueID & "_Systems] WHERE [Name]='" & SQLFixup(sName) & "'")
                oConnection.ExecuteNonQuery("DELETE * FROM [" & msUniqueID & "_Parameters] WHERE [Name]='" & SQLFixup(sName) & "'")
            End If
        End While
        oReader.Close()

        'remove any orphaned parameters
        If oConnection.ExecuteNonQuery("DELETE FROM [" & msUniqueID & "_Parameters] WHERE [Name] NOT IN (SELECT [Name] FROM [" & msUniqueID & "_Systems])") > 0 Then
            ' An affected-row count above zero means orphaned parameter rows existed and were
            ' removed.
            UpdateSystems = True
        End If

        'Use the following query to find any changes in parameters
        sSQL = TL("SELECT [%1_Systems].System, [%2_Systems].Name, COUNT([%3_Parameters].Parameter) AS NumParam " & _
                  "FROM [%4_Systems] LEFT JOIN [%5_Parameters] ON [%6_Systems].Name = [%7_Parameters].Name " & _
                  "GROUP BY [%8_Systems].System, [%9_Systems].Name", msUniqueID, msUniqueID, msUniqueID, msUniqueID, msUniqueID, _
                         msUniqueID, msUniqueID, msUniqueID, msUniqueID)

        ' Counts parameter rows per system, with the LEFT JOIN giving 0 for a system without any.
        ' TL fills the nine %n placeholders, every one with msUniqueID.
        oReader = oConnection.GetDataReader(sSQL)

        'this checks for changes to parameters in the systems
        While (oReader.Read)
            sSystem = oReader.GetString(0)
            sName = oReader.GetString(1)
            nNumParam = CInt(oReader.GetValue(2))
            oSystem = CType(gcolAllSystemObjects.Item(sSystem), CSystemBase)
            ' Only compiled systems are repaired. Re-adding replaces that system's rows with the
            ' system's own defaults and ranges, so edited values for it are replaced.
            If (nNumParam <> oSystem.NumParameters) Then
                If oSystem.Compiled Then
                    UpdateSystems = True
                    sMsg = TL("Mismatch between number of parameters (%1) in table, and in the system (%2). Re-adding parameters for: %3", _
                                nNumParam, oSystem.NumParameters, sName)
                    modOTError.Log(sMsg)
                    Call AddSystemParameters(oConnection, oSystem, sName)
                End If
            End If
        End While
        oReader.Close()

        'Get a list of systems already added to the systems
        oTable = oConnection.GetDataTable("SELECT System FROM [" & msUniqueID & "_Systems]", msUniqueID & "_Systems")
        oData = New DataView(oTable)
        With oData
            ' DataView.Find searches the Sort column and returns -1 when the id is absent.
            .Sort = "System ASC"
            .RowStateFilter = DataViewRowState.CurrentRows
        End With

        'Loop through available systems
        For nRow = 0 To gcolAllSystems.Count - 1 'gcolAllSystems is sorted alphabetically by the INS SDK
            'Checks for any new systems
            sSystem = CStr(gcolAllSystems.GetKey(nRow))
            nParam = oData.Find(sSystem)
            If nParam < 0 Then 'system not found -> add it
                oSystem = CType(gcolAllSystemObjects.Item(sSystem), CSystemBase)
                If (Not oSystem.Proprietary) Then
                    ' Systems found later are always added disabled; force and optimize still
                    ' follow mbUsedForConfirmation.
                    Call AddSystem(oConnection, oSystem, False, mbUsedForConfirmation, Not mbUsedForConfirmation)
                    Call AddSystemParameters(oConnection, oSystem, oSystem.ShortName)
                End If
            End If
        Next nRow

        If (oTable IsNot Nothing) Then
            oTable.Dispose()
        End If
        If (oData IsNot Nothing) Then
            oData.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Inserts one Systems row, with Name and System both set to the ShortName and Description set
    ''' to the full name. The flags go in the column order Enabled, Optimize, Force, which differs
    ''' from the argument order bEnable, bForce, bOptimize.
    ''' </summary>
    Private Sub AddSystem(ByVal oConnection As CADOConnection, ByVal oSystem As CSystemBase, _
                          ByVal bEnable As Boolean, ByVal bForce As Boolean, ByVal bOptimize As Boolean)
        Dim sSQL As String

        sSQL = "INSERT INTO [" & msUniqueID & "_Systems] ([Name], [System], [Description], [Enabled], [Optimize], [Force]) " & _
                    "VALUES ('" & SQLFixup(oSystem.ShortName) & "', '" & SQLFixup(oSystem.ShortName) & "', '" & _
                    SQLFixup(oSystem.Name) & "', " & _
                    CStr(IIf(bEnable, "1,", "0,")) & _
                    CStr(IIf(bOptimize, "1,", "0,")) & _
                    CStr(IIf(bForce, "1", "0")) & ")"
        oConnection.ExecuteNonQuery(sSQL)
    End Sub

    ''' <summary>
    ''' Replaces all parameter rows for sName with one row per parameter index. Each row takes the
    ''' system's own optimize flag, minimum, maximum, increment and fixed value. Deleting first
    ''' keeps the (Name, Parameter) key from colliding when a system is re-added.
    ''' </summary>
    Private Sub AddSystemParameters(ByVal oConnection As CADOConnection, ByVal oSystem As CSystemBase, ByVal sName As String)
        Dim nParam As Integer, sSQL As String

        sSQL = "DELETE FROM [" & msUniqueID & "_Parameters] WHERE [Name]='" & SQLFixup(sName) & "'"
        oConnection.ExecuteNonQuery(sSQL)

        For nParam = 0 To oSystem.NumParameters - 1
            sSQL = "INSERT INTO [" & msUniqueID & "_Parameters] ([Name], [Parameter], [ParameterName], [Optimize], " & _
                   "[MinValue], [MaxValue], [Increment], [DefaultValue]) " & _
                   "VALUES ('" & SQLFixup(sName) & "', " & nParam & ", '" & SQLFixup(oSystem.ParameterName(nParam)) & "', " & _
                    oSystem.ParameterOptimized(nParam) & ", " & NumericToUS(oSystem.ParameterMinValue(nParam)) & ", " & _
                    NumericToUS(oSystem.ParameterMaxValue(nParam)) & ", " & NumericToUS(oSystem.ParameterIncrementValue(nParam)) & ", " & _
                    NumericToUS(oSystem.ParameterFixedValue(nParam)) & ")"
            oConnection.ExecuteNonQuery(sSQL)
        Next nParam
    End Sub

    ''' <summary>
    ''' Reads both tables, with parameters ordered by Parameter within each Name, and re-links them.
    ''' InitSystems and NoOptimization index child rows by parameter number and depend on that
    ''' order.
    ''' </summary>
    Private Sub LoadSystemsData(ByVal oConnection As CADOConnection)

        mdtSystems = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_Systems] ORDER BY Name ASC", msUniqueID & "_Systems")
        mdtParameters = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_Parameters] ORDER BY Name ASC, Parameter ASC", msUniqueID & "_Parameters")
        mdsData = CADOConnection.ConnectTables("Systems", mdtSystems, "Name", mdtParameters, "Name")

    End Sub

    ''' <summary>
    ''' Rebuilds mcolSystems with one TypeSystemInfo per Systems row, keyed by Name, and recomputes
    ''' mbHasSystemsEnabled. Each System id in the table must be present in gcolAllSystemObjects.
    ''' Authorization is checked against goSecurity here, so RunSystems uses the result from the
    ''' last rebuild.
    ''' </summary>
    Private Sub InitSystems()

        Dim lSys As Integer, nParam As Integer, nNumParam As Integer, oRow As DataRow
        Dim sID As String, oSys As CSystemBase, tSysInfo As TypeSystemInfo
        Dim oRowChild As DataRow

        mbHasSystemsEnabled = False
        mcolSystems = New Collection

        For lSys = 0 To mdtSystems.Rows.Count - 1
            sID = CStr(mdtSystems.Rows(lSys).Item("System"))
            oSys = CType(gcolAllSystemObjects.Item(sID), CSystemBase)

            oRow = mdtSystems.Rows(lSys)
            tSysInfo = New TypeSystemInfo(oSys)
            tSysInfo.sName = CStr(oRow("Name"))
            tSysInfo.bEnabled = CBool(oRow("Enabled"))

            tSysInfo.bAuthorized = goSecurity.AuthorizedSystem(oSys.LibraryID)
            tSysInfo.bForce = (CBool(oRow("Force")))
            tSysInfo.bOptimize = (CBool(oRow("Optimize")))

            nNumParam = oSys.NumParameters
            ' ReDim to nNumParam - 1 gives empty arrays for a system without parameters.
            ReDim tSysInfo.abOptimize(nNumParam - 1), tSysInfo.afDefParam(nNumParam - 1), tSysInfo.afOptParam(nNumParam - 1)
            ReDim tSysInfo.afMinParam(nNumParam - 1), tSysInfo.afMaxParam(nNumParam - 1), tSysInfo.afIncParam(nNumParam - 1)

            ' Values are filled only for compiled systems and only for numeric parameters, and
            ' child row nParam must be the row for parameter nParam.
            If oSys.Compiled Then
                For nParam = 0 To nNumParam - 1
                    If oSys.ParameterType(nParam) <> enuParamType.enuParamTypeString And oSys.ParameterType(nParam) <> enuParamType.enuParamTypeTimeframe Then
                        oRowChild = oRow.GetChildRows("Systems")(nParam)
                        tSysInfo.abOptimize(nParam) = (CBool(oRowChild("Optimize")))
                        tSysInfo.afDefParam(nParam) = (CSng(oRowChild("DefaultValue")))
                        tSysInfo.afMinParam(nParam) = (CSng(oRowChild("MinValue")))
                        tSysInfo.afMaxParam(nParam) = (CSng(oRowChild("MaxValue")))
                        tSysInfo.afIncParam(nParam) = (CSng(oRowChild("Increment")))
                    End If
                Next nParam
            End If

            ' Collection.Add rejects a duplicate key; Name is the Systems primary key, so rows
            ' loaded from the database are unique.
            mcolSystems.Add(tSysInfo, tSysInfo.sName)
            mbHasSystemsEnabled = mbHasSystemsEnabled Or tSysInfo.bEnabled

        Next lSys

    End Sub

    ''' <summary>
    ''' Writes the INI-backed fields under the same keys ApplySettings reads, so the two must change
    ''' together. The same call snapshots the settings for serialization and for the editor's change
    ''' detection.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As CIni)

        With Me
            oIni.SaveData("General", "Symbol", .msSymbol)
            oIni.SaveData("General", "TimeFrame", .mnTimeframe)
            oIni.SaveData("General", "HigherTimeframesMethod", CInt(.mnHigherTimeframesMethod))

            oIni.SaveData("General", "AcceptableSignals", CInt(.mnAcceptableSignals))

#If TARGET <> "SFX" Then
            Call ctlOptimizationMetrics.SaveSettings(oIni, moStopNBar, moStopNPP, mbReversingSignals, mnOptimizeBy)
#End If
            oIni.SaveData("General", "SettingsDate", .mdSettingsDate)

        End With

    End Sub

    Private Sub DoAssistant()
        'empty here because it is obsolete
    End Sub

    ''' <summary>
    ''' Opens the probe dialog for record nRec. Valid records run from 0 to NumRec - 1, for example
    ''' 0 to 499 for 500 records; any other record returns without a dialog.
    ''' </summary>
    Private Sub DoVoteProbe(ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As Date, ByVal oDP As CNSDPBase, ByVal nRec As Integer)
        Dim oFrmBlockSystemTestingProbe As frmBlockSystemTestingProbe, oBlockSystemTestingProbe As ctlBlockSystemTestingProbe

        'Bypass setting probe if record is out of database range
        If (nRec > oDP.NumRec - 1) Or (nRec < 0) Then Exit Sub

        oFrmBlockSystemTestingProbe = New frmBlockSystemTestingProbe(oBlockSystemTestingProbe)

        Call SetupVoteProbe(oBlockSystemTestingProbe, oSignals, dBTEndDate, oDP, nRec, 0)

        oFrmBlockSystemTestingProbe.ShowDialog()
    End Sub

    ''' <summary>
    ''' Fills a probe control for the given record and look-back; DoVoteProbe always passes a
    ''' look-back of 0.
    ''' </summary>
    Friend Sub SetupVoteProbe(ByRef oSystemTestingProbe As ctlBlockSystemTestingProbe, _
                              ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As Date, ByVal oDP As CNSDPBase, _
                              ByVal nRec As Integer, ByVal nLookBack As Integer)

        'Handle popping the dialog here
        oSystemTestingProbe.SetupVoteProbe(oSignals, dBTEndDate, oDP, nRec, nLookBack)

    End Sub


#Region " VBAScript Notification "

    ''' <summary>
    ''' Scripts see this block under the fixed value of Name().
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Dim sPrivateBag As String = String.Empty
            Try
                Return Name()

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority
        Get
            Dim sPrivateBag As String = String.Empty
            Try
                Return enumNotifyPriority.enuHighest2

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Only deleted Boolean-function scripts trigger a reload, and nothing happens before
    ''' LoadSettings has stored a path. The reload uses the four-argument LoadSettings, which opens
    ''' a new connection and resets mbDirty.
    ''' </summary>
    Public Overrides Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String)
        Dim sPrivateBag As String = String.Empty
        Try
            If nType <> enumVBAScriptType.enuBoolFunc Then Exit Sub
            If msStrategyPath Is Nothing Then Exit Sub

            Me.LoadSettings(msStrategyPath, "", "", msStrategyPassWord)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub
    ''' <summary>
    ''' Reloads once if any changed script is a Boolean function, whatever the other entries are.
    ''' </summary>
    Public Overrides Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)
        Dim sPrivateBag As String = String.Empty
        Dim bRefresh As Boolean
        Try
            Dim nNow As Integer

            If msStrategyPath Is Nothing Then Exit Sub

            For nNow = 0 To anType.Length - 1
                If CInt(anType.GetValue(nNow)) = enumVBAScriptType.enuBoolFunc Then
                    bRefresh = True
                    Exit For
                End If
            Next nNow

            If bRefresh Then
                Me.LoadSettings(msStrategyPath, "", "", msStrategyPassWord)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub
    Public Overrides Sub VBAScriptChangedFinalCall()
        Dim sPrivateBag As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sPrivateBag)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sPrivateBag, False)
        End Try

    End Sub

#End Region


End Class

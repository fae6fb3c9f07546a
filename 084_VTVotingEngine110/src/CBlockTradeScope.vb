' A strategy block that filters trade signals by passing its long and short segment, cutoff and
' minimum-sample settings to a CTradeScope object, whose AnalyzeHistorical writes the vote into
' the signals. The settings live in the "General" section of a per-block ini inside the strategy
' database, and five data tables named after msUniqueID sit in the same Jet database file.
' LoadSettings reads the ini and builds the CTradeScope, EditSettingsEx changes the settings
' through a dialog, and SaveSettings either rewrites the ini or, on a re-save, copies the ini and
' every table into another file. Serialization packs the tables and an ini snapshot, so a
' deserialized block can be re-saved without reading its strategy file. The overrides log the
' exceptions their filter accepts and return the default value instead of rethrowing.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports OleDb
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110

<Serializable()> Partial Public Class CBlockTradeScope
    Inherits CStrategyBlockBase
    Implements IDisposable
    Implements ISerializable

#Region " Locals "
    ''' <summary>
    ''' The analysis engine for this block. It is Nothing until LoadSettings, an accepted
    ''' EditSettingsEx or a re-saving SaveSettings creates it. Analyze and Description check for
    ''' Nothing, but GetObjectData calls it without a check, so the block must be loaded before it
    ''' is serialized.
    ''' </summary>
    Dim moTradeScope As CTradeScope
    Dim mbSymbol As Boolean 'If true, symbol based, else generic derivitive pattern mode
    ''' <summary>
    ''' This field and the nine below it hold the long and short segment, cutoff and min-sample
    ''' settings. ApplySettings reads each one, SaveINISettings writes it, the dialog edits it,
    ''' SetParameters sets it, and Analyze passes them all to AnalyzeHistorical.
    ''' </summary>
    Dim mnLongSegmentTop As Integer
    Dim mfLongCutoffTop As Single
    Dim mnLongSegmentBottom As Integer
    Dim mfLongCutoffBottom As Single
    Dim mnLongMinSamples As Integer
    Dim mnShortSegmentBottom As Integer
    Dim mfShortCutoffBottom As Single
    Dim mnShortSegmentTop As Integer
    Dim mfShortCutoffTop As Single
    Dim mnShortMinSamples As Integer
    ''' <summary>
    ''' These two fields are only persisted: ApplySettings loads them and SaveINISettings saves
    ''' them. msSymbol is also read back through SymbolEx.
    ''' </summary>
    Dim msSymbol As String     'Optional We need to set these everytime we find one of these so that we can reference it easily
    Dim mnTimeframe As Integer 'Optional

    ''' <summary>
    ''' LoadSettings sets this, taking oDB.Name when a shared connection is supplied. GetObjectData
    ''' and the re-save branch of SaveSettings open it as the Jet data source.
    ''' </summary>
    Dim msStrategyPath As String 'the full path to the strategy this block is tied to
    ''' <summary>
    ''' Used only in the progress text shown while loading.
    ''' </summary>
    Dim msStrategyDisplayName As String

    'tables used to store the derivative pattern values
    Dim mdtData As DataTable
    ''' <summary>
    ''' These tables, together with mdtData above, mirror the strategy-file tables named msUniqueID
    ''' plus _Data, _Grid, _Lookup, _Measurements or _SystemParams (the last one for mdtParameters).
    ''' GetObjectData or the deserializing constructor fills them, and a re-save copies the ones
    ''' that are not Nothing into the target file.
    ''' </summary>
    Dim mdtGrid As DataTable
    Dim mdtLookup As DataTable
    Dim mdtMeasurements As DataTable
    Dim mdtParameters As DataTable

    ''' <summary>
    ''' The deserializing constructor restores this ini snapshot. SaveSettings treats Nothing here
    ''' as the sign that it must open the strategy file itself to read settings and tables.
    ''' </summary>
    Dim moSettingsIni As CIni
#End Region

#Region " Serialization "
    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Restores what GetObjectData wrote: the five tables and the ini. ApplySettings then reloads
    ''' every setting from that ini, including SettingsDate, which replaces the Now assigned below.
    ''' moTradeScope stays Nothing here.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        Me.New()

        ' Marks the block as changed, so the next SaveSettings stamps a fresh settings date.
        mbDirty = True
        mdSettingsDate = Now

        ' Each key matches an AddValue name in GetObjectData. SerializationInfo.GetValue throws if
        ' a key is absent.
        mdtData = oData.GetValue("mdtData", GetType(DataTable))
        mdtGrid = oData.GetValue("mdtGrid", GetType(DataTable))
        mdtLookup = oData.GetValue("mdtLookup", GetType(DataTable))
        mdtMeasurements = oData.GetValue("mdtMeasurements", GetType(DataTable))
        mdtParameters = oData.GetValue("mdtParameters", GetType(DataTable))

        ' This ini holds both the block's keys and the scope's. Only the block's are applied here;
        ' the scope's are read when SaveSettings passes moSettingsIni to LoadINISettings.
        Dim oIni As CIni = oData.GetValue("oIni", GetType(CIni))

        ' ApplySettings reads only the ini, so no strategy name is needed here.
        ApplySettings(oIni, "")
        moSettingsIni = oIni ' save the ini so the system does not need to follow the link to re-load the data from the strategy.  
                             ' presumably the ini stored at serialization is correct.
    End Sub

    ''' <summary>
    ''' Before packing each table, this refreshes it from the file at msStrategyPath, so the stream
    ''' carries that file's current rows. If a table is missing from the file, the field keeps
    ''' whatever it held before, possibly Nothing. The block's settings and the scope's settings go
    ''' into one new in-memory CIni, stored under "oIni" for the deserializing constructor.
    ''' </summary>
    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
       Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
        Dim oIni As New CIni
        ' A Jet OLEDB connection to the strategy file. LoadSettings, SaveSettings and
        ' DeleteSettings each build the same string, so a change to the provider options has to be
        ' made in each place.
        Dim oDB As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
        Dim sSQL As String
        Dim sTableName As String

        oDB.Open()

        'Load tables
        sTableName = msUniqueID & "_Data"
        ' The brackets let a table name built from the block id hold characters that a bare
        ' identifier could not.
        sSQL = "SELECT * FROM [" & sTableName & "]"
        If oDB.TableExists(sTableName) = True Then mdtData = oDB.GetDataTable(sSQL, sTableName)

        sTableName = msUniqueID & "_Grid"
        sSQL = "SELECT * FROM [" & sTableName & "]"
        If oDB.TableExists(sTableName) = True Then mdtGrid = oDB.GetDataTable(sSQL, sTableName)

        sTableName = msUniqueID & "_Lookup"
        sSQL = "SELECT * FROM [" & sTableName & "]"
        If oDB.TableExists(sTableName) = True Then mdtLookup = oDB.GetDataTable(sSQL, sTableName)

        sTableName = msUniqueID & "_Measurements"
        sSQL = "SELECT * FROM [" & sTableName & "]"
        If oDB.TableExists(sTableName) = True Then mdtMeasurements = oDB.GetDataTable(sSQL, sTableName)

        sTableName = msUniqueID & "_SystemParams"
        sSQL = "SELECT * FROM [" & sTableName & "]"
        If oDB.TableExists(sTableName) = True Then mdtParameters = oDB.GetDataTable(sSQL, sTableName)

        'Save the tables...
        oData.AddValue("mdtData", mdtData, GetType(DataTable))
        oData.AddValue("mdtGrid", mdtGrid, GetType(DataTable))
        oData.AddValue("mdtLookup", mdtLookup, GetType(DataTable))
        oData.AddValue("mdtMeasurements", mdtMeasurements, GetType(DataTable))
        oData.AddValue("mdtParameters", mdtParameters, GetType(DataTable))

        oDB.Close()
        oDB.Dispose()
        oDB = Nothing

        ' Block keys are written first, then the scope's settings, into the same ini. SaveSettings
        ' later feeds this ini to the scope's LoadINISettings.
        SaveINISettings(oIni)

        moTradeScope.SaveINISettings(oIni)

        oData.AddValue("oIni", oIni, GetType(CIni))
    End Sub
#End Region

#Region " Block Security Critical Methods "

    ''' <summary>
    ''' As in every override here, the When filter runs before the stack unwinds, so
    ''' Marshal.GetExceptionPointers still describes the failing exception. Exceptions the filter
    ''' rejects propagate to the caller. Accepted ones are logged with sNativeStack as the filter
    ''' left it, and the function returns its type's default.
    ''' </summary>
    Public Overrides Function Name() As String
        Dim sNativeStack As String = String.Empty
        Try
            Name = "TradeScope"
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function Description() As String
        Dim sNativeStack As String = String.Empty
        Try
            ' Falls back to the bare name when no scope exists yet or the scope's template is
            ' "None". Otherwise a template "Trend" gives "TradeScope based on Trend".
            If moTradeScope Is Nothing Then Return "TradeScope"
            If moTradeScope.Template = "None" Then Return "TradeScope"
            Return String.Format("TradeScope based on {0}", moTradeScope.Template)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function LongDescription() As String
        Dim sNativeStack As String = String.Empty
        Try
            LongDescription = "Performs signal filtering using TradeScope metrics"
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The host always sees an empty symbol here and timeframe 0 below. The stored symbol is
    ''' available only inside the assembly, through SymbolEx.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Symbol = ""
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    Friend ReadOnly Property SymbolEx() As String
        Get
            SymbolEx = msSymbol
        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Timeframe = 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' These flags tell the host that the block takes one connection, offers a vote and filters,
    ''' and has no tracks. A getter returns False only if its catch runs.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                AcceptsMultipleConnections = False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

                Return False
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                HasTracks = False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

                Return False
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                HasVote = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

                Return False
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                HasFilters = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Passes no shared connections, so the full overload opens its own Jet connection from the
    ''' path.
    ''' </summary>
    Public Overloads Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sNativeStack As String = String.Empty
        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' When both a DAO database and an OleDb connection are supplied, the strategy path comes from
    ''' oDB.Name and the given connection is wrapped. If either one is missing, the path argument is
    ''' used and a new connection is opened with the password. Settings are applied before the
    ''' CTradeScope is created, and mbDirty is cleared at the end.
    ''' </summary>
    Public Overloads Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDbConnection)
        Dim sNativeStack As String = String.Empty
        Try
            Dim oADO As CADOConnection
            Dim sStrategy As String
            Dim oIni As CIni

            ' Or evaluates both tests, and a single missing object is enough to fall back to the
            ' path.
            If oDB Is Nothing Or oADOConn Is Nothing Then
                sStrategy = sStrategyPath
            Else
                sStrategy = oDB.Name
            End If

            'Record the strategy path for use later..
            msStrategyPath = sStrategy
            msStrategyDisplayName = IO.Path.GetFileNameWithoutExtension(sStrategy)
            goProcess.ProcessMajor = TL("Loading: %1: %2", msStrategyDisplayName, msUniqueID)

            'Open settings ini file
            oIni = New CIni(sStrategy, msUniqueID, sStrategyPassWord, oDB)

            'Connect to dat file
            If oDB Is Nothing Or oADOConn Is Nothing Then
                oADO = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sStrategy, sStrategyPassWord)
            Else
                oADO = New CADOConnection(oADOConn)
            End If

            ' A supplied connection may already be open, so only a closed one is opened here.
            If oADO.State = ConnectionState.Closed Then oADO.Open()

            'Apply Settings
            ApplySettings(oIni, IO.Path.GetFileNameWithoutExtension(sStrategy))
            ' Built after ApplySettings and bound to msStrategyPath rather than to any supplied
            ' connection.
            moTradeScope = New CTradeScope(msUniqueID, msStrategyPath, True)
            moTradeScope.Initialize(True)

            ' 1/1/1970 is the ApplySettings default for a missing SettingsDate. A block that never
            ' stored a date therefore gets the current time, written back to the ini at once.
            If mdSettingsDate = #1/1/1970# Then
                mdSettingsDate = Now
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            'Close connection
            oADO.Close()
            oADO.Dispose()
            oADO = Nothing

            ' Cleared because the fields now match the stored ini.
            mbDirty = False

            oIni.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes this block's settings into the ini of the file at sPath. With bReSave, the whole
    ''' block is copied into that file: the scope is rebuilt against sPath, its settings come from
    ''' moSettingsIni, its tables are recreated, and they are filled from the stored tables. Without
    ''' bReSave, only the block's own keys are written and read back.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sNativeStack As String = String.Empty
        Try
            ' The target ini is keyed by the block id in the file being saved to, which can differ
            ' from msStrategyPath.
            Dim oIni As New CIni(sPath, msUniqueID)

            goProcess.ProcessMajor = TL("Saving: %1: %2", IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)
            ' A changed block gets a new date before SaveINISettings writes SettingsDate.
            If mbDirty = True Then mdSettingsDate = Now

            If bReSave = True Then
                'If the ini was never set then open it
                Dim bInitialized As Boolean = (moSettingsIni Is Nothing)
                Dim oStratDB As CADOConnection = Nothing
                If bInitialized = True Then
                    moSettingsIni = New CIni(msStrategyPath, msUniqueID)

                    ' This connection reads the source tables. The connection opened below writes
                    ' to the target file.
                    oStratDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
                    oStratDB.Open()
                End If

                ' The new scope is bound to the target file. It takes its settings from the source
                ' ini and writes them into the target ini.
                moTradeScope = New CTradeScope(msUniqueID, sPath, True)
                moTradeScope.LoadINISettings(moSettingsIni)
                moTradeScope.SaveINISettings(oIni)

                Dim oDB As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
                Dim dt As DataTable

                ' DeleteData runs before the target connection opens and CreateAllTables rebuilds
                ' the tables there.
                moTradeScope.DeleteData()

                oDB.Open()

                moTradeScope.CreateAllTables(oDB, True)

                oDB.Close()

                Dim sTableName As String
                Dim sSQL As String

                ' Each copy follows the same steps. It refreshes the table from the strategy file
                ' when bInitialized is True and the table exists there, and skips a table that is
                ' still Nothing. Otherwise it writes the CopyAdd result to the same-named table in
                ' the target file and then disposes that result.
                sTableName = msUniqueID & "_Measurements"
                sSQL = "SELECT * FROM [" & sTableName & "]"
                If bInitialized = True Then
                    If oStratDB.TableExists(sTableName) = True Then mdtMeasurements = oStratDB.GetDataTable(sSQL, sTableName)
                End If
                If mdtMeasurements IsNot Nothing Then
                    dt = CADOConnection.CopyAdd(mdtMeasurements)
                    oDB.Update(dt, sSQL)
                    dt.Dispose()
                    dt = Nothing
                End If

                sTableName = msUniqueID & "_SystemParams"
                sSQL = "SELECT * FROM [" & sTableName & "]"
                If bInitialized = True Then
                    If oStratDB.TableExists(sTableName) = True Then mdtParameters = oStratDB.GetDataTable(sSQL, sTableName)
                End If
                If mdtParameters IsNot Nothing Then
                    dt = CADOConnection.CopyAdd(mdtParameters)
                    oDB.Update(dt, sSQL)
                    dt.Dispose()
                    dt = Nothing
                End If

                ' This runs after the measurement and parameter rows are in the target file. The
                ' Data, Grid and Lookup copies come only after CreateTrainingTables.
                moTradeScope.Initialize(False) 'Need to bootstrap from ini.
                moTradeScope.CreateTrainingTables(oDB)

                sTableName = msUniqueID & "_Data"
                sSQL = "SELECT * FROM [" & sTableName & "]"
                If bInitialized = True Then
                    If oStratDB.TableExists(sTableName) = True Then mdtData = oStratDB.GetDataTable(sSQL, sTableName)
                End If
                If mdtData IsNot Nothing Then
                    dt = CADOConnection.CopyAdd(mdtData)
                    oDB.Update(dt, sSQL)
                    dt.Dispose()
                    dt = Nothing
                End If

                sTableName = msUniqueID & "_Grid"
                sSQL = "SELECT * FROM [" & sTableName & "]"
                If bInitialized = True Then
                    If oStratDB.TableExists(sTableName) = True Then mdtGrid = oStratDB.GetDataTable(sSQL, sTableName)
                End If
                If mdtGrid IsNot Nothing Then
                    dt = CADOConnection.CopyAdd(mdtGrid)
                    oDB.Update(dt, sSQL)
                    dt.Dispose()
                    dt = Nothing
                End If

                sTableName = msUniqueID & "_Lookup"
                sSQL = "SELECT * FROM [" & sTableName & "]"
                If bInitialized = True Then
                    If oStratDB.TableExists(sTableName) = True Then mdtLookup = oStratDB.GetDataTable(sSQL, sTableName)
                End If
                If mdtLookup IsNot Nothing Then
                    dt = CADOConnection.CopyAdd(mdtLookup)
                    oDB.Update(dt, sSQL)
                    dt.Dispose()
                    dt = Nothing
                End If

                oDB.Dispose()
                oDB = Nothing

                ' Only the branch that opened the strategy connection closes it. It then waits one
                ' second before the target ini is written.
                If bInitialized = True Then
                    oStratDB.Close()
                    oStratDB.Dispose()
                    oStratDB = Nothing
                    Threading.Thread.Sleep(1000)
                End If

                ' Both branches end by writing the block's General keys into the target ini.
                SaveINISettings(oIni)

            Else
                ' The values are written and read straight back, so the fields match what the ini
                ' now holds.
                SaveINISettings(oIni)
                ApplySettings(oIni, IO.Path.GetFileNameWithoutExtension(sPath))
            End If

            mbDirty = False

            oIni.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passes Nothing for delAddParam, so the dialog gets no parameter callback.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing, delAddBlock)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the settings dialog loaded with the current values. On OK, the values are copied back
    ''' into the fields, the block is marked dirty and dated, and a fresh CTradeScope is built for
    ''' msStrategyPath. Cancel leaves the fields and the scope untouched. Returns whether OK was
    ''' pressed, or False when an exception is caught.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            Dim oForm As New frmBlockTradeScope
            Dim oDlgIni As CIni
            Dim oIni As CIni = New CIni
            Dim bResult As Boolean
            Dim sSymbol As String

            sSymbol = msSymbol
            ' Kept on the block. When it is set, the dialog receives this block's
            ' AddStrategyFinderParameters instead of the caller's delegate; otherwise the dialog
            ' receives Nothing.
            mdelAddParam = delAddParam
            oForm.BlockReadOnly = BlockReadOnly


            SaveINISettings(oIni)

            Dim _delAddparam As DelegateAddStrategyFinderParameter = Nothing
            If mdelAddParam IsNot Nothing Then
                _delAddparam = AddressOf AddStrategyFinderParameters
            End If

            ' The argument order matches GetValues below and AnalyzeHistorical: long values run
            ' top then bottom, and short values run bottom then top.
            oForm.Initialize(msUniqueID, msStrategyPath, _
                             mbSymbol, _
                             mnLongSegmentTop, _
                             mfLongCutoffTop, _
                             mnLongSegmentBottom, _
                             mfLongCutoffBottom, _
                             mnLongMinSamples, _
                             mnShortSegmentBottom, _
                             mfShortCutoffBottom, _
                             mnShortSegmentTop, _
                             mfShortCutoffTop, _
                             mnShortMinSamples, _
                             _delAddparam)

            ' ShowDialog is modal, so the rest of the method waits for the user to close the form.
            bResult = (oForm.ShowDialog = System.Windows.Forms.DialogResult.OK)

            If bResult = True Then
                ' GetValues writes the edited values into the fields it is given.
                oForm.GetValues(mbSymbol, _
                                mnLongSegmentTop, mfLongCutoffTop, mnLongSegmentBottom, mfLongCutoffBottom, mnLongMinSamples, _
                                mnShortSegmentBottom, mfShortCutoffBottom, mnShortSegmentTop, mfShortCutoffTop, mnShortMinSamples)

                oDlgIni = New CIni
                SaveINISettings(oDlgIni)

                mbDirty = True

                ' A new scope for the strategy path replaces any previous one after each accepted
                ' edit.
                moTradeScope = New CTradeScope(msUniqueID, msStrategyPath, True)
                moTradeScope.Initialize(False) 'Need to bootstrap from ini.

                mdSettingsDate = Now
            End If

            oForm.Dispose()
            EditSettingsEx = bResult

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Drops the table named exactly msUniqueID and the five suffixed tables, where they exist,
    ''' then deletes this block's scripts. The Finally closes the connection even if a drop fails,
    ''' but that failure still skips the script deletion, because the exception leaves the outer
    ''' Try.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sNativeStack As String = String.Empty
        Try
            Dim oDB As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            Dim sTableName As String
            Dim sScriptName As String

            oDB.Open()
            Try
                sTableName = msUniqueID
                If oDB.TableExists(sTableName) = True Then oDB.ExecuteNonQuery("DROP TABLE [" & sTableName & "]")

                sTableName = msUniqueID & "_Data"
                If oDB.TableExists(sTableName) = True Then oDB.ExecuteNonQuery("DROP TABLE [" & sTableName & "]")

                sTableName = msUniqueID & "_Grid"
                If oDB.TableExists(sTableName) = True Then oDB.ExecuteNonQuery("DROP TABLE [" & sTableName & "]")

                sTableName = msUniqueID & "_Lookup"
                If oDB.TableExists(sTableName) = True Then oDB.ExecuteNonQuery("DROP TABLE [" & sTableName & "]")

                sTableName = msUniqueID & "_Measurements"
                If oDB.TableExists(sTableName) = True Then oDB.ExecuteNonQuery("DROP TABLE [" & sTableName & "]")

                sTableName = msUniqueID & "_SystemParams"
                If oDB.TableExists(sTableName) = True Then oDB.ExecuteNonQuery("DROP TABLE [" & sTableName & "]")
            Finally
                oDB.Close()
                oDB.Dispose()
            End Try

            ' For a file Alpha.vtd and block id B7, the call gets "Alpha" and ScriptNameFix of
            ' "Alpha_B7_".
            sScriptName = IO.Path.GetFileNameWithoutExtension(sPath)

            CStrategyManager.DeleteScriptsOfThisBlock(sScriptName, CIDE.ScriptNameFix(sScriptName & "_" & msUniqueID & "_"))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the timeframe list with nNumPCs periods, keyed by CPeriod, with a new CPeriod as
    ''' the comparer and nNumPCs as the capacity; zero gives an empty list. Both arrays need at
    ''' least nNumPCs entries, and SortedList.Add throws on a period equal to one already added.
    ''' Analyze passes this list to AnalyzeHistorical.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Dim sNativeStack As String = String.Empty
        Try
            Dim nIndex As Integer
            Dim oPeriod As CPeriod

            mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
            For nIndex = 0 To nNumPCs - 1
                oPeriod = New CPeriod(anPeriodicity.GetValue(nIndex), anCompression.GetValue(nIndex))
                mcolTimeframes.Add(oPeriod, oPeriod)
            Next nIndex

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the tunable names with their field types. SortedList.Add throws if colList already
    ''' holds one of these names.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim sNativeStack As String = String.Empty
        Try
            colList.Add("VoteMethod", enuFieldType.enuFieldTypeLong)
            colList.Add("Long Segment Top", enuFieldType.enuFieldTypeLong)
            colList.Add("Long Cutoff Top", enuFieldType.enuFieldTypeSingle)
            colList.Add("Long Segment Bottom", enuFieldType.enuFieldTypeLong)
            colList.Add("Long Cutoff Bottom", enuFieldType.enuFieldTypeSingle)
            colList.Add("Long Min Samples", enuFieldType.enuFieldTypeLong)
            colList.Add("Short Segment Top", enuFieldType.enuFieldTypeLong)
            colList.Add("Short Cutoff Top", enuFieldType.enuFieldTypeSingle)
            colList.Add("Short Segment Bottom", enuFieldType.enuFieldTypeLong)
            colList.Add("Short Cutoff Bottom", enuFieldType.enuFieldTypeSingle)
            colList.Add("Short Min Samples", enuFieldType.enuFieldTypeLong)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only keys present in colList overwrite a field; absent keys leave their fields unchanged.
    ''' With Option Strict Off, each value is converted late-bound to the field's type, and a value
    ''' that cannot convert throws. The settings date is stamped even when no key matched.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim sNativeStack As String = String.Empty
        Try
            If colList.Contains("Symbol Based") = True Then mbSymbol = colList.Item("Symbol Based")
            If colList.Contains("Long Segment Top") = True Then mnLongSegmentTop = colList.Item("Long Segment Top")
            If colList.Contains("Long Cutoff Top") = True Then mfLongCutoffTop = colList.Item("Long Cutoff Top")
            If colList.Contains("Long Segment Bottom") = True Then mnLongSegmentBottom = colList.Item("Long Segment Bottom")
            If colList.Contains("Long Cutoff Bottom") = True Then mfLongCutoffBottom = colList.Item("Long Cutoff Bottom")
            If colList.Contains("Long Min Samples") = True Then mnLongMinSamples = colList.Item("Long Min Samples")
            If colList.Contains("Short Segment Top") = True Then mnShortSegmentTop = colList.Item("Short Segment Top")
            If colList.Contains("Short Cutoff Top") = True Then mfShortCutoffTop = colList.Item("Short Cutoff Top")
            If colList.Contains("Short Segment Bottom") = True Then mnShortSegmentBottom = colList.Item("Short Segment Bottom")
            If colList.Contains("Short Cutoff Bottom") = True Then mfShortCutoffBottom = colList.Item("Short Cutoff Bottom")
            If colList.Contains("Short Min Samples") = True Then mnShortMinSamples = colList.Item("Short Min Samples")

            mdSettingsDate = Now
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        Dim sNativeStack As String = String.Empty
        Try


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only the left button (1) acts: with no shift it calls DoAssistant, and with shift value 1 it
    ''' calls DoVoteProbe for the clicked record. Any other button or shift state does nothing.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, _
                                   ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, _
                                   ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim sNativeStack As String = String.Empty
        Try
            If nButton = 1& And nShift = 0 Then
                DoAssistant()
            ElseIf nButton = 1& And nShift = 1 Then
                DoVoteProbe(oDP, oSignals, lRec)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing and leaves bValidParams as the caller set it.
    ''' </summary>
    Public Overrides Function GetParametersOfRightClickedItem(ByVal sUniqueId As String, ByVal sName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oResults As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal bSystem As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByRef bValidParams As Boolean) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            GetParametersOfRightClickedItem = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, _
                                    ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, _
                                    ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        Dim sNativeStack As String = String.Empty
        Try


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the TradeScope2 authorisation is off or no scope exists, leaving oSignals
    ''' as passed. Otherwise the scope analyzes records lStartRec through lStartRec + lNumRec - 1;
    ''' for example, start 100 with 50 records covers 100 to 149.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Dim sNativeStack As String = String.Empty
        Try
            If goSecurity.AuthorizedTradeScope2 = False Then Exit Sub

            If moTradeScope Is Nothing Then Exit Sub
            If moTradeScope.AnalyzeHistorical(oDP, mbSymbol, _
                                              mnLongSegmentTop, mfLongCutoffTop, mnLongSegmentBottom, mfLongCutoffBottom, mnLongMinSamples, _
                                              mnShortSegmentBottom, mfShortCutoffBottom, mnShortSegmentTop, mfShortCutoffTop, mnShortMinSamples, _
                                              lStartRec, lStartRec + lNumRec - 1, mcolTimeframes, oSignals) = False Then

                'this has failed, no signals were produced... this is a problem.  Fill the signals with ZEROS
                oSignals.SetVoteLine(oDP.Periodicity, oDP.Compression, oDP.NumRec, 0)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Function NoOptimization() As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            NoOptimization = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes the fourteen General keys that ApplySettings reads, so a new setting needs a key in
    ''' both methods. Called with the strategy ini on save, and with in-memory inis in
    ''' EditSettingsEx and GetObjectData.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As CIni)
        Const sSection As String = "General"

        oIni.SaveData(sSection, "SymbolBased", mbSymbol)
        oIni.SaveData(sSection, "LongSegmentTop", mnLongSegmentTop)
        oIni.SaveData(sSection, "LongCutoffTop", mfLongCutoffTop)
        oIni.SaveData(sSection, "LongSegmentBottom", mnLongSegmentBottom)
        oIni.SaveData(sSection, "LongCutoffBottom", mfLongCutoffBottom)
        oIni.SaveData(sSection, "LongMinSamples", mnLongMinSamples)
        oIni.SaveData(sSection, "ShortSegmentTop", mnShortSegmentTop)
        oIni.SaveData(sSection, "ShortCutoffTop", mfShortCutoffTop)
        oIni.SaveData(sSection, "ShortSegmentBottom", mnShortSegmentBottom)
        oIni.SaveData(sSection, "ShortCutoffBottom", mfShortCutoffBottom)
        oIni.SaveData(sSection, "ShortMinSamples", mnShortMinSamples)
        oIni.SaveData(sSection, "Symbol", msSymbol)
        oIni.SaveData(sSection, "TimeFrame", mnTimeframe)
        oIni.SaveData(sSection, "SettingsDate", mdSettingsDate)
    End Sub
    Friend ReadOnly Property HigherTimeframesMethod() As enuHigherTimeframesMethod
        Get
            HigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign
        End Get
    End Property

    ''' <summary>
    ''' Reads the same fourteen keys and falls back to defaults when a key is missing. The defaults
    ''' are: segments 1; long cutoffs 80 top and 100 bottom; short cutoffs 100 top and 80 bottom; 25
    ''' min samples; generic rather than symbol mode; empty symbol; timeframe 0; and 1/1/1970 for
    ''' the date. sStrategy is not read.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni, ByVal sStrategy As String)
        Const sSection As String = "General"

        mbSymbol = oIni.LoadData(sSection, "SymbolBased", False)
        mnLongSegmentTop = oIni.LoadData(sSection, "LongSegmentTop", 1)
        mfLongCutoffTop = oIni.LoadData(sSection, "LongCutoffTop", 80.0)
        mnLongSegmentBottom = oIni.LoadData(sSection, "LongSegmentBottom", 1)
        mfLongCutoffBottom = oIni.LoadData(sSection, "LongCutoffBottom", 100.0)
        mnLongMinSamples = oIni.LoadData(sSection, "LongMinSamples", 25)
        mnShortSegmentTop = oIni.LoadData(sSection, "ShortSegmentTop", 1)
        mfShortCutoffTop = oIni.LoadData(sSection, "ShortCutoffTop", 100.0)
        mnShortSegmentBottom = oIni.LoadData(sSection, "ShortSegmentBottom", 1)
        mfShortCutoffBottom = oIni.LoadData(sSection, "ShortCutoffBottom", 80.0)
        mnShortMinSamples = oIni.LoadData(sSection, "ShortMinSamples", 25)
        msSymbol = oIni.LoadData(sSection, "Symbol", "")
        mnTimeframe = oIni.LoadData(sSection, "TimeFrame", 0)
        mdSettingsDate = oIni.LoadData(sSection, "SettingsDate", #1/1/1970#)
    End Sub

    Private Sub DoAssistant()

    End Sub

    Private Sub DoVoteProbe(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer)

    End Sub
#End Region

#Region " IDisposable Support "
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
#End Region

End Class

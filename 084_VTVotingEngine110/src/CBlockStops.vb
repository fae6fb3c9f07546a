' Keeps a block's stops, their parameters and its entry and re-entry parameters in four
' DataTables, and its entry, exit and re-entry execution choices in three structures. The tables
' live in a database file as tables named after the block's unique ID. LoadSettings opens the
' database, creates any missing tables, checks and updates them and loads the stops, then reads
' the execution choices through CIni in ApplySettings. SaveSettings writes the four tables and the
' CIni settings back. EditSettingsEx lets a dialog change copies of the tables, and swaps the
' copies in only on OK. Serialization carries the same four tables plus an in-memory CIni holding
' the settings.
Imports ZenveLor
Imports VelnoMex
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Security.Permissions

<Serializable()> _
Partial Public Class CBlockStops
    Inherits CStrategyBlockBase
    Implements IDisposable, ISerializable

#Region " PO Properties "

#Region " Properties "
    Private msLastSymbol As String
    ''' <summary>
    ''' Exit cache; the constructor takes mbCacheExits from the global gbCacheExits and calls
    ''' ResetCachedStops before anything else runs.
    ''' </summary>
    Private matExits() As tCachedExits
    Private mnNumCachedExits As Integer
    Private mbCacheExits As Boolean
    Private mbUseEntries As Boolean
    ''' <summary>
    ''' Values are TypeStopInfo entries; Stops returns the stop objects they hold.
    ''' </summary>
    Private mcolStops As SortedList
    Private mbReversingSignals As Boolean
    Private mtEntryExecution As TypeEntryExecution
    Private mtExitExecution As TypeExitExecution
    Private mtReEntryExecution As TypeReEntryExecution
    ''' <summary>
    ''' mdtStops and mdtParameters are related inside mdsData through their "Stop" columns, so the
    ''' DataSet is rebuilt whenever either table is replaced.
    ''' </summary>
    Private mdtStops As DataTable
    Private mdtParameters As DataTable
    Private mdtEntryParameters As DataTable
    Private mdtReEntryParameters As DataTable
    Private mdsData As DataSet
    Private moVote As CBlockVoting
    Private msStrategyPath As String
    Private msStrategyDisplayName As String
    Private msStrategyPassWord As String
    ''' <summary>
    ''' True on every new block; nothing in this class changes it.
    ''' </summary>
    Private mbMechanicalExits As Boolean
#End Region


    'This is HACKY for passing along information
    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
        ' Sets the defaults that the deserializing constructor and LoadSettings then overwrite, so
        ' every field has a value even if loading fails partway.
        moVote = New CBlockVoting
        mcolStops = New SortedList
        mbCacheExits = gbCacheExits
        mbMechanicalExits = True
        ResetCachedStops()
        InitDefaultEntryExecution()
        InitDefaultExitExecution()
        InitDefaultReEntryExecution()
    End Sub

    ''' <summary>
    ''' Runs the default constructor first, then replaces the tables with the serialized ones. The
    ''' key names must match those written in GetObjectData.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)

        Me.New()

        mdtStops = CType(oData.GetValue("mdtStops", GetType(DataTable)), DataTable)
        mdtParameters = CType(oData.GetValue("mdtParameters", GetType(DataTable)), DataTable)
        mdtEntryParameters = CType(oData.GetValue("mdtEntryParameters", GetType(DataTable)), DataTable)
        mdtReEntryParameters = CType(oData.GetValue("mdtReEntryParameters", GetType(DataTable)), DataTable)

        ' The DataSet is not serialized, so the relation between stops and parameters is rebuilt
        ' over the restored tables.
        mdsData = CADOConnection.ConnectTables("Parameters", mdtStops, "Stop", mdtParameters, "Stop")

        Dim oIni As CIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)

        ' Runs only after all four tables are assigned, so every step in ApplySettings, InitStops
        ' included, sees the restored tables.
        ApplySettings(oIni)

        'Make sure we save this object since it could be coming back from a Remoting call
        mbDirty = True
        ' Overrides the date that ApplySettings just read from the CIni, so this order must stay.
        mdSettingsDate = Now

    End Sub

    ''' <summary>
    ''' Writes the four tables under fixed keys, plus a CIni with no file behind it that
    ''' SaveINISettings fills with the execution settings.
    ''' </summary>
    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

        'This is HACKY for passing along information
        Dim oIni As CIni = New CIni
        oData.AddValue("mdtStops", mdtStops, GetType(DataTable))
        oData.AddValue("mdtParameters", mdtParameters, GetType(DataTable))
        oData.AddValue("mdtEntryParameters", mdtEntryParameters, GetType(DataTable))
        oData.AddValue("mdtReEntryParameters", mdtReEntryParameters, GetType(DataTable))
        SaveINISettings(oIni)
        oData.AddValue("oIni", oIni, GetType(CIni))

    End Sub

#End Region

    ''' <summary>
    ''' Builds a new list on each call, in the SortedList's key order, skipping entries whose oStop
    ''' is Nothing. Adding to or removing from the result does not change mcolStops.
    ''' </summary>
    Friend ReadOnly Property Stops() As List(Of CStopBase)
        Get
            Dim colStops As New List(Of CStopBase)
            For Each oInfo As TypeStopInfo In mcolStops.Values
                If Not oInfo.oStop Is Nothing Then colStops.Add(oInfo.oStop)
            Next
            Return colStops
        End Get
    End Property

#Region " Block Methods "

    ''' <summary>
    ''' Returns a fixed text. As in every member below, an exception is caught only when
    ''' FilterNativeException accepts it; it is then logged and the member returns its type's
    ''' default (Nothing, 0 or False).
    ''' </summary>
    Public Overrides Function Name() As String
        Dim sSource As String = String.Empty
        Try

            Return "Orders"

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds a two-line summary: the entry method, then either "Market Reversal", the stop count
    ''' or one stop's details. Example: three enabled rows and one disabled row give the entry text
    ''' followed by the stop text with 3.
    ''' </summary>
    Public Overrides Function Description() As String
        Dim sSource As String = String.Empty
        Try

            Dim sDefault As String = TL("%1 Stops", "0")
            Dim oRow As DataRow
            Dim nNumStops As Integer
            Dim sEnter As String = ""

            ' No Case Else, so any other execution value leaves the entry text empty.
            Select Case mtEntryExecution.mnExecution

                Case enumEntryExecution.enuLimitRange
                    sEnter = TL("Limit Range")

                Case enumEntryExecution.enuMarketOnClose
                    sEnter = TL("Market on Close")

                Case enumEntryExecution.enuMarketOnOpen
                    sEnter = TL("Market on Open")

                Case enumEntryExecution.enuMarketRange
                    sEnter = TL("Market Range")

                Case enumEntryExecution.enuSWLevel
                    sEnter = TL("Signal Watch Level")

            End Select

            ' The " (R)" suffix marks re-entry and is added before either branch below uses
            ' sEnter.
            If mtReEntryExecution.mnExecution = enumReEntryExecution.enuReEnter Then sEnter = sEnter & TL(" (R)")

            ' With a market-reversal exit the stops are not counted at all.
            If mtExitExecution.mnExecution = enumExitExecution.enuMarketReversal Then

                Return sEnter & ControlChars.CrLf & TL("Market Reversal")

            Else

                If Not mdtStops Is Nothing Then
                    For Each oRow In mdtStops.Rows
                        ' Reading Item on a deleted row throws, so deleted rows are skipped before
                        ' Enabled is read.
                        If Not oRow.RowState = DataRowState.Deleted Then
                            If CBool(oRow.Item("Enabled")) = True Then nNumStops += 1
                        End If
                    Next
                End If

                ' With no enabled stops, the default text is returned without the entry line.
                If nNumStops = 0 Then
                    Return sDefault
                ElseIf nNumStops > 1 Then
                    Return sEnter & ControlChars.CrLf & TL("%1 Stops", nNumStops.ToString)
                Else
                    ' Exactly one enabled stop: its details come from GetStopDetails instead of a
                    ' count.
                    Return sEnter & ControlChars.CrLf & GetStopDetails(mdtStops)
                End If

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
        End Try

    End Function

    Public Overrides Function LongDescription() As String
        Dim sSource As String = String.Empty
        Try

            Return "Evaluates signals and executes orders"

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
        End Try

    End Function

    ''' <summary>
    ''' Symbol and Timeframe return fixed empty values: "" and 0.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sSource As String = String.Empty
            Try

                Return ""

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sSource As String = String.Empty
            Try

                Return 0

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' These flags are constants for this block type: multiple connections, a vote and use as last
    ''' block are allowed; tracks and filters are not.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sSource As String = String.Empty
            Try

                Return True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sSource As String = String.Empty
            Try

                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sSource As String = String.Empty
            Try

                Return True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sSource As String = String.Empty
            Try

                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            Dim sSource As String = String.Empty
            Try

                Return True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Passes Nothing for the database and connection, so the overload below opens its own
    ''' connection on sStrategyPath.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sSource As String = String.Empty
        Try

            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' When either oDB or oADOConn is missing, the block opens its own connection on sStrategyPath.
    ''' Otherwise it takes its path from oDB.Name and wraps the given connection.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDb.OleDbConnection)
        Dim sSource As String = String.Empty
        Try

            If oDB Is Nothing Or oADOConn Is Nothing Then
                msStrategyPath = sStrategyPath
            Else
                msStrategyPath = oDB.Name
            End If
            ' Example: a path ending in "Trend.mdb" gives "Trend" for the progress text.
            msStrategyDisplayName = System.IO.Path.GetFileNameWithoutExtension(msStrategyPath)
            goProcess.ProcessMajor = TL("Loading: %1: %2", msStrategyDisplayName, msUniqueID)
            msStrategyPassWord = sStrategyPassWord
            Dim bCreatedNewTable As Boolean
            ' Settings are read and written under this block's unique ID in the strategy file.
            Dim oIni As New CIni(msStrategyPath, msUniqueID, sStrategyPassWord, oDB)
            Dim oConn As CADOConnection
            If oDB Is Nothing Or oADOConn Is Nothing Then
                oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath, msStrategyPassWord)
            Else
                oConn = New CADOConnection(oADOConn)
            End If
            Try
                ' A passed-in connection may already be open, so it is opened only when closed.
                If oConn.State = ConnectionState.Closed Then oConn.Open()
                ' True only when the Stops table itself had to be created; UpdateStops receives
                ' this flag.
                bCreatedNewTable = CreateAllTables(oConn)
                CheckVersion(oIni, oConn, sResultsPath)
                ValidateTables(oConn)
                ' When UpdateStops reports a change, the stored settings date is refreshed before
                ' ApplySettings reads it.
                If UpdateStops(oConn, bCreatedNewTable) Then
                    oIni.SaveData("General", "SettingsDate", Now)
                End If
                LoadStops(oConn)
                ' Setting oConn to Nothing stops the Finally block from closing it a second time.
                ' ApplySettings then runs with the database already closed.
                oConn.Close()
                oConn.Dispose()
                oConn = Nothing
                ApplySettings(oIni)
                ' 1/1/1970 is the default ApplySettings gets when no date is stored. A first load
                ' therefore stamps the current time and saves it.
                If mdSettingsDate = #1/1/1970# Then
                    mdSettingsDate = Now
                    oIni.SaveData("General", "SettingsDate", mdSettingsDate)
                End If
            Finally
                ' Reached only when an exception skipped the normal close. The CIni is disposed on
                ' both paths.
                If Not oConn Is Nothing Then
                    oConn.Close()
                    oConn.Dispose()
                End If
                oIni.Dispose()
            End Try
            ' Only reached when loading succeeded, so a failed load leaves mbDirty as it was.
            mbDirty = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates each of the four tables that is missing, but the result reports only the Stops
    ''' table. Example: Stops present and Parameters missing creates Parameters and returns False.
    ''' </summary>
    Private Function CreateAllTables(ByVal oConn As CADOConnection) As Boolean

        Dim bCreatedNewTable As Boolean
        If oConn.TableExists(msUniqueID & "_Stops") = False Then
            CreateStopsTable(oConn)
            bCreatedNewTable = True
        End If
        If oConn.TableExists(msUniqueID & "_Parameters") = False Then CreateParametersTable(oConn)
        If oConn.TableExists(msUniqueID & "_EntryParameters") = False Then CreateEntryParametersTable(oConn)
        If oConn.TableExists(msUniqueID & "_ReEntryParameters") = False Then CreateReEntryParametersTable(oConn)
        Return bCreatedNewTable

    End Function

    ''' <summary>
    ''' Order: entry, exit and re-entry settings, then the stops, then the settings date.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni)

        InitEntryExecution(oIni)
        InitExitExecution(oIni)
        InitReEntryExecution(oIni)
        InitStops()
        mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)

    End Sub

    ''' <summary>
    ''' With bReSave, sPath need not be the file the block was loaded from. The tables are created
    ''' there first, and the results of CopyAdd are written instead of the tables themselves. The
    ''' other branch relies on the tables existing and reapplies the settings afterwards.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sSource As String = String.Empty
        Try

            Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            Dim oIni As New CIni(sPath, msUniqueID)
            goProcess.ProcessMajor = TL("Saving: %1: %2", IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)
            Dim sSQL As String
            ' The date is updated before anything is written, so whatever is saved after this line
            ' sees the new time.
            If mbDirty Then mdSettingsDate = Now
            If bReSave Then
                oConn.Open()
                CreateAllTables(oConn)
                oConn.Close()
                'save Stops
                sSQL = "SELECT * FROM [" & msUniqueID & "_Stops] ORDER BY Name ASC"
                oConn.Update(CADOConnection.CopyAdd(mdtStops), sSQL)
                'save Parameters
                sSQL = "SELECT * FROM [" & msUniqueID & "_Parameters] ORDER BY Name ASC"
                oConn.Update(CADOConnection.CopyAdd(mdtParameters), sSQL)
                'Save Entry Parameters
                sSQL = "SELECT * FROM [" & msUniqueID & "_EntryParameters] ORDER BY Name ASC"
                oConn.Update(CADOConnection.CopyAdd(mdtEntryParameters), sSQL)
                'Save ReEntry Parameters
                sSQL = "SELECT * FROM [" & msUniqueID & "_ReEntryParameters] ORDER BY Name ASC"
                oConn.Update(CADOConnection.CopyAdd(mdtReEntryParameters), sSQL)
                SaveINISettings(oIni)
            Else
                'save Stops
                sSQL = "SELECT * FROM [" & msUniqueID & "_Stops] ORDER BY Name ASC"
                oConn.Update(mdtStops, sSQL)
                'save Parameters
                sSQL = "SELECT * FROM [" & msUniqueID & "_Parameters] ORDER BY Name ASC"
                oConn.Update(mdtParameters, sSQL)
                'Save Entry Parameters
                sSQL = "SELECT * FROM [" & msUniqueID & "_EntryParameters] ORDER BY Name ASC"
                oConn.Update(mdtEntryParameters, sSQL)
                'Save ReEntry Parameters
                sSQL = "SELECT * FROM [" & msUniqueID & "_ReEntryParameters] ORDER BY Name ASC"
                oConn.Update(mdtReEntryParameters, sSQL)
                SaveINISettings(oIni)
                ApplySettings(oIni)
            End If
            oIni.Dispose()
            ' Cleared only when every write succeeded; an exception jumps to the Catch with
            ' mbDirty unchanged.
            mbDirty = False
            oConn.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' delAddBlock is not forwarded; EditSettingsEx receives Nothing for both delegates.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
        Dim sSource As String = String.Empty
        Try

            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' The dialog edits copies of the four tables, so Cancel leaves the block's tables and DataSet
    ''' untouched.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
        Dim sSource As String = String.Empty
        Try

            Dim oForm As New frmBlockStops
            Dim oIniCurrent As New CIni
            Dim oIniNew As New CIni
            mdelAddParam = delAddParam

            Dim dtLocStops As DataTable = mdtStops.Copy
            Dim dtLocParameters As DataTable = mdtParameters.Copy
            Dim dtLocEntryParameters As DataTable = mdtEntryParameters.Copy
            Dim dtLocReEntryParameters As DataTable = mdtReEntryParameters.Copy

            ' The relation is rebuilt over the copies so the dialog edits stops and parameters
            ' together.
            Dim dsLocData As DataSet = CADOConnection.ConnectTables("Parameters", dtLocStops, "Stop", dtLocParameters, "Stop")

            oForm.BlockReadOnly = BlockReadOnly

            Dim delParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter = Nothing
            ' The dialog gets a parameter callback only when the caller supplied one; it goes
            ' through this block's AddStrategyFinderParameters.
            If Not mdelAddParam Is Nothing Then delParam = AddressOf AddStrategyFinderParameters

            ' A snapshot of the settings before editing, compared against the new settings after
            ' OK.
            SaveINISettings(oIniCurrent)
            oForm.Initialize(sPath, msUniqueID, mtEntryExecution.mnEnterTrades, mtEntryExecution.mnExecution, mtEntryExecution.mnOptimizeBy, mtExitExecution.mnExecution, mtExitExecution.mnOptimizeBy, mtReEntryExecution.mnExecution, mtReEntryExecution.mnOptimizeBy, dtLocStops, dtLocParameters, dtLocEntryParameters, dtLocReEntryParameters, delParam)

            Dim bOK As Boolean = (oForm.ShowDialog() = DialogResult.OK)
            If bOK = True Then
                ' GetValues fills the execution fields from the dialog before they are compared.
                oForm.GetValues(mtEntryExecution.mnEnterTrades, mtEntryExecution.mnExecution, mtEntryExecution.mnOptimizeBy, mtExitExecution.mnExecution, mtExitExecution.mnOptimizeBy, mtReEntryExecution.mnExecution, mtReEntryExecution.mnOptimizeBy)
                ' Each check runs only while nothing has been found dirty yet: the settings
                ' comparison first, then each table's changes, then the DataSet's.
                If mbDirty = False Then
                    SaveINISettings(oIniNew)
                    mbDirty = oIniCurrent.CompareTo(oIniNew) <> 0
                End If
                If mbDirty = False Then mbDirty = Not dtLocStops.GetChanges() Is Nothing
                If mbDirty = False Then mbDirty = Not dtLocParameters.GetChanges() Is Nothing
                If mbDirty = False Then mbDirty = Not dtLocEntryParameters.GetChanges() Is Nothing
                If mbDirty = False Then mbDirty = Not dtLocReEntryParameters.GetChanges() Is Nothing
                If mbDirty = False Then mbDirty = Not dsLocData.GetChanges() Is Nothing
                'They are all dirty so just count them all as dirty
                mdtStops = dtLocStops
                mdtParameters = dtLocParameters
                mdtEntryParameters = dtLocEntryParameters
                mdtReEntryParameters = dtLocReEntryParameters
                mdsData = dsLocData

                ' The cached stops are reset because the tables behind them were replaced.
                ResetCachedStops()
            End If
            oForm.Dispose()
            ' False when the dialog was cancelled; an exception also leaves the default False.
            EditSettingsEx = bOK

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Drops the four tables named after the unique ID, plus a table named by the ID alone, each
    ''' only if it exists. The Finally closes the connection even when a drop fails.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sSource As String = String.Empty
        Try

            Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oConn.Open()
            Try
                If oConn.TableExists(msUniqueID & "_Stops") Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Stops]")
                If oConn.TableExists(msUniqueID & "_Parameters") Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Parameters]")
                If oConn.TableExists(msUniqueID & "_EntryParameters") Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_EntryParameters]")
                If oConn.TableExists(msUniqueID & "_ReEntryParameters") Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_ReEntryParameters]")
                If oConn.TableExists(msUniqueID) Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "]")
            Finally
                oConn.Close()
                oConn.Dispose()
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sSource, False)
        End Try
    End Sub

#End Region

End Class

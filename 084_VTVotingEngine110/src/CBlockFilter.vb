' Holds a strategy block of named entry filters, each a long and a short Boolean script with
' numeric parameters, and uses them to strip entry signals the filters reject. LoadSettings
' upgrades older layouts, reads the _Filters06, _Parameters06 and _Conditions06 tables into linked
' DataTables, and ApplySettings rebuilds mcolFilters from them, saving each condition as a script
' wrapped in a CVBAFilter. Analyze hands bars to RunFilters, or RunFiltersDynamic in the
' current-bar higher-timeframe mode, where each enabled filter yields per-bar pass arrays,
' optionally after parameter optimization. CheckConsensus votes the counts and FilterSignals
' clears rejected entries in the child signals. The tables, mcolFilters and the shared
' gcolAllfiltersPath map must stay in step.
Imports ZenveLor
Imports VTVBA110
Imports VelnoMex
Imports System.IO
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports dao

<Serializable()> _
Partial Public Class CBlockFilter
    Inherits CStrategyBlockBase
    Implements IDisposable, ISerializable
    ''' <summary>
    ''' CheckIterations asks for confirmation once the computed iteration count reaches this value:
    ''' min 0, max 100 and increment 0.1 give 1000 iterations and trigger the prompt, while
    ''' increment 0.2 gives 500 and passes silently.
    ''' </summary>
    Private Const ITERATION As Integer = 1000		'if a system has more than 1000 of combination of parameters, a warning will give the user
    Private Const FLT_FLOOR As Single = -3.4028235E+38F
#Region "Enums and Structs"
    ''' <summary>
    ''' The member order fixes the integer values 0 to 3 that the version conversion stores as the
    ''' default of a 'Type' parameter and later uses to index the four moving average names, so this
    ''' order must match those name arrays.
    ''' </summary>
    Private Enum enuMAType
        enuExponential
        enuSimple
        enuTriangular
        enuWeighted
    End Enum

    ''' <summary>
    ''' Chooses the consensus rule in CheckConsensus. It is saved in the INI as an integer under
    ''' FilterMethod and read back with default 0, so reordering members changes the meaning of
    ''' saved strategies, and a missing key gives enuAny.
    ''' </summary>
    Friend Enum enuFilterMethod
        enuAny
        enuPercent
        enuAll
    End Enum

    ''' <summary>
    ''' In-memory form of one filter row with its parameters and compiled condition objects. Being a
    ''' Structure, every For Each variable, DirectCast and collection read yields a copy, so
    ''' changing a stored filter means removing it from mcolFilters and adding the changed copy; the
    ''' arrays inside are references, though, so writes into their elements reach every copy.
    ''' </summary>
    Private Structure TypeFilterInfo
        Public sName As String
        Public bEnabled As Boolean
        Public bOptimize As Boolean
        ''' <summary>
        ''' Condition texts are kept even when no script object was made for them (empty strategy
        ''' name or a text starting with an apostrophe); VBAScriptDeleted and VBAScriptChanged
        ''' search these texts for function calls.
        ''' </summary>
        Public sLongCondition As String
        Public sShortCondition As String
        ''' <summary>
        ''' Paths returned by SaveScript; their file name part also forms the 'VBAFilter.' ProgID
        ''' used by PlotFilter and by the global path map.
        ''' </summary>
        Public sLongPath As String
        Public sShortPath As String
        ''' <summary>
        ''' Nothing when that side has no usable script; CreateFilterData then leaves that side's
        ''' pass array all True, so a missing side blocks nothing.
        ''' </summary>
        Public oLongVBAFunc As CVBAFilter
        Public oShortVBAFunc As CVBAFilter
        ''' <summary>
        ''' Length of every parameter array below; all of them share one index order, ascending by
        ''' parameter name as sorted by ParameterComparator.
        ''' </summary>
        Public nNumParameter As Integer
        Public asParamNames() As String
        Public abOptimize() As Boolean
        Public afMinParam() As Single
        Public afMaxParam() As Single
        Public afIncParam() As Single
        ''' <summary>
        ''' Filled by OptimizeFilter, which first copies afDefParam into it, so parameters the
        ''' optimizer does not vary keep their defaults.
        ''' </summary>
        Public afOptParam() As Single
        Public afDefParam() As Single

        Public Sub New(ByVal sName As String)
            Me.sName = sName
        End Sub

        ''' <summary>
        ''' Copies every field except sName, which the caller sets through the constructor. Arrays
        ''' are assigned, not cloned, so source and target share the same arrays afterwards. With
        ''' bWithVBADelegate the target's own script objects are disposed unless they are the very
        ''' objects being copied, and the source's objects are then shared by both structs.
        ''' </summary>
        Public Shared Sub CopyFilter(ByVal oFromFilter As TypeFilterInfo, _
                                     ByRef oToFilter As TypeFilterInfo, ByVal bWithVBADelegate As Boolean)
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
            If bWithVBADelegate Then
                If Not oToFilter.oLongVBAFunc Is Nothing AndAlso oToFilter.oLongVBAFunc IsNot oFromFilter.oLongVBAFunc Then oToFilter.oLongVBAFunc.Dispose()
                If Not oToFilter.oShortVBAFunc Is Nothing AndAlso oToFilter.oShortVBAFunc IsNot oFromFilter.oShortVBAFunc Then oToFilter.oShortVBAFunc.Dispose()
                oToFilter.oLongVBAFunc = oFromFilter.oLongVBAFunc
                oToFilter.oShortVBAFunc = oFromFilter.oShortVBAFunc
            End If
        End Sub
    End Structure

    ''' <summary>
    ''' Orders DataRows by their ParameterName column with a case-insensitive text comparison, e.g.
    ''' 'close' before 'Periods' before 'volume'. LoadFilterParameters and
    ''' LoadParamsNameWithDefaultValues both sort with it, so the parameter arrays and the generated
    ''' #Param header lines come out in the same order.
    ''' </summary>
    Friend Class ParameterComparator
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                Implements IComparer.Compare
            Return StrComp(CStr(CType(x, DataRow)("ParameterName")), CStr(CType(y, DataRow)("ParameterName")), CompareMethod.Text)
        End Function
    End Class

    ''' <summary>
    ''' Plain carrier for one parameter between data rows, indicator classes and the script header
    ''' builder; fields a source does not supply stay at zero, False or Nothing.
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

    ''' <summary>
    ''' Bundles what FilterOptimizator needs to recompute a filter while the optimizer only knows
    ''' the vote DP: the DP the filter runs on, its record interval, and whether it differs from the
    ''' vote DP so that records must be mapped.
    ''' </summary>
    Private Structure TypeOptimizationInfo
        Public bDiffDP As Boolean
        Public oDPFilter As CNSDPBase
        Public nStartRecFilter As Integer
        Public nNumRecFilter As Integer
    End Structure
#End Region

#Region "Member variables"
    ''' <summary>
    ''' Read by CheckConsensus through VoteFilters and handed to the probe dialog.
    ''' </summary>
    Private mnFilterMethod As enuFilterMethod
    ''' <summary>
    ''' Fraction of passing filters required in enuPercent mode; ApplySettings defaults it to 0.6,
    ''' so with 5 filters at least 3 must pass (3 / 5 = 0.6).
    ''' </summary>
    Private mfFilterPct As Single
    ''' <summary>
    ''' Visual Basic Collection of TypeFilterInfo values keyed by filter name, with keys compared
    ''' without regard to case and indexes starting at 1; InitFilters rebuilds it whenever settings
    ''' are applied.
    ''' </summary>
    Private mcolFilters As Collection
    Private moStops As CBlockStops
    ''' <summary>
    ''' Symbol whose data the filters run on; empty means the vote symbol. Plot skips drawing when
    ''' it is set and differs from the DP symbol.
    ''' </summary>
    Private msSymbol As String
    ''' <summary>
    ''' Signed offset into mcolTimeframes from the vote period's position: 0 runs the filters on the
    ''' vote timeframe, +1 on the next entry of the sorted list.
    ''' </summary>
    Private mnTimeframe As Integer
    ''' <summary>
    ''' Picks the higher-timeframe mode: Analyze uses RunFiltersDynamic only for enuUseCurrentBar
    ''' with a positive mnTimeframe, and the signal conversions receive whether it differs from
    ''' enuAlign.
    ''' </summary>
    Private mnHigherTimeframesMethod As enuHigherTimeframesMethod
    ''' <summary>
    ''' mdtFilters, mdtParameters and mdtConditions mirror the three _06 tables; mdsData holds the
    ''' 'Parameters' and 'Conditions' relations between them that GetChildRows needs, so mdsData
    ''' must be rebuilt whenever the tables are replaced.
    ''' </summary>
    Private mdtFilters As DataTable
    Private mdtParameters As DataTable
    Private mdtConditions As DataTable
    Private mdsData As DataSet
    ''' <summary>
    ''' moStopNBar, moStopNPP, mbReversingSignals and mnOptimizeBy are kept in the INI by
    ''' ctlOptimizationMetrics and edited by the settings dialog; mnOptimizeBy is also the
    ''' optimizer's measure.
    ''' </summary>
    Private moStopNBar As CStopBase
    Private moStopNPP As CStopBase
    Private mbReversingSignals As Boolean
    Private mnOptimizeBy As enuCalculationType
    ''' <summary>
    ''' Set only by LoadSettings; SaveAndCompile and SaveCondition derive script names from it, so
    ''' they need a prior load.
    ''' </summary>
    Private msStrategyPath As String
    Private msStrategyDisplayName As String
#End Region

#Region "Serialization"
    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Rebuilds a block from a serialized BLOB: the three tables come back as stored, their
    ''' relations are made again here, and the general settings are applied from the stored CIni.
    ''' ApplySettings gets an empty strategy name, so LoadFilterConditions keeps the condition texts
    ''' but saves no scripts and creates no CVBAFilter objects. The block is marked dirty, and
    ''' mdSettingsDate is replaced by the current time after ApplySettings has read the stored one.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        Me.New()
        'Set trivial member fields
        mdtFilters = CType(oData.GetValue("mdtFilters", GetType(DataTable)), DataTable)
        mdtParameters = CType(oData.GetValue("mdtParameters", GetType(DataTable)), DataTable)
        mdtConditions = CType(oData.GetValue("mdtConditions", GetType(DataTable)), DataTable)
        'Connect DataTables via a DataSet
        mdsData = CADOConnection.ConnectTables("Parameters", mdtFilters, "Name", mdtParameters, "Name")
        CADOConnection.ConnectTables(mdsData, "Conditions", mdtFilters, "Name", mdtConditions, "Name")

        'Call ApplySettings with the settings stored in the BLOB.
        'mcolFilters created by InitFilters() in ApplySettings()
        Dim ini As CIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)
        ApplySettings(ini, "")
        mbDirty = True

        'Set the date to prevent from recompiling everything
        mdSettingsDate = Now()
    End Sub

    ''' <summary>
    ''' Writes the keys the deserializing constructor reads back, three DataTables plus a CIni
    ''' filled by SaveINISettings; the key names must stay identical on both sides.
    ''' </summary>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Overloads Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        Dim ini As CIni = New CIni
        'Set trivial member fields
        oData.AddValue("mdtFilters", mdtFilters, GetType(DataTable))
        oData.AddValue("mdtParameters", mdtParameters, GetType(DataTable))
        oData.AddValue("mdtConditions", mdtConditions, GetType(DataTable))

        'The other tables are connected to the filters via the block level DataSet.
        'Note that the CIni added to the Blob is added and subsequently GetValue'ed as an object of class CIni, not a DataTable!
        SaveINISettings(ini)
        oData.AddValue("oIni", ini, GetType(CIni))
    End Sub

    ''' <summary>
    ''' Explicit interface implementation that forwards to the protected GetObjectData.
    ''' </summary>
    Private Sub ISerializable_GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData
        Me.GetObjectData(oData, oContext)
    End Sub

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Fixed block type name, also returned by VBAScriptNotifyName. As in every member here, the
    ''' Try exists for the exception filter: an exception FilterNativeException accepts is logged
    ''' with sFn appended, and a function then returns its type's default value.
    ''' </summary>
    Public Overrides Function Name() As String
        Dim sFn As String = String.Empty
        Try

            Return "Filter"
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Function

    ''' <summary>
    ''' Two-line caption: first the enabled-filter count, or the single enabled filter's name, then
    ''' the symbol and the timeframe offset. Example: one enabled filter 'RSI', symbol 'ES' and
    ''' mnTimeframe -2 give 'RSI', a line break, then 'ES, ' followed by TL's text for 'Current %1'
    ''' with ' -2'.
    ''' </summary>
    Public Overrides Function Description() As String
        Dim sFn As String = String.Empty
        Try

            'PURPOSE: Return a description for this block to show the user
            Dim drRow As DataRow
            Dim nEnabled As Integer
            Dim sName As String
            Dim sCurrentTf As String
            Dim sForm As String = "%1 Filters"
            ' Used for zero enabled filters and when mdtFilters is Nothing.
            Dim sDescription0 As String = TL(sForm, "0")

            If mdtFilters Is Nothing Then
                Return sDescription0
            End If
            'Gets how many filters are enabled
            For Each drRow In mdtFilters.Rows
                ' Deleted rows are skipped because reading a column of a deleted DataRow throws.
                If Not drRow.RowState = DataRowState.Deleted Then
                    If CBool(drRow("Enabled")) Then
                        nEnabled = nEnabled + 1
                    End If
                End If
            Next drRow

            If nEnabled > 1 Then
                sName = TL(sForm, nEnabled.ToString)
            ElseIf nEnabled = 1 Then
                'Gets the first enabled filter's name
                For Each drRow In mdtFilters.Rows
                    If Not drRow.RowState = DataRowState.Deleted Then
                        If CBool(drRow("Enabled")) Then
                            sName = CStr(drRow("Name"))
                            Exit For
                        End If
                    End If
                Next drRow
            Else
                sName = sDescription0
            End If

            'Creates the description for the filter
            'Checks if a timeframe exists
            If Not mnTimeframe = 0 Then
                'If there is already a symbol, add a comma
                If Len(msSymbol) > 0 Then
                    sCurrentTf = ", "
                End If
                ' IIf picks ' +' or ' -' by sign and Math.Abs supplies the digits, so +1 becomes '
                ' +1' and -3 becomes ' -3'.
                sCurrentTf = sCurrentTf & TL("Current %1", CType(IIf(mnTimeframe > 0, " +", " -"), String) & Math.Abs(mnTimeframe).ToString)
            End If

            sName = sName & ControlChars.NewLine & msSymbol & sCurrentTf
            Return sName
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Function

    Public Overrides Function LongDescription() As String
        Dim sFn As String = String.Empty
        Try

            Return "Performs entry signal filtering using indicators and operators"
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Function

    ''' <summary>
    ''' Reports no symbol to the base class; the block's own symbol is exposed through SymbolEx.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sFn As String = String.Empty
            Try

                Return ""
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
            End Try
        End Get
    End Property

    Friend ReadOnly Property SymbolEx() As String
        Get
            Return msSymbol
        End Get
    End Property

    ''' <summary>
    ''' Reports no timeframe to the base class; TimeframeEx returns the stored offset.
    ''' </summary>
    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sFn As String = String.Empty
            Try

                Return 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
            End Try
        End Get
    End Property

    Friend ReadOnly Property TimeframeEx() As Integer
        Get
            Return mnTimeframe
        End Get
    End Property

    ''' <summary>
    ''' Fixed capability flags for the strategy editor: a single connection, no tracks, a vote and
    ''' filters.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sFn As String = String.Empty
            Try

                Return False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sFn As String = String.Empty
            Try

                Return False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sFn As String = String.Empty
            Try

                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sFn As String = String.Empty
            Try

                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
            End Try
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Loads from the strategy file itself; passing Nothing for both database objects makes the
    ''' full overload open its own Jet connection.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sFn As String = String.Empty
        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the block from a strategy database. When both oDB and oADOConn are given their
    ''' connection is reused and oDB.Name is the path, otherwise a Jet 4.0 connection is opened on
    ''' sStrategyPath with the password. The order matters: CheckVersion upgrades older layouts,
    ''' CreateAllTables adds missing _06 tables, ValidateTables rejects a wrong schema, LoadFilters
    ''' reads the tables and ApplySettings builds the filters and their scripts. The Finally closes
    ''' and disposes the connection and the CIni even when a step raises.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As Database, ByVal oADOConn As OleDb.OleDbConnection)
        Dim sFn As String = String.Empty
        Try
            Dim oConn As CADOConnection
            Dim sPath As String
            Dim oIni As CIni

            If oDB Is Nothing Or oADOConn Is Nothing Then
                sPath = sStrategyPath
            Else
                sPath = oDB.Name
            End If
            ' Kept for SaveAndCompile and SaveCondition; its file name is also the strategy name
            ' shown in progress text.
            msStrategyPath = sPath
            msStrategyDisplayName = Path.GetFileNameWithoutExtension(sPath)

            goProcess.ProcessMajor = TL("Loading: %1: %2", msStrategyDisplayName, msUniqueID)
            'Create a search object for Ini's
            oIni = New CIni(sPath, msUniqueID, sStrategyPassWord, oDB)

            If oDB Is Nothing Or oADOConn Is Nothing Then
                oConn = New CADOConnection("Provider=""" & "Microsoft.Jet.OLEDB.4.0""" & _
                           ";Jet OLEDB:Engine Type=5" & _
                           ";Jet OLEDB:Compact Without Replica Repair=False" & _
                           ";Jet OLEDB:Create System Database=False" & _
                           ";Jet OLEDB:Database Locking Mode=1" & _
                           ";Jet OLEDB:Don't Copy Locale on Compact=False" & _
                           ";Jet OLEDB:Encrypt Database=False" & _
                           ";Jet OLEDB:Global Bulk Transactions=1" & _
                           ";Jet OLEDB:Global Partial Bulk Ops=2" & _
                           ";Jet OLEDB:Registry Path=" & _
                           ";Jet OLEDB:SFP=False" & _
                           ";Jet OLEDB:System database=" & _
                           ";Extended Properties=" & _
                           ";Mode=Share Deny None" & _
                           ";Persist Security Info=False" & _
                           ";Data Source=" & sPath, sStrategyPassWord)
            Else
                oConn = New CADOConnection(oADOConn)
            End If


            Try
            ' A connection handed in by the caller may already be open.
            If oConn.State = ConnectionState.Closed Then oConn.Open()
            'Checks if the version is out to date
            CheckVersion(oIni, oConn, sPath)

            'Checks if there are new filter outline data created with the instance of software
            'Exists for incorporating new filters without requiring an update to all stratgeies
            CreateAllTables(oConn, oIni)

            ' Raises an error when any table has the wrong columns, keys or field count, which
            ' ends the load before anything is read.
            ValidateTables(oConn)

            'Get the filters
            LoadFilters(oConn)
            'Apply the settings
            ApplySettings(oIni, IO.Path.GetFileNameWithoutExtension(sPath))

            'Patch settings time.
            If mdSettingsDate = #1/1/1970# Then
                mdSettingsDate = Now()
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            ' Freshly loaded settings match what is stored.
            mbDirty = False
            Finally
            'Close the database
            oConn.Close()

            'Clean up
            oConn.Dispose()
            oConn = Nothing

            oIni.Dispose()
            End Try

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the three tables and the INI settings to the strategy file at sPath. With bReSave the
    ''' _06 tables are created first when missing and the tables are written through
    ''' CADOConnection.CopyAdd copies, leaving the in-memory tables and filters as they are;
    ''' SetBlocks uses this right after DeleteSettings dropped the tables. Without bReSave the
    ''' tables themselves are written and ApplySettings then rebuilds mcolFilters and rewrites the
    ''' scripts from them.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sFn As String = String.Empty
        Try
            Dim oIni As New CIni(sPath, msUniqueID)
            Dim oConn As New CADOConnection("Provider=""" & "Microsoft.Jet.OLEDB.4.0""" & _
                    ";Jet OLEDB:Engine Type=5" & _
                    ";Jet OLEDB:Compact Without Replica Repair=False" & _
                    ";Jet OLEDB:Create System Database=False" & _
                    ";Jet OLEDB:Database Locking Mode=1" & _
                    ";Jet OLEDB:Don't Copy Locale on Compact=False" & _
                    ";Jet OLEDB:Encrypt Database=False" & _
                    ";Jet OLEDB:Global Bulk Transactions=1" & _
                    ";Jet OLEDB:Global Partial Bulk Ops=2" & _
                    ";Jet OLEDB:Registry Path=" & _
                    ";Jet OLEDB:SFP=False" & _
                    ";Jet OLEDB:System database=" & _
                    ";Extended Properties=" & _
                    ";Mode=Share Deny None" & _
                    ";Persist Security Info=False" & _
                    ";Data Source=" & sPath)
            Dim sSQL As String

            goProcess.ProcessMajor = TL("Saving: %1: %2", Path.GetFileNameWithoutExtension(sPath), msUniqueID)

            ' A dirty block gets a new settings date before SaveINISettings writes it.
            If mbDirty Then mdSettingsDate = Now

            If bReSave Then
                'Opens the database
                oConn.Open()
                CreateAllTables(oConn, oIni)
                'Close the database
                oConn.Close()

                sSQL = "SELECT * FROM [" & msUniqueID & "_Filters06] ORDER BY Name ASC"
                oConn.Update(CADOConnection.CopyAdd(mdtFilters), sSQL)

                sSQL = "SELECT * FROM [" & msUniqueID & "_Parameters06] ORDER BY Name ASC"
                oConn.Update(CADOConnection.CopyAdd(mdtParameters), sSQL)

                sSQL = "SELECT * FROM [" & msUniqueID & "_Conditions06] ORDER BY Name ASC"
                oConn.Update(CADOConnection.CopyAdd(mdtConditions), sSQL)

                SaveINISettings(oIni)
            Else
                sSQL = "SELECT * FROM [" & msUniqueID & "_Filters06] ORDER BY Name ASC"
                oConn.Update(mdtFilters, sSQL)

                sSQL = "SELECT * FROM [" & msUniqueID & "_Parameters06] ORDER BY Name ASC"
                oConn.Update(mdtParameters, sSQL)

                sSQL = "SELECT * FROM [" & msUniqueID & "_Conditions06] ORDER BY Name ASC"
                oConn.Update(mdtConditions, sSQL)

                SaveINISettings(oIni)
                'Applying the settings so that the pointers/references to child objects are renewed.
                ApplySettings(oIni, IO.Path.GetFileNameWithoutExtension(sPath))
            End If
            ' Storage now matches memory.
            mbDirty = False
            oIni.Dispose()
            oConn.Dispose()

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Edits without a Strategy Finder parameter delegate, so the dialog receives no
    ''' AddStrategyFinderParameters callback.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sFn As String = String.Empty
        Try
            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Function

    ''' <summary>
    ''' Runs the block settings dialog on copies of the three tables, so Cancel leaves every member
    ''' untouched. On OK the dialog's values go into the member fields, the copies and their new
    ''' DataSet replace the current tables, and mbDirty turns True if the INI view of the settings
    ''' or any table changed. mcolFilters is not rebuilt here; ApplySettings does that during
    ''' SaveSettings. While the dialog is open, renames it reports reach mcolFilters through
    ''' UpdateVBAFunctionName.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sFn As String = String.Empty
        Dim oDelegate As DelegateAddStrategyFinderParameter
        Try
            Dim dsData As DataSet
            Dim dtConditions As DataTable
            Dim dtFilters As DataTable
            Dim dtParameters As DataTable
            Dim frmBlockFilter As New frmBlockFilter
            Dim bEditOver As Boolean

            ' DataTable.Copy keeps row states, so GetChanges below reports edits made in the
            ' dialog as well as changes still pending from before.
            dtFilters = mdtFilters.Copy
            dtParameters = mdtParameters.Copy
            dtConditions = mdtConditions.Copy

            Dim oIni As CIni
            Dim oOldIni As CIni = New CIni
            oIni = New CIni
            Dim sOldSymbol As String = msSymbol

            ' Stored in mdelAddParam; only when it is set does the dialog get
            ' AddStrategyFinderParameters as its callback.
            mdelAddParam = delAddParam

            AddHandler frmBlockFilter.UpdateVBAFunctionName, AddressOf UpdateVBAFunctionName

            frmBlockFilter.BlockReadOnly = BlockReadOnly

            'We will create a discrete Data Set here to support the compile approach as is.
            dsData = CADOConnection.ConnectTables("Parameters", dtFilters, "Name", dtParameters, "Name")
            CADOConnection.ConnectTables(dsData, "Conditions", dtFilters, "Name", dtConditions, "Name")
            ' Snapshot of the current general settings, compared after the dialog to see whether
            ' they changed.
            SaveINISettings(oOldIni)

            If Not mdelAddParam Is Nothing Then
                oDelegate = AddressOf AddStrategyFinderParameters
            End If

            frmBlockFilter.Initialize(sPath, msUniqueID, dtFilters, dtParameters, dtConditions, mnFilterMethod, mfFilterPct, sOldSymbol, mnTimeframe, mnHigherTimeframesMethod, moStopNBar, moStopNPP, mbReversingSignals, mnOptimizeBy, NameRoot(sPath), oDelegate)
            bEditOver = (frmBlockFilter.ShowDialog = DialogResult.OK)

            If bEditOver Then
                ' GetValues writes the dialog's choices straight into the member fields passed to
                ' it.
                frmBlockFilter.GetValues(mnFilterMethod, mfFilterPct, msSymbol, mnTimeframe, moStopNBar, moStopNPP, mbReversingSignals, mnOptimizeBy, mnHigherTimeframesMethod)
                ' Each later check runs only while nothing has been found dirty yet; a block that
                ' was already dirty stays dirty.
                If Not mbDirty Then
                    SaveINISettings(oIni)
                    ' CompareTo returns 0 when both INI snapshots hold the same data.
                    mbDirty = Not oOldIni.CompareTo(oIni) = 0
                End If
                If Not mbDirty Then mbDirty = Not dtFilters.GetChanges Is Nothing
                If Not mbDirty Then mbDirty = Not dtParameters.GetChanges Is Nothing
                If Not mbDirty Then mbDirty = Not dtConditions.GetChanges Is Nothing
                If Not mbDirty Then mbDirty = Not dsData.GetChanges Is Nothing

                mdtFilters = dtFilters
                mdtParameters = dtParameters
                mdtConditions = dtConditions
                mdsData = dsData

                ' A compile inside the dialog gets a fresh settings date.
                If frmBlockFilter.Compiled Then mdSettingsDate = Now()
            End If

            frmBlockFilter.Dispose()
            Return bEditOver

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Function

    ''' <summary>
    ''' Removes the block from the strategy file at sPath: drops its three _06 tables and the single
    ''' table of the oldest layout when present, then deletes the compiled scripts whose names carry
    ''' this block's name root. The inner Finally closes the connection even if a DROP fails, but
    ''' the scripts are then left in place.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sFn As String = String.Empty
        Try

            Dim oConn As CADOConnection
            Dim sRoot As String

            oConn = New CADOConnection("Provider=""" & "Microsoft.Jet.OLEDB.4.0""" & _
                    ";Jet OLEDB:Engine Type=5" & _
                    ";Jet OLEDB:Compact Without Replica Repair=False" & _
                    ";Jet OLEDB:Create System Database=False" & _
                    ";Jet OLEDB:Database Locking Mode=1" & _
                    ";Jet OLEDB:Don't Copy Locale on Compact=False" & _
                    ";Jet OLEDB:Encrypt Database=False" & _
                    ";Jet OLEDB:Global Bulk Transactions=1" & _
                    ";Jet OLEDB:Global Partial Bulk Ops=2" & _
                    ";Jet OLEDB:Registry Path=" & _
                    ";Jet OLEDB:SFP=False" & _
                    ";Jet OLEDB:System database=" & _
                    ";Extended Properties=" & _
                    ";Mode=Share Deny None" & _
                    ";Persist Security Info=False" & _
                    ";Data Source=" & sPath)

            ' Open connection
            oConn.Open()
            Try
                'Filters table
                If oConn.TableExists(msUniqueID & "_Filters06") Then
                    oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Filters06]")
                End If
                'Parameters table
                If oConn.TableExists(msUniqueID & "_Parameters06") Then
                    oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Parameters06]")
                End If
                'Conditions table
                If oConn.TableExists(msUniqueID & "_Conditions06") Then
                    oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Conditions06]")
                End If

                'Prior versions (2005R1 through 2004 R1) had just one table per block
                If oConn.TableExists(msUniqueID) Then
                    oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "]")
                End If
            Finally
                'Close connection
                oConn.Close()

                'Clean up
                oConn.Dispose()
            End Try

            'Delete compiled script objects
            sRoot = Path.GetFileNameWithoutExtension(sPath)
            ' NameRoot gives '_<strategy>_<uniqueID>_', the prefix LoadFilterConditions and
            ' SaveCondition put on this block's script names.
            CStrategyManager.DeleteScriptsOfThisBlock(sRoot, NameRoot(sPath))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the three tables of the 2005 layout; ConvertFrom2005R2ETo2006R1 calls it only after
    ''' the converted scripts compiled without errors.
    ''' </summary>
    Private Sub DeleteTables05(ByVal oConn As CADOConnection)
        'Filters table
        If oConn.TableExists(msUniqueID & "_Filters") Then
            oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Filters]")
        End If
        'Parameters table
        If oConn.TableExists(msUniqueID & "_Parameters") Then
            oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Parameters]")
        End If
        'Conditions table
        If oConn.TableExists(msUniqueID & "_Conditions") Then
            oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Conditions]")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds mcolTimeframes from the parallel periodicity and compression arrays, sorted by the
    ''' comparer CPeriod provides. The sorted position of each period is what mnTimeframe offsets
    ''' count from, so ClickTrack, RunFilters and PrepareAlignedSignals depend on this list being
    ''' set first. A period listed twice makes SortedList.Add throw.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Dim sFn As String = String.Empty
        Try
            Dim i As Integer
            Dim oPC As CPeriod

            mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
            For i = 0 To nNumPCs - 1
                oPC = New CPeriod(CType(anPeriodicity.GetValue(i), enuPeriodicity), CType(anCompression.GetValue(i), Short))
                mcolTimeframes.Add(oPC, oPC)
            Next i

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Describes the editable settings as nested SortedLists: each filter name maps to 'Enabled'
    ''' and 'Optimize' field types plus, per parameter name, a list of the five per-parameter field
    ''' types. SetParameters accepts values in the same shape.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As System.Collections.SortedList)
        Dim sFn As String = String.Empty
        Dim colParameters As SortedList
        Dim colFilter As SortedList
        Dim nParam As Integer
        Dim tParam As TypeFilterInfo
        Try

            For Each tParam In mcolFilters

                colParameters = New SortedList
                colParameters.Add("Enabled", enuFieldType.enuFieldTypeBoolean)
                colParameters.Add("Optimize", enuFieldType.enuFieldTypeBoolean)
                For nParam = 0 To tParam.nNumParameter - 1

                    colFilter = New SortedList
                    colFilter.Add("Default", enuFieldType.enuFieldTypeSingle)
                    colFilter.Add("Min", enuFieldType.enuFieldTypeSingle)
                    colFilter.Add("Max", enuFieldType.enuFieldTypeSingle)
                    colFilter.Add("Increment", enuFieldType.enuFieldTypeSingle)
                    colFilter.Add("Optimized", enuFieldType.enuFieldTypeBoolean)
                    colParameters.Add(tParam.asParamNames(nParam), colFilter)
                Next nParam
                ' SortedList.Add throws on a duplicate key; the unique keys of mcolFilters rule
                ' that out for filter names.
                colList.Add(tParam.sName, colParameters)
            Next tParam

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Applies values shaped like GetParameterList's output: for each filter name in colList it
    ''' updates the stored TypeFilterInfo and the matching mdtFilters row, and for each parameter
    ''' sublist the struct arrays and the parameter child rows. An unknown filter name fails the
    ''' lookup in mcolFilters. Only keys present are written, so a caller may send a subset.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As System.Collections.SortedList)
        Dim sFn As String = String.Empty
        Dim drChildRows() As DataRow
        Try
            Dim nBlock As Integer
            Dim colParameters As SortedList
            Dim colChild As SortedList
            Dim nParam As Integer
            Dim nField As Integer
            Dim sParam As String
            Dim tFilterInfo As TypeFilterInfo
            Dim nMaxParam As Integer

            For nBlock = 0 To colList.Count - 1
                sParam = CStr(colList.GetKey(nBlock))
                ' DirectCast unboxes a copy of the stored struct; the edited copy is put back at
                ' the end of the outer loop.
                tFilterInfo = DirectCast(mcolFilters(sParam), TypeFilterInfo)
                colParameters = CType(colList(sParam), SortedList)
                For nParam = 0 To colParameters.Count - 1
                    ' Enabled and Optimize are re-applied on each pass of the parameter loop; the
                    ' values are the same every time.
                    If colParameters.Contains("Enabled") Then
                        tFilterInfo.bEnabled = CType(colParameters("Enabled"), Boolean)
                        For nField = 0 To mdtFilters.Rows.Count - 1
                            If CStr(mdtFilters.Rows(nField)("Name")) = sParam Then
                                mdtFilters.Rows(nField)("Enabled") = tFilterInfo.bEnabled
                            End If
                        Next nField
                    End If
                    If colParameters.Contains("Optimize") Then
                        tFilterInfo.bOptimize = CType(colParameters("Optimize"), Boolean)
                        For nField = 0 To mdtFilters.Rows.Count - 1
                            If CStr(mdtFilters.Rows(nField)("Name")) = sParam Then
                                mdtFilters.Rows(nField)("Optimize") = tFilterInfo.bOptimize
                            End If
                        Next nField
                    End If
                    nMaxParam = tFilterInfo.nNumParameter
                    ' Only entries whose value is a SortedList are parameters; the Enabled and
                    ' Optimize entries hold plain values.
                    If TypeOf colParameters.GetByIndex(nParam) Is SortedList Then
                        colChild = CType(colParameters.GetByIndex(nParam), SortedList)
                        For nField = 0 To mdtFilters.Rows.Count - 1
                            If CStr(mdtFilters.Rows(nField)("Name")) = sParam Then
                                ' The child rows come through the 'Parameters' relation in
                                ' mdsData.
                                drChildRows = mdtFilters.Rows(nField).GetChildRows("Parameters")
                            End If
                        Next nField
                        If Not drChildRows Is Nothing Then
                            If drChildRows.Length > 0 Then
                                For nField = 0 To nMaxParam - 1
                                    ' The child row written is the one at position nField, the
                                    ' index of the parameter name in asParamNames.
                                    If tFilterInfo.asParamNames(nField) = CStr(colParameters.GetKey(nParam)) Then
                                        If colChild.Contains("Default") Then
                                            tFilterInfo.afDefParam(nField) = CType(colChild("Default"), Single)
                                            drChildRows(nField).Item("DefaultValue") = tFilterInfo.afDefParam(nField)
                                        End If
                                        If colChild.Contains("Min") Then
                                            tFilterInfo.afMinParam(nField) = CType(colChild("Min"), Single)
                                            drChildRows(nField).Item("MinValue") = tFilterInfo.afMinParam(nField)
                                        End If
                                        If colChild.Contains("Max") Then
                                            tFilterInfo.afMaxParam(nField) = CType(colChild("Max"), Single)
                                            drChildRows(nField).Item("MaxValue") = tFilterInfo.afMaxParam(nField)
                                        End If
                                        If colChild.Contains("Increment") Then
                                            tFilterInfo.afIncParam(nField) = CType(colChild("Increment"), Single)
                                            drChildRows(nField).Item("Increment") = tFilterInfo.afIncParam(nField)
                                        End If
                                        If colChild.Contains("Optimized") Then
                                            tFilterInfo.abOptimize(nField) = CType(colChild("Optimized"), Boolean)
                                            drChildRows(nField).Item("Optimize") = tFilterInfo.abOptimize(nField)
                                        End If
                                    End If
                                Next nField
                            End If
                        End If
                    End If
                Next nParam

                ' Remove and Add put the edited copy back; Add appends it, so the filter moves to
                ' the end of mcolFilters and index-based loops over it see a new order.
                mcolFilters.Remove(tFilterInfo.sName)
                mcolFilters.Add(tFilterInfo, tFilterInfo.sName)
            Next nBlock
            ' The new settings date is what RunFilters passes to NeedToOptimize and what the
            ' compile calls receive.
            mdSettingsDate = Now()

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the filter settings of another strategy member into this block. With asStrategy
    ''' Nothing the member is sBaseStrategy with asBaseUniqueID(nIndex), otherwise
    ''' asStrategy(nIndex) with asUniqueID(nIndex). msUniqueID is switched to the member's id so
    ''' table names and the INI section point at the member, and restored in the Finally even when
    ''' loading fails. With bSaveSettings the loaded settings replace the base strategy's stored
    ''' block: DeleteSettings drops the tables and SaveSettings with bReSave recreates and fills
    ''' them.
    ''' </summary>
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID As String(), ByVal asStrategy As String(), ByVal asUniqueID As String(), ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        Dim sFn As String = String.Empty
        Try
            Dim oConn As CADOConnection
            Dim oIni As CIni
            Dim sSelMemberStrategy As String
            Dim sPath As String
            Dim sSelMemberUniqueID As String

            'Let's not make changes to member, but temp variables
            'that are basically identical.
            If asStrategy Is Nothing Then
                sSelMemberStrategy = sBaseStrategy
                sSelMemberUniqueID = asBaseUniqueID(nIndex)
            Else
                sSelMemberStrategy = asStrategy(nIndex)
                sSelMemberUniqueID = asUniqueID(nIndex)
            End If


            ' Strategy files are taken from the Strategies folder under AppPath with the .ots
            ' extension.
            sPath = AppPath & "\Strategies\" & sSelMemberStrategy & ".ots"

            oConn = New CADOConnection("Provider=""" & "Microsoft.Jet.OLEDB.4.0""" & _
            ";Jet OLEDB:Engine Type=5" & _
            ";Jet OLEDB:Compact Without Replica Repair=False" & _
            ";Jet OLEDB:Create System Database=False" & _
            ";Jet OLEDB:Database Locking Mode=1" & _
            ";Jet OLEDB:Don't Copy Locale on Compact=False" & _
            ";Jet OLEDB:Encrypt Database=False" & _
            ";Jet OLEDB:Global Bulk Transactions=1" & _
            ";Jet OLEDB:Global Partial Bulk Ops=2" & _
            ";Jet OLEDB:Registry Path=" & _
            ";Jet OLEDB:SFP=False" & _
            ";Jet OLEDB:System database=" & _
            ";Extended Properties=" & _
            ";Mode=Share Deny None" & _
            ";Persist Security Info=False" & _
            ";Data Source=" & sPath, "")


            'Save the old uniqueID, replace with the selected member's so that INIs are opened in the proper section.
            Dim sBaseUniqueId As String = msUniqueID

            ' The base strategy's compiled scripts for this block are deleted before new ones are
            ' generated below.
            CStrategyManager.DeleteScriptsOfThisBlock(sBaseStrategy, CIDE.ScriptNameFix(NameRoot(sBaseStrategy)))
            msUniqueID = sSelMemberUniqueID
            Try

            'Filters table
            LoadFilters(oConn)
            oConn.Close()
            oConn.Dispose()

            'Apply the settings
            oIni = New CIni(sPath, msUniqueID, "", Nothing)
            ' Scripts are saved under sBaseStrategy, while NameRoot still uses the member's id
            ' held in msUniqueID at this point.
            ApplySettings(oIni, sBaseStrategy)
            oIni.Dispose()

            Finally
            'Restore the uniqueID of the overall block to allow
            'us to save the base strategy settings if need be.
            msUniqueID = sBaseUniqueId
            End Try
            If bSaveSettings Then
                'Save the settings on the selected strategy
                sPath = AppPath & "\Strategies\" & sBaseStrategy & ".ots"
                DeleteSettings(sPath)
                SaveSettings(sPath, True)
            End If


            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws one filter when the plot is a filter plot and the DP carries the block's symbol, or no
    ''' symbol is set. sName matches a filter either exactly or when it contains the filter name
    ''' between underscores, as in a name built from NameRoot, the filter name and '_Long'.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        Dim bPlottable As Boolean
        Dim tFilterInfo As TypeFilterInfo
        Dim sFn As String = String.Empty
        Try

            If oPlot.PlotType <> enuPlotType.enuPlotTypeFilter Then Exit Sub

            'Checks if the symbol matches the DP symbol
            If msSymbol.Length > 0 And oDP.Symbol <> msSymbol Then Exit Sub

            'Finds the filter to plot
            For Each tFilterInfo In mcolFilters
                If tFilterInfo.sName = sName OrElse InStr(sName, "_" & tFilterInfo.sName & "_") > 0 Then
                    'Then we have to plot
                    bPlottable = True
                    Exit For
                End If
            Next tFilterInfo

            ' After Exit For the loop variable still holds the matched filter; bPlottable prevents
            ' using the last filter when none matched.
            If bPlottable Then PlotFilter(tFilterInfo, oDP, oPlot)

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches the filter's script objects to oPlot and names the plot. The long script becomes
    ''' the child first; the short one replaces it as child only when the plot has no name yet or
    ''' there is no long script. Names come out as 'RSI(' plus long parameters plus ')' for long
    ''' only, 'RSI(' plus short parameters plus ')' for short only, and 'RSI(' long parameters ', '
    ''' short parameters ')' for both on an already named plot. Each existing script then plots onto
    ''' the same oPlot.
    ''' </summary>
    Private Sub PlotFilter(ByVal tFilterInfo As TypeFilterInfo, ByVal oDP As CNSDPBase, ByVal oPlot As CSystemPlotExBase)
        Dim oPlottable As CPlottableBase
        Dim sPlotName As String
        Dim sScriptPath As String

        sPlotName = Nothing

        'Gets the Vbscripted filters
        If Not tFilterInfo.oLongVBAFunc Is Nothing Then
            ' The ProgID is 'VBAFilter.' plus the script file name, the same key format
            ' gcolAllfiltersPath uses.
            sScriptPath = "VBAFilter." & System.IO.Path.GetFileNameWithoutExtension(tFilterInfo.sLongPath)
            oPlottable = CVotingEngineLib.CreatePlottableObject(tFilterInfo.sLongPath, sScriptPath)
            oPlot.SetChild(oPlottable)
            oPlot.ProgID = sScriptPath
            oPlottable.ArrParameterValue = CType(tFilterInfo.oLongVBAFunc, CPlottableBase).ArrParameterValue
            oPlottable.RightClickGraph = True
            UpdateFilterPathCollection(tFilterInfo, True)
            ' The closing parenthesis is added by the short branch or by the Else below.
            sPlotName = tFilterInfo.sName & "(" & Parameters2String(CType(tFilterInfo.oLongVBAFunc, CPlottableBase))
        End If

        'Short function
        If Not tFilterInfo.oShortVBAFunc Is Nothing Then
            If oPlot.Name Is Nothing OrElse sPlotName Is Nothing Then
                sScriptPath = "VBAFilter." & System.IO.Path.GetFileNameWithoutExtension(tFilterInfo.sShortPath)
                oPlottable = CVotingEngineLib.CreatePlottableObject(tFilterInfo.sShortPath, sScriptPath)
                oPlot.SetChild(oPlottable)
                oPlot.ProgID = sScriptPath
                oPlottable.ArrParameterValue = CType(tFilterInfo.oShortVBAFunc, CPlottableBase).ArrParameterValue
                UpdateFilterPathCollection(tFilterInfo, True)
                sPlotName = tFilterInfo.sName & "(" & Parameters2String(CType(tFilterInfo.oShortVBAFunc, CPlottableBase)) & ")"
            Else
                sPlotName = sPlotName & ", " & Parameters2String(CType(tFilterInfo.oShortVBAFunc, CPlottableBase)) & ")"
            End If
        Else
            sPlotName = sPlotName & ")"
        End If

        oPlot.Name = sPlotName

        If Not tFilterInfo.oLongVBAFunc Is Nothing Then
            tFilterInfo.oLongVBAFunc.Plot(oDP, Nothing, oPlot, Nothing, Nothing)
        End If
        If Not tFilterInfo.oShortVBAFunc Is Nothing Then
            tFilterInfo.oShortVBAFunc.Plot(oDP, Nothing, oPlot, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' A plain left click runs DoAssistant, which does nothing; Shift with a left click opens the
    ''' vote probe for record lRec.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim sFn As String = String.Empty
        Try
            If nButton = 1 And nShift = 0 Then	'Left button, no shift
                DoAssistant()
            ElseIf nButton = 1 And nShift = 1 Then	'Shift + Left button
                DoVoteProbe(oDP, oSignals, lRec)
            End If

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the parameters a right-clicked filter uses: the optimized values stored in the
    ''' results for this period when the filter has parameters, is optimized and LoadResult finds
    ''' them, else its defaults. bValidParams is True when a filter named sName exists and a
    ''' non-Nothing array comes back. A filter without parameters returns an empty array, not
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetParametersOfRightClickedItem(ByVal sUniqueId As String, ByVal sName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oResults As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal bSystem As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByRef bValidParams As Boolean) As Single()
        Dim asDefParam() As Single = Nothing
        Dim sFn As String = String.Empty
        Try

            Dim tFilterInfo As TypeFilterInfo

            For Each tFilterInfo In mcolFilters
                If tFilterInfo.sName = sName Then
                    If tFilterInfo.nNumParameter > 0 And tFilterInfo.bOptimize Then
                        If Not CStrategyBlockUtils.LoadResult(oResults, nPeriodicity, nCompression, tSettings.dBTEndDate, "Filters", tFilterInfo.sName, tSettings, asDefParam) Then asDefParam = tFilterInfo.afDefParam
                    Else : asDefParam = tFilterInfo.afDefParam
                    End If
                    bValidParams = True
                    Exit For
                End If
            Next tFilterInfo
            If asDefParam Is Nothing Then bValidParams = False
            Return asDefParam

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Function


    ''' <summary>
    ''' Shows the assistant window listing a filter's parameter values. With a timeframe offset the
    ''' period is first moved up: if the vote period sits at index 1 of mcolTimeframes and
    ''' mnTimeframe is 2, index 3 is used when the list has at least 4 entries, otherwise the click
    ''' is ignored. Values come from saved optimization results when the filter is optimized and
    ''' they exist, else from the defaults.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        Dim sFn As String = String.Empty
        Dim sDefValue() As Single = Nothing
        Dim oAssistant As FrmSystemAssistant
        Dim nIndex As Integer
        Dim nMaxLength As Integer
        Dim nOffSet As Integer
        Dim oPeriod As CPeriod
        Dim sForm As String
        Dim sParameter As String
        Dim sFilterName As String
        Dim tFilterInfo As TypeFilterInfo
        Dim sValue As String
        Try

            'For higher timeframe mode, need to get period's collection object in order to get its index
            If mnTimeframe <> 0 Then

                'Create the current DP period object which is passing by the PeriodicityEx & the CompressionEx.
                oPeriod = New CPeriod(nPeriodicity, nCompression)
                'Use this period object to get the current DP index and add the timeframe offset to get the higher timeframe's index.
                nOffSet = mcolTimeframes.IndexOfKey(oPeriod) + mnTimeframe
                'Condition is checked in order to avoid the index out of boundary.
                If nOffSet < 0 Or nOffSet >= mcolTimeframes.Count Then
                    'otherwise, no need to get assistant
                    Exit Sub
                End If
                'Retreive the highest period using the current DP index 
                nPeriodicity = CType(mcolTimeframes.GetByIndex(nOffSet), CPeriod).Periodicity
                nCompression = CType(mcolTimeframes.GetByIndex(nOffSet), CPeriod).Compression
            End If

            For Each tFilterInfo In mcolFilters
                If tFilterInfo.sName = sName Then
                    sFilterName = sName
                    If tFilterInfo.nNumParameter > 0 Then
                        For nIndex = 0 To tFilterInfo.nNumParameter - 1
                            ' The longest parameter name sets the column width: with 'Periods' (7
                            ' characters) as the longest, every name is padded to 17 characters
                            ' before its value.
                            If Len(tFilterInfo.asParamNames(nIndex)) > nMaxLength Then nMaxLength = Len(tFilterInfo.asParamNames(nIndex))
                        Next

                        If tFilterInfo.nNumParameter > 0 And tFilterInfo.bOptimize Then
                            If Not CStrategyBlockUtils.LoadResult(oResult, nPeriodicity, nCompression, tSettings.dBTEndDate, "Filters", tFilterInfo.sName, tSettings, sDefValue) Then sDefValue = tFilterInfo.afDefParam
                        Else : sDefValue = tFilterInfo.afDefParam
                        End If
                        sParameter = "Parameters:" & vbCrLf
                        For nIndex = 0 To tFilterInfo.nNumParameter - 1
                            ' GetValue returns the boxed Single, which CType turns into its string
                            ' form.
                            sValue = CType(sDefValue.GetValue(nIndex), String)
                            sParameter = sParameter & tFilterInfo.asParamNames(nIndex).PadRight(nMaxLength + 10, " "c) & sValue & vbCrLf
                        Next nIndex
                        sForm = "Assistant for " & sName
                    Else
                        sForm = "Assistant for " & sName
                        sParameter = TL("This filter does not have any parameters.")
                    End If
                    oAssistant = New FrmSystemAssistant(sForm, Nothing, sFilterName, "", "", sParameter, "", False, enuSystemClass.enuSystemClassOscillator)
                    oAssistant.ShowDialog()
                    ' Only the first filter named sName is shown.
                    Return
                End If
            Next

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches one analysis run: the current-bar higher-timeframe mode with a positive offset
    ''' goes through RunFiltersDynamic, every other case (no offset, a negative offset or another
    ''' mode) through RunFilters with mnTimeframe as the offset.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Dim sFn As String = String.Empty
        Try
            Dim oPeriod As CPeriod

            oPeriod = New CPeriod(nPeriodicity, nCompression)
            'Added condition for running higher timeframe dynamic mode
            If mnHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar AndAlso mnTimeframe > 0 Then
                RunFiltersDynamic(oDP, oSymbol, lStartRec, lNumRec, bOptimize, tSettings, oResult, oSignals, oPeriod)
            Else
                RunFilters(oDP, oSymbol, lStartRec, lNumRec, bOptimize, tSettings, oResult, oSignals, oPeriod, mnTimeframe, False)
            End If

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether running this block needs no optimization. It returns False as soon as an
    ''' enabled filter flagged Optimize has at least one parameter row flagged Optimize. Otherwise
    ''' enuAlign mode gives True only for an offset of 0 or less, so a positive mnTimeframe yields
    ''' False, and other modes give True. With no filters table it returns False.
    ''' </summary>
    Public Overrides Function NoOptimization() As Boolean
        Dim fNoOptimization As Boolean
        Dim sFn As String = String.Empty
        Try

            'If no variable is optimized in the system (no filter is optimized), then we should say yes.
            Dim dr As DataRow
            Dim drParams As DataRow
            Dim sFilter As String

            If mdtFilters Is Nothing Then
                fNoOptimization = False
            Else

                'Checks if at least one filter has optimization on, given that it's enabled.
                For Each dr In mdtFilters.Rows
                    If Not dr.RowState = DataRowState.Deleted AndAlso CBool(dr("Enabled")) AndAlso CBool(dr("Optimize")) Then
                        sFilter = CStr(dr("Name"))
                        For Each drParams In mdtParameters.Rows
                            If String.Compare(sFilter, drParams("Name").ToString) = 0 AndAlso CBool(drParams("Optimize")) Then
                                Return False
                            End If
                        Next
                    End If
                Next
                If mnHigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign Then
                    fNoOptimization = (mnTimeframe <= 0)
                Else
                    fNoOptimization = True
                End If
            End If

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
        Return fNoOptimization
    End Function

    ''' <summary>
    ''' The notification name is the block name, 'Filter'.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Dim sFn As String = String.Empty
            Try
                Return Name()
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Fixed lowest priority for script change notifications.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As ZenveLor.enumNotifyPriority
        Get
            Dim sFn As String = String.Empty
            Try

                Return ZenveLor.enumNotifyPriority.enuLowest
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Recompiles when a deleted filter or trade plan script is called by an enabled filter. The
    ''' name after the first dot of sProgID is searched, ignoring case, in both condition texts
    ''' followed by '(': for 'VBAFilter.MyOsc' a condition 'MyOsc(14) &gt; 50' matches. A ProgID
    ''' without a dot matches nothing. At most one compile runs per call.
    ''' </summary>
    Public Overrides Sub VBAScriptDeleted(ByVal nType As ZenveLor.enumVBAScriptType, ByVal sProgID As String)
        Dim sFn As String = String.Empty
        Dim sFilterName As String
        Dim tFilterInfo As TypeFilterInfo
        Try
            'Check if the deleted script is from filters, if yes, call compile().
            sFilterName = Nothing

            If nType = ZenveLor.enumVBAScriptType.enuFilter OrElse _
                nType = ZenveLor.enumVBAScriptType.enuTradePlans Then
                If Not mcolFilters Is Nothing Then
                    If sProgID.IndexOf(".") <> -1 Then sFilterName = sProgID.Substring(sProgID.IndexOf("."c) + 1)

                    For Each tFilterInfo In mcolFilters
                        If Not sFilterName Is Nothing AndAlso sFilterName.Length > 0 AndAlso _
                            tFilterInfo.bEnabled AndAlso _
                            (InStr(tFilterInfo.sLongCondition, sFilterName & "(", CompareMethod.Text) > 0 _
                            OrElse InStr(tFilterInfo.sShortCondition, sFilterName & "(", CompareMethod.Text) > 0) Then
                            ' Compile() compiles with an empty strategy name and the current
                            ' settings date; its result is not used here.
                            Compile()
                            Exit For
                        End If
                    Next tFilterInfo
                End If
            End If

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a batch of changed scripts the same way as VBAScriptDeleted, reading anType and
    ''' asProgID as parallel arrays. The first match triggers one Compile() and ends the method, so
    ''' the remaining entries are not examined.
    ''' </summary>
    Public Overrides Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)
        Dim sFn As String = String.Empty
        Dim nIndex As Integer
        Dim sFilterName As String
        Dim tFilterInfo As TypeFilterInfo
        Try
            'Check if the changed script is used by filters, if yes, call compile().
            sFilterName = Nothing

            'Signal to do the final call for VBAScriptChangedFinalCall()
            mdSettingsDate = Now

            ' mdSettingsDate above is set even when no script matches.
            If Not mcolFilters Is Nothing Then

                For nIndex = 0 To asProgID.Length - 1
                    If CType(anType.GetValue(nIndex), enumVBAScriptType) = enumVBAScriptType.enuFilter OrElse CType(anType.GetValue(nIndex), enumVBAScriptType) = enumVBAScriptType.enuTradePlans Then
                        ' Reset for each entry so that a ProgID without a dot does not reuse the
                        ' previous entry's name.
                        sFilterName = Nothing
                        If CStr(asProgID.GetValue(nIndex)).IndexOf(".") <> -1 Then sFilterName = CStr(asProgID.GetValue(nIndex)).Substring(CStr(asProgID.GetValue(nIndex)).IndexOf(".") + 1)
                        For Each tFilterInfo In mcolFilters
                            If Not sFilterName Is Nothing AndAlso sFilterName.Length > 0 AndAlso tFilterInfo.bEnabled AndAlso _
                                (InStr(tFilterInfo.sLongCondition, sFilterName & "(", CompareMethod.Text) > 0 _
                                OrElse InStr(tFilterInfo.sShortCondition, sFilterName & "(", CompareMethod.Text) > 0) Then
                                Compile()
                                Exit Sub
                            End If
                        Next tFilterInfo
                    End If
                Next
            End If

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    Public Overrides Sub VBAScriptChangedFinalCall()
        Dim sFn As String = String.Empty
        Try
            'For future use

            'Exception Trapping
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub
#End Region '#Region "Public Methods"

#Region "Private methods for initialization"
    ''' <summary>
    ''' Creates whichever of the three _06 tables is missing. Only creating the filters table stamps
    ''' StrategyVersion '2006 R1A' in the INI and makes the function return True; existing tables
    ''' are left as they are, so it may be called repeatedly, as CheckVersion and LoadSettings both
    ''' do.
    ''' </summary>
    Private Function CreateAllTables(ByVal oConn As CADOConnection, ByVal oIni As CIni) As Boolean
        Dim fCreateTable As Boolean
        'Checks if there are any new table to be created
        If Not oConn.TableExists(msUniqueID & "_Filters06") Then
            CreateFiltersTable(oConn)
            oIni.SaveData("General", "StrategyVersion", "2006 R1A")
            fCreateTable = True
        End If

        If Not oConn.TableExists(msUniqueID & "_Parameters06") Then
            CreateParametersTable(oConn)
        End If

        If Not oConn.TableExists(msUniqueID & "_Conditions06") Then
            CreateFilterConditionsTable(oConn)
        End If
        Return fCreateTable
    End Function

    ''' <summary>
    ''' Checks the three _06 tables against the schema the Create methods below build: column types
    ''' and sizes, primary keys, and exact field counts of 3, 7 and 3. The conjunctions use And, so
    ''' every check runs. Any mismatch raises error -1, which stops LoadSettings before the tables
    ''' are read; a new column therefore needs changes both here and in the matching Create method.
    ''' </summary>
    Private Sub ValidateTables(ByVal oConn As CADOConnection)
        Dim fOK As Boolean
        'Filters table schema check
        fOK = oConn.FieldTypeCheck(msUniqueID & "_Filters06", "Name", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
             oConn.FieldTypeCheck(msUniqueID & "_Filters06", "Enabled", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
             oConn.FieldTypeCheck(msUniqueID & "_Filters06", "Optimize", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
             fOK = fOK
        fOK = fOK And oConn.PrimaryKeyCheck(msUniqueID & "_Filters06", New String() {"Name"})
        fOK = fOK And oConn.NumFieldCheck(msUniqueID & "_Filters06", 3)

        'Parameters table schema check
        fOK = fOK And oConn.FieldTypeCheck(msUniqueID & "_Parameters06", "Name", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
                oConn.FieldTypeCheck(msUniqueID & "_Parameters06", "ParameterName", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
                oConn.FieldTypeCheck(msUniqueID & "_Parameters06", "Optimize", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
                oConn.FieldTypeCheck(msUniqueID & "_Parameters06", "MinValue", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
                oConn.FieldTypeCheck(msUniqueID & "_Parameters06", "MaxValue", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
                oConn.FieldTypeCheck(msUniqueID & "_Parameters06", "Increment", OleDb.OleDbType.Single, 0, True, False, Nothing) And _
                oConn.FieldTypeCheck(msUniqueID & "_Parameters06", "DefaultValue", OleDb.OleDbType.Single, 0, True, False, Nothing)
        fOK = fOK And oConn.PrimaryKeyCheck(msUniqueID & "_Parameters06", New String() {"Name", "ParameterName"})
        fOK = fOK And oConn.NumFieldCheck(msUniqueID & "_Parameters06", 7)

        'Conditions table schema check
        fOK = fOK And oConn.FieldTypeCheck(msUniqueID & "_Conditions06", "Name", OleDb.OleDbType.WChar, 255, True, False, Nothing) And _
                oConn.FieldTypeCheck(msUniqueID & "_Conditions06", "bLong", OleDb.OleDbType.Boolean, 0, True, False, Nothing) And _
                oConn.FieldTypeCheck(msUniqueID & "_Conditions06", "Expression", OleDb.OleDbType.WChar, 0, True, False, Nothing) And _
                fOK = fOK
        fOK = fOK And oConn.PrimaryKeyCheck(msUniqueID & "_Conditions06", New String() {"Name", "bLong"})
        fOK = fOK And oConn.NumFieldCheck(msUniqueID & "_Conditions06", 3)

        If Not fOK Then
            Err.Raise(-1, "CBlockFilter.ValidateTables", "The strategy database has an incorrect schema, and cannot be loaded!")
        End If
    End Sub

    ''' <summary>
    ''' The Name primary key allows one row per filter name.
    ''' </summary>
    Private Sub CreateFiltersTable(ByVal oConn As CADOConnection)
        Dim sSQL As String
        sSQL = "CREATE TABLE [" & msUniqueID & "_Filters06] (" & _
               "[Name]             TEXT(255) NOT NULL, " & _
               "[Enabled]           BIT NOT NULL, " & _
               "[Optimize]          BIT NOT NULL, " & _
               "Primary Key ([Name]))"
        oConn.ExecuteNonQuery(sSQL)
    End Sub

    ''' <summary>
    ''' The composite key allows one row per parameter name within a filter; columns and types must
    ''' match the Parameters06 checks in ValidateTables.
    ''' </summary>
    Private Sub CreateParametersTable(ByVal oConn As CADOConnection)
        Dim sSQL As String
        sSQL = "CREATE TABLE [" & msUniqueID & "_Parameters06] (" & _
             "[Name]             TEXT(255) NOT NULL, " & _
             "[ParameterName]     TEXT(255) NOT NULL, " & _
             "[Optimize]          BIT NOT NULL, " & _
             "[MinValue]          SINGLE NOT NULL, " & _
             "[MaxValue]          SINGLE NOT NULL, " & _
             "[Increment]         SINGLE NOT NULL, " & _
             "[DefaultValue]      SINGLE NOT NULL, " & _
             "Primary Key ([Name], [ParameterName]))"
        oConn.ExecuteNonQuery(sSQL)
    End Sub

    ''' <summary>
    ''' Keyed on (Name, bLong), so a filter holds at most one long and one short condition row;
    ''' Expression is MEMO so long condition texts fit.
    ''' </summary>
    Private Sub CreateFilterConditionsTable(ByVal oConn As CADOConnection)
        Dim sSQL As String
        sSQL = "CREATE TABLE [" & msUniqueID & "_Conditions06] (" & _
             "[Name]             TEXT(255) NOT NULL, " & _
             "[bLong]             BIT NOT NULL, " & _
             "[Expression]        MEMO NOT NULL, " & _
             "Primary Key ([Name], [bLong]))"
        oConn.ExecuteNonQuery(sSQL)
    End Sub

#End Region

#Region "Methods related to the strategy tables that hold settings information."
    ''' <summary>
    ''' Reads the three tables of the 2005 layout into the ByRef outputs and links them with the
    ''' same 'Parameters' and 'Conditions' relations, leaving the member tables untouched;
    ''' conditions come ordered by ConditionNum, which FormConditions needs to start each expression
    ''' at condition 0.
    ''' </summary>
    Private Sub LoadFilters05(ByVal oConnection As CADOConnection, ByRef dtFilters As DataTable, ByRef dtConditions As DataTable, ByRef DtParams As DataTable, ByRef dsData As DataSet)
        Dim sSQL As String

        sSQL = "SELECT * FROM [" & msUniqueID & "_Filters] ORDER BY Name ASC"
        dtFilters = oConnection.GetDataTable(sSQL, msUniqueID & "_Filters")

        sSQL = "SELECT * FROM [" & msUniqueID & "_Parameters] ORDER BY Name ASC, Parameter ASC"
        DtParams = oConnection.GetDataTable(sSQL, msUniqueID & "_Parameters")

        sSQL = "SELECT * FROM [" & msUniqueID & "_Conditions] ORDER BY Name ASC, ConditionNum ASC"
        dtConditions = oConnection.GetDataTable(sSQL, msUniqueID & "_Conditions")
        dsData = CADOConnection.ConnectTables("Parameters", dtFilters, "Name", DtParams, "Name")
        CADOConnection.ConnectTables(dsData, "Conditions", dtFilters, "Name", dtConditions, "Name")
    End Sub

    ''' <summary>
    ''' Replaces the member tables with the block's _06 tables and rebuilds mdsData with the
    ''' relations InitFilters follows through GetChildRows; filters come sorted by Name, which
    ''' becomes the order of mcolFilters.
    ''' </summary>
    Private Sub LoadFilters(ByVal oConnection As CADOConnection)
        Dim sSQL As String
        sSQL = "SELECT * FROM [" & msUniqueID & "_Filters06] ORDER BY Name ASC"
        mdtFilters = oConnection.GetDataTable(sSQL, msUniqueID & "_Filters06")

        sSQL = "SELECT * FROM [" & msUniqueID & "_Parameters06] ORDER BY Name ASC, ParameterName ASC"
        mdtParameters = oConnection.GetDataTable(sSQL, msUniqueID & "_Parameters06")

        sSQL = "SELECT * FROM [" & msUniqueID & "_Conditions06] ORDER BY Name ASC, bLong ASC"
        mdtConditions = oConnection.GetDataTable(sSQL, msUniqueID & "_Conditions06")

        mdsData = CADOConnection.ConnectTables("Parameters", mdtFilters, "Name", mdtParameters, "Name")
        CADOConnection.ConnectTables(mdsData, "Conditions", mdtFilters, "Name", mdtConditions, "Name")
    End Sub
#End Region

#Region "Initialize Filter array"
    ''' <summary>
    ''' Rebuilds mcolFilters from mdtFilters, one TypeFilterInfo per row with its sorted parameters
    ''' and its long and short condition scripts. The script objects of the previous collection are
    ''' disposed first. sStrategy is passed on to LoadFilterConditions; when it is empty no scripts
    ''' are saved and no script objects exist afterwards.
    ''' </summary>
    Private Sub InitFilters(ByVal sStrategy As String)
        Dim nIndex As Integer
        Dim tFilterInfo As TypeFilterInfo
        Dim sFilterName As String

        If Not mcolFilters Is Nothing Then
            CleanVBAObjs()
        End If

        mcolFilters = New Collection
        For nIndex = 0 To mdtFilters.Rows.Count - 1
            sFilterName = CStr(mdtFilters.Rows(nIndex).Item("Name"))
            tFilterInfo = New TypeFilterInfo(sFilterName)
            tFilterInfo.bEnabled = CType(mdtFilters.Rows(nIndex).Item("Enabled"), Boolean)
            tFilterInfo.bOptimize = CType(mdtFilters.Rows(nIndex).Item("Optimize"), Boolean)
            LoadFilterParameters(tFilterInfo, mdtFilters.Rows(nIndex).GetChildRows("Parameters"))
            LoadFilterConditions(tFilterInfo, mdtFilters.Rows(nIndex).GetChildRows("Conditions"), sStrategy)
            mcolFilters.Add(tFilterInfo, tFilterInfo.sName)
        Next nIndex

    End Sub

    ''' <summary>
    ''' Disposes every filter's script objects but leaves the structs, still holding the disposed
    ''' references, in mcolFilters; InitFilters replaces the collection right after, and Dispose
    ''' calls this at the end of the block's life.
    ''' </summary>
    Private Sub CleanVBAObjs()
        If mcolFilters Is Nothing Then Exit Sub

        Dim tFilterInfo As TypeFilterInfo
        For Each tFilterInfo In mcolFilters
            If Not tFilterInfo.oLongVBAFunc Is Nothing Then tFilterInfo.oLongVBAFunc.Dispose()
            If Not tFilterInfo.oShortVBAFunc Is Nothing Then tFilterInfo.oShortVBAFunc.Dispose()
        Next tFilterInfo
    End Sub

    ''' <summary>
    ''' ByRef only for the call; the struct's object references are not cleared.
    ''' </summary>
    Private Sub CleanVBAObjs(ByRef oFilterInfo As TypeFilterInfo)
        If Not oFilterInfo.oLongVBAFunc Is Nothing Then oFilterInfo.oLongVBAFunc.Dispose()
        If Not oFilterInfo.oShortVBAFunc Is Nothing Then oFilterInfo.oShortVBAFunc.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the parameter arrays from a filter's parameter rows. Zero rows give arrays of length
    ''' zero (ReDim to -1), not Nothing, and nNumParameter 0. The rows are sorted by name in place
    ''' before reading, so index i of every array refers to the same parameter. afOptParam is only
    ''' sized here; OptimizeFilter fills it.
    ''' </summary>
    Private Sub LoadFilterParameters(ByRef oFilterInfo As TypeFilterInfo, ByVal oRows() As DataRow)
        Dim nCount As Integer
        Dim nIndex As Integer

        nCount = oRows.Length
        oFilterInfo.nNumParameter = nCount
        ReDim oFilterInfo.asParamNames(nCount - 1)
        ReDim oFilterInfo.abOptimize(nCount - 1)
        ReDim oFilterInfo.afDefParam(nCount - 1)
        ReDim oFilterInfo.afOptParam(nCount - 1)
        ReDim oFilterInfo.afMinParam(nCount - 1)
        ReDim oFilterInfo.afMaxParam(nCount - 1)
        ReDim oFilterInfo.afIncParam(nCount - 1)
        'Sort the rows, ascending, by "ParameterName".  This will put "close" first and "volume" last.
        Array.Sort(oRows, New ParameterComparator) 'Implemented as a separate class; anonymous interfaces not allowed.
        For nIndex = 0 To nCount - 1
            oFilterInfo.asParamNames(nIndex) = CType(oRows(nIndex).Item("ParameterName"), String)
            oFilterInfo.abOptimize(nIndex) = CType(oRows(nIndex).Item("Optimize"), Boolean)
            oFilterInfo.afDefParam(nIndex) = CType(oRows(nIndex).Item("DefaultValue"), Single)
            oFilterInfo.afMinParam(nIndex) = CType(oRows(nIndex).Item("MinValue"), Single)
            oFilterInfo.afMaxParam(nIndex) = CType(oRows(nIndex).Item("MaxValue"), Single)
            oFilterInfo.afIncParam(nIndex) = CType(oRows(nIndex).Item("Increment"), Single)
        Next nIndex

    End Sub

    ''' <summary>
    ''' Reads a filter's long and short condition rows into the struct and, for a non-empty strategy
    ''' name, saves each condition as a script file and opens it as a CVBAFilter. Script names are
    ''' NameRoot(sStrategy) plus the filter name, passed through CIDE.ScriptNameFix and trimmed,
    ''' then '_Long' or '_Short'; strategy 'Trend', block 'F1' and filter 'RSI' start from
    ''' '_Trend_F1_RSI'. A condition starting with an apostrophe is kept as text but gets neither
    ''' file nor object. No rows leave both sides empty.
    ''' </summary>
    Private Sub LoadFilterConditions(ByRef oFilterInfo As TypeFilterInfo, ByVal oRows() As DataRow, ByVal sStrategy As String)
        Dim nIndex As Integer
        Dim sScript As String
        Dim sBaseSCriptName As String
        Dim sName As String
        Dim sFullScript As String

        sBaseSCriptName = NameRoot(sStrategy)
        If Not oRows Is Nothing Then
            If oRows.Length = 0 Then Exit Sub
            sBaseSCriptName = sBaseSCriptName & CStr(oRows(0)("Name"))
            sBaseSCriptName = CIDE.ScriptNameFix(sBaseSCriptName).Trim

            For nIndex = 0 To oRows.Length - 1
                If CType(oRows(nIndex).Item("bLong"), Boolean) Then
                    oFilterInfo.sLongCondition = CType(oRows(nIndex).Item("Expression"), String).Trim
                    sName = sBaseSCriptName & "_Long"
                    sScript = oFilterInfo.sLongCondition
                    ' The #Param header built from the filter's parameter names and defaults;
                    ' SaveScript puts it in front of the condition.
                    sFullScript = AddParametersIntoScript(oFilterInfo, sScript)
                    'Save script in a file 
                    If Not sStrategy Is Nothing AndAlso Not sStrategy.Length = 0 Then

                        If Not sScript.Trim.StartsWith("'") Then
                            ' Saved with bOverWrite False.
                            oFilterInfo.sLongPath = SaveScript(sName, sScript, sFullScript, enumVBAScriptType.enuFilter, sStrategy, False, True)

                            'Reload the VBA object into the member variable.
                            oFilterInfo.oLongVBAFunc = New CVBAFilter(oFilterInfo.sLongPath)
                        End If
                    End If
                Else
                    oFilterInfo.sShortCondition = CType(oRows(nIndex).Item("Expression"), String).Trim
                    sName = sBaseSCriptName & "_Short"
                    sScript = oFilterInfo.sShortCondition
                    sFullScript = AddParametersIntoScript(oFilterInfo, sScript)
                    'Save script in a file 
                    If Not sStrategy Is Nothing AndAlso Not sStrategy.Length = 0 _
                       AndAlso Not sScript.Trim.StartsWith("'") Then
                        oFilterInfo.sShortPath = SaveScript(sName, sScript, sFullScript, enumVBAScriptType.enuFilter, sStrategy, False, False)

                        'Reload the VBA object into the member variable.
                        oFilterInfo.oShortVBAFunc = New CVBAFilter(oFilterInfo.sShortPath)
                    End If
                End If

            Next nIndex
        End If

    End Sub
#End Region

#Region "Initialize a ini file collection"
    ''' <summary>
    ''' Writes the general settings under the INI section 'General'; every key here must match the
    ''' one ApplySettings reads, and mdSettingsDate is stored so ApplySettings can restore it.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As CIni)
        ctlOptimizationMetrics.SaveSettings(oIni, moStopNBar, moStopNPP, mbReversingSignals, mnOptimizeBy)

        oIni.SaveData("General", "FilterMethod", CInt(mnFilterMethod))
        oIni.SaveData("General", "FilterPct", mfFilterPct)
        oIni.SaveData("General", "Symbol", msSymbol)
        oIni.SaveData("General", "TimeFrame", mnTimeframe)
        oIni.SaveData("General", "HigherTimeframesMethod", CInt(mnHigherTimeframesMethod))
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)

    End Sub

    Friend ReadOnly Property HigherTimeframesMethod() As enuHigherTimeframesMethod
        Get
            Return mnHigherTimeframesMethod
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the filters from the loaded tables and then reads the general settings, so the
    ''' tables must be loaded before the call. Missing keys give enuAny, 0.6, no symbol, offset 0,
    ''' higher-timeframe method value 1, and the 1/1/1970 date that LoadSettings treats as unset.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni, ByVal sStrategy As String)
        InitFilters(sStrategy)

        mnFilterMethod = CType(oIni.LoadData("General", "FilterMethod", 0), enuFilterMethod)
        mfFilterPct = oIni.LoadData("General", "FilterPct", 0.6F)
        msSymbol = oIni.LoadData("General", "Symbol", "")
        mnTimeframe = oIni.LoadData("General", "TimeFrame", 0)
        mnHigherTimeframesMethod = CType(oIni.LoadData("General", "HigherTimeframesMethod", 1), enuHigherTimeframesMethod)
        ctlOptimizationMetrics.LoadSettings(oIni, moStops, moStopNBar, moStopNPP, True, mbReversingSignals, True, mnOptimizeBy, enuCalculationType.enuCalculationTypeNetProfit)
        mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
    End Sub
#End Region

#Region "Private methods for running filters"
    ''' <summary>
    ''' Prepares the higher-timeframe signals for every bar of oDP. The target period lies
    ''' nTimeframe entries away from the vote period in mcolTimeframes; the function returns False
    ''' when that index falls outside the list or the period is not time based. Otherwise earlier
    ''' aligned signals are cleared and CreateAlignedSignals runs for each bar date, skipping bars
    ''' whose dynamic offset is already stored.
    ''' </summary>
    Private Function PrepareAlignedSignals(ByVal nTimeframe As Integer, ByVal oDP As CDP, ByVal oPeriodVote As CPeriod, ByVal oSignals As CVotingSignalsBase, ByVal bOptimize As Boolean, ByVal tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oHigherTimeframe As CPeriod) As Boolean
        Dim nOffsetStart As Integer
        Dim nOffsetEnd As Integer
        Dim nIndex As Integer

        nOffsetStart = 0
        nOffsetEnd = oDP.NumRec

        nIndex = mcolTimeframes.IndexOfKey(oPeriodVote) + nTimeframe
        If nIndex < 0 Or nIndex >= mcolTimeframes.Count Then Return False


        oHigherTimeframe = CType(mcolTimeframes.GetByIndex(nIndex), CPeriod)
        If Not oHigherTimeframe.TimeBased Then Return False

        With oDP
            'When addressing higher timeframe, lDP in TradeStation includes the last bar of current timeframe
            'For some reason, we're calculating our higher timeframe bar one bar early.
            'Will modify the GetAlignedData method to **NOT** consider the last bar when constructing a higher timeframe bar.
            CType(oSignals, CVotingSignals).ClearAlignedSignals()
            For nIndex = nOffsetStart To nOffsetStart + nOffsetEnd - 1
                CreateAlignedSignals(oDP, oSignals, .Date(nIndex), oPeriodVote, oHigherTimeframe, bOptimize, tSettings, oSymbol, oResult)
            Next nIndex
        End With

        Return True
    End Function

    ''' <summary>
    ''' Builds and stores the filter signals of one higher-timeframe bar as seen at dAlignToDate.
    ''' CalcAlignedDateOffset gives the aligned bar offset, the key nOffsetDynamic and the id
    ''' sIdDynamic; a key already present ends the call. AdjustSymbol may swap in the data of
    ''' msSymbol. A DP for the aligned bar is built, the signals are copied into a new
    ''' CVotingSignals, RunFilters runs on that DP, and the result is converted to oDP's period,
    ''' renamed to sIdDynamic and stored under the key.
    ''' </summary>
    Private Sub CreateAlignedSignals(ByVal oDP As CDP, ByVal oSignals As CVotingSignalsBase, _
                ByVal dAlignToDate As Date, ByVal oPeriodVote As CPeriod, ByVal oAlignPeriod As CPeriod, _
                ByVal bOptimize As Boolean, ByVal tSettings As TypeAnalyzeSettings, _
                ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase)
        Dim bCatchupLongSignal As Boolean
        Dim bCatchupShortSignal As Boolean
        Dim nOffsetAligned As Integer
        Dim nOffsetDynamic As Integer
        Dim nOffsetStart As Integer = 0
        Dim nOffsetEnd As Integer
        nOffsetEnd = oDP.NumRec
        Dim oDPDynamic As CDP
        Dim oSignalsDynamic As CVotingSignalsBase
        Dim oDPVote As CNSDPBase
        Dim oSymbolVote As INSSymbol
        Dim sIdDynamic As String

        'If there is an override id to dynamic confirmation object, use that
        nOffsetAligned = CDP.CalcAlignedDateOffset(oDP, dAlignToDate, oAlignPeriod, True, nOffsetDynamic, sIdDynamic)

        'If the aligned signals have already been created, just exit.
        If CType(oSignals, CVotingSignals).ContainsAlignedSignals(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nOffsetDynamic) Then
            Exit Sub
        End If

        oDPVote = oDP
        oSymbolVote = oSymbol
        If Not CStrategyBlockUtils.AdjustSymbol(msUniqueID, oDP, msSymbol, oPeriodVote, oDPVote, bCatchupLongSignal, oSymbolVote, bCatchupShortSignal, oSignals, oResult, nOffsetStart, nOffsetEnd) Then Exit Sub
        Try
            ' When CreateAlignedDP returns False nothing is stored for this key.
            If CStrategyMain.CreateAlignedDP(CType(oDPVote, CDP), nOffsetAligned, oAlignPeriod, False, True, oDPDynamic) Then
                'Calculate the possible range of voted signals that the current
                'system must copy before voting
                tSettings.nDynamicConfirmId = nOffsetAligned + 1

                'Now create the voted signals for this higher timeframe, this time PASSING the higher timeframe DP so that
                'the calculation is done in the context of the higher time frame.
                oSignalsDynamic = New CVotingSignals(msUniqueID, False, False, True, 0)
                oSignals.CopyTo(oSignalsDynamic, False, True, False)
                ' bIgnoreTimeframeSymbol True keeps this nested run on the dynamic DP instead of
                ' applying the offset and symbol adjustment a second time.
                RunFilters(oDPDynamic, oSymbol, 0, oDPDynamic.NumRec, bOptimize, tSettings, oResult, oSignalsDynamic, oPeriodVote, mnTimeframe, True)

                'The code above can put voted signals inside the dynamic DP as if the bar
                'was completely generated, however, the data in the bar hasn't been completely coming in yet
                'We need to squash the signals into the higher timeframe bar, yet leave
                'them exactly where they need to be.  If the resolution of the higher timeframe
                'is the same for the current strategy then the conversion doesn't do anything.
                oSignalsDynamic.ConvertFilters(oDP.Periodicity, oDP.Compression, oDPDynamic, oDP, True, False)
                'Signals and DP must match for the higher timeframe signals to be plotted.
                CType(oSignalsDynamic, CVotingSignals).SetUniqueId(sIdDynamic)
                'Renaming filter to match names in the (possibly new) higher timeframe DP
                CType(oSignalsDynamic, CVotingSignals).RenameFilters(oPeriodVote.Periodicity, oPeriodVote.Compression, sIdDynamic)
                CType(oSignals, CVotingSignals).AddAlignedSignals(oAlignPeriod.Periodicity, oAlignPeriod.Compression, nOffsetDynamic, oSignalsDynamic)
            End If
        Finally
            ' bCatchupShortSignal comes from the same AdjustSymbol argument that RunFilters reads
            ' as bInstantaneous; when it is set, the symbol and result objects are disposed here.
            If bCatchupShortSignal Then
                'Clean up
                oSymbolVote.Dispose()
                oResult.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the filters in the current-bar higher-timeframe mode. With no enabled filter the first
    ''' child's signals are copied through unfiltered. Otherwise the aligned signals are prepared
    ''' for the whole DP, and FilterSignalsDynamic clears child entries record by record against the
    ''' filter results of the higher bar each falls in. A missing higher period or no aligned
    ''' signals leave the filters cleared and the tick count unchanged.
    ''' </summary>
    Private Sub RunFiltersDynamic(ByVal oDPVote As CNSDPBase, ByVal oSymbolVote As INSSymbol, ByVal nStartRecVote As Integer, ByVal nNumRecVote As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPeriodVote As CPeriod)
        'Clear the filters signals from this DP
        oSignals.ClearFilters(oPeriodVote.Periodicity, oPeriodVote.Compression)

        Dim oSignalHigherArr() As CVotingSignalsBase
        Dim nIndex As Integer
        Dim nNumFilters As Integer
        Dim nSignalHigher As Integer
        Dim oHigherTimeframe As CPeriod
        Dim oFilterInfo As TypeFilterInfo
        For nIndex = 1 To mcolFilters.Count
            oFilterInfo = CType(mcolFilters(nIndex), TypeFilterInfo)
            If oFilterInfo.bEnabled Then nNumFilters = nNumFilters + 1
        Next
        If nNumFilters <= 0 Then
            'when there is no filter to run, just copy the record to signals.
            If oSignals.NumChildSignals > 0 Then
                oSignals.ChildSignals(0).CopyTo(oSignals, False, True, False)
            End If

            Exit Sub
        End If

        'This method is called only in a new style strategy with at least one item linked into filters.
        'Prepare aligned Voting signals for this particular vote DP
        If Not PrepareAlignedSignals(mnTimeframe, CType(oDPVote, CDP), oPeriodVote, oSignals, bOptimize, tSettings, oSymbolVote, oResult, oHigherTimeframe) Then Exit Sub

        'Now calculate the filter signals, but now from the higher timeframe signals vote records
        nSignalHigher = oSignals.GetAlignedSignals(oSignalHigherArr)
        'If there are no higher timeframe signals (e.g. no timeframe behind the current), don't do anything
        If nSignalHigher = 0 Then Exit Sub

        'Run the filters on this record (with the higher timeframe alignment properties intact) and put the results into the
        'current I/O signals
        FilterSignalsDynamic(oSignals, False, oDPVote, oDPVote, oPeriodVote, oHigherTimeframe, oSymbolVote, tSettings, nStartRecVote, nNumRecVote)

        'Add one more tick count as current strategy's filters is running
        oSignals.TickCount(oPeriodVote.Periodicity, oPeriodVote.Compression) += 1
    End Sub

    ''' <summary>
    ''' Computes every enabled filter on the filter DP, votes their results per record and clears
    ''' the entries they reject in the child signals of oSignals. The filter DP is the vote DP
    ''' unless a timeframe offset or msSymbol makes AdjustSymbol supply another, in which case
    ''' intervals are mapped and results converted back before filtering. Optimized filters take
    ''' parameters from saved results or a fresh optimization, and the parameters used are saved
    ''' again. Early exits either pass the first child's signals through or empty the vote line.
    ''' </summary>
    Private Sub RunFilters(ByVal oDPVote As CNSDPBase, ByVal oSymbolVote As INSSymbol, ByVal nStartRecVote As Integer, ByVal nNumRecVote As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPeriodVote As CPeriod, ByVal nTimeframe As Integer, ByVal bIgnoreTimeframeSymbol As Boolean)
        Dim abLong() As Boolean
        Dim abShort() As Boolean
        Dim anScore() As Short
        Dim anVoteSignalArr() As Integer
        Dim fNeedToOptimize As Boolean
        Dim bConvertSignal As Boolean
        Dim bFilterOptimized As Boolean
        Dim bNeedOptimizeLong As Boolean
        Dim bInstantaneous As Boolean
        Dim nStartRecAdj As Integer
        Dim nTickNext As Integer
        Dim nNumRecAdj As Integer
        Dim nNumFilters As Integer
        Dim oResults As SortedList
        Dim afParams() As Single
        Dim anLong() As Integer
        Dim anShort() As Integer
        Dim bAuthorized As Boolean
        Dim bForceFullOptimization As Boolean
        Dim nIndex As Integer
        Dim nStartRecFilter As Integer
        Dim nNumRecFilter As Integer
        Dim nNumRec As Integer
        Dim nVoteStartRec As Integer
        Dim nTickProgress As Integer
        Dim nStartRec As Integer
        Dim oDPFilter As CNSDPBase
        Dim oParams As SortedList
        Dim oPeriodAdjusted As CPeriod
        Dim oSymbolAdjusted As INSSymbol
        Dim sBaseTF As String = Nothing

        If oDPVote Is Nothing Then Exit Sub
        'First delete all filters
        oSignals.ClearFilters(oPeriodVote.Periodicity, oPeriodVote.Compression)
        If oDPVote.NumRec = 0 Then Exit Sub

        'If there's no bar, no need to run filters and convert signals.
        If nNumRecVote = 0 Then Exit Sub

        'Get the higher timeframe reference. there are three cases here:
        '	1) this is for running filter(using higher timeframe DP) for pre-calculating certain bar in PreCalculate sub
        ' 	2) This is the filter first being used to run filter and plot in analyze sub
        ' 	3) In PreRun sub, if the first block is not optimizer and current block's DPs' timeframe is same as optimizer
        '		We will need to convert current block back to original timeframe.
        If Not bIgnoreTimeframeSymbol AndAlso nTimeframe <> 0 Then
            ' An index past either end of mcolTimeframes means there is no such timeframe, and the
            ' first child's signals are passed on unfiltered; a vote period at index 0 with offset
            ' -1 gives -1.
            nIndex = mcolTimeframes.IndexOfKey(oPeriodVote) + nTimeframe
            If nIndex < 0 Or nIndex >= mcolTimeframes.Count Then
                oSignals.ChildSignals(0).CopyTo(oSignals, True, False, True) 'True=CopyAlsoVotedAggregate signals.
                Exit Sub
            End If
            oPeriodAdjusted = CType(mcolTimeframes.GetByIndex(nIndex), CPeriod)
        Else
            oPeriodAdjusted = oPeriodVote
        End If

        nStartRec = nStartRecVote
        nNumRec = nNumRecVote
        oDPFilter = oDPVote
        oSymbolAdjusted = oSymbolVote
        ' AdjustSymbol may replace oDPFilter with data of msSymbol or of the adjusted period, move
        ' nStartRec and nNumRec onto it, set bConvertSignal when filter and vote DP differ, and
        ' set bInstantaneous, which makes the Finally dispose oSymbolAdjusted and oResult. A False
        ' return passes the signals through unfiltered.
        If Not bIgnoreTimeframeSymbol AndAlso Not CStrategyBlockUtils.AdjustSymbol(msUniqueID, oDPFilter, msSymbol, oPeriodAdjusted, oDPFilter, bConvertSignal, oSymbolAdjusted, bInstantaneous, oSignals, oResult, nStartRec, nNumRec) Then
            oSignals.ChildSignals(0).CopyTo(oSignals, True, False, True) 'True=copy also aggregate(voted) signals.
            Exit Sub
        End If
        Try
            bForceFullOptimization = CStrategyBlockUtils.NeedToOptimize(tSettings, mdSettingsDate, tSettings.bForceFullOptimization)

            Dim oFilterInfo As TypeFilterInfo
            Dim tOptiInfo As TypeOptimizationInfo
            Dim nStartRecTest As Integer
            Dim nNumRecTest As Integer
            ' The optimization interval is measured on the vote DP; AdjustInterval maps it onto
            ' the filter DP when the two differ, and a failed mapping empties the vote line for
            ' all records.
            CStrategyBlockUtils.GetOptimizationIntervals(oDPVote, tSettings, nStartRecAdj, nNumRecAdj, nStartRecTest, nNumRecTest)
            nStartRecFilter = nStartRecAdj
            nNumRecFilter = nNumRecAdj
            If bConvertSignal AndAlso Not CStrategyBlockUtils.AdjustInterval(oDPVote, oDPFilter, nStartRecFilter, nNumRecFilter) Then
                oSignals.SetVoteLine(oPeriodVote.Periodicity, oPeriodVote.Compression, oDPVote.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
                Exit Sub
            End If

            ' Per-record counts of passing filters, sized for the filter DP that CreateFilterData
            ' and AccumulateFilter index.
            ReDim anLong(oDPFilter.NumRec - 1)
            ReDim anShort(oDPFilter.NumRec - 1)
            nVoteStartRec = oSignals.VotedSignalsRange(oPeriodVote.Periodicity, _
                                oPeriodVote.Compression, nStartRecAdj, nNumRecAdj, anVoteSignalArr, anScore, anScore)
            ' When no voted signals are found the optimizer receives an all-zero array covering
            ' the optimization interval.
            If nVoteStartRec = 0 Then ReDim anVoteSignalArr(nStartRecAdj + nNumRecAdj - 1)
            tOptiInfo.oDPFilter = oDPFilter
            tOptiInfo.nStartRecFilter = nStartRecFilter
            tOptiInfo.nNumRecFilter = nNumRecFilter
            tOptiInfo.bDiffDP = bConvertSignal

            ' Without this authorization an optimizable filter empties the vote line and ends the
            ' run, rather than falling back to default parameters.
            bAuthorized = goSecurity.AuthorizedRunAdvancedStrategies
            For Each oFilterInfo In mcolFilters
                If oFilterInfo.bEnabled AndAlso oFilterInfo.bOptimize Then
                    fNeedToOptimize = True
                    Exit For
                End If
            Next

            ' Saved results are read only when some enabled filter is optimized; oResults maps
            ' filter names to parameter arrays.
            If fNeedToOptimize Then
                sBaseTF = CPeriod.GetDescription(oPeriodAdjusted, CPeriod.enuCPeriodDescription.enuShort)
                CStrategyBlockUtils.LoadResults(oResult, oDPFilter.Periodicity, oDPFilter.Compression, tSettings.dBTEndDate, "Filters", tSettings, _
                            oResults)
            End If
            ' oParams collects, by filter name, the parameter arrays to save after the loop.
            oParams = New SortedList(mcolFilters.Count)
            For nIndex = 1 To mcolFilters.Count
                oFilterInfo = CType(mcolFilters(nIndex), TypeFilterInfo)

                If oFilterInfo.bEnabled Then
                    afParams = oFilterInfo.afDefParam
                    'If the filter is not optimized, we shouldn't load the results.
                    If oFilterInfo.bOptimize And oFilterInfo.nNumParameter > 0 Then

                        'The optimization info is passed along to the FilterOptimizator function.
                        If Not bAuthorized Then
                            oSignals.SetVoteLine(oPeriodVote.Periodicity, _
                                    oPeriodVote.Compression, oDPVote.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
                            Exit Sub
                        End If

                        'Comparison was done against StrLongName(not in INI), not Filter Name
                        If oResults.Contains(oFilterInfo.sName) Then
                            afParams = CType(oResults(oFilterInfo.sName), Single())
                        Else : afParams = Nothing
                        End If

                        ' A fresh optimization runs when the caller asks for it, NeedToOptimize
                        ' forces it, or no saved values exist, provided the interval is not empty;
                        ' otherwise the saved values are reused. Example: saved {'RSI': [14, 70]}
                        ' with bOptimize False and no force gives afParams [14, 70], which also
                        ' goes into oParams for saving.
                        If bOptimize Or bForceFullOptimization Or afParams Is Nothing Then
                            If nNumRecAdj > 0 Then
                                ' OptimizeFilter writes its best values into afOptParam, an array
                                ' shared with the struct stored in mcolFilters.
                                If OptimizeFilter(oFilterInfo, tOptiInfo, oDPVote, oSymbolVote, anVoteSignalArr, nStartRecAdj, nNumRecAdj) Then bFilterOptimized = True
                                oParams.Add(oFilterInfo.sName, oFilterInfo.afOptParam)
                                bNeedOptimizeLong = True
                                afParams = oFilterInfo.afOptParam
                            Else
                                afParams = oFilterInfo.afDefParam
                            End If
                        Else
                            oParams.Add(oFilterInfo.sName, afParams)
                        End If
                    Else
                        'in here when block is not to be optimized on its own, so use the default
                        'params for the run.
                        afParams = oFilterInfo.afDefParam
                    End If

                    ' CreateFilterData returns False when the filter has no script object on
                    ' either side; the filter then adds no signals, yet it still counts in
                    ' nNumFilters below and so in the consensus total.
                    If CreateFilterData(oDPFilter, nStartRec, nNumRec, afParams, oFilterInfo, abLong, abShort) Then
                        AccumulateFilter(abLong, abShort, nStartRec, nNumRec, anLong, anShort)

                        oSignals.AddFilter(oPeriodVote.Periodicity, oPeriodVote.Compression, oFilterInfo.sName, _
                                oFilterInfo.sName, nStartRec + nNumRec, abLong, abShort)
                    End If

                    nNumFilters = nNumFilters + 1
                    goProcess.DoEvents(False)
                End If
                If bFilterOptimized Then
                    ' Progress in percent of filters visited: the third of four filters gives 75,
                    ' a multiple of 5 that updates the message, after which nTickNext is 80. Once
                    ' one filter was optimized, the update runs for every later filter too.
                    nTickProgress = CInt(nIndex / mcolFilters.Count * 100)

                    'Update progress bar
                    If nTickProgress Mod 5 = 0 Or nTickProgress > nTickNext Then
                        ' Outside the analyze pass the message only reports sample collection;
                        ' during analysis it shows strategy, block id, timeframe and percentage.
                        If tSettings.nPass <> enuNeuralNetworkPass.enuAnalyze Then
                            goProcess.ProcessMajor = String.Format("{0}: Collecting Samples...", oDPFilter.Symbol)
                        Else : goProcess.ProcessMajor = String.Format("{0}: {1}: Optimizing {2} {3} ({4})%...", _
                                                    oDPFilter.Symbol, msStrategyDisplayName, msUniqueID, sBaseTF, nTickProgress)
                        End If
                        nTickNext = nTickProgress + 5
                    End If
                End If
            Next nIndex

            If nNumFilters <= 0 Then
                'when there is no filter to run, just copy the record to signals.
                If oSignals.NumChildSignals > 0 Then
                    oSignals.ChildSignals(0).CopyTo(oSignals, False, True, False)
                End If

                Exit Sub
            End If

            'Now, go ahead and save these results
            CStrategyBlockUtils.SaveResults(oResult, oDPFilter.Periodicity, oDPFilter.Compression, tSettings.dBTEndDate, "Filters", tSettings, _
                        oParams)

            'Before we convert the signal, we need to do something related to the 
            'higher timeframe signals
            'Also if we must convert this signal, make sure we convert the optimized DP that the signals
            'are referencing and NOT the original/input DP, if they are different.  Otherwise your higher timeframe DP's
            'referenced by the voting and filter signals will be different.
            'Plot of the higher timeframe bars are not aligned with the low timeframe bars.
            If bConvertSignal Then
                oSignals.ConvertFilters(oPeriodVote.Periodicity, oPeriodVote.Compression, oDPFilter, oDPVote, mnHigherTimeframesMethod <> enuHigherTimeframesMethod.enuAlign, False)
                'Signals and DP must match for the higher timeframe signals to be plotted.

                If bNeedOptimizeLong AndAlso oDPVote.Symbol <> oDPFilter.Symbol Then
                    'we want the right click plots to contain the results of the previous successful optimization.
                    oSymbolAdjusted.BeginUpdate()
                    oSymbolAdjusted.SetDate("BTRunDate", True, Now)
                    oSymbolAdjusted.SetDate("BTEnd", True, tSettings.dBTEndDate)
                    oSymbolAdjusted.EndUpdate()
                End If
            End If

            'Reapplying information about segments
            tSettings.bOptimized = tSettings.bOptimized Or bFilterOptimized Or bForceFullOptimization

            ' abLong and abShort still hold the last filter's arrays, which CreateFilterData
            ' allocated over the whole run range; VoteFilters overwrites them with the consensus
            ' result.
            VoteFilters(nStartRec, nNumRec, nNumFilters, anLong, anShort, abLong, abShort)

            If bConvertSignal Then
                ' Maps the consensus arrays from filter DP records to vote DP records, so
                ' FilterSignals below indexes them directly with bConvert False.
                ConvertFilterRecord(oDPFilter, oDPVote, abLong, abShort)
            End If

            FilterSignals(oSignals, False, oDPVote, oDPFilter, oPeriodVote, oSymbolVote, tSettings, nStartRecVote, nNumRecVote, abLong, abShort)

            ' With a single filter its own arrays, already added by AddFilter, are the vote, so
            ' the voted filter is stored only for two or more.
            If nNumFilters > 1 Then oSignals.SetVotedFilter(oPeriodVote.Periodicity, oPeriodVote.Compression, nStartRecVote + nNumRecVote, abLong, abShort)
            'Add one more tick count as current strategy's filters is running
            oSignals.TickCount(oPeriodVote.Periodicity, oPeriodVote.Compression) += 1
        Finally
            If bInstantaneous Then
                oSymbolAdjusted.Dispose()
                oResult.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Replaces abLong and abShort by their conversions from oDPFrom's records to oDPTo's; an empty
    ''' source DP leaves them unchanged.
    ''' </summary>
    Private Sub ConvertFilterRecord(ByVal oDPFrom As CNSDPBase, ByVal oDPTo As CNSDPBase, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
        If oDPFrom.NumRec = 0 Then Exit Sub

        Dim abConvertedLong() As Boolean
        Dim abConvertedShort() As Boolean
        CVotingSignals.TypeFilter.Convert(CType(oDPFrom, COTDPBase), CType(oDPTo, COTDPBase), abLong.Length, abLong, abShort, abConvertedLong, abConvertedShort, mnHigherTimeframesMethod <> enuHigherTimeframesMethod.enuAlign, False)
        abShort = abConvertedShort
        abLong = abConvertedLong
    End Sub

    ''' <summary>
    ''' Applies the voted pass arrays to every child of oSignals for the vote period and range.
    ''' Voting children have their voted signal range filtered and written back when anything
    ''' changed. Other children are filtered track by track, but only tracks with a position,
    ''' flagged instantaneous or trailing, on this very period; a changed track is rewritten with
    ''' AddSystemRange and its statistics recomputed. Returns whether any child changed.
    ''' </summary>
    Private Function FilterSignals(ByVal oSignals As CVotingSignalsBase, ByVal bConvert As Boolean, ByVal oDPVote As CNSDPBase, ByVal oDPFilter As CNSDPBase, ByVal oPeriod As CPeriod, ByVal oSymbolVote As INSSymbol, ByVal tSettings As TypeAnalyzeSettings, ByVal nStartRecVote As Integer, ByVal nNumRecVote As Integer, ByVal abLong() As Boolean, ByVal abShort() As Boolean) As Boolean
        Dim anSig() As Integer
        Dim bFilterOK As Boolean
        Dim bTrail As Boolean
        Dim bInstantaneous As Boolean
        Dim nSig As Integer
        Dim nStopPoint As Integer
        Dim nCompression As Short
        Dim nPosSig As Integer
        Dim nNumSig As Integer
        Dim nPeriodicity As enuPeriodicity
        Dim nTrack As Integer
        Dim sSysId As String

        For nSig = 0 To oSignals.NumChildSignals - 1
            If oSignals.ChildSignals(nSig).HasVote Then
                If oSignals.ChildSignals(nSig).VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, nStartRecVote, nNumRecVote, anSig, Nothing, Nothing) > 0 Then
                    If ApplyFilter(anSig, bConvert, oDPVote, oDPFilter, nStartRecVote, nNumRecVote, abLong, abShort) Then
                        oSignals.SetVoteLineRange(oPeriod.Periodicity, oPeriod.Compression, nStartRecVote, nNumRecVote, anSig, Nothing, Nothing)
                        bFilterOK = True
                    End If
                End If
            Else
                'When filtering low timeframe had already create tracks
                'Need check whether this system has traded.
                nNumSig = oSignals.ChildSignals(nSig).NumTracks(oPeriod.Periodicity, oPeriod.Compression)
                For nTrack = 0 To nNumSig - 1
                    nPosSig = oSignals.ChildSignals(nSig).TrackSignalsRange(oPeriod.Periodicity, oPeriod.Compression, nTrack, nStartRecVote, nNumRecVote, sSysId, bInstantaneous, bTrail, nPeriodicity, nCompression, anSig, nStopPoint)
                    If nPosSig > 0 And (bInstantaneous Or bTrail) And _
                        nPeriodicity = oPeriod.Periodicity And nCompression = oPeriod.Compression Then
                        If ApplyFilter(anSig, bConvert, oDPVote, oDPFilter, nStartRecVote, nNumRecVote, abLong, abShort) Then
                            'When there is any filter to wipe out signal, need also wipe out the stop point along with that signal.
                            'the system track changes by passing the number of filters
                            oSignals.AddSystemRange(oPeriod.Periodicity, oPeriod.Compression, sSysId, bInstantaneous, bTrail, nStopPoint, nStartRecVote, nNumRecVote, anSig)
                            'Reapply voting track statistics in case that there is any vote record for that system's entry.
                            ReApplyTrackStatistics(oSignals, nTrack, oDPVote, oSymbolVote, oPeriod, tSettings)
                            bFilterOK = True
                        End If
                    End If
                Next
            End If
        Next

        Return bFilterOK
    End Function

    ''' <summary>
    ''' Same walk over the children as FilterSignals, but each record is judged by the filter
    ''' results of the higher-timeframe bar it belongs to, through ApplyFilterDynamic.
    ''' </summary>
    Private Function FilterSignalsDynamic(ByVal oSignals As CVotingSignalsBase, ByVal bConvert As Boolean, _
                ByVal oDPVote As CNSDPBase, ByVal oDPFilter As CNSDPBase, ByVal oPeriod As CPeriod, _
                ByVal oHigherTimeframe As CPeriod, _
                ByVal oSymbolVote As INSSymbol, ByVal tSettings As TypeAnalyzeSettings, _
                ByVal nStartRecVote As Integer, ByVal nNumRecVote As Integer) As Boolean
        Dim anSig() As Integer
        Dim bFilterOK As Boolean
        Dim bTrail As Boolean
        Dim bInstantaneous As Boolean
        Dim nSig As Integer
        Dim nStopPoint As Integer
        Dim nCompression As Short
        Dim nPosSig As Integer
        Dim nNumSig As Integer
        Dim nPeriodicity As enuPeriodicity
        Dim nTrack As Integer
        Dim sSysId As String

        For nSig = 0 To oSignals.NumChildSignals - 1
            If oSignals.ChildSignals(nSig).HasVote Then
                If oSignals.ChildSignals(nSig).VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, nStartRecVote, nNumRecVote, anSig, Nothing, Nothing) > 0 Then
                    If ApplyFilterDynamic(CType(oSignals, CVotingSignals), anSig, oDPVote, oHigherTimeframe, nStartRecVote, nNumRecVote) Then
                        oSignals.SetVoteLineRange(oPeriod.Periodicity, oPeriod.Compression, nStartRecVote, nNumRecVote, anSig, Nothing, Nothing)
                        bFilterOK = True
                    End If
                End If
            Else
                'When filtering low timeframe had already create tracks
                'Need check whether this system has traded.
                nNumSig = oSignals.ChildSignals(nSig).NumTracks(oPeriod.Periodicity, oPeriod.Compression)
                For nTrack = 0 To nNumSig - 1
                    nPosSig = oSignals.ChildSignals(nSig).TrackSignalsRange(oPeriod.Periodicity, oPeriod.Compression, nTrack, nStartRecVote, nNumRecVote, sSysId, bInstantaneous, bTrail, nPeriodicity, nCompression, anSig, nStopPoint)
                    If nPosSig > 0 And (bInstantaneous Or bTrail) And _
                        nPeriodicity = oPeriod.Periodicity And nCompression = oPeriod.Compression Then
                        If ApplyFilterDynamic(CType(oSignals, CVotingSignals), anSig, oDPVote, oHigherTimeframe, nStartRecVote, nNumRecVote) Then
                            'When there is any filter to wipe out signal, need also wipe out the stop point along with that signal.
                            'the system track changes by passing the number of filters
                            oSignals.AddSystemRange(oPeriod.Periodicity, oPeriod.Compression, sSysId, bInstantaneous, bTrail, nStopPoint, nStartRecVote, nNumRecVote, anSig)
                            'Reapply voting track statistics in case that there is any vote record for that system's entry.
                            ReApplyTrackStatistics(oSignals, nTrack, oDPVote, oSymbolVote, oPeriod, tSettings)
                            bFilterOK = True
                        End If
                    End If
                Next
            End If
        Next
        Return bFilterOK
    End Function

    ''' <summary>
    ''' Recomputes one track's statistics after its signals changed, using the optimization and test
    ''' intervals from tSettings and ending at the record found for tSettings.dStatsDate.
    ''' </summary>
    Private Sub ReApplyTrackStatistics(ByVal oSignals As CVotingSignalsBase, ByVal nTrack As Integer, ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal oPeriod As CPeriod, ByVal tSettings As TypeAnalyzeSettings)
        Dim nStartRecOpti As Integer
        Dim nStartRecTest As Integer
        Dim nNumRecOpti As Integer
        Dim nNumRecTest As Integer
        Dim nEndRec As Integer

        CStrategyBlockUtils.GetOptimizationIntervals(oDP, tSettings, nStartRecOpti, nNumRecOpti, nStartRecTest, nNumRecTest)

        nEndRec = oDP.FindRecordByDate(tSettings.dStatsDate)
        oSignals.CalcTrackStatistics(oDP, CType(oDP, COTDPBase).TradePeriodPC.NumBarsPerYear, oSymbol, oDP.ProfitData, _
                oPeriod.Periodicity, oPeriod.Compression, nTrack, tSettings.dBTEndDate, nEndRec, _
                nStartRecOpti, nNumRecOpti, nStartRecTest, nNumRecTest)
    End Sub

    ''' <summary>
    ''' Clears entries in anSig that the pass arrays reject, for records nStartRecVote to
    ''' nStartRecVote + nNumRecVote - 1. With bDiffDP each vote record is mapped to its filter
    ''' record by ConvertRecord; a record mapping below zero or past the arrays is set to 0 without
    ''' counting as a change. A failing long side clears the whole trade when bit 1 is set, else
    ''' only bit 512; a failing short side does the same with bits 2 and 1024. Example: nSig 512
    ''' with abLong False becomes 0. Returns whether anything was cleared.
    ''' </summary>
    Private Function ApplyFilter(ByRef anSig() As Integer, ByVal bDiffDP As Boolean, ByVal oDPVote As CNSDPBase, ByVal oDPFilter As CNSDPBase, ByVal nStartRecVote As Integer, ByVal nNumRecVote As Integer, ByVal abLong() As Boolean, ByVal abShort() As Boolean) As Boolean
        Dim fFilterOK As Boolean
        Dim nIndexFilter As Integer
        Dim nSig As Integer
        Dim nIndex As Integer
        Dim oDPF As COTDPBase
        Dim oDPV As COTDPBase = CType(oDPVote, COTDPBase)
        oDPF = CType(oDPFilter, COTDPBase)

        For nIndex = nStartRecVote To nStartRecVote + nNumRecVote - 1
            nSig = CType(anSig.GetValue(nIndex), Integer)
            ' Records without signals need no filtering.
            If nSig = 0 Then Continue For

            If bDiffDP Then
                nIndexFilter = CStrategyBlockUtils.ConvertRecord(oDPV, oDPF, nIndex, True, False)
            Else
                nIndexFilter = nIndex
            End If

            If nIndexFilter >= 0 Then
                If nIndexFilter < abLong.Length Then
                    'Long signals
                    If Not abLong(nIndexFilter) Then
                        If (nSig And 1) = 1 Then
                            'Wipe out this entire trade
                            WipeOutTrade(nIndex, anSig)
                            fFilterOK = True
                        ElseIf (nSig And 512) = 512 Then
                            'Just wipe out the signal
                            anSig(nIndex) = nSig And (Not 512)
                            fFilterOK = True
                        End If
                    End If

                    'Short signals
                    If Not abShort(nIndexFilter) Then
                        If (nSig And 2) = 2 Then
                            'Wipe out this entire trade
                            WipeOutTrade(nIndex, anSig)
                            fFilterOK = True
                        ElseIf (nSig And 1024) = 1024 Then
                            'Wipe out the entry signal
                            anSig(nIndex) = nSig And (Not 1024)
                            fFilterOK = True
                        End If
                    End If
                Else
                    anSig.SetValue(CShort(0), nIndex)
                End If
            Else
                anSig.SetValue(CShort(0), nIndex)
            End If
        Next nIndex

        Return fFilterOK
    End Function

    ''' <summary>
    ''' Like ApplyFilter, but the pass arrays are looked up per record among the aligned
    ''' higher-timeframe signals stored on oSignals, keyed by the dynamic offset of the record's
    ''' date. A record whose higher bar has no stored signals is set to 0; when the stored signals
    ''' have neither a voted filter nor a first filter track, the record is left as it is. The
    ''' arrays are indexed by the vote record directly, since the stored signals were converted to
    ''' this DP's period.
    ''' </summary>
    Private Function ApplyFilterDynamic(ByVal oSignals As CVotingSignals, ByRef anSig() As Integer, ByVal oDPVote As CNSDPBase, ByVal oDynamicPeriod As CPeriod, ByVal nStartRecVote As Integer, ByVal nNumRecVote As Integer) As Boolean
        Dim abLongDyn() As Boolean
        Dim abShortDyn() As Boolean
        Dim fFilterOK As Boolean
        Dim nOffset As Integer
        Dim nSig As Integer
        Dim nDynamicOffset As Integer
        Dim nIndex As Integer
        Dim oSignalsDynamic As CVotingSignalsBase
        Dim oDP As CDP = CType(oDPVote, CDP)

        'Create an array sized to the length of number of records in the
        'DP with a higher dimension index than the current one.
        For nIndex = nStartRecVote To nStartRecVote + nNumRecVote - 1
            nSig = CType(anSig.GetValue(nIndex), Integer)
            If nSig = 0 Then Continue For

            ' Only nDynamicOffset is used; it is the key under which CreateAlignedSignals stored
            ' the signals.
            nOffset = CDP.CalcAlignedDateOffset(oDP, oDPVote.Date(nIndex), oDynamicPeriod, False, nDynamicOffset, Nothing)
            If Not oSignals.TryGetAlignedSignals(oDynamicPeriod.Periodicity, oDynamicPeriod.Compression, nDynamicOffset, oSignalsDynamic) Then
                anSig.SetValue(CShort(0), nIndex)
            Else
                'Filter the signals in the current DP with the higher timeframe filter array
                If oSignalsDynamic.VotedFilter(oDPVote.Periodicity, oDPVote.Compression, abLongDyn, abShortDyn) <= 0 Then
                    'Use the first track (filter signals)
                    If oSignalsDynamic.TrackFilter(oDPVote.Periodicity, oDPVote.Compression, 0, Nothing, Nothing, abLongDyn, abShortDyn) <= 0 Then Continue For
                End If

                If nIndex < abLongDyn.Length Then
                    '20160107 - Filters should block the diagnostic trades created by the advanced models. The advanced
                    'models should be responsible for trapping their own errors.
                    'Long signals
                    If Not abLongDyn(nIndex) Then
                        If (nSig And 1) = 1 Then
                            'Wipe out this entire trade
                            WipeOutTrade(nIndex, anSig)
                            fFilterOK = True
                        ElseIf (nSig And 512) = 512 Then
                            'Just wipe out the signal
                            anSig(nIndex) = nSig And (Not 512)
                            fFilterOK = True
                        End If
                    End If

                    'Short signals
                    If Not abShortDyn(nIndex) Then
                        If (nSig And 2) = 2 Then
                            'Wipe out this entire trade
                            WipeOutTrade(nIndex, anSig)
                            fFilterOK = True
                        ElseIf (nSig And 1024) = 1024 Then
                            'Wipe out the entry signal
                            anSig(nIndex) = nSig And (Not 1024)
                            fFilterOK = True
                        End If
                    End If
                Else
                    anSig.SetValue(CShort(0), nIndex)
                End If
            End If
        Next nIndex
        'this return value determines whether the track statistics will be reapplied
        Return fFilterOK
    End Function

    ''' <summary>
    ''' Removes the trade entry at nStartRec and repairs what follows: bits 1, 65536, 2 and 131072
    ''' are cleared there, then later records are scanned for the next one carrying bit 512, bit
    ''' 1024 or any bit of 496. A 512 record gets bits 1 and 65536 instead, a 1024 record bits 2 and
    ''' 131072, and a 496 record loses the bits of 496 and 786432; the scan stops at the first such
    ''' record. Example: [1, 0, 512] from 0 gives [0, 0, 65537]. A start at the last record scans
    ''' nothing.
    ''' </summary>
    Private Sub WipeOutTrade(ByVal nStartRec As Integer, ByRef anSig() As Integer)
        Dim nIndex As Integer
        Dim nSig As Integer

        nIndex = nStartRec

        'Wipe out yourself
        anSig(nStartRec) = anSig(nStartRec) And (Not (1)) And (Not (65536)) And (Not (2)) And (Not (131072))
        'Find out the next exit and change it to an entry
        Do Until nIndex >= anSig.Length - 1
            nIndex = nIndex + 1
            nSig = anSig(nIndex)
            If (nSig And 512) = 512 Then	'Is the signal an exit?
                nSig = (nSig And (Not 512)) Or 1 Or 65536	'Then change it to an entry
                anSig(nIndex) = nSig
                Exit Do
            ElseIf (nSig And 1024) = 1024 Then
                nSig = (nSig And (Not 1024)) Or 2 Or 131072
                anSig(nIndex) = nSig
                Exit Do
            ElseIf (nSig And 496) <> 0 Then	'Is there any other trade going on?
                'Yes, then there's nothing else to do
                nSig = (nSig And (Not 496)) And (Not 786432)	'Totally wipe out the signal
                anSig(nIndex) = nSig
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Writes the consensus result for each record in the range, from the pass counts gathered by
    ''' AccumulateFilter and the number of filters run.
    ''' </summary>
    Private Sub VoteFilters(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                ByVal nNumFilters As Integer, ByVal anLong() As Integer, _
                ByVal anShort() As Integer, ByRef abLong() As Boolean, ByRef abShort() As Boolean)
        Dim nIndex As Integer

        For nIndex = nStartRec To nStartRec + nNumRec - 1
            abLong(nIndex) = CheckConsensus(anLong(nIndex), nNumFilters, mnFilterMethod, mfFilterPct)
            abShort(nIndex) = CheckConsensus(anShort(nIndex), nNumFilters, mnFilterMethod, mfFilterPct)
        Next nIndex
    End Sub

    ''' <summary>
    ''' Decides whether enough filters passed at one record. With 3 filters of which 2 passed,
    ''' enuAny gives True, enuAll False because 2/3 is not 1, and enuPercent with 0.6 True because
    ''' 0.667 &gt;= 0.6. '/' is floating-point division, so nothing is truncated; a method outside
    ''' the three yields False. RunFilters calls it only with at least one filter.
    ''' </summary>
    Private Function CheckConsensus(ByVal nNumPassed As Integer, ByVal nNumTotal As Integer, ByVal nFilterMethod As enuFilterMethod, ByVal fFilterPct As Single) As Boolean
        Dim fOK As Boolean

        Select Case nFilterMethod
            Case enuFilterMethod.enuAny
                fOK = nNumPassed > 0
            Case enuFilterMethod.enuAll
                fOK = nNumPassed / nNumTotal = 1
            Case enuFilterMethod.enuPercent
                fOK = nNumPassed / nNumTotal >= fFilterPct
        End Select

        Return fOK
    End Function

    ''' <summary>
    ''' Adds one to anLong or anShort at each record where the filter passes. aVar only names the
    ''' same array, since arrays are reference types, so the increments land in the caller's arrays;
    ''' the records must lie within the filter DP those arrays were sized for.
    ''' </summary>
    Private Sub AccumulateFilter(ByVal abLong() As Boolean, ByVal abShort() As Boolean, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anLong() As Integer, ByRef anShort() As Integer)
        Dim nIndex As Integer

        For nIndex = nStartRec To nStartRec + nNumRec - 1
            Dim aVar() As Integer
            Dim nRec As Integer
            If abLong(nIndex) Then
                aVar = anLong
                nRec = nIndex
                aVar(nRec) = aVar(nRec) + 1
            End If
            If abShort(nIndex) Then
                aVar = anShort
                nRec = nIndex
                aVar(nRec) = aVar(nRec) + 1
            End If
        Next nIndex
    End Sub
#End Region

#Region "Optimization"

    ''' <summary>
    ''' Searches the filter's parameter ranges for the best values over the record interval, stores
    ''' them in afOptParam and returns the optimizer's result. The optimizer runs on a DP copy made
    ''' by CDP.Copy(nEndRec), measures by mnOptimizeBy with moStops, and for each candidate calls
    ''' FilterOptimizator, which finds the filter and DP details in oListArgs. Parameters not
    ''' flagged in abOptimize keep the defaults copied in first.
    ''' </summary>
    Private Function OptimizeFilter(ByRef tFilterInfo As TypeFilterInfo, ByRef tOptiInfo As TypeOptimizationInfo, ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal anSig() As Integer, ByVal nStartRec As Integer, ByVal nNumRec As Integer) As Boolean
        Dim nEndRec As Integer
        Dim oListArgs As New SortedList
        Dim oDPT As COTDPBase
        Dim nIndex As Integer

        Try
            nEndRec = nStartRec + nNumRec
            oDPT = CType(CType(oDP, CDP).Copy(nEndRec), COTDPBase)
            ' Boxing copies the struct, but its arrays are shared, so the callback sees the same
            ' parameter arrays.
            oListArgs.Add("FilterInfo", tFilterInfo)
            oListArgs.Add("OptiInfo", tOptiInfo)
            tFilterInfo.afDefParam.CopyTo(tFilterInfo.afOptParam, 0)

            ' Trace output lists each parameter's optimize flag and range before the search and
            ' the chosen value after it.
            If gtsOptimize.TraceInfo Then
                For nIndex = 0 To tFilterInfo.nNumParameter - 1
                    Debug.WriteLine("    " & tFilterInfo.asParamNames(nIndex) & ": " & tFilterInfo.abOptimize(nIndex) & ", " & tFilterInfo.afMinParam(nIndex) & ", " & tFilterInfo.afMaxParam(nIndex) & ", " & tFilterInfo.afIncParam(nIndex))
                Next
            End If

            OptimizeFilter = COptimizator.OptimizeMultiParams(moStops, False, oDPT, oSymbol, anSig, Nothing, Nothing, nEndRec, True, nStartRec, nNumRec, mnOptimizeBy, tFilterInfo.abOptimize, tFilterInfo.afMinParam, tFilterInfo.afMaxParam, tFilterInfo.afIncParam, tFilterInfo.afDefParam, tFilterInfo.afOptParam, tFilterInfo.nNumParameter, AddressOf FilterOptimizator, oListArgs)

            If gtsOptimize.TraceInfo Then
                For nIndex = 0 To tFilterInfo.nNumParameter - 1
                    Debug.WriteLine("    " & tFilterInfo.asParamNames(nIndex) & ": " & tFilterInfo.afOptParam(nIndex))
                Next
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Optimizer callback for one candidate parameter set: the filter is recomputed with afParams
    ''' on the filter DP and interval from oOptiInfo, and ApplyFilter clears rejected entries from
    ''' anSig in place, mapping records when the DPs differ. Only this one filter is applied,
    ''' without consensus. Returns False, leaving anSig unchanged, when the filter has no script on
    ''' either side.
    ''' </summary>
    Private Function FilterOptimizator(ByRef anSig() As Integer, ByRef nNumSig As Integer, ByVal oDPVote As CNSDPBase, ByVal nStartRecVote As Integer, ByVal nNumRecVote As Integer, ByVal oListArgs As System.Collections.SortedList, ByVal afParams() As System.Single) As Boolean
        Dim abLong() As Boolean
        Dim abShort() As Boolean
        Dim oFilterInfo As TypeFilterInfo = DirectCast(oListArgs("FilterInfo"), TypeFilterInfo)
        Dim oOptiInfo As TypeOptimizationInfo = DirectCast(oListArgs("OptiInfo"), TypeOptimizationInfo)

        'We have a Filter basically passed a 'lDP' now.
        ' we need to take and apply the differences between the two DPs.
        'The critical next step is to send off abLong and abShort with consideration for the DP's passed to this function.
        If CreateFilterData(oOptiInfo.oDPFilter, oOptiInfo.nStartRecFilter, oOptiInfo.nNumRecFilter, _
                afParams, oFilterInfo, abLong, abShort) Then
            ApplyFilter(anSig, oOptiInfo.bDiffDP, oDPVote, oOptiInfo.oDPFilter, nStartRecVote, nNumRecVote, abLong, abShort)
            FilterOptimizator = True
        End If

    End Function

    ''' <summary>
    ''' Computes one filter's long and short pass arrays over records nStartRec to nStartRec +
    ''' nNumRec - 1. Both arrays are sized to the range end and set True inside it, records before
    ''' nStartRec stay False, and each side's script result is ANDed in. 'Or' does not
    ''' short-circuit, so the short side always runs even after the long side succeeded; the result
    ''' is True when at least one side ran successfully.
    ''' </summary>
    Private Function CreateFilterData(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal afParams() As Single, ByVal tFilterInfo As TypeFilterInfo, ByRef abLong() As Boolean, ByRef abShort() As Boolean) As Boolean
        Dim nIndex As Integer

        ReDim abLong(nStartRec + nNumRec - 1)
        ReDim abShort(nStartRec + nNumRec - 1)

        'Initialize them with TRUE values for filter multiplication later on
        For nIndex = nStartRec To nNumRec + nStartRec - 1
            abLong(nIndex) = True
            abShort(nIndex) = True
        Next nIndex

        CreateFilterData = CreateFilterData Or ApplyFilterCondition(oDP, afParams, nStartRec, nNumRec, tFilterInfo.oLongVBAFunc, True, abLong)
        CreateFilterData = CreateFilterData Or ApplyFilterCondition(oDP, afParams, nStartRec, nNumRec, tFilterInfo.oShortVBAFunc, False, abShort)
    End Function

    ''' <summary>
    ''' ANDs one script's Boolean results into abPassed over the range. With no script object the
    ''' array is left as it is and False is returned, so that side passes every record. If the
    ''' script reports failure, every record in the range is set False. The script is asked for
    ''' records from nStartRec to the last record of oDP. Errors jump to ErrTrap, which logs the
    ''' label, range and DP details and returns False.
    ''' </summary>
    Private Function ApplyFilterCondition(ByVal oDP As CNSDPBase, ByVal afParams() As Single, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oVBAFuncBool As CVBAFilter, ByVal bLong As Boolean, ByRef abPassed() As Boolean) As Boolean
        Dim abResult() As Boolean
        Dim nIndex As Integer
        Dim nLabel As Integer

        nLabel = 1
        On Error GoTo ErrTrap
        If oVBAFuncBool Is Nothing Then Return False

        ' Get the filter results
        If Not oVBAFuncBool.GetBooleanDataWithParameters(oDP, nStartRec, oDP.NumRec - 1, afParams, Nothing, Nothing, abResult) Then
            For nIndex = nStartRec To nNumRec + nStartRec - 1
                abPassed(nIndex) = False
            Next nIndex
            Return False
        End If
        If bLong Then
            For nIndex = nStartRec To nNumRec + nStartRec - 1
                abPassed(nIndex) = abPassed(nIndex) And abResult(nIndex)
            Next nIndex
        Else
            For nIndex = nStartRec To nNumRec + nStartRec - 1
                abPassed(nIndex) = abPassed(nIndex) And abResult(nIndex)
            Next nIndex
        End If
        nLabel = 15

        Return True

ErrTrap:
        Log("CBlockFilter Error in ApplyFilter" & nLabel)
        Log("CBlockFilter ApplyFilter: start record number " & nStartRec)
        Log("CBlockFilter ApplyFilter:  number of records" & nNumRec)
        Log("CBlockFilter ApplyFilter: oDP NumRec " & oDP.NumRec)
        Log("CBlockFilter ApplyFilter: oDP Symbol " & oDP.Symbol)
        Log("CBlockFilter ApplyFilter: oDP Periodicity " & CInt(oDP.Periodicity))
        Log("CBlockFilter ApplyFilter: oDP Compression " & CInt(oDP.Compression))
    End Function

#End Region

#Region "Dialog related methods"
    Private Sub DoAssistant()
        ' Currently there is no assistant.
    End Sub

    ''' <summary>
    ''' Opens the probe dialog for one record with the block's filter method and percentage; records
    ''' outside the DP are ignored.
    ''' </summary>
    Private Sub DoVoteProbe(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer)
        If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub

        Dim oVoteProbe As frmBlockFilterProbe
        Dim oPeriod As New CPeriod(oDP.Periodicity, oDP.Compression)
        oVoteProbe = New frmBlockFilterProbe(oSignals, oPeriod, nRec, mnFilterMethod, mfFilterPct)
        oVoteProbe.ShowDialog()
    End Sub

#End Region

#Region " Version conversion "
    ''' <summary>
    ''' Brings the block's tables up to the current layout one version step at a time. The steps
    ''' from 2004 R1 through 2005 R2E run only when the old _Filters table exists; each rewrites the
    ''' old tables and saves the new StrategyVersion at once, so an interrupted run resumes at the
    ''' next step. Example: '2004 R2' runs the 2005 R1, 2005 R2E and 2006 R1 steps and then the 2006
    ''' R1A step. The last step runs whenever the version reads '2006 R1'. Version strings compare
    ''' without regard to case.
    ''' </summary>
    Private Sub CheckVersion(ByVal oIni As CIni, ByVal oConn As CADOConnection, ByVal sPath As String)
        UpdateVersion(oIni)
        Dim fNeedsConversion As Boolean
        ' Read before CreateAllTables, which may stamp a new version in the INI; this local copy
        ' still drives the steps below.
        Dim sVersion As String = oIni.LoadData("General", "StrategyVersion", "")
        ' fNeedsConversion is True when the old _Filters table is missing, and then the old-layout
        ' steps are skipped.
        If Not oConn.TableExists(msUniqueID & "_Filters") Then fNeedsConversion = True

        'Recreate the tables even if not converting from previous version.
        'Does not create tables that are already there.
        CreateAllTables(oConn, oIni)

        If Not fNeedsConversion Then

            If String.Compare(sVersion, "2004 R1", True) = 0 Then
                'Convert from version 2004 R1 to 2004 R2
                ConvertFrom2004R1to2004R2(oConn)
                sVersion = "2004 R2"
                oIni.SaveData("General", "StrategyVersion", sVersion)
            End If

            If String.Compare(sVersion, "2004 R2", True) = 0 Then
                'Convert from version 2004 R2 to 2005 R1
                ConvertFrom2004R2to2005R1(oConn)
                sVersion = "2005 R1"
                oIni.SaveData("General", "StrategyVersion", sVersion)
            End If

            If String.Compare(sVersion, "2005 R1", True) = 0 Then
                ConvertFrom2005R1to2005R2E(oConn)
                sVersion = "2005 R2E"
                oIni.SaveData("General", "StrategyVersion", sVersion)
            End If

            If String.Compare(sVersion, "2005 R2E", True) = 0 Then
                CreateAllTables(oConn, oIni)
                ' CreateAllTables runs again right before the move so the _06 tables exist to
                ' receive the rows.
                ConvertFrom2005R2ETo2006R1(oConn, Path.GetFileNameWithoutExtension(sPath))
                sVersion = "2006 R1"
                oIni.SaveData("General", "StrategyVersion", sVersion)
            End If
        End If

        If String.Compare(sVersion, "2006 R1", True) = 0 Then
            ConvertFrom2006R1To2006R1A(oConn)
            sVersion = "2006 R1A"
            oIni.SaveData("General", "StrategyVersion", sVersion)
        End If
    End Sub

    ''' <summary>
    ''' Adds the IndicatorFloat column set to 0 in every row, or only logs when it already exists,
    ''' so running it twice does no harm.
    ''' </summary>
    Private Sub ConvertFrom2004R1to2004R2(ByVal oConn As CADOConnection)
        Dim sTable As String = msUniqueID & "_Conditions"
        If oConn.FieldExists(sTable, "IndicatorFloat") Then
            Log("ConvertFrom2004R1to2004R2: field IndicatorFloat already exists in " & sTable)
        Else
            oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [IndicatorFloat] SINGLE NOT NULL")
            oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [IndicatorFloat] = 0")
        End If
    End Sub

    ''' <summary>
    ''' Merges the four moving average filters into one 'Moving Average' filter with a Type
    ''' parameter. For each old name its filters get their Periods parameter renumbered to 1 and a
    ''' new Type parameter 0 with range 0 to 3, step 1 and the default from aenNewType, so 'Moving
    ''' Average (Triangular)' gets default 2. The filter rows are then renamed. The three highest
    ''' and lowest filters only lose ' Indicator' from their names.
    ''' </summary>
    Private Sub ConvertFrom2004R2to2005R1(ByVal oConn As CADOConnection)
        Dim asOldMANames() As String = _
                New String() {"Moving Average (Exponential)", _
                              "Moving Average (Simple)", _
                              "Moving Average (Triangular)", _
                              "Moving Average (Weighted)"}
        Dim asOldHHLL() As String = New String() {"Highest High Price Indicator", _
                                                    "Highest Volume Indicator", _
                                                    "Lowest Low Price Indicator"}
        Dim asNewHHLL() As String = New String() {"Highest High Price", _
                                                    "Highest Volume", _
                                                    "Lowest Low Price"}
        Dim aenNewType() As enuMAType = New enuMAType() {enuMAType.enuExponential, _
                                     enuMAType.enuSimple, _
                                     enuMAType.enuTriangular, _
                                     enuMAType.enuWeighted}
        Dim nIndex As Integer
        Dim dtTable As DataTable
        Dim nRecord As Integer
        Dim sTableFilter As String
        Dim sTableParam As String
        Dim sName As String
        Dim sSQL As String
        Dim sOldName As String
        Dim sNewName As String

        sTableFilter = msUniqueID & "_Filters"
        sTableParam = msUniqueID & "_Parameters"
        For nIndex = 0 To asOldMANames.Length - 1
            'Get the filter records
            sSQL = "SELECT * FROM [" & sTableFilter & "] WHERE Filter='" & modDBUtils.SQLFixup(asOldMANames(nIndex)) & "'"
            dtTable = oConn.GetDataTable(sSQL, sTableFilter)

            'Replace the filter name and add the new parameter record
            If dtTable.Rows.Count > 0 Then
                For nRecord = 0 To dtTable.Rows.Count - 1
                    sName = CStr(dtTable.Rows(nRecord)("Name"))
                    'Change the names to the non overridden parameter names.
                    sSQL = "UPDATE [" & sTableParam & "] SET Parameter = 1 WHERE Name='" & modDBUtils.SQLFixup(sName) & "' AND ParameterName='Periods'" 'issue sql.
                    oConn.ExecuteNonQuery(sSQL)
                    sSQL = "INSERT INTO [" & sTableParam & "] ([Name], [Parameter], [ParameterName], [Optimize], [MinValue], [MaxValue], " & _
                            "[Increment], [DefaultValue]) " & _
                            "VALUES ('" & modDBUtils.SQLFixup(sName) & "', 0, '" & modDBUtils.SQLFixup("Type") & "', " & _
                            CStr(False) & ", " & modDBUtils.NumericToUS(0) & ", " & modDBUtils.NumericToUS(3) & ", " & _
                            modDBUtils.NumericToUS(1) & ", " & modDBUtils.NumericToUS(CInt(aenNewType(nIndex))) & ")"
                    oConn.ExecuteNonQuery(sSQL)
                Next
                sSQL = "UPDATE [" & sTableFilter & "] SET Filter = 'Moving Average' WHERE Filter='" & modDBUtils.SQLFixup(asOldMANames(nIndex)) & "'"
                oConn.ExecuteNonQuery(sSQL)
            End If
        Next

        For nIndex = 0 To asOldHHLL.Length - 1
            'Get the filter records
            sSQL = "SELECT * FROM [" & sTableFilter & "] WHERE Filter='" & modDBUtils.SQLFixup(asOldHHLL(nIndex)) & "'"
            dtTable = oConn.GetDataTable(sSQL, sTableFilter)
            If dtTable.Rows.Count > 0 Then
                For nRecord = 0 To dtTable.Rows.Count - 1
                    sOldName = modDBUtils.SQLFixup(asOldHHLL(nIndex))
                    sNewName = modDBUtils.SQLFixup(asNewHHLL(nIndex))
                    sSQL = "UPDATE [" & sTableFilter & _
                    "] SET [" & sTableFilter & _
                    "].[Filter] = '" & sNewName & _
                    "' WHERE ((([" & sTableFilter & "].[Filter])='" & sOldName & "'));"
                    oConn.ExecuteNonQuery(sSQL)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reverses the Moving Average merge: for each 'Moving Average' filter with a Type parameter,
    ''' the Type default picks the name from asMANames (2 gives 'Moving Average (Triangular)'), the
    ''' Type row is deleted and Periods is renumbered to 0. A Type default outside 0 to 3 fails the
    ''' array index.
    ''' </summary>
    Private Sub ConvertFrom2005R1to2005R2E(ByVal oConn As CADOConnection)
        Dim asMANames() As String = _
                New String() {"Moving Average (Exponential)", _
                              "Moving Average (Simple)", _
                              "Moving Average (Triangular)", _
                              "Moving Average (Weighted)"}
        Dim nMAType As Integer
        Dim dtTable As DataTable
        Dim dtParams As DataTable
        Dim nRecord As Integer
        Dim sTableFilter As String
        Dim sTableParam As String
        Dim sName As String
        Dim sSQL As String

        sTableFilter = msUniqueID & "_Filters"
        sTableParam = msUniqueID & "_Parameters"


        'Changing the names of the filters and deleting the parameters.
        'Get the filter records
        sSQL = "SELECT * FROM [" & sTableFilter & "] WHERE Filter='Moving Average'"
        dtTable = oConn.GetDataTable(sSQL, sTableFilter)
        If dtTable.Rows.Count > 0 Then
            For nRecord = 0 To dtTable.Rows.Count - 1
                sName = CStr(dtTable.Rows(nRecord)("Name"))
                'Get the parameter value prior to deleting the parameter.
                sSQL = "SELECT * FROM [" & sTableParam & "] WHERE [Name] = '" & modDBUtils.SQLFixup(sName) & "' AND ParameterName = 'Type'"
                dtParams = oConn.GetDataTable(sSQL, sTableParam)
                If dtParams.Rows.Count > 0 Then
                    nMAType = CType(dtParams.Rows(0)("DefaultValue"), Integer)
                    sSQL = "DELETE * FROM [" & sTableParam & "] WHERE [Name] = '" & modDBUtils.SQLFixup(sName) & "' AND [ParameterName] = 'Type'"
                    oConn.ExecuteNonQuery(sSQL)
                    'Change the names to the non overridden parameter names.
                    sSQL = "UPDATE [" & sTableParam & "] SET Parameter = 0 WHERE Name='" & modDBUtils.SQLFixup(sName) & "' AND ParameterName='Periods'" 'issue sql.
                    oConn.ExecuteNonQuery(sSQL)
                    'Change the name of the filter name in the table.
                    sSQL = "UPDATE [" & sTableFilter & "] SET Filter = '" & modDBUtils.SQLFixup(asMANames(nMAType)) & _
                    "' WHERE Name='" & modDBUtils.SQLFixup(sName) & "'"
                    oConn.ExecuteNonQuery(sSQL)
                End If
            Next
        End If
    End Sub

    'StrategyVersion = "2006 R1" in the strategy .ini
    Private Sub ConvertFrom2005R2ETo2006R1(ByVal oConn As CADOConnection, ByVal sStrategy As String)
        Dim asPath() As String
        Dim oParamList() As FilterParameters
        Dim bIgnoreFilter As Boolean
        Dim dsData As DataSet
        Dim dtConditions As DataTable
        Dim dtFilters As DataTable
        Dim DtParams As DataTable
        Dim nIndex As Integer
        Dim sNameRoot As String = NameRoot(sStrategy)
        'Get the Filters table,Conditions Table and Parameters table for the 05version.
        LoadFilters05(oConn, dtFilters, dtConditions, DtParams, dsData)
        ' Loads the _06 tables, possibly still empty, into the members that the copies below fill.
        LoadFilters(oConn)

        'In an SQL world, would do a simple insert query.  But we don't commit to a DB platform... 
        InitFilterAndParamTable06(dtFilters, DtParams)
        Dim sLong As String
        Dim sOldScriptName As String
        Dim sName As String
        Dim sShort As String
        Dim sOldFullScript As String
        Dim sFileName As String
        'we're after the script name based on the filter name and the number of parameters.
        For nIndex = 0 To dtFilters.Rows.Count - 1
            ' Old-layout parameter rows: names come from 'Parameter' and defaults from 'Value'.
            oParamList = LoadParamsNameWithDefaultValues(dtFilters.Rows(nIndex).GetChildRows("Parameters"), True)
            GetScriptName(CStr(dtFilters.Rows(nIndex).Item("Filter")), sOldScriptName, sOldFullScript, oParamList, bIgnoreFilter)
            sName = CStr(dtFilters.Rows(nIndex).Item("Name"))

            'If this indicator needs to be ignored in this version, remove the filter and parameters
            'associated with it.
            If Not bIgnoreFilter Then
                'Build the long and short condition expressions from the old condition rows
                FormConditions(sOldScriptName, sOldFullScript, dtFilters.Rows(nIndex).GetChildRows("Conditions"), sLong, sShort)
                SaveRowIntoCondition06Table(sLong, sShort, sName)
            Else
                RemoveThisFilterAndParameters(sName)
            End If
        Next
        'Convert Conditions table to Conditions06 table.
        ReDim asPath(mdtConditions.Rows.Count - 1)

        For nIndex = 0 To mdtFilters.Rows.Count - 1
            'The filter name remains the same in the script
            sFileName = sNameRoot & CStr(mdtFilters.Rows(nIndex)("Name"))
            oParamList = LoadParamsNameWithDefaultValues(mdtFilters.Rows(nIndex).GetChildRows("Parameters"))
            'This should save scripts, compile everything, and give a path to be saved in Filters06 table.
            SaveConditionsScripts(mdtFilters.Rows(nIndex).GetChildRows("Conditions"), sStrategy, sFileName, asPath, oParamList)
        Next
        If Compile(sStrategy) Then
            'This deletes the old tables
            DeleteTables05(oConn)
        End If
        'Need to save all three data tables that were changed above
        SaveAll05Into06(oConn)

        'clean up
        mdsData.Clear()
        mdtFilters.Clear()
        mdtConditions.Clear()
        mdtParameters.Clear()
    End Sub

    Private Sub ConvertFrom2006R1To2006R1A(ByVal oConn As CADOConnection)
        'Increase the size of Expression field to long text and fix up the cases where saving an existing
        'instance of a filter the expression was truncated making the saved filter invalid.
        AlterConditionField(oConn)
    End Sub

    ''' <summary>
    ''' Removes a filter and its parameter rows from the member tables; Rows.Find requires
    ''' mdtFilters to have a primary key, and a missing filter row is ignored.
    ''' </summary>
    Private Sub RemoveThisFilterAndParameters(ByVal sFilterName As String)
        Dim nIndex As Integer
        Dim drow As DataRow
        Dim drows() As DataRow = mdtParameters.Select("Name ='" & modDBUtils.SQLFixup(sFilterName) & "'")

        If Not drows Is Nothing Then
            For nIndex = 0 To drows.Length - 1
                'Remove all parameters before removing the filter to avoid non matching rows error.
                drows(nIndex).Delete()
            Next
        End If

        drow = mdtFilters.Rows.Find(sFilterName)
        If Not drow Is Nothing Then
            drow.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Saves one script per condition row under sFileName plus '_Long' or '_Short', overwriting
    ''' existing files, and stores each path at the row's index in asPaths. Empty expressions and
    ''' expressions starting with an apostrophe are skipped.
    ''' </summary>
    Private Sub SaveConditionsScripts(ByVal oRows() As DataRow, ByVal sStrategy As String, ByVal sFileName As String, _
        ByRef asPaths() As String, ByVal oParamsList() As FilterParameters)
        'Opportunity to enforce VBA rules for the block and filter name by checking it right here.
        sFileName = CIDE.ScriptNameFix(sFileName).Trim

        Dim bLong As Boolean
        Dim nIndex As Integer
        Dim sFullScript As String
        Dim sScript As String
        Dim sScriptName As String
        For nIndex = 0 To oRows.Length - 1
            If CBool(oRows(nIndex)("bLong")) Then
                sScriptName = sFileName & "_Long"
                bLong = True
            Else
                sScriptName = sFileName & "_Short"
                bLong = False
            End If
            sScript = CStr(oRows(nIndex)("Expression")).Trim
            If sScript.Length > 0 Then
                sFullScript = AddParametersIntoScript(oParamsList, sScript)
                'Save script in a file 
                If Not sScript.Trim.StartsWith("'") Then
                    asPaths(nIndex) = SaveScript(sScriptName, sScript, sFullScript, enumVBAScriptType.enuFilter, sStrategy, True, bLong)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the 2005 filter and parameter rows into the member _06 tables; columns the _06 tables
    ''' lack, such as the old Filter column, are not carried over.
    ''' </summary>
    Private Sub InitFilterAndParamTable06(ByVal dtFilters As DataTable, ByVal dtParams As DataTable)
        Dim nIndex As Integer
        Dim drNew As DataRow

        'Copy new rows from 05 to 06
        For nIndex = 0 To dtFilters.Rows.Count - 1
            drNew = mdtFilters.NewRow
            InitFilterRow(drNew, dtFilters.Rows(nIndex), False)
            mdtFilters.Rows.Add(drNew)
        Next nIndex

        For nIndex = 0 To dtParams.Rows.Count - 1
            drNew = mdtParameters.NewRow
            InitParamRow(drNew, dtParams.Rows(nIndex), False)
            mdtParameters.Rows.Add(drNew)
        Next nIndex
    End Sub

    ''' <summary>
    ''' bUpdate True keeps the target's Name, so an existing row can be refreshed without touching
    ''' its key.
    ''' </summary>
    Private Sub InitFilterRow(ByRef toRow As DataRow, ByVal FromRow As DataRow, ByVal bUpdate As Boolean)
        If Not bUpdate Then
            toRow("Name") = FromRow("Name")
        End If

        toRow("Enabled") = FromRow("Enabled")
        toRow("Optimize") = FromRow("Optimize")
    End Sub

    ''' <summary>
    ''' Parameter names go through CIDE.ScriptNameFix so they can appear in #Param lines.
    ''' </summary>
    Private Sub InitParamRow(ByRef toRow As DataRow, ByVal FromRow As DataRow, ByVal bUPdate As Boolean)
        If Not bUPdate Then
            toRow("Name") = FromRow("Name")
            'Make the parameter name tolerant of nonstandard characters.
            toRow("ParameterName") = CIDE.ScriptNameFix(CStr(FromRow("ParameterName"))).Trim
        End If
        toRow("Optimize") = FromRow("Optimize")
        toRow("MinValue") = FromRow("MinValue")
        toRow("MaxValue") = FromRow("MaxValue")
        toRow("Increment") = FromRow("Increment")
        toRow("DefaultValue") = FromRow("DefaultValue")
    End Sub

    ''' <summary>
    ''' Compiles the strategy sStrategy; True when the compiler returns no error text, Nothing or
    ''' empty.
    ''' </summary>
    Friend Function Compile(ByVal sStrategy As String) As Boolean
        Dim sErrors As String
        CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileStrategies, sStrategy, False, False, False, False, mdSettingsDate, sErrors)
        If sErrors Is Nothing OrElse sErrors.Length = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Compiles with an empty strategy name; here only a Nothing error text counts as success, so
    ''' an empty string returns False.
    ''' </summary>
    Private Function Compile() As Boolean
        Dim sErrors As String
        CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileStrategies, "", False, False, False, False, mdSettingsDate, sErrors)
        If sErrors Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Regenerates and compiles this block's scripts when a strategy is renamed or replaced: global
    ''' path entries and script files under the block's current name root are removed, each enabled
    ''' filter's conditions are saved again from memory, and sStrategy is compiled. Disabled filters
    ''' get no scripts. Requires msStrategyPath from LoadSettings.
    ''' </summary>
    Friend Function SaveAndCompile(ByVal sStrategy As String) As Boolean
        CleanPartCollection(NameRoot(msStrategyPath))
        CStrategyManager.DeleteScriptsOfThisBlock(sStrategy, CIDE.ScriptNameFix(NameRoot(msStrategyPath)))

        Dim sErrors As String
        Dim oFilterInfo As TypeFilterInfo
        Dim nIndex As Integer
        For nIndex = 1 To mcolFilters.Count
            oFilterInfo = CType(mcolFilters(nIndex), TypeFilterInfo)
            If oFilterInfo.bEnabled Then
                'Saving scripts because this code is used when a RENAME of strategy
                'or REPLACE of strategy is happening.
                SaveFilterConditions(oFilterInfo)
            End If

        Next
        CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileStrategies, sStrategy, False, False, False, True, Date.MinValue, sErrors)

        If sErrors Is Nothing OrElse sErrors.Length = 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' In Visual Basic '&lt;&gt; String.Empty' is also False for Nothing, so missing conditions are
    ''' skipped.
    ''' </summary>
    Private Sub SaveFilterConditions(ByVal tFilter As TypeFilterInfo)
        If tFilter.sLongCondition <> String.Empty Then SaveCondition(True, tFilter.sLongCondition, tFilter.sName, tFilter.nNumParameter, tFilter.asParamNames, tFilter.afDefParam)
        If tFilter.sShortCondition <> String.Empty Then SaveCondition(False, tFilter.sShortCondition, tFilter.sName, tFilter.nNumParameter, tFilter.asParamNames, tFilter.afDefParam)
    End Sub

    ''' <summary>
    ''' Saves one condition as a script named NameRoot(msStrategyPath) plus the filter name, fixed
    ''' by CIDE.ScriptNameFix, plus '_Long' or '_Short'. The #Param header uses the given names and
    ''' defaults; empty and apostrophe-prefixed scripts are not written, and existing files are
    ''' overwritten.
    ''' </summary>
    Private Sub SaveCondition(ByVal bLong As Boolean, ByVal sScript As String, ByVal sFilterName As String, _
                ByVal nNumParams As Integer, ByVal asNames() As String, ByVal afDefaultValues() As Single)
        Dim atParams() As FilterParameters
        Dim sFileName As String = NameRoot(msStrategyPath) & sFilterName

        'Opportunity to enforce VBA rules for the block and filter name by checking it right here.
        sFileName = CIDE.ScriptNameFix(sFileName).Trim

        If bLong Then
            sFileName = sFileName & "_Long"
        Else
            sFileName = sFileName & "_Short"
        End If

        If Not sScript Is Nothing Then
            If sScript.Length = 0 Then Exit Sub

            atParams = LoadParamsNameWithDefaultValuesEx(nNumParams, asNames, afDefaultValues, False)
            Dim sFullScript As String = AddParametersIntoScript(atParams, sScript)
            'Save script in a file 
            If Not sScript.StartsWith("'") Then
                SaveScript(sFileName, sScript, sFullScript, enumVBAScriptType.enuFilter, System.IO.Path.GetFileNameWithoutExtension(msStrategyPath), True, bLong)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Saves the filters, parameters and conditions tables into the 06 tables.
    ''' </summary>
    ''' <param name="oConn">database connection</param>
    Private Sub SaveAll05Into06(ByVal oConn As CADOConnection)
        Dim sSQL As String
        sSQL = "SELECT * FROM [" & msUniqueID & "_Filters06] ORDER BY Name ASC"
        oConn.Update(mdtFilters, sSQL)
        sSQL = "SELECT * FROM [" & msUniqueID & "_Parameters06] ORDER BY Name ASC"
        oConn.Update(mdtParameters, sSQL)
        sSQL = "SELECT * FROM [" & msUniqueID & "_Conditions06] ORDER BY Name ASC"
        oConn.Update(mdtConditions, sSQL)
    End Sub

    ''' <summary>This function analyses the filter name and converts it into the long and short script names.
    ''' </summary>
    ''' <param name="sFilterName">Filter name</param>
    ''' <param name="sLongName">Long script name</param>
    ''' <param name="sShortName">Short script name</param>
    Private Sub GetScriptName(ByVal sFilterName As String, ByRef sLongName As String, ByRef sShortName As String, _
            ByVal atParamNames() As FilterParameters, ByRef bIgnore As Boolean)

        Dim afValues() As Single
        Dim anIndex() As Integer
        Dim asParams() As String
        Dim asNames() As String
        Dim Filled As Boolean
        Dim l_oMgr As CFormulaBuildingBlocksMgr = CFormulaBuildingBlocksMgr.GetInstance

        'If there is a class name available, replace filter name with classname for the indicator.
        GetNameAndValueFromParameterStuct(atParamNames, asNames, afValues)
        bIgnore = False

        sFilterName = l_oMgr.FindTheMissingFunctions(sFilterName)
        If gcolAllIndicators.Contains(sFilterName) Then
            Dim oIndicator As CIndicatorBase
            Dim classname As String = CStr(gcolAllIndicators(sFilterName))
            If l_oMgr.IsIgnoreClassNames(classname) Then
                bIgnore = True
                Exit Sub
            End If
            oIndicator = CVotingEngineLib.CreateIndicatorObject(classname)
            'Load/update all parameters from class.

            If asNames Is Nothing AndAlso oIndicator.NumParameters > 0 OrElse Not asNames Is Nothing AndAlso oIndicator.NumParameters <> asNames.Length Then
                ' Reloads the parameters from the indicator class when the counts differ, writes
                ' them into mdtParameters and refreshes asNames and afValues.
                atParamNames = LoadParamStructFromIndiClass(oIndicator, sFilterName)
                Update06ParameterTable(atParamNames, False)
                GetNameAndValueFromParameterStuct(atParamNames, asNames, afValues)
            End If


            'At this point we know the class.  Get the functional name 
            'that goes in the compiled script.
            sLongName = l_oMgr.GetShortNameFromClassName(classname, True, Filled, asNames)
            sShortName = l_oMgr.GetShortNameFromClassName(classname, False, Filled, asNames)

            'This section will handle if long name is null, filled will be true if short name is filled.
            'This means that the new version doesn't contain the parameter anymore.
            If sLongName.Length = 0 Then
                If l_oMgr.GetShortNameByEnum(classname, True, afValues, anIndex, sLongName) Then
                    UpdateAndRemoveThisParamter(sFilterName, asNames, anIndex, Nothing, True, True)
                    l_oMgr.GetShortNameByEnum(classname, False, afValues, anIndex, sShortName)
                End If

                'If short name is empty, it handles itself just fine.
                If sLongName.Length = 0 Then
                    'Fall back to the indicator's short name.
                    sLongName = oIndicator.ShortName
                    sShortName = sLongName
                    If asNames Is Nothing OrElse asNames.Length = 0 Then Filled = True
                End If
            End If

            'To check if the name of the parameter needs to be changed in the INI table.

            If l_oMgr.ChangeParameterName(classname, asNames, anIndex, asParams) Then
                'Change the parameter names to the new ones, only be called in 2005R1 version
                l_oMgr.ChangeParameterName(classname, asNames, anIndex, asParams)
                'Value is a string name!
                UpdateAndRemoveThisParamter(sFilterName, asNames, anIndex, asParams, False)
            End If

            'Checking if it has enumeration fields
            If l_oMgr.HasEnumerationField(classname, afValues, asParams, anIndex) Then

                'Get rid of the parameter
                UpdateAndRemoveThisParamter(sFilterName, asNames, anIndex, asParams, True)
            End If

        End If

        If Not Filled Then
            'Adding the parameter into the long and short name only when they are not being filled in by shortname
            FormFullIndi(sLongName, sShortName, asNames)
        End If

    End Sub

    ''' <summary>
    ''' Reassigns the parameter rows of sOldName to sNewName by rewriting their Name column.
    ''' </summary>
    Private Sub UpdateFilterName(ByVal sOldName As String, ByVal sNewName As String)
        Dim drOld() As DataRow = mdtParameters.Select("Name ='" & modDBUtils.SQLFixup(sOldName) & "'")
        Dim nIndex As Integer

        For nIndex = 0 To drOld.Length - 1
            drOld(nIndex).Item("Name") = sNewName
        Next nIndex
        mdtFilters.Rows.Find(sOldName).Item("Name") = "GA Separation"
    End Sub

    ''' <summary>
    ''' Replaces every parameter row of the filter named in atParams(0) with rows built from
    ''' atParams, so atParams must hold at least one entry. bNeedFixName passes the names through
    ''' CIDE.ScriptNameFix.
    ''' </summary>
    Private Sub Update06ParameterTable(ByVal atParams() As FilterParameters, ByVal bNeedFixName As Boolean)
        Dim nIndex As Integer
        Dim drow As DataRow
        Dim dr() As DataRow = mdtParameters.Select("Name ='" & modDBUtils.SQLFixup(atParams(0).sFilterName) & "'")

        'remove the rows with same filter (rows in parameter table) instead of same block id key (rows in filter table)
        For nIndex = 0 To dr.Length - 1
            dr(nIndex).Delete()
        Next
        For nIndex = 0 To atParams.Length - 1
            drow = mdtParameters.NewRow
            Init06ParameterRowFromStruct(drow, atParams(nIndex), bNeedFixName)
            mdtParameters.Rows.Add(drow)
        Next nIndex
    End Sub

    Private Sub Init06ParameterRowFromStruct(ByRef oRow As DataRow, ByVal atParam As FilterParameters, ByVal bNeedFixName As Boolean)
        oRow("Name") = atParam.sFilterName
        If bNeedFixName Then
            oRow("ParameterName") = CIDE.ScriptNameFix(atParam.sName).Trim
        Else
            oRow("ParameterName") = atParam.sName.Trim
        End If
        oRow("Optimize") = atParam.bOptimize
        oRow("MinValue") = atParam.fMin
        oRow("MaxValue") = atParam.fMax
        oRow("Increment") = atParam.fIncrement
        oRow("DefaultValue") = atParam.fDefault
    End Sub

    ''' <summary>
    ''' A Nothing input leaves both outputs as they were.
    ''' </summary>
    Private Sub GetNameAndValueFromParameterStuct(ByVal atParams() As FilterParameters, ByRef asNames() As String, ByRef afValues() As Single)
        If Not atParams Is Nothing Then
            ReDim asNames(atParams.Length - 1)
            ReDim afValues(atParams.Length - 1)
            Dim nIndex As Integer
            For nIndex = 0 To atParams.Length - 1
                asNames(nIndex) = atParams(nIndex).sName
                afValues(nIndex) = atParams(nIndex).fDefault
            Next nIndex
        End If
    End Sub

    ''' <summary>
    ''' Forwards with bRemoveName False, so the names array keeps its length.
    ''' </summary>
    Private Sub UpdateAndRemoveThisParamter(ByVal sFilterName As String, ByRef asParamName() As String, ByVal anIndex() As Integer, _
                ByVal asData() As String, ByVal bRemove As Boolean)
        UpdateAndRemoveThisParamter(sFilterName, asParamName, anIndex, asData, bRemove, False)
    End Sub

    ''' <summary>
    ''' For each index in anIndex, finds the parameter row named asParamName(anIndex(i)) for the
    ''' filter and either deletes it (bRemoveInTable) or renames it to asData(i). With bRemoveName
    ''' the name is also dropped from asParamName and later names shift down: ['A', 'B', 'C'] with
    ''' index 1 becomes ['A', 'C']. Without it the name is replaced by asData(i).
    ''' </summary>
    Private Sub UpdateAndRemoveThisParamter(ByVal sFilterName As String, ByRef asParamName() As String, ByVal anIndex() As Integer, _
                ByVal asData() As String, ByVal bRemoveInTable As Boolean, ByVal bRemoveName As Boolean)
        Dim asNew() As String
        Dim nFor As Integer
        Dim nIndex As Integer
        Dim nCounter As Integer
        Dim drParam() As DataRow


        'Remove the correct parameter name based on the filter name and the indicator index
        For nFor = 0 To anIndex.Length - 1
            drParam = mdtParameters.Select("Name ='" & modDBUtils.SQLFixup(sFilterName) & "' And ParameterName='" & modDBUtils.SQLFixup(asParamName(anIndex(nFor))) & "'")
            If drParam Is Nothing Then Exit Sub
            If bRemoveInTable Then
                'remove this parameter both in VT and Ini table
                drParam(0).Delete()
            Else : drParam(0).Item("ParameterName") = asData(nFor)
            End If
            If bRemoveName Then
                'Shift the parameter value into the correct location
                ReDim asNew(asParamName.Length - 1 - anIndex.Length)
                nCounter = 0
                For nIndex = 0 To asNew.Length - 1
                    If Not nIndex = anIndex(nFor) Then
                        'ShiftName
                        asNew(nIndex) = asParamName(nCounter)
                        nCounter = nCounter + 1
                    Else
                        nCounter = nCounter + 1
                        asNew(nIndex) = asParamName(nCounter)
                        nCounter = nCounter + 1
                    End If
                Next
                asParamName = asNew
            Else
                'this means the parameter is not entirely removed.
                asParamName(anIndex(nFor)) = asData(nFor)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Appends the argument list to both names. With no names, a bare price name such as 'close' or
    ''' 'High', compared without case, stays as it is and anything else gets '()'. With names, 'RSI'
    ''' and ['Periods', 'Level'] become 'RSI(Periods, Level)'.
    ''' </summary>
    Private Sub FormFullIndi(ByRef sLongName As String, ByRef sShortName As String, ByVal asNames() As String)
        Dim asNoProper() As String
        Dim nFor As Integer
        Dim sName As String = ""
        Dim nIndex As Integer
        asNoProper = New String() {"close", "open", "High", "low", "Volume"}
        If asNames Is Nothing Then
            For nFor = 0 To asNoProper.Length - 1
                If StrComp(sLongName, asNoProper(nFor), CompareMethod.Text) = 0 Then Exit Sub
            Next
            'Must add the bracket
            sLongName = sLongName & "()"
            sShortName = sShortName & "()"
        Else
            For nIndex = 0 To asNames.Length - 1
                sName = sName & asNames(nIndex).Trim & ", "
            Next
            'Remove the last comma and white space
            sName = Left(sName, sName.Length - 2)
            sLongName = sLongName & "(" & sName & ")"
            sShortName = sShortName & "(" & sName & ")"
        End If
    End Sub

    ''' <summary>
    ''' Builds the long and short expressions from old condition rows, one 'operand operator value'
    ''' clause per row joined with ' AndAlso ', where ConditionNum 0 starts a side's expression.
    ''' Rows lacking Indicator or Value are skipped. 'Float' or '0' take the stored float instead of
    ''' a name, and a non-float value gets '[n]' for n bars ago. Example: Indicator '&gt;' 'High
    ''' Price' then Indicator '&gt;' Float 20 gives 'RSI(Periods) &gt; H AndAlso RSI(Periods) &gt;
    ''' 20'.
    ''' </summary>
    Private Sub FormConditions(ByVal sLongName As String, ByVal sShortName As String, ByVal oRows() As DataRow, _
                ByRef sLong As String, ByRef sShort As String)
        sLong = Nothing
        sShort = Nothing
        If oRows Is Nothing Then Exit Sub
        If oRows.Length = 0 Then Exit Sub

        Dim nCn As Integer
        Dim nBars As Integer
        Dim nNum As Integer
        Dim sOperand As String
        Dim sIndiName As String
        Dim sCn As String
        Dim sValue As String
        For nCn = 0 To oRows.Length - 1
            If Not CStr(oRows(nCn).Item("Indicator")) Is Nothing AndAlso CStr(oRows(nCn).Item("Indicator")).Length <> 0 AndAlso _
               Not CStr(oRows(nCn).Item("Value")) Is Nothing AndAlso CStr(oRows(nCn).Item("Value")).Length <> 0 Then
                'Determining long name or short name
                If CType(oRows(nCn).Item("bLong"), Boolean) Then
                    sIndiName = sLongName
                Else : sIndiName = sShortName
                End If

                If StrComp(CStr(oRows(nCn).Item("Indicator")), "Float", CompareMethod.Text) = 0 OrElse StrComp(CStr(oRows(nCn).Item("Indicator")), "0", CompareMethod.Text) = 0 Then
                    sOperand = CStr(CType(oRows(nCn).Item("IndicatorFloat"), Single))
                Else
                    sOperand = FormOperand(CStr(oRows(nCn).Item("Indicator")), sIndiName)
                End If
                sCn = " " & CStr(oRows(nCn).Item("Operator")) & " "
                nBars = CInt(oRows(nCn).Item("NumBarsAgo"))
                '"Close Price Float 0" should not have 0 appended to it.
                'Distinguish where 0 is a float vs legitamately a zero bars ago for a Price.
                If StrComp(CStr(oRows(nCn).Item("Value")), "Float", CompareMethod.Text) = 0 OrElse StrComp(CStr(oRows(nCn).Item("Value")), "0", CompareMethod.Text) = 0 Then
                    sValue = CStr(CType(oRows(nCn).Item("ValueFloat"), Single))
                Else
                    sValue = FormOperand(CStr(oRows(nCn).Item("Value")), sIndiName)
                    If nBars > 0 Then sValue = sValue & "[" & CStr(nBars) & "]"
                End If

                nNum = CInt(oRows(nCn).Item("ConditionNum"))
                If CType(oRows(nCn).Item("bLong"), Boolean) Then
                    If nNum = 0 Then
                        sLong = sOperand & sCn & sValue
                    Else : sLong = sLong & " AndAlso " & sOperand & sCn & sValue
                    End If
                Else
                    If nNum = 0 Then
                        sShort = sOperand & sCn & sValue
                    Else : sShort = sShort & " AndAlso " & sOperand & sCn & sValue
                    End If
                End If
            End If
        Next nCn
    End Sub

    ''' <summary>
    ''' Maps an old operand name to script text: 'Indicator' gives the indicator call, the four
    ''' prices give O, C, L and H, 'Volume' gives V, and anything else an empty string.
    ''' </summary>
    Private Function FormOperand(ByVal sValue As String, ByVal sIndiName As String) As String
        Dim bPar As Boolean
        If sIndiName.IndexOf("(") <> -1 Then bPar = True

        Select Case sValue
            Case "Indicator" : FormOperand = sIndiName
            Case "Open Price" : FormOperand = "O"
            Case "Close Price" : FormOperand = "C"
            Case "Low Price" : FormOperand = "L"
            Case "High Price" : FormOperand = "H"
            Case "Volume" : FormOperand = "V"
            Case Else : FormOperand = ""
        End Select
    End Function

    ''' <summary>
    ''' Adds one _Conditions06 row per non-empty side. With both sides the recursive call adds the
    ''' short row first and the long row follows; with neither, nothing is added.
    ''' </summary>
    Private Sub SaveRowIntoCondition06Table(ByVal sLong As String, ByVal sShort As String, ByVal sPrimaryKey As String)
        If sLong Is Nothing AndAlso sShort Is Nothing Then Exit Sub

        Dim dr As DataRow = mdtConditions.NewRow
        dr("Name") = sPrimaryKey
        If Not sLong Is Nothing AndAlso sShort Is Nothing Then
            AddItmesToConditionDataRow(dr, sLong, True)
        ElseIf sLong Is Nothing AndAlso Not sShort Is Nothing Then
            AddItmesToConditionDataRow(dr, sShort, False)
        Else
            AddItmesToConditionDataRow(dr, sLong, True)
            SaveRowIntoCondition06Table(Nothing, sShort, sPrimaryKey)
        End If
        mdtConditions.Rows.Add(dr)
    End Sub
    Private Sub AddItmesToConditionDataRow(ByRef oRow As DataRow, ByVal sExpression As String, ByVal bLong As Boolean)
        oRow("bLong") = bLong
        oRow("Expression") = sExpression

    End Sub

    ''' <summary>
    ''' Adds or removes one entry of gcolAllfiltersPath keyed by 'VBAFilter.' plus the script file
    ''' name. The long path is used whenever it is set and the short path only otherwise, so a
    ''' filter with both sides registers only its long script here. Adding never replaces an
    ''' existing key.
    ''' </summary>
    Private Sub UpdateFilterPathCollection(ByVal tFilterInfo As TypeFilterInfo, ByVal bAdd As Boolean)
        Dim bLong As Boolean
        Dim sProgID As String

        If Not tFilterInfo.sLongPath Is Nothing Then
            sProgID = "VBAFilter." & System.IO.Path.GetFileNameWithoutExtension(tFilterInfo.sLongPath)
            bLong = True
        Else
            sProgID = "VBAFilter." & System.IO.Path.GetFileNameWithoutExtension(tFilterInfo.sShortPath)
            bLong = False
        End If

        If bAdd Then
            If Not gcolAllfiltersPath.ContainsKey(sProgID) Then
                If bLong Then
                    gcolAllfiltersPath.Add(sProgID, tFilterInfo.sLongPath)
                Else
                    gcolAllfiltersPath.Add(sProgID, tFilterInfo.sShortPath)
                End If

            End If
        Else
            If gcolAllfiltersPath.ContainsKey(sProgID) Then gcolAllfiltersPath.Remove(sProgID)
        End If
    End Sub
#End Region

#Region "Scripting related functions"
    ''' <summary>
    ''' Releases the script objects of all filters; the tables are left as they are.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sFn As String = String.Empty
        Try
            CleanVBAObjs()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the #Param header from the filter's parameter names and defaults, one line per
    ''' parameter. The en-US culture with '.' as separator writes decimals as '0.5' whatever the
    ''' user's locale. Example: 'Periods' 14 and 'Level' 0.5 give #Param "Periods", 14 and #Param
    ''' "Level", 0.5, each followed by a line break. A filter without parameters yields Nothing.
    ''' </summary>
    Private Function AddParametersIntoScript(ByVal tFilterInfo As TypeFilterInfo, ByVal sScript As String) As String
        Dim nIndex As Integer
        Dim nfi As Globalization.CultureInfo
        Dim sParamScript As String = Nothing
        Dim quote As String = ControlChars.Quote
        nfi = New Globalization.CultureInfo("en-US")
        nfi.NumberFormat.NumberDecimalSeparator = "."
        For nIndex = 0 To tFilterInfo.nNumParameter - 1
            sParamScript = sParamScript & "#Param " & quote & tFilterInfo.asParamNames(nIndex) & quote & ", " & _
                    tFilterInfo.afDefParam(nIndex).ToString(nfi) & vbCrLf
        Next nIndex
        Return sParamScript
    End Function

    ''' <summary>
    ''' A path ending in Trend.ots with block id 'F1' gives '_Trend_F1_'; this prefix ties script
    ''' files and global path entries to a block.
    ''' </summary>
    Private Function NameRoot(ByVal sPath As String) As String
        Return "_" & System.IO.Path.GetFileNameWithoutExtension(sPath) & "_" & msUniqueID & "_"
    End Function

    ''' <summary>
    ''' Applies a rename reported by the settings dialog to mcolFilters. The first filter whose name
    ''' equals sOldName, ignoring case, is copied under the new name without its script objects,
    ''' '_old_' in both script paths becomes '_new_', new CVBAFilter objects are opened from the
    ''' renamed paths, the old ones are disposed, and the new struct replaces the old one at the end
    ''' of the collection.
    ''' </summary>
    Private Sub UpdateVBAFunctionName(ByVal sOldName As String, ByVal sNewName As String)
        Dim sFn As String = String.Empty
        Try
            sOldName = sOldName.Trim
            sNewName = sNewName.Trim

            Dim nIndex As Integer
            Dim tOldInfo As TypeFilterInfo
            Dim tNewInfo As TypeFilterInfo
            For nIndex = 1 To mcolFilters.Count
                tOldInfo = DirectCast(mcolFilters(nIndex), TypeFilterInfo)
                If StrComp(tOldInfo.sName, sOldName, CompareMethod.Text) = 0 Then
                    'Update the filter name
                    tNewInfo = New TypeFilterInfo(sNewName)

                    TypeFilterInfo.CopyFilter(tOldInfo, tNewInfo, False)
                    'Script path should be updated when renaming a filter
                    If Not tNewInfo.sLongPath Is Nothing AndAlso tNewInfo.sLongPath.Length <> 0 Then
                        tNewInfo.sLongPath = tNewInfo.sLongPath.Replace("_" & sOldName & "_", "_" & sNewName & "_")
                    End If
                    If Not tNewInfo.sShortPath Is Nothing AndAlso tNewInfo.sShortPath.Length <> 0 Then
                        tNewInfo.sShortPath = tNewInfo.sShortPath.Replace("_" & sOldName & "_", "_" & sNewName & "_")
                    End If
                    'Create the VBA objects for the renamed filter.
                    tNewInfo.oLongVBAFunc = New CVBAFilter(tNewInfo.sLongPath)
                    tNewInfo.oShortVBAFunc = New CVBAFilter(tNewInfo.sShortPath)
                    CleanVBAObjs(tOldInfo)
                    mcolFilters.Remove(tOldInfo.sName)
                    mcolFilters.Add(tNewInfo, tNewInfo.sName)
                    Exit For
                End If
            Next nIndex

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sFn)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFn, False)
        End Try
    End Sub

    ''' <summary>
    ''' With bSingle the value must be below Single.MaxValue, otherwise below 2147483647, the Int32
    ''' maximum; a value equal to the bound fails.
    ''' </summary>
    Friend Shared Function CheckLimitsOfParameters(ByVal fDataValue As Double, ByVal bSingle As Boolean) As Boolean
        If bSingle Then
            If fDataValue < Single.MaxValue Then Return True
        Else
            If fDataValue < 2147483647 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' String form of the same check, counting the characters before the first '.': fewer than 38
    ''' (Single) or 10 (integer) pass. Example: '12345678901.5' has 11 integer characters and fails
    ''' the integer check. A sign counts as a character.
    ''' </summary>
    Friend Shared Function CheckLimitsOfParameters(ByVal sDataValue As String, ByVal bSingle As Boolean) As Boolean
        Dim nMaxChar As Integer
        If bSingle Then
            nMaxChar = 38
        Else
            nMaxChar = 10
        End If
        Dim nPointIndex As Integer = sDataValue.IndexOf(".")
        Dim sInt As String

        If nPointIndex < 0 Then
            sInt = sDataValue
        Else
            sInt = sDataValue.Substring(0, nPointIndex)
        End If

        If sInt.Length < nMaxChar Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Turns a condition text into a script file and returns its trimmed path, or Nothing for an
    ''' empty text. Line breaks become spaces, a single comparison is rewritten by
    ''' GetFullScriptWithPlot to also plot both sides, and any text it leaves unplottable gets
    ''' 'Return ' in front unless it already starts with 'Return'. The #Param header goes first,
    ''' CIDE.SaveScript writes the file and the path is registered in gcolAllfiltersPath.
    ''' </summary>
    Friend Shared Function SaveScript(ByVal sFullName As String, ByVal sScript As String, ByVal sParamsCode As String, ByVal nType As enumVBAScriptType, _
                ByVal sStrategy As String, ByVal bOverWrite As Boolean, ByVal bLong As Boolean) As String
        Dim bPlottable As Boolean = False

        If sScript Is Nothing OrElse sScript.Length = 0 Then Return Nothing
        'Removes the carriage return characters in the script in order to save it as one line next to a  method definition in the .cls file.
        sScript = sScript.Replace(vbCrLf, " ").Trim
        ' When we append the long and short false scripts of filters, only create the plottable  piece to the long filter
        If Not sScript.StartsWith("'") Then
            sScript = GetFullScriptWithPlot(sScript, bLong, bPlottable)
        End If

        'only when this filter is a plottable filter, we will add the return statement into the script.
        If Not bPlottable AndAlso InStr(sScript, "Return", CompareMethod.Text) <> 1 Then
            sScript = "Return " & sScript
        End If

        'Run duplicated VBA codes into parameters define
        sScript = sParamsCode & sScript

        Dim sPath As String = CIDE.SaveScript(nType, sStrategy, sFullName, sScript, bOverWrite)
        UpdateFilterPathCollection(sPath)
        Return sPath.Trim
    End Function

    ''' <summary>
    ''' Registers a script path under 'VBAFilter.' plus its file name; the first path registered for
    ''' a name stays, and Nothing is ignored.
    ''' </summary>
    Friend Shared Sub UpdateFilterPathCollection(ByVal sPath As String)
        If Not sPath Is Nothing Then
            Dim sProgID As String = "VBAFilter." & System.IO.Path.GetFileNameWithoutExtension(sPath)
            If Not gcolAllfiltersPath.ContainsKey(sProgID) Then gcolAllfiltersPath.Add(sProgID, sPath)

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds gcolAllfiltersPath without the entries of a strategy or a block. At strategy level,
    ''' paths containing '_&lt;sStrategy&gt;_' are dropped; at block level, paths containing either
    ''' '_&lt;sStrategy&gt;_' or '_&lt;sBlock&gt;_' are dropped. Matching ignores case. When the
    ''' names the chosen level needs are empty, the map is unchanged.
    ''' </summary>
    Friend Shared Sub CleanPartCollection(ByVal sStrategy As String, ByVal sBlock As String, ByVal bStrategyLevel As Boolean)
        Dim nIndex As Integer
        Dim colOld As SortedList = CType(gcolAllfiltersPath.Clone, SortedList)
        Dim sPath As String

        If bStrategyLevel AndAlso Not sStrategy Is Nothing AndAlso sStrategy.Length <> 0 Then
            'If it's strategy level and they select a strategy to replace, remove filters from the selected strategy from the collection 
            gcolAllfiltersPath.Clear()
            For nIndex = 0 To colOld.Count - 1
                sPath = CType(colOld.GetByIndex(nIndex), String)
                If InStr(sPath, "_" & sStrategy & "_", CompareMethod.Text) <= 0 Then
                    gcolAllfiltersPath.Add(colOld.GetKey(nIndex), colOld.GetByIndex(nIndex))
                End If
            Next
        End If
        If Not bStrategyLevel AndAlso Not sStrategy Is Nothing AndAlso sStrategy.Length <> 0 AndAlso Not sBlock Is Nothing AndAlso sBlock.Length <> 0 Then
            'If it's block level and they selected a block to delete, remove filters of the selected block from the collection
            gcolAllfiltersPath.Clear()
            For nIndex = 0 To colOld.Count - 1
                sPath = CType(colOld.GetByIndex(nIndex), String)
                If InStr(sPath, "_" & sStrategy & "_", CompareMethod.Text) <= 0 AndAlso InStr(sPath, "_" & sBlock & "_", CompareMethod.Text) <= 0 Then
                    gcolAllfiltersPath.Add(colOld.GetKey(nIndex), colOld.GetByIndex(nIndex))
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Drops every path that contains sNameRoot as script names spell it (CIDE.ScriptNameFix),
    ''' ignoring case.
    ''' </summary>
    Friend Shared Sub CleanPartCollection(ByVal sNameRoot As String)
        ' Works from a clone because the map is cleared before the kept entries are added back; an
        ' empty root leaves the map unchanged.
        Dim nIndex As Integer
        Dim colOld As SortedList = CType(gcolAllfiltersPath.Clone, SortedList)

        If Not sNameRoot Is Nothing AndAlso sNameRoot.Length <> 0 Then
            'Remove filters of the given name root from the collection 
            gcolAllfiltersPath.Clear()
            Dim sPath As String
            sNameRoot = CIDE.ScriptNameFix(sNameRoot)
            For nIndex = 0 To colOld.Count - 1
                sPath = CType(colOld.GetByIndex(nIndex), String)
                If InStr(sPath, sNameRoot, CompareMethod.Text) <= 0 Then
                    gcolAllfiltersPath.Add(colOld.GetKey(nIndex), colOld.GetByIndex(nIndex))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Drops entries of the given name root whose path also contains the name of any reported
    ''' compile error. The loop runs backwards so RemoveAt does not shift entries still to be
    ''' visited.
    ''' </summary>
    Friend Shared Sub CleanPartCollection(ByVal tErrors() As CIDE.VBAErrorMsg, ByVal sNameRoot As String)
        'Cleans error compile filter that is not cleaned else where. 
        If Not sNameRoot Is Nothing AndAlso sNameRoot.Length <> 0 AndAlso Not tErrors Is Nothing Then
            Dim nIndex As Integer
            Dim nCounter As Integer
            Dim sPath As String
            sNameRoot = CIDE.ScriptNameFix(sNameRoot)
            For nIndex = gcolAllfiltersPath.Count - 1 To 0 Step -1
                sPath = CType(gcolAllfiltersPath.GetByIndex(nIndex), String)

                If InStr(sPath, sNameRoot, CompareMethod.Text) > 0 Then
                    'Is the instance in this strategy?
                    For nCounter = 0 To tErrors.Length - 1
                        If InStr(sPath, tErrors(nCounter).sName, CompareMethod.Text) > 0 Then
                            'Then delete from path.
                            gcolAllfiltersPath.RemoveAt(nIndex)
                            Exit For
                        End If
                    Next nCounter
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rewrites a single comparison so the script also plots both sides: each side is assigned to
    ''' _NATempArr1 or _NATempArr2, plotted as series '1' and '2' in Green for long or Red for
    ''' short, and replaced by its variable in the returned comparison. When
    ''' CParserUtils.IndexOfAnyInString finds a logical token, or the split does not give exactly
    ''' two parts, the text comes back unchanged with bPlottable False. Text from the first
    ''' apostrophe on is cut off first. Errors are logged with the step label and rethrown as
    ''' CException.
    ''' </summary>
    Private Shared Function GetFullScriptWithPlot(ByVal sScript As String, ByVal bLong As Boolean, ByRef bPlottable As Boolean) As String
        Dim nLabel As Integer
        Dim asTokens() As String
        Dim asSplitResults() As String
        Dim sValidationExpression As String
        Dim sPiece As String
        Dim sTempVar1 As String
        Dim sTempVar2 As String
        asTokens = New String() {"AndAlso", "OrElse", "Or", "And", "Xor", "Not"}
        Dim sDimScript As String = ""

        Try
            bPlottable = True
            If CParserUtils.IndexOfAnyInString(sScript, asTokens, True) <> -1 Then
                bPlottable = False
                Return sScript
            End If

            nLabel = 1

            'Remove the "'" comment at end of a script since
            ' we will add more parsing code at end of the script
            If sScript.IndexOf("'"c) <> -1 Then
                sValidationExpression = sScript.Substring(sScript.IndexOf("'"c))
                sScript = Left(sScript, sScript.IndexOf("'"c))
            End If

            sPiece = CParserUtils.GetRelationalPiece(sScript) ' 1BarAgoClose < 1BarAgoOpen
            nLabel = 2
            ' The two sides come back joined by '|'; any other number of parts means the text
            ' could not be split into a comparison.
            asSplitResults = sPiece.Split("|"c)

            'Indicates an error with the script
            If asSplitResults.Length <> 2 Then
                bPlottable = False
                Return sScript
            End If

            nLabel = 3
            asSplitResults = CParserUtils.MoveLongestFnFront(asSplitResults)

            nLabel = 4
            sTempVar1 = "_NATempArr1"
            'Declare the double
            sDimScript = "Dim " & sTempVar1 & " As Single" & vbCrLf
            sTempVar2 = "_NATempArr2"
            'Declare the double
            sDimScript = sDimScript & "Dim " & sTempVar2 & " As Single" & vbCrLf

            'Add the expressions into the double
            sDimScript = sDimScript & sTempVar1 & " = " & asSplitResults(0) & vbCrLf
            sDimScript = sDimScript & sTempVar2 & " = " & asSplitResults(1) & vbCrLf
            nLabel = 5
            'Add the plots
            If bLong Then
                sDimScript = sDimScript & "Plot(" & ControlChars.Quote & "1" & ControlChars.Quote & ", " & sTempVar1 & ", Green)" & vbCrLf
                sDimScript = sDimScript & "Plot(" & ControlChars.Quote & "2" & ControlChars.Quote & ", " & sTempVar2 & ", Green)" & vbCrLf
            Else
                sDimScript = sDimScript & "Plot(" & ControlChars.Quote & "1" & ControlChars.Quote & ", " & sTempVar1 & ", Red)" & vbCrLf
                sDimScript = sDimScript & "Plot(" & ControlChars.Quote & "2" & ControlChars.Quote & ", " & sTempVar2 & ", Red)" & vbCrLf
            End If

            'Replace the conditions with the temp vars
            sScript = CParserUtils.ReplaceStringWith(sScript, asSplitResults(0).Trim, sTempVar1)
            sScript = CParserUtils.ReplaceStringWith(sScript, asSplitResults(1).Trim, sTempVar2)

            'Add the Return statement
            sDimScript = sDimScript & "Return " & sScript

            'Return the new script
            Return sDimScript
        Catch ex As Exception
            Log("GetFullScriptPlot: label is " & CStr(nLabel) & ", script is " & sDimScript & ", message is " & ex.Message)
            Throw New CException(Err.Number, Err.Description, ex)
        Finally
            If Not Err.Number = 0 Then Log("GetFullScriptPlot: label is " & CStr(nLabel) & ", script is " & sScript & " and parserd code is " & sDimScript)
        End Try
    End Function

    ''' <summary>
    ''' The parameters of one filter from its parameter rows, sorted by name: the 2006 layout
    ''' (ParameterName, DefaultValue, ...), or with bOldTable the 2005 one (Parameter, Value).
    ''' </summary>
    Friend Shared Function LoadParamsNameWithDefaultValues(ByVal oRow() As DataRow, ByVal bOldTable As Boolean) As FilterParameters()
        ' Nothing gives Nothing; the rows are sorted in place, and fields whose column the layout
        ' lacks stay zero or False.
        If oRow Is Nothing Then Return Nothing
        Dim atParams(oRow.Length - 1) As FilterParameters
        Dim sNameCol As String = IIf(bOldTable, "Parameter", "ParameterName")
        Dim sDefaultCol As String = IIf(bOldTable, "Value", "DefaultValue")
        Array.Sort(oRow, New ParameterComparator)
        For nIndex As Integer = 0 To oRow.Length - 1
            With oRow(nIndex)
                atParams(nIndex).sFilterName = CStr(.Item("Name"))
                atParams(nIndex).sName = CStr(.Item(sNameCol))
                If .Table.Columns.Contains(sDefaultCol) Then atParams(nIndex).fDefault = CSng(.Item(sDefaultCol))
                If .Table.Columns.Contains("MinValue") Then atParams(nIndex).fMin = CSng(.Item("MinValue"))
                If .Table.Columns.Contains("MaxValue") Then atParams(nIndex).fMax = CSng(.Item("MaxValue"))
                If .Table.Columns.Contains("Increment") Then atParams(nIndex).fIncrement = CSng(.Item("Increment"))
                If .Table.Columns.Contains("Optimize") Then atParams(nIndex).bOptimize = CBool(.Item("Optimize"))
            End With
        Next
        Return atParams
    End Function

    ''' <summary>Parameters from parallel name and default arrays, optimized or not.</summary>
    Friend Shared Function LoadParamsNameWithDefaultValuesEx(ByVal nNumParams As Integer, ByVal asNames() As String, ByVal afDefaultValues() As Single, ByVal bOptimize As Boolean) As FilterParameters()
        ' asNames and afDefaultValues need at least nNumParams entries; sFilterName and the range
        ' fields stay unset, and nNumParams 0 gives an empty array.
        Dim atParams(nNumParams - 1) As FilterParameters
        For nIndex As Integer = 0 To nNumParams - 1
            atParams(nIndex).sName = asNames(nIndex)
            atParams(nIndex).fDefault = afDefaultValues(nIndex)
            atParams(nIndex).bOptimize = bOptimize
        Next
        Return atParams
    End Function

    ''' <summary>The parameters an indicator class declares, with their ranges, for filter sFilterName.</summary>
    Private Shared Function LoadParamStructFromIndiClass(ByVal oIndicator As CIndicatorBase, ByVal sFilterName As String) As FilterParameters()
        ' bOptimize stays False for every entry.
        Dim atParams(oIndicator.NumParameters - 1) As FilterParameters
        For nIndex As Integer = 0 To oIndicator.NumParameters - 1
            atParams(nIndex).sFilterName = sFilterName
            atParams(nIndex).sName = oIndicator.ParameterName(nIndex)
            atParams(nIndex).fDefault = oIndicator.ParameterValue(nIndex)
            atParams(nIndex).fMin = oIndicator.ParameterMinValue(nIndex)
            atParams(nIndex).fMax = oIndicator.ParameterMaxValue(nIndex)
            atParams(nIndex).fIncrement = oIndicator.ParameterIncrementValue(nIndex)
        Next
        Return atParams
    End Function

    ''' <summary>
    ''' Reads the 2006 layout.
    ''' </summary>
    Friend Shared Function LoadParamsNameWithDefaultValues(ByVal oRow() As DataRow) As FilterParameters()
        Return LoadParamsNameWithDefaultValues(oRow, False)
    End Function

    ''' <summary>
    ''' Shared twin of the header builder, for FilterParameters arrays; Nothing gives Nothing and an
    ''' empty array an empty string.
    ''' </summary>
    Friend Shared Function AddParametersIntoScript(ByVal atParams() As FilterParameters, ByVal sScript As String) As String
        Dim nIndex As Integer
        Dim nfi As Globalization.CultureInfo
        Dim sParamScript As String = ""
        Dim quote As String = ControlChars.Quote
        nfi = New Globalization.CultureInfo("en-US")
        nfi.NumberFormat.NumberDecimalSeparator = "."
        If atParams Is Nothing Then Return Nothing

        For nIndex = 0 To atParams.Length - 1
            sParamScript = sParamScript & "#Param " & quote & atParams(nIndex).sName & quote & ", " & _
                        atParams(nIndex).fDefault.ToString(nfi) & vbCrLf
        Next nIndex

        Return sParamScript
    End Function

    ''' <summary>
    ''' Validates an optimization range entered in a dialog. Increment 0 shows a message and returns
    ''' False. Otherwise the count is |max - min| / increment: 2147483647 or more is reported as
    ''' Int32.MaxValue, 1000 or more asks the user, and answering No returns False. Example: min 1,
    ''' max 50, increment 0.01 give 4900 and ask. A negative increment gives a negative count and
    ''' passes without asking.
    ''' </summary>
    Friend Shared Function CheckIterations(ByVal fMax As Single, ByVal fMin As Single, ByVal fInc As Single) As Boolean
        If fInc = 0 Then
            MsgBox(TL("There will be infinite iterations, please give a valid increment value?"), MsgBoxStyle.Exclamation, TL("Infinite iterations"))
            Return False
        End If
        Dim fNoWarning As Boolean
        Dim fValue As Single = System.Math.Abs(fMax - fMin) / fInc
        Dim nNumIterations As Integer
        If Not CheckLimitsOfParameters(fValue, False) Then
            nNumIterations = Int32.MaxValue
            'If the parameter is too big, then give a warning to the user
            fNoWarning = True
        Else
            nNumIterations = CType(fValue, Integer)
            If nNumIterations >= ITERATION Then
                fNoWarning = True
            Else : fNoWarning = False
            End If
        End If
        If fNoWarning Then
            If MsgBox(TL("There will be over %1 times of iterations, do you still want to do it?", nNumIterations), MsgBoxStyle.YesNo, TL("Too many iterations")) = MsgBoxResult.No Then Return False
        End If
        Return True

    End Function

#Region "Save/Update/Delete/Compile VBA scripts methods"

    ''' <summary>
    ''' Widens Expression to MEMO so long condition texts are stored whole.
    ''' </summary>
    Private Sub AlterConditionField(ByVal oConn As CADOConnection)
        Dim sSQL As String = "ALTER TABLE " & msUniqueID & "_Conditions06" & _
                " ALTER COLUMN Expression MEMO"
        oConn.ExecuteNonQuery(sSQL)
    End Sub
#End Region

#Region "Test cases creation stuff"
    ''' <summary>
    ''' Adds, for every indicator in gcolAllIndicators that has no filter yet, a disabled filter in
    ''' the 2005 layout with two fixed long and two fixed short conditions, plus one parameter row
    ''' per parameter that is neither enumeration nor float, then writes the three tables to the
    ''' block's old-layout tables. The rows use the old columns Filter, ConditionNum, Indicator,
    ''' Value, ValueFloat, NumBarsAgo and IndicatorFloat, so the tables passed in must have them.
    ''' </summary>
    Private Sub CreateTests(ByVal dtFilters As DataTable, ByVal dtConditions As DataTable, ByVal dtParams As DataTable, ByVal oConn As CADOConnection)
        Dim nIndex As Integer
        Dim nCn As Integer
        Dim oIndi As CIndicatorBase
        Dim dr As DataRow
        Dim clsName As String
        Dim tblName As String

        For nIndex = 0 To gcolAllIndicators.Count - 1

            If dtFilters.Rows.Find(CStr(gcolAllIndicators.GetKey(nIndex))) Is Nothing Then
                clsName = CStr(gcolAllIndicators.GetByIndex(nIndex))
                oIndi = CVotingEngineLib.CreateIndicatorObject(clsName)

                'Filters table
                dr = dtFilters.NewRow
                dr("Name") = CStr(gcolAllIndicators.GetKey(nIndex))
                dr("Filter") = CStr(gcolAllIndicators.GetKey(nIndex))
                dr("Enabled") = False
                dr("Optimize") = False
                dtFilters.Rows.Add(dr)

                'Filter conditions table
                dr = dtConditions.NewRow
                dr("Name") = CStr(gcolAllIndicators.GetKey(nIndex))
                dr("ConditionNum") = 0
                dr("bLong") = True
                dr("Indicator") = "Indicator"
                dr("Operator") = ">"
                dr("Value") = "High Price"
                dr("ValueFloat") = 0
                dr("NumBarsAgo") = 0
                dr("IndicatorFloat") = 0
                dtConditions.Rows.Add(dr)
                dr = dtConditions.NewRow
                dr("Name") = CStr(gcolAllIndicators.GetKey(nIndex))
                dr("ConditionNum") = 0
                dr("bLong") = False
                dr("Indicator") = "Indicator"
                dr("Operator") = "<"
                dr("Value") = "Close Price"
                dr("ValueFloat") = 0
                dr("NumBarsAgo") = 0
                dr("IndicatorFloat") = 0
                dtConditions.Rows.Add(dr)
                dr = dtConditions.NewRow
                dr("Name") = CStr(gcolAllIndicators.GetKey(nIndex))
                dr("ConditionNum") = 1
                dr("bLong") = True
                dr("Indicator") = "Indicator"
                dr("Operator") = ">"
                dr("Value") = "Float"
                dr("ValueFloat") = 20
                dr("NumBarsAgo") = 0
                dr("IndicatorFloat") = 0
                dtConditions.Rows.Add(dr)
                dr = dtConditions.NewRow
                dr("Name") = CStr(gcolAllIndicators.GetKey(nIndex))
                dr("ConditionNum") = 1
                dr("bLong") = False
                dr("Indicator") = "Float"
                dr("Operator") = "<"
                dr("Value") = "Indicator"
                dr("ValueFloat") = 0
                dr("NumBarsAgo") = 1
                dr("IndicatorFloat") = 50
                dtConditions.Rows.Add(dr)

                'Parameters
                For nCn = 0 To oIndi.NumParameters - 1

                    If (oIndi.ParameterType(nCn) = enuParamType.enuParamTypeEnum OrElse oIndi.ParameterType(nCn) = enuParamType.enuParamTypeFloat) = False Then
                        dr = dtParams.NewRow
                        dr("Name") = CStr(gcolAllIndicators.GetKey(nIndex))
                        dr("Parameter") = nCn
                        dr("ParameterName") = oIndi.ParameterName(nCn)
                        dr("Optimize") = oIndi.ParameterOptimized(nCn)
                        dr("MinValue") = oIndi.ParameterMinValue(nCn)
                        dr("MaxValue") = oIndi.ParameterMaxValue(nCn)
                        dr("Increment") = oIndi.ParameterIncrementValue(nCn)
                        dr("DefaultValue") = oIndi.ParameterFixedValue(nCn)

                        dtParams.Rows.Add(dr)
                    End If
                Next nCn
            End If
        Next nIndex

        'Write tables
        tblName = "SELECT * FROM [" & msUniqueID & "_Filters] ORDER BY Name ASC"
        oConn.Update(dtFilters, tblName)

        tblName = "SELECT * FROM [" & msUniqueID & "_Conditions] ORDER BY Name ASC"
        oConn.Update(dtConditions, tblName)

        tblName = "SELECT * FROM [" & msUniqueID & "_Parameters] ORDER BY Name ASC"
        oConn.Update(dtParams, tblName)
    End Sub
#End Region
#End Region

End Class

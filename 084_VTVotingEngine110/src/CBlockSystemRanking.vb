' Ranks the child systems and tracks of a voting signal set by one chosen performance measure, and
' marks which of them pass optional minimum-value filters and an optional cap on how many stay
' active. Settings live in an INI-style CIni store that is read by ApplySettings and written by
' SaveINISettings; loading, saving, cloning through serialization, the optimizer's parameter list
' and the settings dialog all go through those two routines. Analyze passes each set of signals to
' AnalyzePC, which builds a sorted list with TypeSortSignals as comparer, writes the ranked
' systems back into the parent's child slots, and updates track indexes. A dirty flag and a
' settings date record when the settings changed, and that date is handed to
' CStrategyBlockUtils.NeedToOptimize.
Option Strict Off
Option Explicit On
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports System.Runtime.InteropServices
Imports dao
Imports OleDb
Imports System.Runtime.Serialization
Imports System.Security.Permissions


<Serializable()> Partial Public Class CBlockSystemRanking
    Inherits ZenveLor.CStrategyBlockBase
    Implements ISerializable
#Region " Private Enumerations "
    ''' <summary>
    ''' Ranking measure, stored as an integer under RateSystemsBy; enuNone ranks by name instead of
    ''' by a statistic.
    ''' </summary>
    Friend Enum enuSystemRate
        enuHitRate = 1
        enuAPR = 2
        enuNetProfit = 3
        enuAvgPerTrade = 4
        enuNone = 5
    End Enum
    ''' <summary>
    ''' Bit flags that can be combined with Or. For example, 9 enables both the hit-rate and the
    ''' signal-count minimums, and 0 disables all filtering.
    ''' </summary>
    Friend Enum enuSystemFilter
        enuNone = 0
        enuHitRate = 1
        enuAPR = 2
        enuAvgPerTrade = 4
        enuNumSignals = 8
    End Enum
#End Region

#Region " Private Member Variables "
    ''' <summary>
    ''' Current ranking measure; set by ApplySettings, SetParameters or the settings dialog and read
    ''' by the comparer in AnalyzePC.
    ''' </summary>
    Private mnRateBy As enuSystemRate
    ''' <summary>
    ''' Fallback for mnRateBy when the settings store has no RateSystemsBy value; it must be set
    ''' before any load for it to take effect.
    ''' </summary>
    Private mnDefaultRateBy As enuSystemRate
    ''' <summary>
    ''' Current combination of enuSystemFilter bits, which decides which minimums CheckFilter
    ''' enforces.
    ''' </summary>
    Private mnFilterBy As enuSystemFilter
    ''' <summary>
    ''' Fallback for mnFilterBy when FilterSystemsBy is missing from the store.
    ''' </summary>
    Private mnDefaultFilterBy As enuSystemFilter
    ''' <summary>
    ''' Minimum hit rate; a system or track passes this filter when its hit rate is equal to or
    ''' above this value.
    ''' </summary>
    Private mfMinHitRate As Single
    Private mfMinAPR As Single
    Private mfMinAvgPerTrade As Single
    ''' <summary>
    ''' Minimum number of long plus short signals, used when the enuNumSignals bit is set.
    ''' </summary>
    Private mnMinSignals As Integer
    ''' <summary>
    ''' When True, only the first mnMaxActive ranked entries can be reported as passed.
    ''' </summary>
    Private mbLimitSystems As Boolean
    ''' <summary>
    ''' Fallback for mbLimitSystems when LimitSystems is missing from the store.
    ''' </summary>
    Private mbDefaultLimitSystems As Boolean
    ''' <summary>
    ''' Cap on active entries when mbLimitSystems is set; the default is 6 when the store has no
    ''' value.
    ''' </summary>
    Private mnMaxActive As Integer
#End Region

#Region " Deserialization Routine "
    'This routine loads a serialized version of the object.  It can be used to
    'clone an existing instance of an object.
    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Rebuilds a copy from the CIni that GetObjectData stored, so a clone gets the same settings
    ''' through the same ApplySettings path as a load from disk.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        MyClass.New()

        'Load an updated version of the control.
        Dim oIni As CIni
        oIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)

        ApplySettings(oIni)

        ' A clone has not been written to any strategy file yet, so it is flagged dirty and given
        ' a fresh settings date, which makes the next SaveSettings store it.
        mbDirty = True
        mdSettingsDate = Now


    End Sub
    'This routine serializes the object.  Serialization is used to clone the existing control.
    <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)> Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
        ' An in-memory CIni holds every setting under the key "oIni", and the deserializing
        ' constructor reads it back under that same key.
        Dim oIni As New CIni

        SaveINISettings(oIni)

        oData.AddValue("oIni", oIni, GetType(CIni))
    End Sub
#End Region

#Region " Strategy Settings "
    ''' <summary>
    ''' Only the Default properties can be set from outside; the current values change only through
    ''' loading, SetParameters or the dialog.
    ''' </summary>
    Friend Property DefaultRateBy() As enuSystemRate
        Get
            Return mnDefaultRateBy
        End Get
        Set(ByVal Value As enuSystemRate)
            mnDefaultRateBy = Value
        End Set
    End Property
    Friend ReadOnly Property RateBy() As enuSystemRate
        Get
            Return mnRateBy
        End Get
    End Property
    Friend ReadOnly Property FilterBy() As enuSystemFilter
        Get
            Return mnFilterBy
        End Get
    End Property
    Friend Property DefaultFilterBy() As enuSystemFilter
        Get
            Return mnDefaultFilterBy
        End Get
        Set(ByVal Value As enuSystemFilter)
            mnDefaultFilterBy = Value
        End Set
    End Property
    Friend Property DefaultLimitSystems() As Boolean
        Get
            Return mbDefaultLimitSystems
        End Get
        Set(ByVal Value As Boolean)
            mbDefaultLimitSystems = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Block name shown to the user. The same exception-filter pattern is used throughout: if
    ''' FilterNativeException accepts the exception it is logged and the member returns its type's
    ''' default value (Nothing, False or 0); otherwise the exception propagates.
    ''' </summary>
    Public Overrides Function Name() As String
        Const sPROC As String = "Name"
        Dim sSource As String = String.Empty

        Try
            Return "Performance"
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' Builds a two-line summary. The first line names the ranking measure, and the second lists
    ''' each enabled filter and then the system cap, in a fixed order.
    ''' </summary>
    Public Overrides Function Description() As String
        Const sPROC As String = "Description"
        Dim sSource As String = String.Empty

        Try
            Dim sDesc As String
            Dim bAND As Boolean

            sDesc = modLocalize.TL("Rank by ")
            ' A rank value outside the enum adds nothing, leaving just "Rank by ".
            Select Case mnRateBy
                Case enuSystemRate.enuNone : sDesc &= modLocalize.TL("None")
                Case enuSystemRate.enuAPR : sDesc &= modLocalize.TL("APR")
                Case enuSystemRate.enuHitRate : sDesc &= modLocalize.TL("HR")
                Case enuSystemRate.enuNetProfit : sDesc &= modLocalize.TL("Net Profit")
                Case enuSystemRate.enuAvgPerTrade : sDesc &= modLocalize.TL("Avg Per Trade")

            End Select

            sDesc &= vbNewLine
            ' bAND records that something is already on the second line, so ", " goes only between
            ' items. Example: filter bits 9 with no cap give the HR item, then ", ", then the Sig
            ' item.
            If ((mnFilterBy And enuSystemFilter.enuHitRate) <> 0) Then
                sDesc = sDesc & modLocalize.TL("HR > %1", mfMinHitRate.ToString)
                bAND = True
            End If
            If ((mnFilterBy And enuSystemFilter.enuAPR) <> 0) Then
                If bAND Then sDesc &= ", "
                sDesc = sDesc & modLocalize.TL("APR > %1", mfMinAPR.ToString)
                bAND = True
            End If
            If ((mnFilterBy And enuSystemFilter.enuAvgPerTrade) <> 0) Then
                If bAND Then sDesc &= ", "
                sDesc = sDesc & modLocalize.TL("Avg Per Trade > %1", mfMinAvgPerTrade.ToString)
                bAND = True
            End If
            If ((mnFilterBy And enuSystemFilter.enuNumSignals) <> 0) Then
                If bAND Then sDesc &= ", "
                sDesc = sDesc & modLocalize.TL("Sig > %1", mnMinSignals.ToString)
                bAND = True
            End If

            If mbLimitSystems Then
                If bAND Then sDesc &= ", "
                sDesc = sDesc & modLocalize.TL("Sys = %1", mnMaxActive.ToString)
            End If

            Return sDesc

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    Public Overrides Function LongDescription() As String
        Const sPROC As String = "LongDescription"
        Dim sSource As String = String.Empty

        Try
            ' The long description is a fixed text; it does not change with the current settings.
            Return "Ranks the systems by hit rate, APR or net profit, and filter the systems based on minimum hit rate, APR or number of signals"

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' This block reports no symbol, no default time frame, a single connection, and no tracks,
    ''' vote line or filters of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String   'Description of the block pin.
        Get
            Const sPROC As String = "Symbol"
            Dim sSource As String = String.Empty

            Try

                Return ""

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property Timeframe() As Integer   'Default time frame for this block.  Vote line won't appear below this timeframe.
        Get
            Const sPROC As String = "Timeframe"
            Dim sSource As String = String.Empty

            Try

                Return 0

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean 'Returns a value indicating whether the block accepts multiple connections.
        Get
            Const sPROC As String = "AcceptsMultipleConnections"
            Dim sSource As String = String.Empty

            Try
                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property HasTracks() As Boolean   'Indicates that this block has tracks to show in the tracks row.
        Get
            Const sPROC As String = "HasTracks"
            Dim sSource As String = String.Empty

            Try
                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property HasVote() As Boolean     'Indicates that this block has a vote line to show in the vote line row.
        Get
            Const sPROC As String = "HasVote"
            Dim sSource As String = String.Empty

            Try
                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property HasFilters() As Boolean  'Indicates that this block has filters.  Filters show down to the last PC.
        Get
            Const sPROC As String = "HasFilters"
            Dim sSource As String = String.Empty

            Try
                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Loads from a strategy path without an open database by passing Nothing for both connections
    ''' to the full overload.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Const sPROC As String = "LoadSettings"
        Dim sSource As String = String.Empty

        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As Database, ByVal oADOConn As OleDbConnection)
        Const sPROC As String = "LoadSettings"
        Dim sSource As String = String.Empty

        Try
            Dim oIni As CIni
            Dim sStrategy As String

            ' When a DAO database is supplied, its name is used both for the progress text and to
            ' open the CIni; otherwise the strategy path is used.
            If oDB Is Nothing Then sStrategy = sStrategyPath Else sStrategy = oDB.Name

            goProcess.ProcessMajor = modLocalize.TL("Loading: %1: %2", IO.Path.GetFileNameWithoutExtension(sStrategy), msUniqueID)
            ' The CIni is opened for this block's own section, msUniqueID, using the strategy
            ' password when the store needs one.
            oIni = New CIni(sStrategy, msUniqueID, sStrategyPassWord, oDB)

            ApplySettings(oIni)
            ' 1/1/1970 is the fallback ApplySettings uses when no SettingsDate is stored, so a
            ' block that has never been dated is stamped now, and that date is written back at
            ' once.
            If mdSettingsDate = #1/1/1970# Then
                mdSettingsDate = Now
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            oIni.Dispose()

            ' What was just read matches the file, so the block starts out clean.
            mbDirty = False
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Writes every setting into this block's section at sPath.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Const sPROC As String = "SaveSettings"
        Dim sSource As String = String.Empty

        Try
            Dim oIni As CIni

            oIni = New CIni(sPath, msUniqueID)
            goProcess.ProcessMajor = modLocalize.TL("Saving: %1: %2", IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)

            ' The settings date moves forward only when something changed, so saving an unchanged
            ' block keeps the date that NeedToOptimize compares against.
            If mbDirty = True Then mdSettingsDate = Now
            SaveINISettings(oIni)

            mbDirty = False
            oIni.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Removes this block's settings by dropping the table named after msUniqueID from the Jet
    ''' database at sPath.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Const sPROC As String = "DeleteSettings"
        Dim sSource As String = String.Empty

        Try
            Dim oConn As CADOConnection

            ' The connection opens the strategy file as a Jet OLEDB database in shared mode.
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                            "Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;" & _
                            "Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                            "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;" & _
                            "Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;" & _
                            "Data Source=" & sPath)
            oConn.Open()
            ' The inner Finally closes and disposes the connection even if the table check or the
            ' DROP fails; the outer Catch then logs the failure.
            Try
                If oConn.TableExists(msUniqueID) Then
                    ' The unique ID is wrapped in brackets as a table name, and any "]" inside it
                    ' is doubled so the name stays one identifier.
                    oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID.Replace("]", "]]") & "]")
                End If
            Finally
                oConn.Close()
                oConn.Dispose()
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the same dialog as EditSettingsEx with no optimizer callback, so values are read back
    ''' from the dialog when the user presses OK.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean    'Shows the block's settings dialog box, returns True if user changed any settings.
        Const sPROC As String = "EditSettings"
        Dim sSource As String = String.Empty

        Try
            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' Shows the modal settings dialog and returns True only when it is closed with OK.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Const sPROC As String = "EditSettingsEx"
        Dim sSource As String = String.Empty

        Try
            Dim oFrm As frmBlockSystemRanking
            Dim bChanges As Boolean

            oFrm = New frmBlockSystemRanking
            ' The callback is kept in mdelAddParam only while the dialog is open and is cleared
            ' afterwards.
            mdelAddParam = delAddParam
            oFrm.BlockReadOnly = BlockReadOnly
            ' With an optimizer callback, the control receives AddStrategyFinderParameters, and
            ' this block's own fields are not updated from the dialog even on OK; only without a
            ' callback does OK copy the dialog's values into the fields.
            If delAddParam Is Nothing Then
                InitUI(oFrm.ctlBlockSystemRanking1, False, Nothing)
            Else
                InitUI(oFrm.ctlBlockSystemRanking1, False, AddressOf AddStrategyFinderParameters)
            End If
            bChanges = (oFrm.ShowDialog = DialogResult.OK)
            If bChanges Then
                If delAddParam Is Nothing Then
                    GetValuesFromUI(oFrm.ctlBlockSystemRanking1)
                End If
            End If
            mdelAddParam = Nothing

            oFrm.Dispose()

            Return bChanges

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the time-frame list from the first nNumPCs entries of the two parallel arrays,
    ''' keyed and ordered by CPeriod's comparer.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As ZenveLor.enuPeriodicity, ByRef anCompression() As Short)    'Passes an array of time frames setup by the engine.
        Const sPROC As String = "SetTimeFrames"
        Dim sSource As String = String.Empty

        Try
            Dim nIndex As Integer
            Dim oPeriod As CPeriod

            mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
            ' A count of 0 leaves an empty list. A pair that the CPeriod comparer treats as equal
            ' to an earlier one makes SortedList.Add throw, and the exception reaches the Catch
            ' below.
            For nIndex = 0 To nNumPCs - 1
                oPeriod = New CPeriod(CType(anPeriodicity.GetValue(nIndex), enuPeriodicity), CType(anCompression.GetValue(nIndex), Short))
                mcolTimeframes.Add(oPeriod, oPeriod)
            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Tells the optimizer which settings it may vary and what type each has. The average-per-trade
    ''' minimum is not offered, so SetParameters carries its bit over unchanged.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)    'Add parameters to the SortedList.  Allows an indicator to optimized some or all of it's parameters.
        Const sPROC As String = "GetParameterList"
        Dim sSource As String = String.Empty

        Try
            colList.Add("RateSystemsBy", enuFieldType.enuFieldTypeLong)
            colList.Add("MinHitRate", enuFieldType.enuFieldTypeSingle)
            colList.Add("MinAPR", enuFieldType.enuFieldTypeSingle)
            colList.Add("MinSignals", enuFieldType.enuFieldTypeSingle)
            colList.Add("MaxActiveSystem", enuFieldType.enuFieldTypeSingle)
            colList.Add("EnableMinHitRate", enuFieldType.enuFieldTypeBoolean)
            colList.Add("EnableMinAPR", enuFieldType.enuFieldTypeBoolean)
            colList.Add("EnableMinSignals", enuFieldType.enuFieldTypeBoolean)
            colList.Add("EnableMaxActiveSystem", enuFieldType.enuFieldTypeBoolean)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Applies optimizer values. Each key is optional, and a missing key leaves its field as it
    ''' was.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)       'Optimizer will pass parameters in the SortedList. Block is expected to use these parameters.
        Const sPROC As String = "SetParameters"
        Dim sSource As String = String.Empty

        Try
            Dim bEnableMinHitRate As Boolean
            Dim bEnableMinAPR As Boolean
            Dim bEnableMinSignals As Boolean

            If colList.Contains("RateSystemsBy") Then
                mnRateBy = CType(colList.Item("RateSystemsBy"), enuSystemRate)
            End If
            If colList.Contains("MinHitRate") Then
                mfMinHitRate = CType(colList.Item("MinHitRate"), Single)
            End If
            If colList.Contains("MinAPR") Then
                mfMinAPR = CType(colList.Item("MinAPR"), Single)
            End If
            If colList.Contains("MinSignals") Then
                ' MinSignals and MaxActiveSystem are declared as Single in GetParameterList but
                ' converted to Integer here; CType rounds half to even, so 2.5 becomes 2 and 3.5
                ' becomes 4.
                mnMinSignals = CType(colList.Item("MinSignals"), Integer)
            End If
            If colList.Contains("MaxActiveSystem") Then
                mnMaxActive = CType(colList.Item("MaxActiveSystem"), Integer)
            End If
            If colList.Contains("EnableMaxActiveSystem") Then
                mbLimitSystems = CType(colList.Item("EnableMaxActiveSystem"), Boolean)
            End If

            ' Each enable flag starts from the current filter bits, so only the keys present in
            ' the list change them.
            bEnableMinHitRate = ((mnFilterBy And enuSystemFilter.enuHitRate) <> 0)
            bEnableMinAPR = ((mnFilterBy And enuSystemFilter.enuAPR) <> 0)
            bEnableMinSignals = ((mnFilterBy And enuSystemFilter.enuNumSignals) <> 0)
            If colList.Contains("EnableMinHitRate") Then
                bEnableMinHitRate = CType(colList.Item("EnableMinHitRate"), Boolean)
            End If
            If colList.Contains("EnableMinAPR") Then
                bEnableMinAPR = CType(colList.Item("EnableMinAPR"), Boolean)
            End If
            If colList.Contains("EnableMinSignals") Then
                bEnableMinSignals = CType(colList.Item("EnableMinSignals"), Boolean)
            End If

            ' Rebuilds the filter from the three flags plus the old avg-per-trade bit. Example:
            ' the old value 6 (APR and avg per trade) with EnableMinHitRate True and EnableMinAPR
            ' False gives 1 Or 0 Or 0 Or 4 = 5.
            mnFilterBy = CType(CInt(IIf(bEnableMinHitRate = True, enuSystemFilter.enuHitRate, 0)) Or CInt(IIf(bEnableMinAPR = True, enuSystemFilter.enuAPR, 0)) Or _
                    CInt(IIf(bEnableMinSignals = True, enuSystemFilter.enuNumSignals, 0)) Or CInt(mnFilterBy And enuSystemFilter.enuAvgPerTrade), enuSystemFilter)
            ' Any parameter change refreshes the settings date that AnalyzePC passes to
            ' NeedToOptimize.
            mdSettingsDate = Now

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Loads settings from another strategy's block and, if asked, stores them under this block in
    ''' the base strategy.
    ''' </summary>
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        Const sPROC As String = "SetBlocks"
        Dim sSource As String = String.Empty

        Try
            Dim oIni As CIni
            Dim sPath As String
            Dim sStrategy As String
            Dim sID As String

            ' Without a strategy list, the block at nIndex of the base strategy is the source;
            ' otherwise the source is the strategy and ID at nIndex of the parallel arrays.
            If asStrategy Is Nothing Then
                sStrategy = sBaseStrategy
                sID = asBaseUniqueID(nIndex)
            Else
                sStrategy = asStrategy(nIndex)
                sID = asUniqueID(nIndex)
            End If

            ' The strategy file is found by name under the application's Strategies folder with an
            ' .ots extension.
            sPath = modAppUtils.AppPath & "\Strategies\" & sStrategy & ".ots"
            oIni = New CIni(sPath, sID, "", Nothing)
            ApplySettings(oIni)

            oIni.Dispose()

            ' The target table for msUniqueID is dropped first and then rewritten, so the base
            ' strategy keeps only the settings just loaded.
            If bSaveSettings Then
                sPath = modAppUtils.AppPath & "\Strategies\" & sBaseStrategy & ".ots"
                DeleteSettings(sPath)
                SaveSettings(sPath, True)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        Const sPROC As String = "Plot"
        Dim sSource As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Left click without Shift runs DoAssistant, and left click with Shift opens the probe for the
    ''' clicked record; other buttons and modifier combinations do nothing.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Const sPROC As String = "ClickVote"
        Dim sSource As String = String.Empty

        Try
            If nButton = 1 And nShift = 0 Then
                DoAssistant()
            ElseIf nButton = 1 And nShift = 1 Then
                DoVoteProbe(oSignals, tSettings.dBTEndDate, oDP, lRec)
            Else
                Exit Sub
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Shows a message naming the track type and the clicked track.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        Const sPROC As String = "ClickTrack"
        Dim sSource As String = String.Empty

        Try
            MsgBox("Click " & nType.ToString & ": " & sName)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' With no signals there is nothing to rank; all of the work is in AnalyzePC.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Const sPROC As String = "Analyze"
        Dim sSource As String = String.Empty

        Try
            If oSignals Is Nothing Then Exit Sub

            AnalyzePC(oSignals, nPeriodicity, nCompression, tSettings)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Optimization is skipped only when both ranking and filtering are off (rank 5 and filter 0);
    ''' either one alone still needs a pass.
    ''' </summary>
    Public Overloads Overrides Function NoOptimization() As Boolean
        Const sPROC As String = "NoOptimization"
        Dim sSource As String = String.Empty

        Try
            Return (mnRateBy = enuSystemRate.enuNone And mnFilterBy = enuSystemFilter.enuNone)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Loads the control with the current settings. The average-per-trade minimum is not among
    ''' them.
    ''' </summary>
    Friend Sub InitUI(ByVal oCtl As ctlBlockSystemRanking, ByVal bStrategyVoting As Boolean, ByVal delAddParam As DelegateAddStrategyFinderParameter)
        oCtl.Initialize(bStrategyVoting, mnRateBy, mnFilterBy, mfMinHitRate, mfMinAPR, mnMinSignals, mbLimitSystems, mnMaxActive, delAddParam)
    End Sub
    ''' <summary>
    ''' oIni1 captures the settings before the control's values are taken and oIni2 captures them
    ''' after; any difference sets mbDirty, and a block that is already dirty stays dirty.
    ''' </summary>
    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockSystemRanking)
        Dim oIni1 As CIni
        Dim oIni2 As New CIni

        oIni1 = New CIni
        SaveINISettings(oIni1)
        oCtl.GetValues(mnRateBy, mnFilterBy, mfMinHitRate, mfMinAPR, mnMinSignals, mbLimitSystems, mnMaxActive)
        SaveINISettings(oIni2)

        mbDirty = mbDirty Or (oIni2.CompareTo(oIni1) <> 0)
    End Sub
    ''' <summary>
    ''' Ranks every child of oSignals for one periodicity and compression. It then applies pass/fail
    ''' and the active cap, reorders system children in place, and sets each track's rank index.
    ''' </summary>
    Private Sub AnalyzePC(ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings)
        If oSignals.NumChildSignals = 0 Then Exit Sub

        ' Only sets bOptimized to True; it never clears a flag raised elsewhere.
        If CStrategyBlockUtils.NeedToOptimize(tSettings, mdSettingsDate, tSettings.bForceFullOptimization) Then tSettings.bOptimized = True

        Dim nIndex, nNumTracks, nTrack, nActive, nChild As Integer
        Dim tSignals As TypeSortSignals
        Dim oS As CVotingSignalsBase
        Dim oSorted As SortedList
        Dim tSysStats As TypeSysStats
        Dim tTStats As TSTATS

        ' TypeSortSignals doubles as key and comparer. Its Compare never returns 0, so
        ' SortedList.Add never rejects equal-scoring entries as duplicate keys, and an entry added
        ' later with an equal score sorts after the earlier one.
        oSorted = New SortedList(New TypeSortSignals(mnRateBy), 64)

        'Sort the systems and display every system or every track which passed.
        For nIndex = 0 To oSignals.NumChildSignals - 1
            oS = oSignals.ChildSignals(nIndex)
            ' Three kinds of child exist: one with a vote becomes one ranked system, one with only
            ' tracks adds one entry per track, and anything else is a disabled system that always
            ' fails.
            If oS.HasVote = True Then
                tSignals = New TypeSortSignals
                tSignals.sName = oS.UniqueID
                tSignals.oSignals = oS
                tSignals.bSysTrack = False
                ' This count only decides whether statistics exist; when they do, it is replaced
                ' below by long plus short signals from those statistics.
                tSignals.nNumSignals = tSignals.oSignals.NumVotedSignals(nPeriodicity, nCompression)
                If tSignals.nNumSignals > 0 Then
                    tSignals.oSignals.VotedStatistics(nPeriodicity, nCompression, tTStats)
                    tSignals.fAPR = tTStats.btapr
                    tSignals.fNet = tTStats.btnp
                    tSignals.fAvgPerTrade = tTStats.fBTAvgPerTrade
                    tSignals.nHitRate = tTStats.bthr
                    tSignals.fSigRate = tTStats.btsr
                    tSignals.nNumSignals = tTStats.btnl + tTStats.btns

                    tSignals.bPassed = CheckFilter(tSignals)
                Else
                    ' A voting system with no signals passes only when no filter is enabled,
                    ' because there is nothing to measure against a minimum.
                    tSignals.bPassed = (mnFilterBy = enuSystemFilter.enuNone)
                End If
                oSorted.Add(tSignals, tSignals)
            ElseIf oS.HasTracks Then
                nNumTracks = oS.NumTracks(nPeriodicity, nCompression)
                For nTrack = 0 To nNumTracks - 1
                    tSignals = Nothing
                    tSignals.bSysTrack = True
                    ' TrackSignals returns the signal count and fills in the track's name, passed
                    ' and forced flags; the trailing Nothing arguments request no further output.
                    tSignals.nNumSignals = oS.TrackSignals(nPeriodicity, nCompression, nTrack, tSignals.sName, tSignals.bPassed, tSignals.bForced, Nothing, Nothing, Nothing, Nothing, Nothing)
                    If tSignals.nNumSignals > 0 Then
                        oS.TrackStatistics(nPeriodicity, nCompression, nTrack, tSettings.dBTEndDate, tSysStats)

                        tSignals.fAPR = tSysStats.fAPR
                        tSignals.fNet = tSysStats.fNet
                        tSignals.fAvgPerTrade = tSysStats.fAvgPerTrade
                        tSignals.nHitRate = tSysStats.nHitRate
                        tSignals.fSigRate = tSysStats.nSigRate
                        tSignals.nNumSignals = tSysStats.nl + tSysStats.ns

                        tSignals.bPassed = CheckFilter(tSignals)
                    Else
                        ' A track with no signals always fails, unlike a voting system, whatever
                        ' the filter setting.
                        tSignals.bPassed = False
                    End If
                    oSorted.Add(tSignals, tSignals)
                Next nTrack
            Else
                'Add disabled (no hit rate) systems here...
                tSignals = Nothing
                ' A disabled entry has no name and zero statistics, so it sorts among failed
                ' entries according to the ranking measure.
                tSignals.oSignals = oS
                tSignals.bSysTrack = False
                tSignals.nNumSignals = 0
                tSignals.bPassed = False
                oSorted.Add(tSignals, tSignals)
            End If
        Next nIndex

        'Check to see if there is at least one system or track.
        If oSorted.Count = 0 Then Exit Sub

        'Determine how many systems to display.
        If mbLimitSystems Then
            ' Example: 10 entries with a cap of 6 give nActive 6, so only ranks 0 to 5 can be
            ' marked passed; with no cap all 10 can.
            nActive = Math.Min(mnMaxActive, oSorted.Count)
        Else
            nActive = oSorted.Count
        End If

        'Display the systems or tracks, starting with the best.
        For nIndex = 0 To nActive - 1
            ' Passed entries come first, so the active range holds the best passing entries, and
            ' failed ones within it stay failed.
            tSignals = CType(oSorted.GetByIndex(nIndex), TypeSortSignals)
            If tSignals.bSysTrack Then
                ' A track is shown as active if it passed or is forced, and it receives its
                ' overall rank index.
                oSignals.UpdateTrackIndex(nPeriodicity, nCompression, tSignals.sName, nIndex, tSignals.bPassed Or tSignals.bForced, tSignals.bForced)
            Else
                ' Systems are written back into ChildSignals in rank order, skipping the slots
                ' of track children, so after each pass the system order follows the ranking.
                nChild = NextSystemSlot(oSignals, nChild)
                oSignals.ChildSignals(nChild) = tSignals.oSignals
                oSignals.ChildSignals(nChild).VotedPassed = tSignals.bPassed
                nChild += 1
            End If
        Next nIndex

        'And the ones wouldn't be shown.
        For nIndex = nIndex To oSorted.Count - 1
            tSignals = CType(oSorted.GetByIndex(nIndex), TypeSortSignals)
            If tSignals.bSysTrack Then
                ' Beyond the cap, a track stays active only if it is forced, and a system is
                ' always marked not passed.
                oSignals.UpdateTrackIndex(nPeriodicity, nCompression, tSignals.sName, nIndex, tSignals.bForced, tSignals.bForced)
            Else
                nChild = NextSystemSlot(oSignals, nChild)
                oSignals.ChildSignals(nChild) = tSignals.oSignals
                oSignals.ChildSignals(nChild).VotedPassed = False
                nChild += 1
            End If
        Next nIndex

        ' Incremented once per completed pass for this periodicity and compression; the early
        ' exits above skip it.
        oSignals.TickCount(nPeriodicity, nCompression) += 1
    End Sub
    ''' <summary>
    ''' Every enabled minimum must be met. Equal values pass, so a hit rate of exactly 70 against a
    ''' minimum of 70 passes and 69 fails.
    ''' </summary>
    Private Function CheckFilter(ByVal tSignals As TypeSortSignals) As Boolean
        If ((mnFilterBy And enuSystemFilter.enuAPR) <> 0) AndAlso tSignals.fAPR < mfMinAPR Then Return False
        If ((mnFilterBy And enuSystemFilter.enuHitRate) <> 0) AndAlso tSignals.nHitRate < mfMinHitRate Then Return False
        If ((mnFilterBy And enuSystemFilter.enuAvgPerTrade) <> 0) AndAlso tSignals.fAvgPerTrade < mfMinAvgPerTrade Then Return False
        If ((mnFilterBy And enuSystemFilter.enuNumSignals) <> 0) AndAlso tSignals.nNumSignals < mnMinSignals Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Skips slots held by track-only children, which are never moved. Disabled children have
    ''' neither vote nor tracks and count as system slots.
    ''' </summary>
    Private Function NextSystemSlot(ByVal oSignals As CVotingSignalsBase, ByVal nChild As Integer) As Integer
        Do While (Not oSignals.ChildSignals(nChild).HasVote) AndAlso oSignals.ChildSignals(nChild).HasTracks
            nChild += 1
        Loop
        Return nChild
    End Function

#Region " Private Structures "
    ''' <summary>
    ''' One ranked entry, either a whole system or one track of a system. When used as the comparer,
    ''' only mnRateBy is set.
    ''' </summary>
    Private Structure TypeSortSignals
        Implements IComparer
        Dim mnRateBy As enuSystemRate
        Dim sName As String
        Dim bSysTrack As Boolean
        Dim oSignals As CVotingSignalsBase
        Dim bPassed As Boolean
        Dim bForced As Boolean
        Dim nNumSignals As Integer

        Dim fAPR As Single
        Dim fNet As Single
        Dim fAvgPerTrade As Single
        Dim nHitRate As Integer
        Dim fSigRate As Single

        Public Sub New(ByVal nRateBy As enuSystemRate)
            mnRateBy = nRateBy
        End Sub
        ''' <summary>
        ''' Orders passed entries before failed ones. It then sorts by the chosen measure from
        ''' highest to lowest, breaks ties by the higher signal rate, and otherwise returns 1, so no
        ''' two entries ever compare as equal.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            If (Not TypeOf (x) Is TypeSortSignals Or Not TypeOf (y) Is TypeSortSignals) Then Throw New ArgumentException("Invalid object type (!=TypeSortSignals).", x.ToString & "; " & y.ToString)
            Dim tSignals1, tSignals2 As TypeSortSignals

            tSignals1 = CType(x, TypeSortSignals)
            tSignals2 = CType(y, TypeSortSignals)

            ' This pass/fail split comes first, so a failing entry never outranks a passing one,
            ' whatever its statistics.
            If (tSignals1.bPassed = True And tSignals2.bPassed = False) Then Return -1
            If (tSignals1.bPassed = False And tSignals2.bPassed = True) Then Return 1

            Select Case mnRateBy
                Case enuSystemRate.enuNone
                    ' With no ranking measure, entries are ordered by name ascending, ignoring
                    ' case.
                    Dim nCmp As Integer = String.Compare(tSignals1.sName, tSignals2.sName, True)
                    If nCmp <> 0 Then Return nCmp
                    Return 1
                Case enuSystemRate.enuAPR
                    If tSignals1.fAPR > tSignals2.fAPR Then Return -1
                    If tSignals1.fAPR < tSignals2.fAPR Then Return 1
                    If tSignals1.fSigRate > tSignals2.fSigRate Then Return -1
                    Return 1
                Case enuSystemRate.enuNetProfit
                    If tSignals1.fNet > tSignals2.fNet Then Return -1
                    If tSignals1.fNet < tSignals2.fNet Then Return 1
                    If tSignals1.fSigRate > tSignals2.fSigRate Then Return -1
                    Return 1
                Case enuSystemRate.enuHitRate
                    If tSignals1.nHitRate > tSignals2.nHitRate Then Return -1
                    If tSignals1.nHitRate < tSignals2.nHitRate Then Return 1
                    If tSignals1.fSigRate > tSignals2.fSigRate Then Return -1
                    Return 1
                Case enuSystemRate.enuAvgPerTrade
                    If tSignals1.fAvgPerTrade > tSignals2.fAvgPerTrade Then Return -1
                    If tSignals1.fAvgPerTrade < tSignals2.fAvgPerTrade Then Return 1
                    If tSignals1.fSigRate > tSignals2.fSigRate Then Return -1
                    Return 1

                Case Else
                    ' Any rank value outside the enum throws here; inside AnalyzePC that surfaces
                    ' through the Analyze exception handler.
                    Throw New Exception("Invalid signals's rating method: " & mnRateBy.ToString)
            End Select
        End Function
    End Structure
#End Region

#Region " INI Settings "
    ''' <summary>
    ''' Every setting goes to the "General" section, including the settings date, so a clone or
    ''' re-save keeps it.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As CIni)
        oIni.SaveData("General", "RateSystemsBy", CType(mnRateBy, Integer))
        oIni.SaveData("General", "FilterSystemsBy", CType(mnFilterBy, Integer))
        oIni.SaveData("General", "MinHitRate", mfMinHitRate)
        oIni.SaveData("General", "MinAPR", mfMinAPR)
        oIni.SaveData("General", "MinAvgPerTrade", mfMinAvgPerTrade)
        oIni.SaveData("General", "MinSignals", mnMinSignals)
        oIni.SaveData("General", "LimitSystems", mbLimitSystems)
        oIni.SaveData("General", "MaxActive", mnMaxActive)
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
    End Sub
    ''' <summary>
    ''' Each missing key falls back to a default: the Default properties for rank, filter and system
    ''' cap, fixed numbers for the minimums and max active, and 1/1/1970 for the date, which
    ''' LoadSettings treats as never dated.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni)
        mnRateBy = CType(oIni.LoadData("General", "RateSystemsBy", CInt(mnDefaultRateBy)), enuSystemRate)
        mnFilterBy = CType(oIni.LoadData("General", "FilterSystemsBy", CInt(mnDefaultFilterBy)), enuSystemFilter)
        mfMinHitRate = oIni.LoadData("General", "MinHitRate", 70.0!)
        mfMinAPR = oIni.LoadData("General", "MinAPR", 20.0!)
        mfMinAvgPerTrade = oIni.LoadData("General", "MinAvgPerTrade", 5.0!)
        mnMinSignals = oIni.LoadData("General", "MinSignals", 2S)
        mbLimitSystems = oIni.LoadData("General", "LimitSystems", mbDefaultLimitSystems)
        mnMaxActive = oIni.LoadData("General", "MaxActive", 6S)
        mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
    End Sub
#End Region

    Private Sub DoAssistant()

    End Sub
    ''' <summary>
    ''' Opens a modal probe window for one bar, passing each enabled filter's minimum and the cap as
    ''' text; empty text means that limit is off.
    ''' </summary>
    Private Sub DoVoteProbe(ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As Date, ByVal oDP As CNSDPBase, ByVal nRec As Integer)
        Dim oFrmProbe As frmBlockSystemRankingProbe
        Dim sMinHitRate As String
        Dim sMinAPR As String
        Dim sMinSignals As String
        Dim sMaxSystems As String

        sMinHitRate = ""
        sMinAPR = ""
        sMinSignals = ""
        sMaxSystems = ""


        ' A record outside 0 to NumRec - 1 opens nothing.
        If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub

        If ((mnFilterBy And enuSystemFilter.enuHitRate) <> 0) Then
            sMinHitRate = mfMinHitRate.ToString
        End If

        If ((mnFilterBy And enuSystemFilter.enuAPR) <> 0) Then
            sMinAPR = mfMinAPR.ToString
        End If

        If ((mnFilterBy And enuSystemFilter.enuNumSignals) <> 0) Then
            sMinSignals = mnMinSignals.ToString
        End If

        If mbLimitSystems Then
            sMaxSystems = mnMaxActive.ToString
        End If

        oFrmProbe = New frmBlockSystemRankingProbe(oSignals, dBTEndDate, oDP, nRec, sMinHitRate, sMinAPR, sMinSignals, sMaxSystems)
        oFrmProbe.ShowDialog()
        oFrmProbe.Dispose()

    End Sub

End Class

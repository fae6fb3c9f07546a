' Filters the signals of a voting strategy against the ARM2 knowledge bases for stocks, funds and
' futures. InitStaticData fills shared state once per process: the three knowledge bases from
' CCannedARM and canned lookup sets built from the model INI files. Each instance keeps its own
' lookup sets and tolerance, which LoadSettings, SaveSettings, the editor and serialization move
' through a CIni. Analyze calls DoAnalyze, which gathers the voting tracks and picks a knowledge
' base with GetSymbolKBAndCmdty. It then calls AnalyzeDay on each signal bar in range and writes
' the surviving signals to the vote line. SetupVoteProbe reuses DoAnalyze to capture one record's
' knowledge-base output instead of setting the vote line.
#If Not LIGHTVERSION Then

Option Strict On

Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices

Imports VelnoMex
Imports ZenveLor
Imports VTLanguage110
Imports ZenveLor.modStrategyUtils
Imports VelnoMex.modSignals
Imports VelnoMex.CStrategyBlockUtils


<Serializable()> Partial Public Class CBlockARM2R2
    Inherits CStrategyBlockBase
    Implements ISerializable

    ''' <summary>
    ''' A lookup set for one asset type. nIndex picks the atKBLookup entry that AnalyzeDay passes to
    ''' FetchRecord. In the canned sets entry 0 is the "Custom" slot and knowledge-base sections
    ''' follow from index 1. SaveINISettings writes nIndex with the thresholds of entry 0.
    ''' </summary>
    Public Structure TypeCannedSettings
        Public sName As String
        Public nIndex As Integer
        Friend atKBLookup() As CARM2KB.TypeKBLookup
        Public bAvailable As Boolean
        ''' <summary>
        ''' Copies element by element into a freshly sized array, so the target does not share the
        ''' source's array object. A source with no array gives a zero-length array (ReDim to -1),
        ''' so callers can read Length without a null check.
        ''' </summary>
        Friend Sub CopyTo(ByRef tData As TypeCannedSettings)
            tData.sName = sName
            tData.nIndex = nIndex
            tData.bAvailable = bAvailable

            If atKBLookup Is Nothing Then
                ReDim tData.atKBLookup(-1)
            Else
                ReDim tData.atKBLookup(atKBLookup.Length - 1)
                For i As Integer = 0 To atKBLookup.Length - 1
                    tData.atKBLookup(i) = atKBLookup(i)
                Next
            End If
        End Sub
    End Structure


#Region "Private BusinessObject Data Storage"
    ''' <summary>
    ''' Tolerance that AnalyzeDay passes to GetSignal when reading each system's signal at the voted
    ''' record. The constructor sets it from goSecurity.
    ''' </summary>
    Private mnTolerance As Integer
    ''' <summary>
    ''' Per-instance lookup sets. GetSymbolKBAndCmdty indexes matFutures by the commodity index from
    ''' CARM2KB.GetCommodityIndex. The constructor starts it as an empty array, so Length is always
    ''' readable.
    ''' </summary>
    Private mtStocks As TypeCannedSettings
    Private mtFunds As TypeCannedSettings
    Private matFutures() As TypeCannedSettings
#End Region

#Region "Private Readonly Data Storage"

    ''' <summary>
    ''' Relative knowledge-base file names, stored in sKBFile of every lookup entry that
    ''' InitStaticData builds for that asset type.
    ''' </summary>
    Friend Const STOCKSKBFILE As String = "\Stocks1"
    Friend Const FUNDSKBFILE As String = "\Funds1"
    Friend Const FUTURESKBFILE As String = "\Futures2"
    ''' <summary>
    ''' Minimum hit ratio, in percent, that the best system of a day needs to record the vote
    ''' outside optimization. For example, 60 records and 59.5 does not.
    ''' </summary>
    Private Const ADVISORCUTOFF As Short = 60

#End Region

#Region "Private Private Data Storage"
    ''' <summary>
    ''' Shared by every instance and filled once by InitStaticData. mbInitialized becomes True only
    ''' after all three asset types are built.
    ''' </summary>
    Private Shared mbInitialized As Boolean
    Private Shared mtCannedStocks As TypeCannedSettings
    Private Shared mtCannedFunds As TypeCannedSettings
    Private Shared matCannedFutures() As TypeCannedSettings
    Private Shared moStocksKB As CARM2KB
    Private Shared moFundsKB As CARM2KB
    Private Shared moFuturesKB As CARM2KB
#End Region

#Region "Save/Load State"
    ''' <summary>
    ''' Deserialization constructor. It first runs the default constructor so the tolerance and
    ''' shared data are in place, then applies the INI written by GetObjectData under the key
    ''' "oIni". The copy is marked dirty with the current settings date, so it counts as changed
    ''' settings.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        Me.New()

        Dim oIni As CIni

        oIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)
        ApplySettings(oIni)
        mbDirty = True
        mdSettingsDate = Now()
    End Sub

    ''' <summary>
    ''' Serializes the settings as one CIni filled by SaveINISettings, so the serialized form
    ''' matches the INI saved to disk. The key "oIni" must match the one the deserialization
    ''' constructor reads.
    ''' </summary>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Overloads Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

        Dim oIni As CIni

        oIni = New CIni
        SaveINISettings(oIni)
        oData.AddValue("oIni", oIni, GetType(CIni))
    End Sub
#End Region

#Region "Class Properties"
    Friend Property Tolerance() As Integer
        Get
            Return mnTolerance
        End Get
        Set(ByVal Value As Integer)
            mnTolerance = Value
        End Set
    End Property
#End Region

#Region "Public Overridden Methods"
    ''' <summary>
    ''' The catch clause runs only when FilterNativeException accepts the exception, and the filter
    ''' also fills sNativeInfo for the log. Any other exception goes to the caller. After logging,
    ''' the function falls off its end and returns Nothing; every overridden member below follows
    ''' the same pattern.
    ''' </summary>
    Public Overrides Function Name() As String
        Dim sNativeInfo As String = String.Empty

        Try

            Return "ARM2R2KB"

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Function Description() As String
        Dim sNativeInfo As String = String.Empty

        Try

            Return "ARM2 Release 2 knowledge base"

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Function LongDescription() As String
        Dim sNativeInfo As String = String.Empty

        Try

            Return "Filter signals using the ARM2 Knowledge Base."

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return ""

            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return 0

            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return False

            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return False

            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return False

            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Of the flags here only HasFilters is True. Symbol is empty, Timeframe is 0, and the block
    ''' has no tracks, no vote and no multiple connections of its own.
    ''' </summary>
    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return True

            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Forwards with no DAO database and no ADO connection, so the strategy path serves as the
    ''' connection.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sNativeInfo As String = String.Empty

        Try

            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' The INI source is the strategy path when no DAO database is given, otherwise the database
    ''' name. Settings are read under msUniqueID.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDb.OleDbConnection)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oIni As CIni
            Dim sConnection As String

            If oDB Is Nothing Then
                sConnection = sStrategyPath
            Else
                sConnection = oDB.Name
            End If

            goProcess.ProcessMajor = TL("Loading: %1: %2", System.IO.Path.GetFileNameWithoutExtension(sConnection), msUniqueID)
            oIni = New CIni(sConnection, msUniqueID, sStrategyPassWord, oDB)
            ApplySettings(oIni)

            ' A date still at 1/1/1970 after ApplySettings is replaced by now and written back.
            ' This gives Analyze a real date to pass to NeedToOptimize.
            If mdSettingsDate = #1/1/1970# Then
                mdSettingsDate = Now()
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            ' Settings just read from storage match it, so the block is clean. oIni is disposed
            ' only on the success path.
            mbDirty = False
            oIni.Dispose()

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The settings date moves only when something changed. Resaving unchanged settings therefore
    ''' keeps the date that Analyze hands to NeedToOptimize.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try

            Dim oIni As CIni = New CIni(sPath, msUniqueID)
            goProcess.ProcessMajor = TL("Saving: %1: %2", System.IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)

            If mbDirty Then mdSettingsDate = Now()
            SaveINISettings(oIni)

            mbDirty = False
            oIni.Dispose()

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes nIndex and the thresholds of entry 0 for each asset type, then always writes
    ''' SettingsDate. Stocks and funds are written only when bAvailable is set, and each written set
    ''' needs at least element 0 in atKBLookup. Tolerance is not among the values written, so it is
    ''' neither persisted here nor seen as a change by GetValuesFromUI.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As CIni)
        If mtStocks.bAvailable Then
            oIni.SaveData("Stocks", "Accuracy", mtStocks.nIndex)
            oIni.SaveData("Stocks", "CustomMinAdvisor", mtStocks.atKBLookup(0).nMinAdvisor)
            oIni.SaveData("Stocks", "CustomMinHits", mtStocks.atKBLookup(0).nMinHits)
            oIni.SaveData("Stocks", "CustomMinDeviation", mtStocks.atKBLookup(0).fMinDeviation)
            oIni.SaveData("Stocks", "CustomMinRewardRisk", mtStocks.atKBLookup(0).fMinRewardRisk)
        End If

        ' Writes one section per futures element, named "Futures: 0", "Futures: 1" and so on. The
        ' array must exist; the constructor guarantees at least an empty one.
        If matFutures.Length > 0 Then
            For i As Integer = 0 To matFutures.Length - 1
                Dim section As String = "Futures: " & i
                oIni.SaveData(section, "Accuracy", matFutures(i).nIndex)
                oIni.SaveData(section, "CustomMinAdvisor", matFutures(i).atKBLookup(0).nMinAdvisor)
                oIni.SaveData(section, "CustomMinHits", matFutures(i).atKBLookup(0).nMinHits)
                oIni.SaveData(section, "CustomMinDeviation", matFutures(i).atKBLookup(0).fMinDeviation)
                oIni.SaveData(section, "CustomMinRewardRisk", matFutures(i).atKBLookup(0).fMinRewardRisk)
            Next
        End If

        If mtFunds.bAvailable Then
            oIni.SaveData("Funds", "Accuracy", mtFunds.nIndex)
            oIni.SaveData("Funds", "CustomMinAdvisor", mtFunds.atKBLookup(0).nMinAdvisor)
            oIni.SaveData("Funds", "CustomMinHits", mtFunds.atKBLookup(0).nMinHits)
            oIni.SaveData("Funds", "CustomMinDeviation", mtFunds.atKBLookup(0).fMinDeviation)
            oIni.SaveData("Funds", "CustomMinRewardRisk", mtFunds.atKBLookup(0).fMinRewardRisk)
        End If

        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
    End Sub

    ''' <summary>
    ''' Forwards to EditSettingsEx without the parameter and block delegates; delAddBlock is not
    ''' used.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Authorization for any one of the three asset types is enough to open the editor.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            'If we aren't allowed to use ANY of the asset type return
            If Not (goSecurity.AuthorizedARM2Stocks() Or goSecurity.AuthorizedARM2Futures() Or goSecurity.AuthorizedARM2Funds()) Then
                MsgBox(TL("You're not authorized to use ARM2."), MsgBoxStyle.Exclamation, "Not Authorized")
                Return False
            End If

            Dim bRetVal As Boolean

            'Since we are actually copying data (not pointers) we do not have trade off the number of times we call InitUI/GetValuesFromUI
            'It only leads to different setting through the course of the optimization.
            Dim oForm As New frmBlockARM2R2
            ' InitUI hands the form the current settings. GetValuesFromUI runs only on OK, so
            ' Cancel leaves every field as it was.
            InitUI(sPath, oForm.ctlBlockARM2R21)
            bRetVal = (oForm.ShowDialog = Windows.Forms.DialogResult.OK)
            If bRetVal Then GetValuesFromUI(oForm.ctlBlockARM2R21)
            oForm.Dispose()
            Return bRetVal

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Removes this block's settings by dropping the table named msUniqueID from the Jet database
    ''' at sPath, when that table exists.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sNativeInfo As String = String.Empty

        Try

            Dim oADOConn As CADOConnection = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oADOConn.Open()
            Try
                ' Doubling "]" keeps the id one bracketed identifier: "a]b" becomes "[a]]b]". The
                ' Finally closes the connection even when the drop fails.
                If oADOConn.TableExists(msUniqueID) Then oADOConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID.Replace("]", "]]") & "]")
            Finally
                oADOConn.Close()
                oADOConn.Dispose()
            End Try

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region

#Region "Plotting and Voting Interface"
    ''' <summary>
    ''' Rebuilds mcolTimeframes as a SortedList ordered by the CPeriod comparer, with nNumPCs as
    ''' initial capacity. Each period is both key and value. Two periods the comparer deems equal
    ''' make Add throw ArgumentException, and arrays shorter than nNumPCs throw
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Dim sNativeInfo As String = String.Empty

        Try

            'Recreate the timeframe collection
            mcolTimeframes = New SortedList(New CPeriod, CInt(nNumPCs))

            For i As Integer = 0 To (nNumPCs - 1)
                Dim oPeriod As CPeriod = New CPeriod(CType(anPeriodicity.GetValue(i), enuPeriodicity), CType(anCompression.GetValue(i), Short))
                mcolTimeframes.Add(oPeriod, oPeriod)
            Next

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The block offers no parameters, so the list is left as passed in.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' With no parameters there is nothing to set.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Set the IDs of the blocks used to vote or filter the current block
    ''' </summary>
    ''' <param name="sBaseStrategy"></param>
    ''' <param name="asBaseUniqueID"></param>
    ''' <param name="asStrategy"></param>
    ''' <param name="asUniqueID"></param>
    ''' <param name="nIndex"></param>
    ''' <remarks>In this function you should store the Ids so you can load/save the settings and access the block later.</remarks>
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        ' The block stores no block ids, so this returns without effect.
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        ' Draws nothing for this block.
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' A left click without shift goes to DoAssistant, and a left click with shift value 1 goes to
    ''' DoVoteProbe. Any other combination is ignored.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim sNativeInfo As String = String.Empty

        Try

            If nButton = 1 And nShift = 0 Then
                DoAssistant()
            ElseIf nButton = 1 And nShift = 1 Then
                DoVoteProbe()
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        ' Track clicks are ignored; HasTracks is False.
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a normal analysis with no probe output and a probe record of -1, so DoAnalyze writes
    ''' the vote line. The cast to COTDPBase throws InvalidCastException for any other data
    ''' provider. anScoreLong and anScoreShort are not touched here.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Dim sNativeInfo As String = String.Empty

        Try

            ' The end record is start plus count minus one, so a start of 100 and a count of
            ' 50 give 149.
            Dim nEndRec As Integer = lStartRec + lNumRec - 1
            Dim oPeriod As New CPeriod(nPeriodicity, nCompression)

            DoAnalyze(CType(oDP, COTDPBase), oPeriod, lStartRec, nEndRec, bOptimize, oSymbol, oSignals, Nothing, -1, tSettings.dBTEndDate)

            ' Sets bOptimized when NeedToOptimize, given the settings date and the force flag,
            ' reports that optimization is due; otherwise the flag keeps its value.
            If NeedToOptimize(tSettings, mdSettingsDate, tSettings.bForceFullOptimization) Then
                tSettings.bOptimized = True
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' A new block with its default settings: CBlockClassicARM2R2Voting holds one, and the
    ''' loader creates each strategy block by its name.
    ''' </summary>
    Public Sub New()
        ' Without goSecurity the tolerance stays at the Integer default 0. Exceptions are only
        ' logged, so a failure can leave the block partly set up.
        Try

            If Not goSecurity Is Nothing Then mnTolerance = goSecurity.ARM2Tolerance()
            InitStaticData()

            'Initialize Private Data
            ReDim matFutures(-1)
        Catch ex As System.Exception

            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each canned set starts with a "Custom" entry at index 0 and nIndex -1. One entry per
    ''' knowledge-base section follows, in section order, with thresholds read from the model INI
    ''' under the section name and defaulting to 0. A stocks base with three sections gives four
    ''' entries, and entry 1 is the first section. If an exception stops this part way,
    ''' mbInitialized stays False and the next constructor tries again.
    ''' </summary>
    Private Shared Sub InitStaticData()
        Dim sPath As String
        Dim sName As String
        Dim i As Integer
        Dim obj As CCannedARM

        Try

            ' Later instances reuse the shared data without touching CCannedARM or the INI files.
            If mbInitialized Then Return

            ' The knowledge bases come from CCannedARM (the ARM2 files of the program folder),
            ' loaded once per process. gcolAllStrategyBlocks holds block names and type names,
            ' not objects, so they are not looked up there.
            obj = CCannedARM.Instance
            moStocksKB = obj.StocksKnowledgeBase
            moFundsKB = obj.FundsKnowledgeBase
            moFuturesKB = obj.FuturesKnowledgeBase

            'Initialize stock data
            mtCannedStocks.sName = "Custom"
            mtCannedStocks.nIndex = -1
            ReDim mtCannedStocks.atKBLookup(0)

            If moStocksKB IsNot Nothing Then
                For i = 0 To moStocksKB.Sections.GetLength(0) - 1
                    sName = moStocksKB.Sections.GetKey(i)

                    ' The model path is recomputed per section, but goIni is reopened only when
                    ' its file differs, so each asset type opens its INI once. On return the
                    ' global goIni is left open on the last model file used.
                    sPath = ModelPath(EnuModelType.ARM2R2KB_Stocks)
                    If goIni Is Nothing Then
                        goIni = New CIni(sPath)
                    ElseIf goIni.FileName.CompareTo(sPath) <> 0 Then
                        goIni.Dispose()
                        goIni = New CIni(sPath)
                    End If

                    ' Length - 1 + 1 is the old Length, so the array grows by one element and the
                    ' new entry is the last. For example, length 1 becomes 2 and the section goes
                    ' to index 1.
                    ReDim Preserve mtCannedStocks.atKBLookup(mtCannedStocks.atKBLookup.Length - 1 + 1)
                    mtCannedStocks.atKBLookup(mtCannedStocks.atKBLookup.Length - 1).sKBFile = STOCKSKBFILE
                    mtCannedStocks.atKBLookup(mtCannedStocks.atKBLookup.Length - 1).sKBSection = sName
                    mtCannedStocks.atKBLookup(mtCannedStocks.atKBLookup.Length - 1).nMinAdvisor = goIni.LoadData(sName, "MinAdvisor", 0)
                    mtCannedStocks.atKBLookup(mtCannedStocks.atKBLookup.Length - 1).nMinHits = goIni.LoadData(sName, "MinHits", 0)
                    mtCannedStocks.atKBLookup(mtCannedStocks.atKBLookup.Length - 1).fMinDeviation = goIni.LoadData(sName, "MinDeviation", 0.0F)
                    mtCannedStocks.atKBLookup(mtCannedStocks.atKBLookup.Length - 1).fMinRewardRisk = goIni.LoadData(sName, "MinRewardRisk", 0.0F)
                Next
            End If

            'Initialize future data
            ReDim matCannedFutures(gnNumShortNames - 1)

            If moFuturesKB IsNot Nothing Then
                For j As Integer = 0 To gnNumShortNames - 1

                    ' Every commodity gets its own lookup array holding the same sections and
                    ' thresholds. These are filled only when the futures base is loaded.
                    matCannedFutures(j).sName = "Custom"
                    matCannedFutures(j).nIndex = -1
                    ReDim matCannedFutures(j).atKBLookup(0)

                    For i = 0 To moFuturesKB.Sections.GetLength(0) - 1
                        sName = moFuturesKB.Sections.GetKey(i)

                        sPath = ModelPath(EnuModelType.ARM2R2KB_Futures)

                        If goIni Is Nothing Then
                            goIni = New CIni(sPath)
                        ElseIf goIni.FileName.CompareTo(sPath) <> 0 Then
                            goIni.Dispose()
                            goIni = New CIni(sPath)
                        End If

                        ReDim Preserve matCannedFutures(j).atKBLookup(matCannedFutures(j).atKBLookup.Length - 1 + 1)
                        matCannedFutures(j).atKBLookup(matCannedFutures(j).atKBLookup.Length - 1).sKBFile = FUTURESKBFILE
                        matCannedFutures(j).atKBLookup(matCannedFutures(j).atKBLookup.Length - 1).sKBSection = sName
                        matCannedFutures(j).atKBLookup(matCannedFutures(j).atKBLookup.Length - 1).nMinAdvisor = goIni.LoadData(sName, "MinAdvisor", 0)
                        matCannedFutures(j).atKBLookup(matCannedFutures(j).atKBLookup.Length - 1).nMinHits = goIni.LoadData(sName, "MinHits", 0)
                        matCannedFutures(j).atKBLookup(matCannedFutures(j).atKBLookup.Length - 1).fMinDeviation = goIni.LoadData(sName, "MinDeviation", 0.0F)
                        matCannedFutures(j).atKBLookup(matCannedFutures(j).atKBLookup.Length - 1).fMinRewardRisk = goIni.LoadData(sName, "MinRewardRisk", 0.0F)
                    Next
                Next
            End If

            'Initialize funds data
            mtCannedFunds.sName = "Custom"
            mtCannedFunds.nIndex = -1
            ReDim mtCannedFunds.atKBLookup(0)

            If moFundsKB IsNot Nothing Then
                For i = 0 To moFundsKB.Sections.GetLength(0) - 1
                    sName = moFundsKB.Sections.GetKey(i)

                    sPath = ModelPath(EnuModelType.ARM2R2KB_Funds)

                    If goIni Is Nothing Then
                        goIni = New CIni(sPath)
                    ElseIf goIni.FileName.CompareTo(sPath) <> 0 Then
                        goIni.Dispose()
                        goIni = New CIni(sPath)
                    End If

                    ReDim Preserve mtCannedFunds.atKBLookup(mtCannedFunds.atKBLookup.Length - 1 + 1)
                    mtCannedFunds.atKBLookup(mtCannedFunds.atKBLookup.Length - 1).sKBFile = FUNDSKBFILE
                    mtCannedFunds.atKBLookup(mtCannedFunds.atKBLookup.Length - 1).sKBSection = sName
                    mtCannedFunds.atKBLookup(mtCannedFunds.atKBLookup.Length - 1).nMinAdvisor = goIni.LoadData(sName, "MinAdvisor", 0)
                    mtCannedFunds.atKBLookup(mtCannedFunds.atKBLookup.Length - 1).nMinHits = goIni.LoadData(sName, "MinHits", 0)
                    mtCannedFunds.atKBLookup(mtCannedFunds.atKBLookup.Length - 1).fMinDeviation = goIni.LoadData(sName, "MinDeviation", 0.0F)
                    mtCannedFunds.atKBLookup(mtCannedFunds.atKBLookup.Length - 1).fMinRewardRisk = goIni.LoadData(sName, "MinRewardRisk", 0.0F)
                Next
            End If

            mbInitialized = True

        Catch ex As System.Exception

            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the symbol type to this instance's lookup set and the shared knowledge base. Stocks,
    ''' optionable equities, indexes, cash equivalents, composites and groups use the stock base.
    ''' Futures, commodities and forex use the futures base with matFutures(nCommodity), so
    ''' nCommodity must be inside that array. The set is a structure copy whose atKBLookup still
    ''' refers to the same array.
    ''' </summary>
    Friend Function GetSymbolKBAndCmdty(ByVal nSymbolType As enuSymbolType, ByRef tCannedSettings As TypeCannedSettings, ByRef oARM2KB As CARM2KB, ByVal nCommodity As Short) As Boolean
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeOptionableEquity
                tCannedSettings = mtStocks
                oARM2KB = moStocksKB
            Case enuSymbolType.enuSymbolTypeFund
                tCannedSettings = mtFunds
                oARM2KB = moFundsKB
            Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeCommodity, enuSymbolType.enuSymbolTypeForex
                tCannedSettings = matFutures(CInt(nCommodity))
                oARM2KB = moFuturesKB
            Case enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuCashEq, enuSymbolType.enuSymbolTypeComposite, enuSymbolType.enuSymbolTypeGroup
                tCannedSettings = mtStocks
                oARM2KB = moStocksKB
            ' An unmapped type fails a debug assertion and returns False, so DoAnalyze writes an
            ' empty vote line.
            Case Else
                System.Diagnostics.Debug.Assert(False)
                Return False
        End Select

        ' True only when the chosen knowledge base was loaded by InitStaticData.
        Return (oARM2KB IsNot Nothing)
    End Function

    ''' <summary>
    ''' avKB is a new outer array of futures structures, but each element's atKBLookup still refers
    ''' to the same array as in matFutures.
    ''' </summary>
    Friend Sub InitUI(ByVal sStrategyPath As String, ByVal oCtl As ctlBlockARM2R2)
        Dim avKB(matFutures.Length - 1) As TypeCannedSettings

        matFutures.CopyTo(avKB, 0)
        oCtl.Initialize(sStrategyPath, msUniqueID, mtStocks, avKB, mtFunds)
    End Sub

    ''' <summary>
    ''' Snapshots the settings into an in-memory INI before and after the control writes them back.
    ''' The block turns dirty when the two differ, and an already dirty block stays dirty. Only
    ''' values that SaveINISettings writes can cause the change.
    ''' </summary>
    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockARM2R2)
        Dim oIniBefore As CIni
        Dim oIniAfter As CIni

        oIniBefore = New CIni
        oIniAfter = New CIni
        SaveINISettings(oIniBefore)
        ' Hands the three settings fields to the control so it can give back the edited values.
        oCtl.GetValues(mtStocks, matFutures, mtFunds)
        SaveINISettings(oIniAfter)
        mbDirty = mbDirty Or (oIniAfter.CompareTo(oIniBefore) <> 0)
    End Sub

    ''' <summary>
    ''' Filters the signals of one period. It returns without touching the vote line when the symbol
    ''' type is not authorized, the period is not time based, or the track has no signals. It writes
    ''' an empty vote line when no knowledge base fits. A probe record other than -1 captures that
    ''' record's output and skips the vote line.
    ''' </summary>
    Private Sub DoAnalyze(ByVal oDP As COTDPBase, ByVal oPeriod As CPeriod, ByVal lStartRec As Integer, ByVal nEndRec As Integer, ByVal bOptimize As Boolean, ByVal oSymbol As INSSymbol, ByRef oSignals As CVotingSignalsBase, ByRef tARM2Probe As CARM2KB.ARM2_KBOutput, ByVal nProbeRec As Integer, ByVal dBTEndDate As Date)
        Dim afOpen() As Single
        Dim afClose() As Single
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afVolume() As Single

        Dim afParams() As Single = {1}
        Dim nBar As Integer

        'Arrays used to create the return votes for each track
        Dim anVoteRec() As Integer
        Dim anVoteSig() As Integer
        Dim aanARMRec()() As Integer
        Dim asSystem() As String
        Dim anRec() As Integer
        Dim atSysStats() As TypeSysStats
        Dim nTrack As Integer
        Dim nNumTracks As Integer
        Dim nCommodity As Short
        Dim nSigIndex As Integer
        Dim tCannedSettings As TypeCannedSettings
        Dim oARM2KB As CARM2KB
        Dim sbvScoreLong() As Short
        Dim objDP As COTDPBase
        Dim anShortPPivot() As Integer
        Dim anMediumPPivot() As Integer
        Dim nLongPPivot() As Integer
        Dim anShortVPivot() As Integer
        Dim anMediumVPivot() As Integer
        Dim nLongVPivot() As Integer
        Dim sTemp As String
        Dim tKBOutput As CARM2KB.ARM2_KBOutput
        Dim tTrack As CVotingSignals.TypeTrack
        Dim nRetVal As Integer

        objDP = oDP

        If Not goSecurity.AuthorizedARM2(oDP.SymbolType) Then Exit Sub

        'We only know how to filter time based data coming in.
        If Not CPeriod.IsTimeBased(oPeriod.Periodicity) Then
            Exit Sub
        End If

        'See if this strategy voted at all in the time period of interest.
        'If it didn't then exit.
        tTrack = New CVotingSignals.TypeTrack(oSignals, oPeriod, anRec, anRec)
        If tTrack.nNumSignals = 0 Then
            Exit Sub
        End If

        'Get the number of tracks in this system.
        nNumTracks = oSignals.NumTracks(oPeriod.Periodicity, oPeriod.Compression)

        'Initialize the arrays to accept the data.
        ReDim aanARMRec(nNumTracks - 1)
        ReDim asSystem(nNumTracks - 1)
        ReDim atSysStats(nNumTracks - 1)
        ReDim sbvScoreLong(nEndRec)

        'Find out how many tracks and indicators are used to filter the signals
        For nSigIndex = 0 To nNumTracks - 1
            ' Only tracks that return signals take a slot and advance nTrack. nTrack therefore
            ' ends as the count of packed tracks, each with its records in aanARMRec.
            nRetVal = oSignals.TrackSignalsRange(oPeriod.Periodicity, oPeriod.Compression, CType(nSigIndex, Short), 0, nEndRec + 1, sTemp, Nothing, Nothing, Nothing, Nothing, aanARMRec(nTrack), 0)
            If nRetVal > 0 Then
                'Get the track ID.
                nBar = sTemp.LastIndexOf("-"c)
                If nBar < 0 Then
                    asSystem(nTrack) = sTemp
                Else
                    asSystem(nTrack) = Mid(sTemp, 1, sTemp.LastIndexOf("-"c))
                End If

                'If we are an advisor then set the ID accordingly
                nBar = sTemp.LastIndexOf(":"c)
                If nBar >= 0 Then
                    sTemp = asSystem(nTrack)
                    asSystem(nTrack) = Mid(sTemp, 1, sTemp.LastIndexOf(":"c))
                End If
                ' Statistics up to the backtest end date go into the same packed slot. AnalyzeDay
                ' takes their resParm as the system parameters for FetchRecord.
                oSignals.TrackStatistics(oPeriod.Periodicity, oPeriod.Compression, CType(nSigIndex, Short), dBTEndDate, atSysStats(nTrack))
                nTrack += 1
            End If
        Next
        'Bonds are treating like stocks during ARM2R1 era. There is no differences.
        'If the symbol is a Treasury Bond we need different settings then a Non-Treasury bond.
        nCommodity = CARM2KB.GetCommodityIndex(oSymbol.Commodity)


        'Determine which Knowledge Base to use to filter the signals
        If Not GetSymbolKBAndCmdty(oDP.SymbolType, tCannedSettings, oARM2KB, nCommodity) Then
            ' With no usable knowledge base every signal is dropped by writing an empty vote line.
            oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End If

        'Get the data
        afOpen = oDP.ArrOpen
        afClose = oDP.ArrClose
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow
        afVolume = oDP.ArrVolume

        ' Arrays 0 and 1 of the pivot-point calculation for each term, all with parameter 1.
        ' AnalyzeDay passes them to ARM2_PivotPoint.
        anShortPPivot = objDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermShort, afParams).ArrayIntegerData(0)
        anMediumPPivot = objDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermMedium, afParams).ArrayIntegerData(0)
        nLongPPivot = objDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermLong, afParams).ArrayIntegerData(0)
        anShortVPivot = objDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermShort, afParams).ArrayIntegerData(1)
        anMediumVPivot = objDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermMedium, afParams).ArrayIntegerData(1)
        nLongVPivot = objDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, enuTerm.enuTermLong, afParams).ArrayIntegerData(1)

        'Cycle through all the data
        For nBar = 0 To tTrack.nNumSignals - 1
            'Don't vote until after you have sufficient data
            nSigIndex = tTrack.anRec(nBar)
            If (lStartRec <= nSigIndex) And (nSigIndex <= nEndRec) Then
                ' nTrack is passed as the system count, so only packed tracks are checked.
                ' anVoteRec, anVoteSig and the score array grow or fill inside AnalyzeDay by
                ' reference.
                Call AnalyzeDay(oDP.Date(nSigIndex), afOpen, afClose, afHigh, afLow, afVolume, nSigIndex, nEndRec, anShortPPivot, anMediumPPivot, nLongPPivot, anShortVPivot, anMediumVPivot, nLongVPivot, bOptimize, oSignals, tCannedSettings, oARM2KB, nCommodity, tTrack.anSig(nBar), aanARMRec, asSystem, atSysStats, nTrack, anVoteRec, anVoteSig, sbvScoreLong, tKBOutput)
                ' In probe mode the output of the matching record is kept for the caller.
                If nProbeRec = nSigIndex Then tARM2Probe = tKBOutput
            End If
        Next

        ' Only a normal run writes the vote line. No accepted day leaves anVoteSig empty and gives
        ' an empty line. The one score array serves as both the long and the short score argument.
        If nProbeRec = -1 Then
            'Set the vote line and inhibit lines
            If anVoteSig Is Nothing Then
                oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
            Else
                oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, anVoteSig.GetLength(0), anVoteSig, anVoteRec, sbvScoreLong, sbvScoreLong)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Decides whether one voted signal survives. Each system whose own signal at this record,
    ''' within mnTolerance, has the same sign as the vote is looked up in the knowledge base. The
    ''' system with the highest hit ratio gives the day's score. The lookup uses entry nIndex of the
    ''' set, so nIndex must be a valid index into atKBLookup.
    ''' </summary>
    Private Sub AnalyzeDay(ByVal dToday As Date, ByVal afOpen() As Single, ByVal afClose() As Single, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afVolume() As Single, ByVal nToday As Integer, ByVal nEnd As Integer, ByVal anShortPPivots() As Integer, ByVal anMediumPPivots() As Integer, ByVal anLongPPivots() As Integer, ByVal anShortVPivots() As Integer, ByVal anMediumVPivots() As Integer, ByVal anLongVPivots() As Integer, ByVal bOptimize As Boolean, ByRef oSignals As CVotingSignalsBase, ByVal tCannedSettings As TypeCannedSettings, ByVal oARM2KB As CARM2KB, ByVal nCommodity As Short, ByVal nVotedSig As Integer, ByVal anSysSig()() As Integer, ByVal asSystem() As String, ByRef atSysStats() As TypeSysStats, ByVal nNumSystems As Integer, ByRef anARMRec() As Integer, ByRef anARMSig() As Integer, ByRef anARMScore() As Short, ByRef kboutput As CARM2KB.ARM2_KBOutput)
        Dim afParam() As Single
        Dim sTemp As String
        Dim nSys As Integer
        Dim kbkey As CARM2KB.ARM2_CalcKeyOutput = New CARM2KB.ARM2_CalcKeyOutput
        Dim cSysSig As Char
        Dim fBest As Single = 0
        Dim fConf As Single = 0
        Dim pivol As CARM2KB.ARM2_PivotPoint = Nothing
        Dim sbVotedSig As enuSigSign
        Dim sbSysSigThresh As enuSigSign
        Dim oBestOutput As CARM2KB.ARM2_KBOutput = Nothing

        kboutput = New CARM2KB.ARM2_KBOutput
        sbVotedSig = modSignals.SigSign(nVotedSig)
        'Cycle through each system that voted
        For nSys = 0 To nNumSystems - 1
            ' The system's signal sign also gives the letter, L, S or blank, that FetchRecord
            ' receives.
            sbSysSigThresh = modSignals.SigSign(modSignals.GetSignal(nToday, anSysSig(nSys), mnTolerance, False))
            If sbSysSigThresh = enuSigSign.enuLong Then
                cSysSig = "L"c
            ElseIf sbSysSigThresh = enuSigSign.enuShort Then
                cSysSig = "S"c
            Else
                cSysSig = " "c
            End If

            'Only interested in the signals that voted with the trade.
            If sbVotedSig = sbSysSigThresh Then
                ' Pivot points are computed at most once per day, and only once a system agrees
                ' with the vote.
                If pivol Is Nothing Then
                    pivol = New CARM2KB.ARM2_PivotPoint
                    pivol.GetPivotPionts(nToday, nEnd, afClose, afHigh, afLow, anShortPPivots, anShortVPivots, enuTerm.enuTermShort)
                    pivol.GetPivotPionts(nToday, nEnd, afClose, afHigh, afLow, anMediumPPivots, anMediumVPivots, enuTerm.enuTermMedium)
                    pivol.GetPivotPionts(nToday, nEnd, afClose, afHigh, afLow, anLongPPivots, anLongVPivots, enuTerm.enuTermLong)
                End If

                afParam = atSysStats(nSys).resParm
                Dim oSys As CSystemBase = CType(gcolAllSystemObjects(asSystem(nSys)), CSystemBase)

                ' The period passed to CalcKey is the first system parameter when that parameter's
                ' name contains "Periods", compared without regard to case, and 0 otherwise.
                ' asSystem must name an entry in gcolAllSystemObjects.
                Dim nPeriod As Single = 0
                'if the first parameter is "Periods" (Test Bond, 10/30/2002)
                If oSys.NumParameters > 0 AndAlso (InStr(oSys.ParameterName(0), "Periods", CompareMethod.Text) <> 0) Then
                    nPeriod = afParam(0)
                End If
                kbkey = oARM2KB.CalcKey(nToday, dToday, nPeriod, afOpen, afClose, afHigh, afLow, afVolume, pivol)
                ' A missing key ends the day early, and the day records nothing.
                If kbkey Is Nothing Then
                    Exit Sub
                End If

                kboutput = oARM2KB.FetchRecord(asSystem(nSys), afParam, cSysSig, enuTerm.enuTermMedium, nCommodity, tCannedSettings.atKBLookup(tCannedSettings.nIndex), kbkey)
                If kboutput IsNot Nothing Then

                    'For now, trust the model with the highest hit ratio. We should evaluate the qualty, necessity,
                    'and usage of cout below 1 for hits or losses.
                    If (kboutput.nGHits + kboutput.nLHits) <> 0 Then
                        ' The hit ratio is gain hits over all hits, in percent: 30 gain hits and
                        ' 10 loss hits give 75. A record with no hits on either side is skipped
                        ' instead of dividing 0 by 0.
                        fConf = CSng((kboutput.nGHits / (kboutput.nGHits + kboutput.nLHits)) * 100)
                        ' Every system that agrees with the vote is compared, and the one with
                        ' the highest ratio scores the day; the probe shows its record.
                        If fConf > fBest Then
                            fBest = fConf
                            sTemp = kboutput.skbInfo
                            oBestOutput = kboutput
                        End If
                    End If
                End If
            End If
        Next
        ' The probe sees the best system's record. When no system scored, kboutput holds the last
        ' FetchRecord result, which may be Nothing, or the fresh empty output.
        If oBestOutput IsNot Nothing Then kboutput = oBestOutput

        ' The day is kept when a ratio above 0 exists and the block is optimizing or the ratio
        ' reaches ADVISORCUTOFF. A best of 75 is kept, while 45 is kept only during optimization.
        If (fBest > 0) AndAlso (bOptimize Or (fBest >= ADVISORCUTOFF)) Then
            If anARMRec Is Nothing Then
                ReDim anARMRec(0)
                ReDim anARMSig(0)
            Else
                ' GetLength(0) is the old element count, so ReDim Preserve adds one slot, and the
                ' record and signal go into the new last slot.
                ReDim Preserve anARMRec(anARMRec.GetLength(0))
                ReDim Preserve anARMSig(anARMSig.GetLength(0))
            End If
            anARMRec(anARMRec.GetLength(0) - 1) = nToday
            anARMSig(anARMSig.GetLength(0) - 1) = nVotedSig

            ' CShort rounds to the nearest whole number, so 66.67 is stored as 67. nToday never
            ' exceeds nEnd here because DoAnalyze checks the range and sized this array to nEnd +
            ' 1.
            anARMScore(nToday) = CShort(fBest)
        End If
    End Sub

    ''' <summary>
    ''' Called by ClickVote on a plain left click; its body is empty.
    ''' </summary>
    Private Sub DoAssistant()
    End Sub

    ''' <summary>
    ''' Called by ClickVote on a shifted left click; its body is empty.
    ''' </summary>
    Private Sub DoVoteProbe()
    End Sub
#End Region

#Region "Public Data"
    ''' <summary>
    ''' Analyzes records 0 through nRec with nRec as the probe record, so DoAnalyze captures that
    ''' record's output and leaves the vote line alone. If DoAnalyze returns early, or nRec is not a
    ''' signal record, pkboutput stays Nothing when passed to the probe control.
    ''' </summary>
    Friend Sub SetupVoteProbe(ByRef oARMR2Probe As ctlBlockARM2R2Probe, ByVal oDP As CNSDPBase, ByVal dBTEndDate As Date, ByVal oSignals As CVotingSignalsBase, ByVal oSymbol As INSSymbol, ByVal nRec As Integer, ByVal nVotedSignal As enuSigSign)
        Dim pPeriod As New CPeriod(oDP.Periodicity, oDP.Compression)
        Dim pkboutput As CARM2KB.ARM2_KBOutput = Nothing

        'Get ARM2 probe data - (ctlVoteProbeARM2 needs to access a new CARM2 class in the Probe Block)
        Call DoAnalyze(CType(oDP, COTDPBase), pPeriod, 0, nRec, False, oSymbol, oSignals, pkboutput, nRec, dBTEndDate)
        Call oARMR2Probe.SetupVoteProbe(oDP, oSignals, nRec, pkboutput, nVotedSignal)
    End Sub


#End Region

End Class

#End If

' Combines the signals of connected strategy blocks into one vote line for each periodicity and
' compression. Analyze passes the incoming signal tree to Vote. Vote uses AddSignalsToVote to
' count, for each bar, how many sources point long, short or exit, with each signal also counting
' for up to Tolerance later bars. For each bar, GenerateSignal decides whether the counts win
' under the chosen vote method, and ResolveConflict decides whether the winner survives the
' conflict rule. The accepted bars are then written back through SetVoteLine. Settings are held in
' a few fields that go through CIni for loading, saving, the edit dialog's change check and
' serialization, and SetupVoteProbe reruns the same vote for a single bar without saving anything.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The block is serialized as one CIni of its settings, stored under the key "oIni". Any field that
''' SaveINISettings does not write is lost on a round trip, and the deserializing constructor
''' rebuilds the masks through IgnoreReinforcedSignals.
''' </summary>
<Serializable()> _
Public Class CBlockVoting
    Inherits CStrategyBlockBase
    Implements System.Runtime.Serialization.ISerializable

#Region " Private Types "
    ''' <summary>
    ''' The vote method decides how GenerateSignal turns one bar's counts into a signal. Any needs a
    ''' majority of all counted signals, Percent and All compare against the number of sources,
    ''' BestRank takes any nonzero count from the ranked pass, BestScore picks the highest-scored
    ''' voted source, and AnyExtended ORs together every kind present and skips conflict resolution.
    ''' </summary>
    Friend Enum enuVoteMethod
        enuAny
        enuPercent
        enuAll
        enuBestRank
        enuBestScore
        enuAnyExtended
    End Enum
    ''' <summary>
    ''' Conflict resolution is applied in ResolveConflict to the counts from all sources. Ignore
    ''' accepts any bar that has counts, NoSignal requires that every count agree with the winner,
    ''' and Percent requires the winner's share to be at least ConflictPct.
    ''' </summary>
    Friend Enum enuConflictResolution
        enuIgnore
        enuNoSignal
        enuPercent
    End Enum
    ''' <summary>
    ''' Holds one source's signals. anSig and anRec are parallel arrays whose first nNumSig entries
    ''' are valid, and anRec must be ascending. The score arrays are indexed by record and are
    ''' Nothing for track sources. For voted blocks sSource and sBlock are both the block's ID,
    ''' while tracks get sSource from TrackSignals.
    ''' </summary>
    Friend Structure TypeVoteData
        Dim anSig() As Integer
        Dim anRec() As Integer
        Dim nNumSig As Integer
        Dim anLongScore() As Short
        Dim anShortScore() As Short
        Dim sSource As String
        Dim sBlock As String
    End Structure
#End Region
#Region " Private Member Vars "
    ''' <summary>
    ''' The number of bars after a signal's own bar during which that signal keeps counting. It is
    ''' cut short when a later stop-type signal arrives within that span.
    ''' </summary>
    Private mnTolerance As Integer
    Private mnVoteMethod As enuVoteMethod
    Private mfVotePct As Single
    Private mnConflictResolution As enuConflictResolution
    Private mfConflictPct As Single
    ''' <summary>
    ''' Source IDs are collected per bar and written with the vote line only when this is set.
    ''' ApplySettings and SaveINISettings never touch it, so it stays False unless it is set through
    ''' SignalsSources.
    ''' </summary>
    Private mbSignalsSources As Boolean
    Private mbIgnoreReinforcedSignals As Boolean
    ''' <summary>
    ''' These three masks classify raw signal bits as long, short or stop. They are set only by the
    ''' IgnoreReinforcedSignals setter, so that setter has to run before any voting.
    ''' </summary>
    Private mnLongSigMask As Integer
    Private mnShortSigMask As Integer
    Private mnStopSigMask As Integer
#End Region
#Region " Serialization "
    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
        ' Assigning the property here is what fills the masks, which are otherwise zero. An empty
        ' CIni then gives every setting its LoadData default.
        IgnoreReinforcedSignals = False
        ApplySettings(New CIni)
    End Sub

    ''' <summary>
    ''' Deserialization runs the default constructor first, then overwrites the settings from the
    ''' stored CIni. It marks the block dirty and stamps the settings date so the restored copy
    ''' counts as changed.
    ''' </summary>
    Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        MyClass.New()
        Dim oIni As CIni
        oIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)
        ApplySettings(oIni)
        IgnoreReinforcedSignals = False
        mbDirty = True
        mdSettingsDate = Now
    End Sub
    ''' <summary>
    ''' Writes all persisted settings into an in-memory CIni, which is stored as a single serialized
    ''' value. The deserializing constructor reads the same key back.
    ''' </summary>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        Dim oIni As New CIni

        SaveINISettings(oIni)
        oData.AddValue("oIni", oIni, GetType(CIni))
    End Sub
    ''' <summary>
    ''' Explicit ISerializable implementation that forwards to the protected GetObjectData, so the
    ''' interface and a subclass share one body.
    ''' </summary>
    Private Sub GetObjectData1(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        GetObjectData(oData, oContext)
    End Sub
#End Region
#Region " Public Properties "
    ''' <summary>
    ''' Read and written directly by GetValuesFromUI and SetParameters through the field, so this
    ''' property is not the only way the value changes.
    ''' </summary>
    Friend Property Tolerance() As Integer
        Get
            Tolerance = mnTolerance
        End Get
        Set(ByVal Value As Integer)
            mnTolerance = Value
        End Set
    End Property
    Friend Property VoteMethod() As enuVoteMethod
        Get
            VoteMethod = mnVoteMethod
        End Get
        Set(ByVal Value As enuVoteMethod)
            mnVoteMethod = Value
        End Set
    End Property
    Friend Property SignalsSources() As Boolean
        Get
            SignalsSources = mbSignalsSources
        End Get
        Set(ByVal Value As Boolean)
            mbSignalsSources = Value
        End Set
    End Property
    ''' <summary>
    ''' Switching this rebuilds all three signal masks at once. The False masks contain every bit of
    ''' the True masks plus one extra bit each, so turning it on makes fewer raw signals count as
    ''' long, short or stop.
    ''' </summary>
    Friend Property IgnoreReinforcedSignals() As Boolean
        Get
            IgnoreReinforcedSignals = mbIgnoreReinforcedSignals
        End Get
        Set(ByVal Value As Boolean)
            mbIgnoreReinforcedSignals = Value
            If mbIgnoreReinforcedSignals Then
                mnLongSigMask = &H1001
                mnShortSigMask = &H2002
                mnStopSigMask = &H7
            Else
                mnLongSigMask = &H1201
                mnShortSigMask = &H2402
                mnStopSigMask = &H607
            End If
        End Set
    End Property
#End Region


#Region " CStrategyBlockBase Implementation "
    ''' <summary>
    ''' Each override below follows the same pattern. An exception accepted by
    ''' FilterNativeException, which also fills sLastNativeException, is logged with the native
    ''' stack and swallowed, and the member returns its type's default value.
    ''' </summary>
    Public Overrides Function Name() As String
        Dim sLastNativeException As String = String.Empty

        Try
            Name = "Voting"
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds two lines: the vote method, then the conflict rule. AnyExtended and any unknown
    ''' method give an empty first line, but the newline is still added.
    ''' </summary>
    Public Overrides Function Description() As String
        Dim sLastNativeException As String = String.Empty

        Try
            Dim sDescription As String

            Select Case mnVoteMethod
                Case enuVoteMethod.enuBestScore
                    sDescription = TL("Best Score")
                Case enuVoteMethod.enuBestRank
                    sDescription = TL("Best Rank")
                Case enuVoteMethod.enuAll
                    sDescription = TL("All")
                Case enuVoteMethod.enuAny
                    sDescription = TL("Any")
                Case enuVoteMethod.enuPercent
                    ' The stored fraction is shown as a percentage, so 0.6 is displayed as 60.
                    sDescription = TL("%1 Percent", (mfVotePct * 100.0!).ToString)
                Case enuVoteMethod.enuAnyExtended
                    sDescription = ""
                Case Else
                    sDescription = ""
            End Select

            sDescription = sDescription & ControlChars.NewLine

            Select Case mnConflictResolution
                Case enuConflictResolution.enuNoSignal
                    sDescription = sDescription & TL("Conflict No Signal")
                Case enuConflictResolution.enuPercent
                    sDescription = sDescription & TL("Conflict <= %1", (mfConflictPct * 100.0!).ToString)
                Case enuConflictResolution.enuIgnore
                    sDescription = sDescription & TL("Ignore Conflict")
            End Select

            Description = sDescription
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Function

    Public Overrides Function LongDescription() As String
        Dim sLastNativeException As String = String.Empty

        Try
            LongDescription = "Vote arrays of signals and generates a voteline"
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Function

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sLastNativeException As String = String.Empty

            Try
                Symbol = ""
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sLastNativeException As String = String.Empty

            Try
                Timeframe = 0
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returning True lets several upstream blocks connect, which the vote needs in order to have
    ''' more than one source.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sLastNativeException As String = String.Empty

            Try
                AcceptsMultipleConnections = True
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sLastNativeException As String = String.Empty

            Try
                HasTracks = False
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sLastNativeException As String = String.Empty

            Try
                HasVote = True
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sLastNativeException As String = String.Empty

            Try
                HasFilters = False
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Short overload that loads without a DAO database or OLE DB connection.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sLastNativeException As String = String.Empty

        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the settings from the table named by msUniqueID. If they have never been saved, it
    ''' stamps the current date and writes it back. Finally it clears the dirty flag, because memory
    ''' now matches storage.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDb.OleDbConnection)
        Dim sLastNativeException As String = String.Empty

        Try
            Dim oIni As CIni

            goProcess.ProcessMajor = TL("Loading: %1: %2", System.IO.Path.GetFileNameWithoutExtension(sStrategyPath), msUniqueID)

            ' When a DAO database is supplied, its own name replaces the given path for CIni, and
            ' the path argument is then used only for the progress text.
            If oDB IsNot Nothing Then sStrategyPath = oDB.Name

            oIni = New CIni(sStrategyPath, msUniqueID, sStrategyPassWord, oDB)

            Try
                ApplySettings(oIni)
                ' 1/1/1970 is the default from ApplySettings, meaning the stored settings had no
                ' date. The first load therefore gives them one.
                If mdSettingsDate = #1/1/1970# Then
                    mdSettingsDate = Now
                    oIni.SaveData("General", "SettingsDate", mdSettingsDate)
                End If
            Finally
                ' The Finally block disposes the CIni even when ApplySettings throws.
                oIni.Dispose()
            End Try

            mbDirty = False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current settings under msUniqueID at sPath. The settings date moves forward only
    ''' when something changed since the last load or save.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sLastNativeException As String = String.Empty

        Try
            Dim oIni As CIni

            oIni = New CIni(sPath, msUniqueID)

            goProcess.ProcessMajor = TL("Saving: %1: %2", System.IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)
            If mbDirty Then mdSettingsDate = Now
            SaveINISettings(oIni)
            mbDirty = False

            oIni.Dispose()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drops this block's settings table from the file at sPath. The table name is bracketed with
    ''' any ']' doubled, so an ID containing ']' cannot break out of the identifier. A missing table
    ''' is skipped.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sLastNativeException As String = String.Empty

        Try
            Dim oADODB As CADOConnection

            oADODB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oADODB.Open()
            Try
                If oADODB.TableExists(msUniqueID) Then
                    oADODB.ExecuteNonQuery("DROP TABLE [" & Replace(msUniqueID, "]", "]]") & "]")
                End If
            Finally
                oADODB.Close()
                oADODB.Dispose()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to EditSettingsEx without either delegate, so delAddBlock is not passed on.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
        Dim sLastNativeException As String = String.Empty

        Try
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the voting dialog filled from the current settings. Field values change only when the
    ''' user confirms with OK, and the result reports whether they did.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
        Dim sLastNativeException As String = String.Empty

        Try
            Dim bEdited As Boolean
            Dim oForm As frmBlockVoting

            oForm = New frmBlockVoting

            ' FORM SETTINGS
            InitUI(oForm.ctlBlockVoting1, False, False, False, delAddParam)

            ' SHOW FORM
            bEdited = (oForm.ShowDialog = System.Windows.Forms.DialogResult.OK)

            ' Cancelling leaves every setting untouched. GetValuesFromUI sets the dirty flag only
            ' if the confirmed values differ.
            If bEdited Then
                ' GET FORM VALUES
                GetValuesFromUI(oForm.ctlBlockVoting1)
            End If

            oForm.Dispose()

            EditSettingsEx = bEdited
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the time-frame list, keyed and ordered by CPeriod, which also serves as the
    ''' comparer. Both arrays need at least nNumPCs entries. A repeated periodicity and compression
    ''' pair makes SortedList.Add throw, which leaves the list partly filled.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Dim sLastNativeException As String = String.Empty

        Try
            Dim nPCIndex As Integer
            Dim oPeriod As CPeriod

            mcolTimeframes = New SortedList(New CPeriod(), nNumPCs)

            For nPCIndex = 0 To nNumPCs - 1
                oPeriod = New CPeriod(CType(anPeriodicity.GetValue(nPCIndex), enuPeriodicity), CType(anCompression.GetValue(nPCIndex), Short))
                mcolTimeframes.Add(oPeriod, oPeriod)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the five tunable settings with their field types. These names are the keys that
    ''' SetParameters reads, and they differ from the ini key names such as FilterMethod.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As System.Collections.SortedList)
        Dim sLastNativeException As String = String.Empty

        Try
            colList.Add("Tolerance", enuFieldType.enuFieldTypeLong)
            colList.Add("VoteMethod", enuFieldType.enuFieldTypeLong)
            colList.Add("VotePct", enuFieldType.enuFieldTypeSingle)
            colList.Add("ConflictResolution", enuFieldType.enuFieldTypeLong)
            colList.Add("ConflictPct", enuFieldType.enuFieldTypeSingle)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only keys present in the list are applied, so a partial list leaves the other settings as
    ''' they were. The settings date is refreshed even when no key matched, which NeedToOptimize can
    ''' see in Vote.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As System.Collections.SortedList)
        Dim sLastNativeException As String = String.Empty

        Try
            If colList.Contains("Tolerance") Then mnTolerance = CInt(colList("Tolerance"))
            If colList.Contains("VoteMethod") Then mnVoteMethod = CType(colList("VoteMethod"), enuVoteMethod)
            If colList.Contains("VotePct") Then mfVotePct = CSng(colList("VotePct"))
            If colList.Contains("ConflictResolution") Then mnConflictResolution = CType(colList("ConflictResolution"), enuConflictResolution)
            If colList.Contains("ConflictPct") Then mfConflictPct = CSng(colList("ConflictPct"))

            mdSettingsDate = Now
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the settings of block nIndex from another strategy file, or from the base strategy
    ''' when asStrategy is Nothing. It can then replace the base strategy's stored copy with them.
    ''' </summary>
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        Dim sLastNativeException As String = String.Empty

        Try
            Dim oIni As CIni
            Dim sStrategyFile As String
            Dim sSTrategy As String
            Dim sUniqueID As String

            ' Without alternative strategies, the unique ID comes from the base list at the same
            ' index, so asBaseUniqueID must have an entry at nIndex.
            If asStrategy Is Nothing Then
                sSTrategy = sBaseStrategy
                sUniqueID = asBaseUniqueID(nIndex)
            Else
                sSTrategy = asStrategy(nIndex)
                sUniqueID = asUniqueID(nIndex)
            End If

            ' Strategy files are expected at AppPath\Strategies\<name>.ots.
            sStrategyFile = AppPath() & "\Strategies\" & sSTrategy & ".ots"
            oIni = New CIni(sStrategyFile, sUniqueID, "", Nothing)
            ApplySettings(oIni)
            oIni.Dispose()

            ' The old table is dropped before saving, so the save writes into a fresh table under
            ' this block's msUniqueID rather than under the sUniqueID that was loaded.
            If bSaveSettings Then
                sStrategyFile = AppPath() & "\Strategies\" & sBaseStrategy & ".ots"
                DeleteSettings(sStrategyFile)
                SaveSettings(sStrategyFile, True)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        Dim sLastNativeException As String = String.Empty

        Try
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim sLastNativeException As String = String.Empty

        Try
            ' A left click with no modifier runs DoAssistant, and a left click with shift value 1
            ' runs DoVoteProbe. Any other combination does nothing.
            If nButton = 1 And nShift = 0 Then
                ' DO ASSISTANT
                DoAssistant()
            ElseIf nButton = 1 And nShift = 1 Then
                ' DO VOTE PROBE
                DoVoteProbe()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        Dim sLastNativeException As String = String.Empty

        Try
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a full vote for this period over the given records and writes the vote line. It then
    ''' counts one more tick for the period. bOptimize and the score arrays passed in are not read
    ''' here.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Dim sLastNativeException As String = String.Empty
        Dim oNewPeriod As CPeriod
        Dim tVotingProbe As ctlBlockVotingProbe.tVotingProbe

        Try
            oNewPeriod = New CPeriod(nPeriodicity, nCompression)

            ' With no signals there is nothing to vote, and the tick count is left unchanged.
            If oSignals Is Nothing Then Exit Sub

            ' A probe record of -1 marks a normal run, which lets Vote write its results.
            ' tVotingProbe is only filled when a real record is probed.
            Vote(oDP, oResult, oSignals, oNewPeriod, lStartRec, lNumRec, tSettings, -1, tVotingProbe)

            oSignals.TickCount(nPeriodicity, nCompression) = oSignals.TickCount(nPeriodicity, nCompression) + 1
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sLastNativeException)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sLastNativeException, False)
        End Try
    End Sub
#End Region

#Region " UI Forms "
    ''' <summary>
    ''' Passes the current settings to the control. The three flags are passed through as given, and
    ''' EditSettingsEx always sends False for them.
    ''' </summary>
    Friend Sub InitUI(ByVal oCtl As ctlBlockVoting, ByVal bStrategyVoting As Boolean, ByVal bEnableBestScore As Boolean, ByVal bARM2 As Boolean, ByVal delAddparam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        oCtl.Initialize(bStrategyVoting, bEnableBestScore, bARM2, mnTolerance, mnVoteMethod, mfVotePct, mnConflictResolution, mfConflictPct, delAddparam)

    End Sub
    ''' <summary>
    ''' Snapshots the settings before and after reading the control into two in-memory CIni objects.
    ''' The dirty flag is ORed with the difference, so an earlier unsaved change is never cleared
    ''' here.
    ''' </summary>
    Friend Sub GetValuesFromUI(ByVal oCtl As ctlBlockVoting)
        Dim oOriginalSettings As CIni
        Dim oIni As CIni

        oOriginalSettings = New CIni
        oIni = New CIni
        ' SAVE FORM VALUES TO MEMORY
        SaveINISettings(oOriginalSettings)
        ' GetValues writes straight into the fields through ByRef, which is why the first snapshot
        ' has to be taken before this call.
        oCtl.GetValues(mnTolerance, mnVoteMethod, mfVotePct, mnConflictResolution, mfConflictPct)
        SaveINISettings(oIni)

        mbDirty = mbDirty Or (oIni.CompareTo(oOriginalSettings) <> 0)

    End Sub
#End Region


#Region " Voting Functions "
    ''' <summary>
    ''' The ini keys are FilterMethod and FilterPct for the vote method and its percentage.
    ''' ApplySettings reads the same keys, so both must change together.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As CIni)
        oIni.SaveData("General", "VotingTolerance", mnTolerance)
        oIni.SaveData("General", "FilterMethod", mnVoteMethod)
        oIni.SaveData("General", "FilterPct", mfVotePct)
        oIni.SaveData("General", "ConflictResolution", mnConflictResolution)
        oIni.SaveData("General", "ConflictPct", mfConflictPct)
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
    End Sub
    ''' <summary>
    ''' Each LoadData call supplies the default used when the key is missing. That gives tolerance
    ''' 5, the Any method, a vote share of 0.6, Percent conflict resolution at 0.7, and the 1/1/1970
    ''' date that LoadSettings treats as never saved.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni)
        Dim nConflictResolution As Integer
        mnTolerance = oIni.LoadData("General", "VotingTolerance", 5)
        mnVoteMethod = CType(oIni.LoadData("General", "FilterMethod", CInt(enuVoteMethod.enuAny)), enuVoteMethod)
        mfVotePct = oIni.LoadData("General", "FilterPct", 0.6!)
        nConflictResolution = oIni.LoadData("General", "ConflictResolution", CInt(enuConflictResolution.enuPercent))
        mnConflictResolution = CType(nConflictResolution, enuConflictResolution)
        mfConflictPct = oIni.LoadData("General", "ConflictPct", 0.7!)
        mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
    End Sub
    ''' <summary>
    ''' Counts the signals per bar and decides a vote for each bar in the range. With nProbeRec = -1
    ''' it saves the vote line. With a record number it instead fills tVotingProbe for that bar and
    ''' saves nothing, except on the early exit.
    ''' </summary>
    Private Sub Vote(ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPeriod As CPeriod, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef tSettings As TypeAnalyzeSettings, ByVal nProbeRec As Integer, ByRef tVotingProbe As ctlBlockVotingProbe.tVotingProbe)
        Dim nBlocksWithVotes As Integer
        Dim nBlocksWithSignals As Integer
        Dim anSingleVotedLongs() As Short
        Dim anSingleVotedShorts() As Short
        Dim anSingleVotedScore() As Short
        Dim anLongs() As Short
        Dim anShorts() As Short
        Dim anScore() As Short
        Dim nSignalNum As Integer
        Dim nSignal As Integer
        Dim nArrIndex As Integer
        Dim atData() As TypeVoteData
        Dim fVoted As Boolean
        Dim nVoteSignal As Integer
        Dim anSignalsToVotes() As Integer
        Dim anDates() As Integer
        Dim anScores() As Short
        Dim sSources() As String
        Dim asVoteSources() As String


        ' There is no record count to size the output against without a data provider, so the vote
        ' is skipped.
        If oDP Is Nothing Then
            Exit Sub
        End If

        ' IF SETTINGS CHANGED THEN RESET OPTIMIZED FLAG
        If CStrategyBlockUtils.NeedToOptimize(tSettings, mdSettingsDate, tSettings.bForceFullOptimization) Then tSettings.bOptimized = True

        ' Every per-bar array is sized to the last record of the range, so a record number indexes
        ' it directly. Bars before nStartRec are allocated but stay zero.
        ReDim anSingleVotedShorts(nStartRec + nNumRec - 1)
        ReDim anSingleVotedLongs(nStartRec + nNumRec - 1)
        ReDim anSingleVotedScore(nStartRec + nNumRec - 1)
        ReDim sSources(nStartRec + nNumRec - 1)
        ReDim anSignalsToVotes(nStartRec + nNumRec - 1)
        ReDim anDates(nStartRec + nNumRec - 1)
        ReDim asVoteSources(nStartRec + nNumRec - 1)
        ReDim anScores(nStartRec + nNumRec - 1)
        ' Starts with room for 33 sources. AddSignalsToVote grows this ByRef array by 16 whenever
        ' it fills.
        ReDim atData(32)

        ' MAKE VOTE DATA
        If oSignals.NumChildSignals = 0 Then
            ' The first pass counts all sources, whether the signal object itself or each child in
            ' order. These counts feed ResolveConflict for every method and are the vote counts
            ' for every method except BestRank.
            nBlocksWithSignals = nBlocksWithSignals + AddSignalsToVote(oSignals, oPeriod, False, anSingleVotedLongs, anSingleVotedShorts, anSingleVotedScore, anScores, atData, nBlocksWithVotes, sSources)
        Else
            For nSignalNum = 0 To oSignals.NumChildSignals - 1
                ' for each BB sig
                nBlocksWithSignals = nBlocksWithSignals + AddSignalsToVote(oSignals.ChildSignals(nSignalNum), oPeriod, False, anSingleVotedLongs, anSingleVotedShorts, anSingleVotedScore, anScores, atData, nBlocksWithVotes, sSources)
            Next
        End If

        '-----------------------------------------------------------------------'
        ' BEST RANK  -- we should be useing well ranked blocks to vote vs the ones we did above that just took block num ascending order
        '-----------------------------------------------------------------------'
        If mnVoteMethod = enuVoteMethod.enuBestRank Then

            ' BestRank recounts into separate arrays, so the first-pass counts stay available for
            ' conflict resolution.
            ReDim anShorts(nStartRec + nNumRec - 1)
            ReDim anLongs(nStartRec + nNumRec - 1)
            ReDim anScore(nStartRec + nNumRec - 1)

            ' The counters are reset, so the ranked pass overwrites atData from index 0.
            ' GenerateSignal then takes atData(0) as the best-ranked source.
            nBlocksWithSignals = 0
            nBlocksWithVotes = 0

            If oSignals.NumChildSignals = 0 Then
                nBlocksWithSignals = nBlocksWithSignals + AddSignalsToVote(oSignals, oPeriod, True, anLongs, anShorts, anScore, anScores, atData, nBlocksWithVotes, sSources)
            Else
                ' Children are taken in index order. A track-based child stops at its first
                ' passing track, and the loop ends after the first voting child once any source
                ' has been counted.
                For nSignalNum = 0 To oSignals.NumChildSignals - 1
                    ' for each BB sig
                    nBlocksWithSignals = nBlocksWithSignals + AddSignalsToVote(oSignals.ChildSignals(nSignalNum), oPeriod, True, anLongs, anShorts, anScore, anScores, atData, nBlocksWithVotes, sSources)
                    '--------------------------------------------------------------------------------------------------------------------------
                    ' VERY IMPORTANT
                    ' A Best rank coming from a child block that does not itself vote can have more than one block with signals just like we needed in "enuAny"
                    ' we can't just break if we get one just like we did for "enuAny"
                    ' A child block that votes itself has build its best rank signal already so it wont loop for more than one block
                    ' SO, if we have a best rank block that votes we GOT THAT BLOCK in block ID order and so we don't have to do the jobs of voting to figure out the best rank
                    ' like a child that's not a voting block SO WE NEED TO LOOP THROUGH THEM AND CHECK WHICH ONE IS BEST RANKED
                    If oSignals.ChildSignals(nSignalNum).HasVote And (nBlocksWithSignals >= 1) Then Exit For
                Next
            End If
        Else
            ' not best rank
            anScore = anSingleVotedScore
            ' Outside BestRank, these are the same array references as the first pass, so the vote
            ' and the conflict check read identical counts.
            anLongs = anSingleVotedLongs
            anShorts = anSingleVotedShorts

        End If

        '** Find Voted Signals
        '** Add For each Vote array entry, for each bar, and each tolerance rec for the bar
        '*** IF BAR is sig THEN
        '**** Add 1 to Bartolerances array
        '*** END IF
        '** Next
        '** Find all '1' entries in array and it is a VOTE BAR
        fVoted = (nBlocksWithSignals = 0) Or ((nBlocksWithVotes = 0) And (nProbeRec = -1))
        ' The vote is abandoned when no source passed, or on a normal run when no source produced
        ' signals. A probe run bypasses the second case so it can still inspect an empty bar.
        If fVoted Then
            ' nArrIndex is still 0 here, so an empty vote line is stored, replacing any earlier
            ' one for this period.
            oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, nArrIndex, anSignalsToVotes, anDates, anScores, anScores)
            Exit Sub
        End If

        ' Each bar's vote counts from the chosen pass go to GenerateSignal. nBlocksWithVotes is
        ' the number of atData entries, and nBlocksWithSignals is the number of passing sources.
        For nSignal = nStartRec To nStartRec + nNumRec - 1
            ' The third count array holds exit counts, because it was passed as the exit array to
            ' AddSignalsToVote. sSources and anScores may be updated ByRef for BestRank and
            ' BestScore.
            nVoteSignal = GenerateSignal(mnVoteMethod, mfVotePct, nSignal, atData, nBlocksWithVotes, nBlocksWithSignals, anLongs(nSignal), anShorts(nSignal), anScore(nSignal), sSources(nSignal), anScores(nSignal))

            ' For the probed bar, the probe records the counts and the raw vote before conflict
            ' resolution.
            If nProbeRec = nSignal Then
                tVotingProbe.nLongs = anLongs(nSignal)
                tVotingProbe.nShorts = anShorts(nSignal)
                tVotingProbe.nVoteMethodSig = SigSign(nVoteSignal)
                tVotingProbe.nSources = nBlocksWithSignals
                tVotingProbe.atData = atData
            End If

            If nVoteSignal <> 0 Then
                ' AnyExtended can yield several signal kinds ORed together, so it skips
                ' ResolveConflict, and OrElse keeps that call from running. Every other method
                ' must pass the conflict rule using the first-pass counts.
                If mnVoteMethod = enuVoteMethod.enuAnyExtended OrElse ResolveConflict(nVoteSignal, mnConflictResolution, mfConflictPct, anSingleVotedLongs(nSignal), anSingleVotedShorts(nSignal), anSingleVotedScore(nSignal)) Then
                    ' We voted the signal in conflict resolution
                    anSignalsToVotes(nArrIndex) = nVoteSignal
                    anDates(nArrIndex) = nSignal
                    If mbSignalsSources Then asVoteSources(nArrIndex) = sSources(nSignal)
                    ' The vote line is kept compact, with one entry per accepted bar, so anDates
                    ' holds each accepted bar's record number.
                    nArrIndex = nArrIndex + 1
                End If
            End If

            ' The sign is taken from the generated signal itself, whether or not conflict
            ' resolution accepted it.
            If nProbeRec = nSignal Then
                tVotingProbe.nConflictResSig = SigSign(nVoteSignal)
            End If
        Next

        ' SAVE RESULTS
        If nProbeRec = -1 Then

            ' The same score array is passed for both score arguments. Sources are written only
            ' when they were collected.
            oSignals.SetVoteLine(oPeriod.Periodicity, oPeriod.Compression, oDP.NumRec, nArrIndex, anSignalsToVotes, anDates, anScores, anScores)

            If mbSignalsSources Then
                oSignals.SetVoteLineSource(oPeriod.Periodicity, oPeriod.Compression, nArrIndex, asVoteSources)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds one signal object's signals to the per-bar counts and appends an atData entry for each
    ''' source that produced signals. The return value is the number of passing sources, which can
    ''' exceed the number of entries added because a passing source with zero signals still counts.
    ''' </summary>
    Private Function AddSignalsToVote(ByVal oSignals As CVotingSignalsBase, ByVal oPeriod As CPeriod, ByVal bBestRank As Boolean, ByVal anLong() As Short, ByVal anShort() As Short, ByVal anExit() As Short, ByVal anVotedScore() As Short, ByRef atData() As TypeVoteData, ByRef nNumData As Integer, ByRef asSources() As String) As Integer
        Dim anSingleVotedLongs() As Short
        Dim anSingleVotedShorts() As Short
        Dim nNumSig As Integer
        Dim nTrack As Integer
        Dim nNumTracks As Integer
        Dim anRec() As Integer
        Dim anSig() As Integer
        Dim bTrackPass As Boolean
        Dim anTrackDataRec() As Integer
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Int16
        Dim sSource As String

        ' A block that votes contributes its finished vote as a single source, and its per-bar
        ' scores come with it.
        If oSignals.HasVote Then

            If oSignals.VotedPassed Then
                nNumSig = oSignals.VotedSignals(oPeriod.Periodicity, oPeriod.Compression, anSig, anRec, anSingleVotedLongs, anSingleVotedShorts)

                If nNumSig > 0 Then

                    ' Grows the array before writing when index nNumData is past the end. Because
                    ' atData is ByRef, the caller's Vote sees the larger array.
                    If nNumData > atData.Length - 1 Then ReDim Preserve atData(nNumData + 16)
                    atData(nNumData).anSig = anSig
                    atData(nNumData).anRec = anRec
                    atData(nNumData).anLongScore = anSingleVotedLongs
                    atData(nNumData).anShortScore = anSingleVotedShorts
                    atData(nNumData).nNumSig = nNumSig
                    atData(nNumData).sSource = oSignals.UniqueID
                    atData(nNumData).sBlock = oSignals.UniqueID
                    ' Passing True makes later exit-type signals within the tolerance cut a voted
                    ' block's signal short.
                    AddSignalsToVote(oSignals.UniqueID, atData(nNumData), anLong, anShort, anExit, anVotedScore, asSources, True)
                    nNumData = nNumData + 1
                End If
                ' A voted block that passed counts as a source even when it returned no signals.
                AddSignalsToVote = AddSignalsToVote + 1
            End If
        Else
            ' NO BB VOTE ARRAY use the track with highest allowed score level
            ' MAKE VOTE DATA FROM TRACKS
            nNumTracks = oSignals.NumTracks(oPeriod.Periodicity, oPeriod.Compression)

            ' Initialize the actual number of BB sigs
            For nTrack = 0 To nNumTracks - 1


                ' Check to make sure that the track is at the same compression (block indicators set namespacing temp compression)
                nNumSig = oSignals.TrackSignals(oPeriod.Periodicity, oPeriod.Compression, nTrack, sSource, bTrackPass, False, nPeriodicity, nCompression, anSig, anRec, Nothing)
                ' A track's output period is checked against the requested one, and tracks at a
                ' different periodicity or compression are skipped entirely.
                If nPeriodicity = oPeriod.Periodicity And nCompression = oPeriod.Compression Then
                    If bTrackPass Then

                        If nNumSig > 0 Then

                            If nNumData > atData.Length - 1 Then ReDim Preserve atData(nNumData + 16)
                            atData(nNumData).anSig = anSig
                            atData(nNumData).anRec = anRec
                            atData(nNumData).anLongScore = Nothing
                            atData(nNumData).anShortScore = Nothing
                            atData(nNumData).nNumSig = nNumSig
                            atData(nNumData).sSource = sSource
                            atData(nNumData).sBlock = oSignals.UniqueID
                            ' Track entries have no score arrays, so they add to the counts and
                            ' sources but never to the per-bar scores.
                            AddSignalsToVote(sSource, atData(nNumData), anLong, anShort, anExit, anVotedScore, asSources, False)
                            nNumData = nNumData + 1
                        End If


                        AddSignalsToVote = AddSignalsToVote + 1

                        ' In the ranked pass, only the first passing track of a block is used.
                        If bBestRank Then Exit For ' kicked in

                    End If
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Spreads each signal over its bar and the following Tolerance bars in the long, short or exit
    ''' count array. The span ends early at the next stop signal from the same source. Example with
    ''' tolerance 5 and a long at bar 10: a stop at bar 13 gives bars 10 to 12 +1, while a next
    ''' signal at bar 17 is more than 5 bars on and is ignored, giving bars 10 to 15.
    ''' </summary>
    Private Sub AddSignalsToVote(ByVal sSource As String, ByVal tData As TypeVoteData, ByVal anLong() As Short, ByVal anShort() As Short, ByVal anExit() As Short, ByVal anVotedScore() As Short, ByVal asSources() As String, ByVal bStopOnExit As Boolean)
        Dim nIndex As Integer
        Dim nStopRec As Integer
        Dim nFutureIndex As Integer
        Dim nDataIndex As Integer
        Dim bSigUp As Boolean
        Dim bSigDown As Boolean
        Dim bSigExit As Boolean
        Dim anTemp() As Short
        Dim nStopSig As Integer

        nStopRec = -1

        ' The order of checks is long mask, then short mask, then exit bit, so a signal matching
        ' several kinds is counted only once, as the first kind it matches.
        For nDataIndex = 0 To tData.nNumSig - 1

            bSigUp = (tData.anSig(nDataIndex) And mnLongSigMask) <> 0
            bSigDown = (tData.anSig(nDataIndex) And mnShortSigMask) <> 0
            bSigExit = (tData.anSig(nDataIndex) And enuSignals.enuSignalsExit) <> 0

            If bSigUp Then
                anTemp = anLong
            ElseIf bSigDown Then
                anTemp = anShort
            ElseIf bSigExit Then
                anTemp = anExit
            Else
                anTemp = Nothing
            End If

            If Not anTemp Is Nothing Then
                ' TAKING EACH GOOD INDEX FROM NOW TO END OF TOLERANCE
                ' ADD +1 TO THE ARRAY
                nStopRec = tData.anRec(nDataIndex) + mnTolerance
                If nStopRec > anTemp.Length - 1 Then nStopRec = anTemp.Length - 1
                ' The scan relies on anRec ascending. The first later signal beyond the tolerance
                ' ends the search.
                For nFutureIndex = nDataIndex + 1 To tData.nNumSig - 1
                    ' from bar to after tolerance see if we get a new and better signal that is for the same direction
                    If (tData.anRec(nFutureIndex) - tData.anRec(nDataIndex)) > mnTolerance Then
                        ' we exceeded the tolerance this one is no good anymore
                        Exit For
                    End If

                    ' A later stop-mask signal cancels this one from its own bar onward. If the
                    ' stop falls on the same bar, the span is empty.
                    If (tData.anSig(nFutureIndex) And mnStopSigMask) <> 0 Then
                        ' if we get a signal that can bring ut to a zero level fromany position then we cancell the prev one so stop filling rest of tolerance with it
                        nStopRec = tData.anRec(nFutureIndex) - 1
                        Exit For
                    End If

                    If bStopOnExit Then
                        ' we are adding prediction to voting signals overriwing the exit signal in the voting block from the system
                        nStopSig = tData.anSig(nFutureIndex) And &H1F0
                        If (nStopSig <> 0) And (nStopSig <> &H1F0) Then
                            nStopRec = tData.anRec(nFutureIndex) - 1
                            Exit For
                        End If
                    End If
                Next

                ' Count arrays are Short, so a single bar can hold at most 32767 counts.
                For nIndex = tData.anRec(nDataIndex) To nStopRec
                    anTemp(nIndex) = CShort(anTemp(nIndex) + 1)
                    ' Sources and scores are gathered per bar only for methods other than
                    ' BestScore and BestRank. BestRank takes its source from atData, and BestScore
                    ' takes it from FindBestScoreSignal.
                    If (mnVoteMethod <> enuVoteMethod.enuBestScore) And (mnVoteMethod <> enuVoteMethod.enuBestRank) Then
                        If mbSignalsSources And sSource.Length > 0 Then
                            asSources(nIndex) = asSources(nIndex) & "|" & sSource
                        End If
                        ' The per-bar score keeps the highest source score for the record. Long
                        ' signals read the long scores, and short signals read the short scores.
                        If bSigUp AndAlso (tData.anLongScore IsNot Nothing) Then
                            anVotedScore(nIndex) = Math.Max(anVotedScore(nIndex), tData.anLongScore(nIndex))
                        ElseIf bSigDown AndAlso (tData.anShortScore IsNot Nothing) Then
                            anVotedScore(nIndex) = Math.Max(anVotedScore(nIndex), tData.anShortScore(nIndex))
                        End If
                    End If
                Next
            End If

        Next

    End Sub
    ''' <summary>
    ''' Turns one bar's long, short and exit counts into a single signal value, or 0. Every
    ''' threshold method checks long, then short, then exit, and the first kind that clears the
    ''' share wins.
    ''' </summary>
    Private Function GenerateSignal(ByVal nVoteMethod As enuVoteMethod, ByVal fVotePct As Single, ByVal nRec As Integer, ByVal atData() As TypeVoteData, ByVal nNumData As Integer, ByVal nNumSources As Integer, ByVal nNumLongs As Integer, ByVal nNumShorts As Integer, ByVal nNumExits As Integer, ByRef sSource As String, ByRef nScore As Int16) As Integer
        Dim fPct As Single
        Dim nTotalSignals As Single
        Dim nType As Integer

        ' The total is a Single, so the share divisions below are done in floating point and not
        ' as integer division.
        nTotalSignals = nNumLongs + nNumShorts + nNumExits

        If nTotalSignals = 0 Then
            Return 0
        End If

        Select Case nVoteMethod
            Case enuVoteMethod.enuAny
                ' Any needs a strict majority of all signals counted on the bar. With 3 long and 2
                ' short, 3/5 = 0.6 passes, while 2 long and 2 short gives 0.5 and yields nothing.
                fPct = 0.501!
            Case enuVoteMethod.enuAnyExtended
                ' Every kind present is ORed together. One long and one short therefore return
                ' both bits, and Vote skips conflict resolution for this method.
                If nNumLongs > 0 Then nType = enuSignals.enuSignalsLong
                If nNumShorts > 0 Then nType = nType Or enuSignals.enuSignalsShort
                If nNumExits > 0 Then nType = nType Or enuSignals.enuSignalsExit
                Return nType
            Case enuVoteMethod.enuAll
                fPct = 1
                ' All and Percent divide by the number of passing sources, not by the signal
                ' count. With 4 sources and a share of 0.6, 3 longs give 0.75 and pass, while 2
                ' longs give 0.5 and fail.
                nTotalSignals = nNumSources
            Case enuVoteMethod.enuPercent
                fPct = fVotePct
                nTotalSignals = nNumSources
            Case enuVoteMethod.enuBestRank
                fPct = 0
                ' A share of 0 lets any nonzero count win. The source reported is the first entry
                ' of the ranked pass.
                sSource = "|" & atData(0).sSource
            Case enuVoteMethod.enuBestScore
                Return FindBestScoreSignal(nRec, atData, nNumData, sSource, nScore)
            Case Else
                Return 0
        End Select

        If (nNumLongs > 0) And ((nNumLongs / nTotalSignals) >= fPct) Then
            Return CInt(enuSignals.enuSignalsLong)
        ElseIf (nNumShorts > 0) And ((nNumShorts / nTotalSignals) >= fPct) Then
            Return CInt(enuSignals.enuSignalsShort)
        ElseIf (nNumExits > 0) And ((nNumExits / nTotalSignals) >= fPct) Then
            Return CInt(enuSignals.enuSignalsExit)
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Decides whether the winning signal survives the opposing counts from all sources. A bar with
    ''' no counts at all is rejected. Example with a share of 0.7: 3 long and 1 short gives 0.75 and
    ''' passes, while 2 long and 1 short gives about 0.67 and is dropped.
    ''' </summary>
    Private Function ResolveConflict(ByVal nSig As Integer, ByVal nResolution As enuConflictResolution, ByVal fConflictPct As Single, ByVal nNumLongs As Integer, ByVal nNumShorts As Integer, ByVal nNumExits As Integer) As Boolean
        Dim fPct As Single
        Dim nTotalSignals As Single

        nTotalSignals = nNumLongs + nNumShorts + nNumExits

        If nTotalSignals = 0 Then Return False

        Select Case nResolution
            Case enuConflictResolution.enuIgnore
                Return True
            Case enuConflictResolution.enuPercent
                fPct = fConflictPct
            Case enuConflictResolution.enuNoSignal
                ' NoSignal requires a share of 1, so any opposing count on the bar rejects the
                ' signal.
                fPct = 1
            Case Else
                Return False
        End Select

        ' Any value other than pure long or pure short is judged by the exit share.
        If nSig = enuSignals.enuSignalsLong Then
            Return (nNumLongs / nTotalSignals >= fPct)
        ElseIf nSig = enuSignals.enuSignalsShort Then
            Return (nNumShorts / nTotalSignals >= fPct)
        Else
            Return (nNumExits / nTotalSignals >= fPct)
        End If

    End Function
    ''' <summary>
    ''' Among voted-block sources that have a signal on exactly record nRec, picks the one with the
    ''' highest long score at that record. It returns that source's signal kind, along with its
    ''' source and score.
    ''' </summary>
    Private Function FindBestScoreSignal(ByVal nRec As Integer, ByVal atData() As TypeVoteData, ByVal nNumData As Integer, ByRef sSource As String, ByRef nScore As Int16) As Integer
        Dim nIndex As Integer
        Dim nBestVoteIndex As Integer = -1
        Dim nBestRecIndex As Integer = -1
        Dim nBestScore As Short = 0
        Dim nRecIndex As Integer
        Dim nSig As Integer

        For nIndex = 0 To nNumData - 1
            If atData(nIndex).anLongScore IsNot Nothing Then
                ' This binary search over the valid part of anRec requires it to be ascending, and
                ' it finds only an exact record match.
                nRecIndex = Array.BinarySearch(atData(nIndex).anRec, 0, atData(nIndex).nNumSig, nRec)
                If nRecIndex >= 0 Then
                    ' The signal must have at least one of the bits in 7 set to be considered.
                    If (atData(nIndex).anSig(nRecIndex) And 7) <> 0 Then
                        ' The comparison is strict and starts from 0. Scores of zero or below are
                        ' never chosen, and on a tie the earlier entry is kept.
                        If atData(nIndex).anLongScore(nRec) > nBestScore Then
                            nBestScore = atData(nIndex).anLongScore(nRec)
                            nBestVoteIndex = nIndex
                            nBestRecIndex = nRecIndex
                        End If
                    End If
                End If
            End If
        Next

        ' When no source qualifies, there is no signal, and sSource and nScore are left untouched.
        If nBestVoteIndex < 0 Then Return 0
        sSource = "|" & atData(nBestVoteIndex).sSource
        nScore = nBestScore

        nSig = atData(nBestVoteIndex).anSig(nBestRecIndex)

        ' The winning signal is classified with the same mask order as the counting pass.
        If (nSig And mnLongSigMask) <> 0 Then
            Return CInt(enuSignals.enuSignalsLong)
        ElseIf (nSig And mnShortSigMask) <> 0 Then
            Return CInt(enuSignals.enuSignalsShort)
        ElseIf (nSig And enuSignals.enuSignalsExit) <> 0 Then
            Return CInt(enuSignals.enuSignalsExit)
        Else
            Return 0
        End If

    End Function
    Private Sub DoAssistant()

    End Sub
    Private Sub DoVoteProbe()

    End Sub
    ''' <summary>
    ''' Reruns the whole vote over every record of oDP for the one record nRec. It uses fresh
    ''' default analyze settings and no result object, so only the probe data and the returned sign
    ''' come back.
    ''' </summary>
    Friend Sub SetupVoteProbe(ByRef oVotingProbe As ctlBlockVotingProbe, ByVal oSignals As CVotingSignalsBase, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByRef nVotedSignal As modSignals.enuSigSign)
        Dim oPeriod As CPeriod
        Dim tSettings As TypeAnalyzeSettings
        Dim tVotingProbe As ctlBlockVotingProbe.tVotingProbe


        oPeriod = New CPeriod(oDP.Periodicity, oDP.Compression)

        ' Because nRec is not -1, no vote line is written unless no source passes at all.
        Vote(oDP, Nothing, oSignals, oPeriod, 0, oDP.NumRec, tSettings, nRec, tVotingProbe)

        ' This returns the sign recorded after conflict resolution was checked, which is the
        ' generated signal's sign, or 0 when GenerateSignal produced nothing.
        nVotedSignal = tVotingProbe.nConflictResSig

        oVotingProbe.SetupVoteProbe(tVotingProbe, oDP, nRec, mnTolerance, mnVoteMethod, mfVotePct, mnConflictResolution, mfConflictPct)

    End Sub
#End Region

End Class

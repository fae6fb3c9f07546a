' Gives the scoring block its identity, its construction and its serialization, and reports it as
' a block with a vote but no tracks or filters that takes only one connection. The deserialization
' constructor calls the parameterless one first, then restores the two input tables, rebuilds the
' data set that joins them on Number, and reapplies the saved settings. GetObjectData writes the
' same three keys the deserialization constructor reads back, so any rename must happen on both
' sides.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The block's identity, constructors and serialization, and the network statistics tables:
''' what the strategy tree asks of every block and the other files of CBlockScoring do not hold.
''' </summary>
<Serializable()> Partial Public Class CBlockScoring

    ''' <summary>The statistics and regression tables of the long and the short network.</summary>
    Private madtStatsL() As DataTable
    Private madtStatsS() As DataTable
    Private mdtRegressionL As DataTable
    Private mdtRegressionS As DataTable

    ''' <summary>
    ''' The three score caches start empty, so the first scoring pass for any symbol, periodicity
    ''' and compression always scores.
    ''' </summary>
    Public Sub New()
        mcolInputs = New Collection
        mcolLongNNScoreValues = New Dictionary(Of String, Int16())
        mcolShortNNScoreValues = New Dictionary(Of String, Int16())
        mcolNNScoreLastDate = New Dictionary(Of String, Date)
    End Sub

    ''' <summary>Deserialization: the settings and the input tables; the block counts as changed.</summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        ' This runs first so that mcolInputs and the caches exist before ApplySettings receives
        ' mcolInputs.
        Me.New()
        mdtNNInputs = CType(oData.GetValue("mdtNNInputs", GetType(DataTable)), DataTable)
        mdtSystemParams = CType(oData.GetValue("mdtSystemParams", GetType(DataTable)), DataTable)
        ' This is the same join on Number that LoadInputs builds, so a restored block matches a
        ' loaded one.
        mdsData = CADOConnection.ConnectTables("Parameters", mdtNNInputs, "Number", mdtSystemParams, "Number")
        ' Both tables must be set before this call, because ApplySettings hands them to
        ' InitInputs.
        ApplySettings(CType(oData.GetValue("oIni", GetType(CIni)), CIni), False)
        mbDirty = True
        mdSettingsDate = Now
    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Public Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
        Dim oIni As New CIni
        ' The settings go into a fresh CIni, which the deserialization constructor reads back
        ' under "oIni".
        SaveINISettings(oIni)
        oData.AddValue("oIni", oIni, GetType(CIni))
        oData.AddValue("mdtNNInputs", mdtNNInputs, GetType(DataTable))
        oData.AddValue("mdtSystemParams", mdtSystemParams, GetType(DataTable))
    End Sub

    Public Overrides Function Name() As String
        Return "Scoring"
    End Function

    ''' <summary>Whether the networks are configured: the number of inputs.</summary>
    Public Overrides Function Description() As String
        If mcolInputs Is Nothing OrElse mcolInputs.Count = 0 Then Return TL("Not Configured")
        ' For example, a count of 1 gives "%1 Input" and a count of 3 gives "%1 Inputs", with the
        ' count passed to TL.
        Return TL("%1 Input" & IIf(mcolInputs.Count > 1, "s", ""), mcolInputs.Count)
    End Function

    Public Overrides Function LongDescription() As String
        Return "Scores the signals with neural networks trained on measurements"
    End Function

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overloads Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sNativeStack As String = String.Empty
        Try
            ' Nothing is passed for the last two arguments, and an exception that the filter
            ' accepts is logged, not rethrown.
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

End Class

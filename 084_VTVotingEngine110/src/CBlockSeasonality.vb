' Seasonality filter block for the voting strategy engine. It keeps upstream long and short entry
' signals only where a seasonality indicator shows strong alignment, and passes the rest through
' as dropped. The four settings (period, market-relative flag, symbol, lookback) are filled by
' ApplySettings and written by SaveINISettings through a CIni under the "General" section.
' LoadSettings, SaveSettings, EditSettingsEx, SetParameters and binary serialization all route
' through those two methods. They also maintain the shared mbDirty flag and mdSettingsDate stamp.
' Analyze reads the voted signals, builds the indicator from the current settings, filters the
' signals and writes the result back as this block's vote line.
Imports System.Runtime.InteropServices
Imports ZenveLor

<Serializable()> Partial Public Class CBlockSeasonality
    Inherits ZenveLor.CStrategyBlockBase
    Implements IDisposable
    Implements System.Runtime.Serialization.ISerializable

    Const ITERATION As Integer = 1000
    ''' <summary>
    ''' Equal to the most negative finite Single value.
    ''' </summary>
    Const FLT_FLOOR As Single = -3.4028235E+38

    ''' <summary>
    ''' Seasonal bucket the indicator groups by. It is the first indicator parameter in Analyze and
    ''' selects the label in Description; it defaults to 1 when no stored value exists.
    ''' </summary>
    Private mnSeasonalityPeriod As ZenveLor.enuSeasonalityPeriodicity
    ''' <summary>
    ''' When True, Description appends msSymbol. Analyze passes it to the indicator as CInt, so True
    ''' becomes -1 and False becomes 0.
    ''' </summary>
    Private mbMarketRelative As Boolean
    ''' <summary>
    ''' Reference symbol for market-relative mode, defaulting to "$SPX". Analyze hands it to the
    ''' indicator as string parameter 3.
    ''' </summary>
    Private msSymbol As String
    ''' <summary>
    ''' Seasonal lookback, the second indicator parameter, defaulting to 10.
    ''' </summary>
    Private mnLookback As Integer

    ''' <summary>
    ''' Database or strategy path resolved by LoadSettings; its file name without extension becomes
    ''' msStrategyDisplayName for progress text.
    ''' </summary>
    Private msStrategyPath As String
    Private msStrategyDisplayName As String

#Region "New Serialization"
    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Deserialization constructor: reads back the CIni that GetObjectData stored under the key
    ''' "oIni" and applies it. It then marks the block dirty and restamps the settings date to now,
    ''' replacing the date that came from the stream.
    ''' </summary>
    Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        Me.New()

        Dim _oIni As VelnoMex.CIni = oData.GetValue("oIni", GetType(VelnoMex.CIni))

        ApplySettings(_oIni, "")
        mbDirty = True
        mdSettingsDate = Now()
    End Sub


    ''' <summary>
    ''' Serializes the settings by writing them into a fresh CIni and storing that object under
    ''' "oIni". The key and type must match what the deserialization constructor reads. The
    ''' attribute demands serialization-formatter permission from callers.
    ''' </summary>
    <Security.Permissions.SecurityPermissionAttribute(Security.Permissions.SecurityAction.Demand, _
                                               SerializationFormatter:=True)> _
    Protected Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        Dim _oIni As New VelnoMex.CIni

        SaveINISettings(_oIni)

        oData.AddValue("oIni", _oIni, GetType(VelnoMex.CIni))
    End Sub
#End Region

    Public Overrides Function Name() As String
        Dim sNativeInfo As String = String.Empty
        ' Each member uses this pattern: the When filter runs FilterNativeException at the point
        ' of the throw, so Marshal.GetExceptionPointers still sees the native context. Only
        ' exceptions the filter accepts are logged and swallowed; all others propagate to the
        ' caller.
        Try
            Name = "Seasonality"
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the multi-line caption. Example: Monthly, lookback 10, market relative with "$SPX"
    ''' gives "Month of Year", "Seasonal Lookback: 10" and "$SPX" on three lines.
    ''' </summary>
    Public Overrides Function Description() As String
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sRtn As String
            ' A periodicity outside these eight cases leaves sRtn as Nothing, which & treats as an
            ' empty string, so the caption then begins with the line break.
            Select Case mnSeasonalityPeriod
                Case ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityQuarterly
                    sRtn = "Quarter of Year"
                Case ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityMonthly
                    sRtn = "Month of Year"
                Case ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityWeekOfYear
                    sRtn = "Week of Year"
                Case ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityWeekOfQuarter
                    sRtn = "Week of Quarter"
                Case ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth
                    sRtn = "Day of Month"
                Case ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityDayOfWeek
                    sRtn = "Day of Week"
                Case ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityHourOfWeek
                    sRtn = "Hour of Week"
                Case ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityHourOfDay
                    sRtn = "Hour of Day"
            End Select

            sRtn = sRtn & ControlChars.NewLine & "Seasonal Lookback: " & mnLookback.ToString

            If mbMarketRelative Then
                sRtn = sRtn & ControlChars.NewLine & Me.msSymbol
            End If

            Description = sRtn
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function LongDescription() As String
        Dim sNativeInfo As String = String.Empty
        Try
            LongDescription = "Performs signal filtering using seasonality indicators"
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' This block reports no symbol of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Symbol = ""
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports timeframe 0.
    ''' </summary>
    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Timeframe = 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Accepts only a single connection.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AcceptsMultipleConnections = False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Draws no tracks; ClickTrack and Plot are empty accordingly.
    ''' </summary>
    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                HasTracks = False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Declares that the block votes, which is what Analyze produces.
    ''' </summary>
    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                HasVote = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Declares that the block filters signals.
    ''' </summary>
    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                HasFilters = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Path-only overload; it passes Nothing for both database handles, so the overload below uses
    ''' sStrategyPath.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, _
                                      ByVal sStrategyPassWord As String)
        Dim sNativeInfo As String = String.Empty
        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, _
                                      ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDb.OleDbConnection)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oIni As VelnoMex.CIni

            Dim sDBPath As String
            ' Or evaluates both sides. If either handle is missing, the strategy path is used, and
            ' oDB.Name is read only when both are supplied.
            If oDB Is Nothing Or oADOConn Is Nothing Then
                sDBPath = sStrategyPath
            Else
                sDBPath = oDB.Name
            End If

            msStrategyPath = sDBPath
            msStrategyDisplayName = IO.Path.GetFileNameWithoutExtension(sDBPath)
            ' Shows "Loading: <strategy>: <block id>" on the process display.
            goProcess.ProcessMajor = TL("Loading: %1: %2", msStrategyDisplayName, msUniqueID)

            ' Opens the settings store for this block's unique ID in the chosen database, using
            ' the strategy password and DAO database if given.
            oIni = New VelnoMex.CIni(sDBPath, msUniqueID, sStrategyPassWord, oDB)
            ApplySettings(oIni, IO.Path.GetFileNameWithoutExtension(sDBPath))

            ' The 1/1/1970 default from ApplySettings means no date was stored, so the block
            ' stamps the current time and writes it back immediately.
            If DateTime.Compare(mdSettingsDate, #1/1/1970#) = 0 Then
                mdSettingsDate = Now()
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            ' Freshly loaded settings match storage, so the block is clean.
            mbDirty = False

            oIni.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current settings to sPath under this block's unique ID.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim _oIni As New VelnoMex.CIni(sPath, msUniqueID)

            goProcess.ProcessMajor = TL("Saving: %1: %2", IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)

            ' A new date is stamped only when settings changed since the last load or save;
            ' otherwise the stored date is kept.
            If mbDirty Then
                mdSettingsDate = Now()
            End If

            SaveINISettings(_oIni)

            ' Unless this is a re-save, the block reloads from what was just written so the fields
            ' mirror the stored values.
            If Not bReSave Then ApplySettings(_oIni, IO.Path.GetFileNameWithoutExtension(sPath))

            mbDirty = False

            _oIni.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Plain edit with no Strategy Wizard or block delegates, so the parameter-export path in
    ''' EditSettingsEx stays off.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the settings dialog and returns True only when the user presses OK. mbDirty is updated
    ''' by comparing before and after snapshots of the settings.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim bChanged As Boolean
            Dim dlg As frmBlockSeasonality
            Dim oIni As VelnoMex.CIni
            Dim oIniOld As VelnoMex.CIni
            Dim sPrevSymbol As String

            dlg = New frmBlockSeasonality()
            oIni = New VelnoMex.CIni()
            oIniOld = New VelnoMex.CIni

            sPrevSymbol = msSymbol

            ' A caller asking for wizard parameters without Strategy Wizard authorization gets a
            ' message and False, and no dialog is shown.
            If Not goSecurity.AuthorizedStrategyWizard3 AndAlso delAddParam IsNot Nothing Then
                MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information, TL("Strategy Wizard"))
                dlg.Dispose()
                Return False
            End If
            mdelAddParam = delAddParam

            dlg.BlockReadOnly = BlockReadOnly

            ' Snapshot of the settings before editing, used for the change comparison below.
            SaveINISettings(oIni)

            Dim delFooParam As DelegateAddStrategyFinderParameter = Nothing
            ' The dialog gets a parameter-export delegate only when a delegate was supplied and
            ' wizard authorization is present.
            If mdelAddParam IsNot Nothing AndAlso goSecurity.AuthorizedStrategyWizard3 Then
                delFooParam = AddressOf Me.AddStrategyFinderParameters
            End If

            ' The dialog is seeded with the four current settings and honours BlockReadOnly.
            dlg.Initialize(mnSeasonalityPeriod, mbMarketRelative, msSymbol, mnLookback, delFooParam)

            bChanged = (dlg.ShowDialog = System.Windows.Forms.DialogResult.OK)
            If bChanged Then
                ' The four fields are handed to the dialog to receive the edited values, which the
                ' snapshot comparison below then measures.
                dlg.GetValues(mnSeasonalityPeriod, mbMarketRelative, msSymbol, mnLookback)

                ' An already dirty block stays dirty. Otherwise both snapshots still hold the same
                ' mdSettingsDate, since the date is restamped only after this point, so CompareTo
                ' returns 0 only when the four edited values are unchanged.
                If Not mbDirty Then
                    SaveINISettings(oIniOld)

                    mbDirty = Not (oIni.CompareTo(oIniOld) = 0)
                End If

                ' Pressing OK restamps the date even if nothing changed.
                mdSettingsDate = Now()
            End If

            dlg.Dispose()

            ' True means OK was pressed, not that values differ; mbDirty records actual change.
            EditSettingsEx = bChanged
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Removes this block's stored settings by dropping the table named after msUniqueID from the
    ''' Jet database at sPath.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oADOConn As VelnoMex.CADOConnection

            oADOConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oADOConn.Open()
            Try
                ' Inside a bracketed identifier each ] is doubled, so an ID "a]b" becomes [a]]b].
                ' The table is dropped only if it exists, so a missing table is not an error.
                If oADOConn.TableExists(msUniqueID) Then oADOConn.ExecuteNonQuery("DROP TABLE [" & Replace(msUniqueID, "]", "]]") & "]")
            Finally
                ' Finally closes and disposes the connection even when the existence check or the
                ' drop throws.
                oADOConn.Close()
                oADOConn.Dispose()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Records the chart timeframes as a SortedList keyed by CPeriod, with a CPeriod instance as
    ''' the comparer. Index i pairs anPeriodicity(i) with anCompression(i), so both arrays need at
    ''' least nNumPCs entries.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As ZenveLor.enuPeriodicity, ByRef anCompression() As Short)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nIndex As Integer
            Dim oPeriodicity As VelnoMex.CPeriod

            ' Rebuilt on every call, so earlier timeframes are discarded; nNumPCs of 0 leaves an
            ' empty list.
            mcolTimeframes = New SortedList(New VelnoMex.CPeriod, nNumPCs)

            For nIndex = 0 To nNumPCs - 1
                oPeriodicity = New VelnoMex.CPeriod(anPeriodicity.GetValue(nIndex), anCompression.GetValue(nIndex))
                ' SortedList.Add throws on a duplicate key, so two identical
                ' periodicity/compression pairs raise an exception here.
                mcolTimeframes.Add(oPeriodicity, oPeriodicity)
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Publishes the three optimizable parameters and their field types. These names are the exact
    ''' keys SetParameters looks for, and Add throws if colList already holds one of them.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim sNativeInfo As String = String.Empty
        Try
            colList.Add("Seasonality", ZenveLor.enuFieldType.enuFieldTypeLong)
            colList.Add("Seasonal Lookback", ZenveLor.enuFieldType.enuFieldTypeLong)
            colList.Add("Market Relative", ZenveLor.enuFieldType.enuFieldTypeBoolean)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Applies only the keys that are present, so absent ones keep their values. Values are
    ''' converted implicitly to each field's type.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim sNativeInfo As String = String.Empty
        Try
            If colList.Contains("Seasonality") Then mnSeasonalityPeriod = colList.Item("Seasonality")
            If colList.Contains("Seasonal Lookback") Then mnLookback = colList.Item("Seasonal Lookback")
            If colList.Contains("Market Relative") Then mbMarketRelative = colList.Item("Market Relative")

            ' The date is stamped even when no key matched; mbDirty is left as it was.
            mdSettingsDate = Now()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Takes no action for this block.
    ''' </summary>
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, _
                                    ByVal asStrategy() As String, ByVal asUniqueID() As String, _
                                    ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws nothing for this block.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
            ByVal oSymbol As ZenveLor.INSSymbol, _
            ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, _
            ByVal oPlot As ZenveLor.CSystemPlotExBase, _
            ByVal oDisplaySettings As ZenveLor.INSDisplaySettings, _
            ByRef tSettings As ZenveLor.TypeAnalyzeSettings)
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Left button (1) with no shift calls DoAssistant; left button with shift value 1 calls
    ''' DoVoteProbe for record lRec. Any other combination does nothing.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, _
                                   ByVal sBlockID As String, ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                                   ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal oSymbol As ZenveLor.INSSymbol, ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                   ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim sNativeInfo As String = String.Empty
        Try
            If nButton = 1 And nShift = 0 Then
                DoAssistant()
                Exit Sub
            End If

            If nButton = 1 And nShift = 1 Then
                DoVoteProbe(oDP, oSignals, lRec)
                Exit Sub
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Takes no action for this block.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, _
                                    ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                                    ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                                    ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal sName As String, ByVal nType As ZenveLor.enuTrackType)
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Filters the upstream voted entries for one timeframe through the seasonality indicator and
    ''' writes the kept entries as this block's vote line.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As ZenveLor.CNSDPBase, _
                        ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                        ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, _
                        ByVal oSymbol As ZenveLor.INSSymbol, ByVal oResult As ZenveLor.CVotingResultBase, _
                        ByRef oSignals As ZenveLor.CVotingSignalsBase, _
                        ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nIndex As Integer
            Dim bFiltered As Boolean
            Dim anForecastRec() As Integer
            Dim anForecastRecType() As Integer

            Dim oIndicator As ZenveLor.CIndicatorBase

            ' Parameter order expected by the indicator: period, lookback, market-relative flag,
            ' and a 0 placeholder whose slot 3 is later given the symbol string. Example: Monthly
            ' with lookback 10 and market relative on sends period, 10, -1, 0.
            Dim aCurrentParams() As Single = {CSng(mnSeasonalityPeriod), _
                                                mnLookback, _
                                                CInt(mbMarketRelative), _
                                                0}

            Dim anRoll As Integer
            Dim bThis As Boolean

            Dim afPercentAlignN() As Single
            Dim afPercentAlignP() As Single

            Dim anSignalRec() As Integer
            Dim anSignalType() As Integer
            Dim lNumSigs As Integer

            Dim anPosVoteLines() As Short = Nothing
            Dim anNegVoteLines() As Short = Nothing

            ' The upstream signals for this timeframe come back through the array arguments. With
            ' no forecast records the method returns without writing any vote line.
            oSignals.VotedSignals(nPeriodicity, nCompression, anForecastRecType, anForecastRec, anPosVoteLines, anNegVoteLines)
            If anForecastRec Is Nothing Then Exit Sub

            ' The indicator is created by type name. The CType cast throws if the result is not a
            ' CIndicatorBase, and a Nothing result ends the method silently.
            oIndicator = CType(gdelCreatePlottable("VTSeasonalityModuleTwo110.CDirectionalSeasonalityTwo"), ZenveLor.CIndicatorBase)

            If oIndicator Is Nothing Then Exit Sub

            ' aCurrentParams has four entries, so an indicator reporting more than four parameters
            ' would index past its end.
            For nIndex = 0 To oIndicator.NumParameters - 1
                oIndicator.ParameterValue(nIndex) = aCurrentParams(nIndex)
            Next

            oIndicator.ParameterValueString(3) = msSymbol

            ' GetEntryFilterData fills the alignment arrays. If it fails, a vote line with zero
            ' signals and no vote-line arrays is written, so the upstream vote lines are not
            ' carried forward in that case.
            If Not oIndicator.GetEntryFilterData(oDP, New VTIndi110.CIndicatorLib, afPercentAlignN, afPercentAlignP, bFiltered) Then
                Call oSignals.SetVoteLine(nPeriodicity, nCompression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
                Exit Sub
            End If

            ' Type 1 (long) is kept when alignment at its record is above 75; type 2 (short) is
            ' kept when it is below -75. Other types are always dropped. Example: a long at record
            ' 120 with afPercentAlignN(120) = 80 is kept, and at 60 it is dropped. Each record
            ' index must lie within the alignment array.
            For anRoll = 0 To anForecastRec.Length - 1
                bThis = False
                If anForecastRecType(anRoll) = 1 Then
                    'Long entry
                    bThis = (afPercentAlignN(anForecastRec(anRoll)) > 75)
                ElseIf anForecastRecType(anRoll) = 2 Then
                    'Short Entry
                    bThis = (afPercentAlignN(anForecastRec(anRoll)) < -75)
                End If

                If bThis Then
                    ' Both arrays grow by one in step, so anSignalRec(i) and anSignalType(i)
                    ' always describe the same kept signal and lNumSigs equals their length.
                    ReDim Preserve anSignalRec(lNumSigs)
                    ReDim Preserve anSignalType(lNumSigs)

                    anSignalRec(lNumSigs) = anForecastRec(anRoll)
                    anSignalType(lNumSigs) = anForecastRecType(anRoll)
                    lNumSigs += 1
                End If
            Next

            ' No entry passed, so a zero-signal vote line is written, but unlike the failure path
            ' the upstream vote-line arrays are still passed on.
            If anSignalRec Is Nothing Then
                Call oSignals.SetVoteLine(nPeriodicity, nCompression, oDP.NumRec, 0, Nothing, Nothing, anPosVoteLines, anNegVoteLines)
                Exit Sub
            End If

            ' Writes the kept signals with their original record numbers and types.
            Call oSignals.SetVoteLine(nPeriodicity, nCompression, oDP.NumRec, anSignalRec.Length, anSignalType, anSignalRec, anPosVoteLines, anNegVoteLines)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports True, which excludes this block from optimization.
    ''' </summary>
    Public Overrides Function NoOptimization() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            NoOptimization = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes the five settings under "General". The key names must match ApplySettings. There is
    ''' no exception wrapper here, so failures reach the caller: GetObjectData, SaveSettings or
    ''' EditSettingsEx.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As VelnoMex.CIni)
        oIni.SaveData("General", "Period", mnSeasonalityPeriod)
        oIni.SaveData("General", "MarketRelative", mbMarketRelative)
        oIni.SaveData("General", "Symbol", msSymbol)
        oIni.SaveData("General", "Lookback", mnLookback)
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
    End Sub

    ''' <summary>
    ''' Reads the five settings with defaults Period 1, MarketRelative False, Symbol "$SPX" and
    ''' Lookback 10. A SettingsDate of 1/1/1970 marks a store with no saved date, which LoadSettings
    ''' checks for.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As VelnoMex.CIni, ByVal sStrategy As String)
        mnSeasonalityPeriod = oIni.LoadData("General", "Period", 1)
        mbMarketRelative = oIni.LoadData("General", "MarketRelative", False)
        msSymbol = oIni.LoadData("General", "Symbol", "$SPX")
        mnLookback = oIni.LoadData("General", "Lookback", 10)
        mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
    End Sub

    Private Sub DoAssistant()

    End Sub

    Private Sub DoVoteProbe(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal nRec As Integer)

    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Holds nothing to release; the wrapper only keeps the same logging pattern as the other
    ''' members.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region
End Class

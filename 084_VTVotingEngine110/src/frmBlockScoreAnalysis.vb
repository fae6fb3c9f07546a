' Lets a user inspect one trained long network and one trained short network, and prune their
' inputs. Initialize stores the networks, the input collection and the settings. InitSampleData
' loads rescaled samples for the direction on screen. DisplayStats sweeps an input across those
' samples and records its lowest and highest average score. GetInputListByParams compares those
' scores with three slider thresholds, and ApplyParameters grays out the inputs that fall short in
' the editor. The RemoveListOfInputs handler then resets the network, rewrites its Jet tables and
' reloads statistics through InitStats. mbShowLong picks which member of each Long/Short field
' pair every step uses, and the settings persist in the NNAnalysis INI section.
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex.modAppUtils
Imports VelnoMex.CIni
Imports VelnoMex.modDBUtils
Imports VelnoMex.modMiningUtils
Imports VTNeuralNetworkSolver110.CNeuralNetwork
Imports QuareRo.modSysUtils
Imports VTIndicators110.modIndicatorUtils
Imports VTStops110.modStopsUtils
Imports System.Runtime.InteropServices
Imports VTGraphs110.modGraphUtils
Imports VelnoMex

Imports ZenveLor
Imports VTGraphs110
Imports VTIndicators110
Imports VTLanguage110
Imports VTStops110
Imports QuareRo
Imports VTConsensusMatrixSolver110
Imports VTGeneticAlgorithmSolver110
Imports VTNeuralNetworkSolver110
Imports VTDataStoreAPI110
Imports VTEditor110
Imports VTReportingEngine110
Imports VelnoMex.modAITypes
Imports System.IO
Imports ZenveLor.modSchemaUtils
Imports ZenveLor.modConstants
Imports ZenveLor.modStrategyBlocks

''' <summary>
''' Most per-direction state comes in Long/Short pairs, and mbShowLong decides which member of each
''' pair is read or written. Initialize must run before any handler, because every handler reads the
''' fields it sets.
''' </summary>
Friend Class frmBlockScoreAnalysis
    Inherits ZenveLor.frmBase

#Region "Control Support Code"

    ''' <summary>
    ''' These plots and editors are created in code rather than in the designer;
    ''' InitializeNSComponents sizes each one from a designer label with a matching name.
    ''' </summary>
    Private ctlCurvePlot1 As New VelnoMex.ctlCurvePlot
    Private ctlHistoPlot1 As New VelnoMex.ctlHistogramPlot
    ''' <summary>
    ''' Declared WithEvents so that the SelectedInputChanged and RemoveListOfInputs handlers further
    ''' down are wired to this editor.
    ''' </summary>
    Private WithEvents ctlAIEditor1 As New VTVotingEngine110.ctlAIEditor
    Private WithEvents ctlAIStats1 As New VTVotingEngine110.ctlAIStats


    Protected Overrides Sub InitializeNSComponents()
        ctlCurvePlot1.SetControlSize((lblctlCurvePlot1))
        ctlHistoPlot1.SetControlSize((lblctlHistoPlot1))
        ctlAIEditor1.SetControlSize((lblctlAIEditor))
        ctlAIStats1.SetControlSize((lblctlAIStats))
    End Sub
#End Region

    ''' <summary>
    ''' Names of the three plots. The combo box lists them through TL, and ShowPlot and
    ''' cmbPlot_SelectedIndexChanged select on the item text.
    ''' </summary>
    Private Const RANGE As String = "Network Range"
    Private Const SENSITIVITY As String = "Input Sensitivity"
    Private Const REGRESSION As String = "Data Mining"

    ''' <summary>
    ''' INI section holding NumSamples, ShowLong, LowScore, HighScore and DeltaScore, keyed by the
    ''' database path and unique ID.
    ''' </summary>
    Private Const SECTION As String = "NNAnalysis"

    Private msUniqueID As String
    Private msPath As String

    ''' <summary>
    ''' mcolInputs is the live, 1-based input collection. matInputs is an array copy of it with slot
    ''' 0 unused, rebuilt only in Initialize and InitStats, so the removal code reads the layout
    ''' from before removal.
    ''' </summary>
    Private mcolInputs As Collection
    Private matInputs() As TypeInput

    ''' <summary>
    ''' Lowest and highest average score percentage per input, indexed by the 1-based input number.
    ''' DisplayStats fills them, and the Range plot and GetInputListByParams read them.
    ''' </summary>
    Private mafLongMinScore() As Single
    Private mafLongMaxScore() As Single
    Private mafShortMinScore() As Single
    Private mafShortMaxScore() As Single

    ''' <summary>
    ''' Samples indexed as (sample row, network input column), with their rescaled targets, filled
    ''' by InitSampleData for one direction at a time.
    ''' </summary>
    Private mafSamplesLong(,) As Single
    Private mafSamplesShort(,) As Single
    Private mafTargetLong() As Single
    Private mafTargetShort() As Single

    Private moLongNN As VTNeuralNetworkSolver110.CNeuralNetwork
    Private moShortNN As VTNeuralNetworkSolver110.CNeuralNetwork

    ''' <summary>
    ''' Number of usable sample rows after loading and resizing; every loop in DisplayStats and
    ''' CreateRescaledDataTable runs from 0 to this count minus 1.
    ''' </summary>
    Private mnLongSamples As Integer
    Private mnShortSamples As Integer

    ''' <summary>
    ''' Analyzed turns True only after Analyze All finishes for that direction, and threshold
    ''' pruning needs it. Reset is True when the direction has no network or the user reset it; it
    ''' blocks analysis and makes removal a plain editor removal.
    ''' </summary>
    Private mbLongAnalyzed As Boolean
    Private mbShortAnalyzed As Boolean
    Private mbLongReset As Boolean
    Private mbShortReset As Boolean

    ''' <summary>
    ''' mbInitialized is set once sample data is loaded, or at once for data-mining networks; only
    ''' then does switching direction redraw the plots.
    ''' </summary>
    Private mbShowLong As Boolean
    Private mbShowRegression As Boolean
    Private mbInitialized As Boolean

    Private msVBABaseName As String
    Private mbPercentFitness As Boolean

    Public Sub New()
        InitializeComponent()
        ' The icon is loaded from the Bitmaps folder under the application path.
        Me.Icon = New Icon(AppPath & "\Bitmaps\VelmeVik.ico")
    End Sub

    ''' <summary>
    ''' Copies the arguments into fields, builds the input snapshot, titles the form from the
    ''' network flags, restores the saved settings and loads the editor, plot list and sliders. A
    ''' network is kept only when its Data or Reg flag is set; otherwise its option button is
    ''' disabled and it is treated as reset.
    ''' </summary>
    Public Sub Initialize(ByVal colInputs As Collection, ByVal sPath As String, ByVal sUniqueID As String, ByVal sVBABaseName As String, _
                          ByVal bLongData As Boolean, ByVal bShortData As Boolean, ByVal bLongReg As Boolean, ByVal bShortReg As Boolean, _
                          ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork, ByVal bShowLong As Boolean, _
                          ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nIndividual As Integer, ByVal bResearch As Boolean)

        msPath = sPath
        msUniqueID = sUniqueID
        msVBABaseName = sVBABaseName
        mbShowLong = bShowLong
        mcolInputs = colInputs
        msSymbol = sSymbol
        mdStartDate = dStartDate
        mdEndDate = dEndDate
        mnIndividual = nIndividual
        mbResearch = bResearch

        ' The raw data dump is offered only in research mode.
        cmdCreateDataDump.Visible = bResearch

        ' ReDim to Count gives Count+1 slots, so 1-based input numbers index the array directly.
        ' With 5 inputs the slots run 0..5 and slot 0 stays empty.
        ReDim matInputs(mcolInputs.Count)
        For i As Integer = 1 To mcolInputs.Count
            matInputs(i) = CType(mcolInputs.Item(i), TypeInput)
        Next

        ReDim mafLongMinScore(colInputs.Count)
        ReDim mafLongMaxScore(colInputs.Count)
        ReDim mafShortMinScore(colInputs.Count)
        ReDim mafShortMaxScore(colInputs.Count)

        ' The title suffixes come from the long network. The short block adds its own only when
        ' there is no long network, so the title never gets two sets.
        If bLongData Or bLongReg Then
            moLongNN = oLongNN
            If Not moLongNN.Global Then Me.Text = Me.Text & " - Symbol: " & sSymbol
            ' The individual is shown 1-based, so individual 0 appears as "Individual: 1".
            If moLongNN.Cluster Then Me.Text = Me.Text & " - Individual: " & nIndividual + 1
            If moLongNN.Dynamic Then Me.Text = Me.Text & " - End Date: " & dEndDate
            If bLongReg Then
                If moLongNN.Discretize Then mbShowRegression = True
            End If
        Else
            optLongs.Enabled = False
        End If
        If bShortData Or bShortReg Then
            moShortNN = oShortNN
            If Not bLongData And Not bLongReg Then
                If Not moShortNN.Global Then Me.Text = Me.Text & " - Symbol: " & sSymbol
                If moShortNN.Cluster Then Me.Text = Me.Text & " - Individual: " & nIndividual + 1
                If moShortNN.Dynamic Then Me.Text = Me.Text & " - End Date: " & dEndDate
                If bShortReg Then
                    If moShortNN.Discretize Then mbShowRegression = True
                End If
            End If
        Else
            optShorts.Enabled = False
        End If

        ' A stored ShowLong overrides the bShowLong argument, which only acts as the default when
        ' the INI holds no value.
        With New CIni(msPath, msUniqueID)
            txtNumSamples.Text = .LoadData(SECTION, "NumSamples", 1000)
            'Checking which data set to display
            mbShowLong = .LoadData(SECTION, "ShowLong", bShowLong)
            .Dispose()
        End With

        ' Checking an option raises optShowLongs_CheckedChanged, which brings mbShowLong in line
        ' with optLongs whenever the two differ. A missing direction is flagged as reset so that
        ' analysis and plotting refuse it.
        optLongs.Checked = bLongData Or bLongReg
        If Not bShortData And Not bShortReg Then
            optLongs.Checked = True
            mbShortReset = True
        End If
        If Not bLongData And Not bLongReg Then
            optShorts.Checked = True
            mbLongReset = True
        End If

        ' Loads the input grid for the chosen direction and passes that direction's Reset flag as
        ' the last Boolean before Nothing.
        ctlAIEditor1.Initialize(colInputs, IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", False, modAITypes.enuAIType.enuNeuralNetwork, False, True, mbShowLong, IIf(mbShowLong, mbLongReset, mbShortReset), Nothing)
        ctlAIEditor1.EnableCopyPaste = False
        ctlAIStats1.Initialize()

        ' InitPlotList sets SelectedIndex to 0, which draws the first plot at once. InitScrolls
        ' then creates the threshold controls that GetInputListByParams reads.
        InitPlotList()
        InitScrolls()

        ' If(moLongNN, moShortNN) picks the long network when it exists. Data-mining networks need
        ' no sample load before plotting, so they count as initialized right away.
        If If(moLongNN, moShortNN).DataMining Then
            mbInitialized = True
        End If
    End Sub

    ''' <summary>
    ''' Runs after inputs are removed. It rebuilds the snapshot and the score arrays from the
    ''' reduced mcolInputs, then reloads each existing network's input count, input types and stored
    ''' statistics from the database.
    ''' </summary>
    Private Sub InitStats()
        Dim tDB As CADOConnection

        ReDim matInputs(mcolInputs.Count)
        For i As Integer = 1 To mcolInputs.Count
            matInputs(i) = CType(mcolInputs.Item(i), TypeInput)
        Next

        ReDim mafLongMinScore(mcolInputs.Count)
        ReDim mafLongMaxScore(mcolInputs.Count)
        ReDim mafShortMinScore(mcolInputs.Count)
        ReDim mafShortMaxScore(mcolInputs.Count)

        ' Opens the Jet database file at msPath. CreateRescaledDataTable and the removal handler
        ' build the same connection string.
        tDB = New CADOConnection("Provider=" & Chr(34) & "Microsoft.Jet.OLEDB.4.0" & Chr(34) & ";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        tDB.Open()

        If Not moLongNN Is Nothing Then
            moLongNN.Path = msPath
            ' CountInputs and GetInputTypes take True for the long direction and False for the
            ' short one, so each network sees only its own inputs.
            moLongNN.Inputs = CountInputs(mcolInputs, True)
            moLongNN.SetBinArray(GetInputTypes(mcolInputs, True))
            moLongNN.LoadNetworkStatistics(tDB, True, msUniqueID, msSymbol, mdEndDate, mnIndividual)
        End If

        If Not moShortNN Is Nothing Then
            moShortNN.Path = msPath
            moShortNN.Inputs = CountInputs(mcolInputs, False)
            moShortNN.SetBinArray(GetInputTypes(mcolInputs, False))
            moShortNN.LoadNetworkStatistics(tDB, False, msUniqueID, msSymbol, mdEndDate, mnIndividual)
        End If
        ' One connection serves both statistics loads and is closed and disposed afterwards.
        tDB.Close()
        tDB.Dispose()
    End Sub

    ''' <summary>
    ''' Applies localized text through TL to the close button and the tooltips.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        cmdClose.Text = TL("&Close")
        ToolTip1.SetToolTip(cmdClose, TL("Close the NN Post-Training Analyzer."))
        ToolTip1.SetToolTip(cmbPlot, TL("Choose which plot to display."))
    End Sub

#Region "Parameter Support"

    ''' <summary>
    ''' Parallel arrays with one entry per threshold row: label, slider, text box, and the parameter
    ''' that row edits. Each control's Tag holds its row index, which handlers use to find the
    ''' matching entries.
    ''' </summary>
    Private maoName() As Label
    Private maoValueRange() As ScrollBar
    Private maoRangeEdit() As TextBox
    Private manRangeParam() As Integer

    ''' <summary>
    ''' Sample count produced by the last load for each direction. InitSampleData reloads only when
    ''' the requested count differs from it.
    ''' </summary>
    Private mnLastLongSamples As Integer
    Private mnLastShortSamples As Integer

    Private msSymbol As String
    Private mdStartDate As Date
    Private mdEndDate As Date
    Private mnIndividual As Integer
    Private mbResearch As Boolean

    ''' <summary>
    ''' Builds the three threshold rows (minimum score, maximum score, score range) inside
    ''' fraParameters. The INI defaults are 40, 60 and 20, and the form height is then fitted to the
    ''' rows.
    ''' </summary>
    Private Sub InitScrolls()
        Dim nItem As Integer
        Dim anValue() As Integer
        Dim asName() As String
        Dim nValue As Integer
        Dim o As ScrollBar
        Dim t As TextBox
        Dim nH As Integer
        Dim nW As Integer
        Dim nY As Integer

        ' Row 0 is the minimum-score cut, row 1 the maximum-score cut and row 2 the required
        ' spread. GetInputListByParams reads them in this order.
        asName = New String() {"Minimum Score <", "Maximum Score >", "Score Range >"}

        ReDim anValue(2)

        With New CIni(msPath, msUniqueID)
            anValue(0) = .LoadData(SECTION, "LowScore", 40)
            anValue(1) = .LoadData(SECTION, "HighScore", 60)
            anValue(2) = .LoadData(SECTION, "DeltaScore", 20)
            .Dispose()
        End With

        'Erase all previous labels and ranges
        ReDim maoName(-1)
        ReDim maoValueRange(-1)
        ReDim maoRangeEdit(-1)
        ReDim manRangeParam(-1)

        'Add and set up the name labels.
        For nItem = 0 To 2
            ' Each array grows by one slot. Length after growth minus 1 is the new entry's index,
            ' which also goes into Tag.
            ReDim Preserve maoName(maoName.Length)
            maoName(maoName.Length - 1) = New Label
            maoName(maoName.Length - 1).Text = asName(nItem)
            maoName(maoName.Length - 1).Parent = fraParameters

            ReDim Preserve maoRangeEdit(maoRangeEdit.Length)
            maoRangeEdit(maoRangeEdit.Length - 1) = New TextBox
            t = maoRangeEdit(maoRangeEdit.Length - 1)
            t.Parent = fraParameters
            t.Tag = maoRangeEdit.Length - 1
            ' Integer is converted to text implicitly under this project's option settings.
            t.Text = anValue(nItem)
            AddHandler t.Leave, New EventHandler(AddressOf ParamEditValue_Leave)
            t = Nothing
            'Add and set up the value range slider.
            ReDim Preserve maoValueRange(maoValueRange.Length)
            maoValueRange(maoValueRange.Length - 1) = New HScrollBar
            o = maoValueRange(maoValueRange.Length - 1)
            o.SmallChange = 1
            o.LargeChange = 1
            o.Minimum = 0
            ' The 0..100 range matches score percentages. An INI value outside it makes the later
            ' Value assignment throw ArgumentOutOfRangeException.
            o.Maximum = 100
            o.Tag = maoValueRange.Length - 1
            o.Parent = fraParameters
            ' Value is set before AddHandler, so building the rows raises no ParamValue_Changed
            ' calls.
            o.Value = anValue(nItem)
            AddHandler o.ValueChanged, New System.EventHandler(AddressOf ParamValue_Changed)
            o = Nothing

            'Remember which param this range came from.
            ReDim Preserve manRangeParam(manRangeParam.Length)
            manRangeParam(manRangeParam.Length - 1) = nItem
        Next

        'Arrange the controls into the pane.
        nW = fraParameters.Width - 140 - 20
        nH = 20
        nY = 15
        For nValue = 0 To maoName.Length - 1
            maoName(nValue).Left = 10
            maoName(nValue).Top = nY + 5
            maoName(nValue).Height = 15
            maoName(nValue).Width = 140
            maoName(nValue).Show()

            maoValueRange(nValue).Left = 185
            maoValueRange(nValue).Top = nY
            maoValueRange(nValue).Height = 20
            maoValueRange(nValue).Width = nW - 35
            maoValueRange(nValue).Show()

            maoRangeEdit(nValue).Left = 150
            maoRangeEdit(nValue).Top = nY
            maoRangeEdit(nValue).Height = 20
            maoRangeEdit(nValue).Width = 35
            maoRangeEdit(nValue).Show()

            nH = 20
            ' Rows sit 25 pixels apart from y 15, so the three rows start at 15, 40 and 65 and the
            ' frame ends up 95 high.
            nY = nY + (nH + 5)
        Next

        'Set overall pane and form size.
        fraParameters.Visible = True
        fraParameters.Height = nY + 5
        nH = fraParameters.Top + fraParameters.Height
        ' The form is resized so that it ends at the bottom of the parameter frame.
        Me.Height = nH
    End Sub

    ''' <summary>
    ''' Loads, rescales and resizes samples only for the direction on screen, and returns False with
    ''' a message when that direction is reset. The load is skipped when the requested count equals
    ''' the count from the last load.
    ''' </summary>
    Private Function InitSampleData(ByVal nNumSamples As Integer) As Boolean
        Dim nSize As Integer
        Dim adTimes() As DateTime
        Dim anIDs() As Integer
        Dim asKeys() As String

        goMouse.Busy()

        If mbShowLong Then
            ' Single-line If: the count reset, the message, the cursor restore and the return all
            ' run only when the direction is reset.
            If mbLongReset Then mnLongSamples = 0 : MsgBox(TL("There is no Long Network to analyze."), MsgBoxStyle.Exclamation, "NN Post-Training Analysis") : goMouse.Done() : Return False

            If mnLastLongSamples <> nNumSamples Then

                ' The arrays are sized to the full stored data set before GetDataSet fills them;
                ' ResizeDataSet later cuts the usable count.
                nSize = moLongNN.GetDataSetSize(msUniqueID, True, msSymbol, mdStartDate, mdEndDate)
                ReDim mafSamplesLong(0 To nSize - 1, 0 To moLongNN.Inputs - 1)
                ReDim mafTargetLong(0 To nSize - 1)
                sbMainStatus.Panels(0).Text = TL("Getting Data Samples for Long Network.")
                mnLongSamples = moLongNN.GetDataSet(msUniqueID, moLongNN.Inputs, mafSamplesLong, mafTargetLong, anIDs, adTimes, asKeys, True, msSymbol, mdStartDate, mdEndDate) - 1

                ' The network's Longs count is set before rescaling. RescaleDataSet then rescales
                ' the loaded rows in place, using the signal types of all inputs.
                moLongNN.Longs = mnLongSamples
                moLongNN.RescaleDataSet(moLongNN.Inputs, mafSamplesLong, mafTargetLong, Nothing, Nothing, Nothing, Nothing, mnLongSamples, GetSignalTypes(mcolInputs), True)

                If mbShowLong Then
                    sbMainStatus.Panels(0).Text = TL("Resizing Data Set for Long Network.")
                    ' ResizeDataSet writes back into the same arrays and returns the new row
                    ' count, which every later loop uses.
                    mnLongSamples = moLongNN.ResizeDataSet(moLongNN.Inputs, mafSamplesLong, mafTargetLong, mafSamplesLong, mafTargetLong, mnLongSamples, nNumSamples)
                End If

                mnLastLongSamples = mnLongSamples
            End If
        Else
            ' Mirrors the long branch for the short network, using the Short fields and moShortNN.
            If mbShortReset Then mnShortSamples = 0 : MsgBox(TL("There is no Short Network to analyze."), MsgBoxStyle.Exclamation, "NN Post-Training Analysis") : goMouse.Done() : Return False

            If mnLastShortSamples <> nNumSamples Then

                nSize = moShortNN.GetDataSetSize(msUniqueID, False, msSymbol, mdStartDate, mdEndDate)
                ReDim mafSamplesShort(0 To nSize - 1, 0 To moShortNN.Inputs - 1)
                ReDim mafTargetShort(0 To nSize - 1)
                sbMainStatus.Panels(0).Text = TL("Getting Data Samples for Short Network.")
                mnShortSamples = moShortNN.GetDataSet(msUniqueID, moShortNN.Inputs, mafSamplesShort, mafTargetShort, anIDs, adTimes, asKeys, False, msSymbol, mdStartDate, mdEndDate) - 1

                moShortNN.Shorts = mnShortSamples
                moShortNN.RescaleDataSet(moShortNN.Inputs, mafSamplesShort, mafTargetShort, Nothing, Nothing, Nothing, Nothing, mnShortSamples, GetSignalTypes(mcolInputs), True)
                If Not mbShowLong Then
                    sbMainStatus.Panels(0).Text = TL("Resizing Data Set for Short Network.")
                    mnShortSamples = moShortNN.ResizeDataSet(moShortNN.Inputs, mafSamplesShort, mafTargetShort, mafSamplesShort, mafTargetShort, mnShortSamples, nNumSamples)
                End If

                mnLastShortSamples = mnShortSamples
            End If
        End If

        sbMainStatus.Panels(0).Text = TL("Ready.")

        ' Marks the data as loaded so that switching direction redraws the plots.
        mbInitialized = True
        goMouse.Done()
        Return True
    End Function

    ''' <summary>
    ''' The plot choices depend only on the DataMining flag of the long network, or of the short
    ''' one when there is no long network. Setting index 0 raises SelectedIndexChanged, which draws
    ''' the first plot.
    ''' </summary>
    Private Sub InitPlotList()
        cmbPlot.Items.Clear()
        If If(moLongNN, moShortNN).DataMining = False Then
            cmbPlot.Items.Add(TL(RANGE))
            cmbPlot.Items.Add(TL(SENSITIVITY))
        End If
        If If(moLongNN, moShortNN).DataMining = True Then
            cmbPlot.Items.Add(TL(REGRESSION))
            ' Analyze All is disabled for data-mining networks; cmbPlot_SelectedIndexChanged sets
            ' it again from the selected plot.
            cmdAnalyzeAll.Enabled = False
        End If
        cmbPlot.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Copies the slider value, formatted as a whole number, into the row's text box and re-grays
    ''' the inputs to prune.
    ''' </summary>
    Private Sub ParamValue_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sError As String = String.Empty
        Dim nIndex As Integer
        Dim nParam As Integer
        Dim fValue As Single

        Try
            If TypeOf sender Is HScrollBar Then
                nIndex = CInt(CType(sender, HScrollBar).Tag)
                nParam = manRangeParam(nIndex)

                fValue = CType(sender, HScrollBar).Value
                maoRangeEdit(nIndex).Text = Format(fValue, "0")
                maoRangeEdit(nIndex).Refresh()

            End If

            ' Re-evaluates the pruning list from all three text boxes, not just this row.
            ApplyParameters()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Validates a typed threshold, clamps it to the slider's 0..100 range and re-grays the inputs
    ''' to prune. Non-TextBox senders are rejected.
    ''' </summary>
    Private Sub ParamEditValue_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sError As String = String.Empty

        Dim anValue() As String
        Dim nValue As Single

        Dim nIndex As Integer
        Dim nParam As Integer
        Dim nValue2 As Integer
        Dim sValue As String

        Try
            ' Display names for the validation message, indexed by parameter number.
            ReDim anValue(2)
            anValue(0) = "Minimum Score"
            anValue(1) = "Maximum Score"
            anValue(2) = "Score Range"

            If TypeOf sender Is TextBox Then
                nIndex = CInt(CType(sender, TextBox).Tag)
                nParam = manRangeParam(nIndex)
                sValue = CType(sender, TextBox).Text
            Else
                Throw New NotImplementedException("Parameter type not implemeneted.")
            End If

            ' Non-numeric text leaves the slider and the grayed list unchanged.
            If Not IsNumeric(sValue) Then
                MsgBox(TL("Please enter a valid number for '%1'.", anValue(nParam)), MsgBoxStyle.Exclamation, "NN Post-Training Analysis")
                Exit Sub
            Else
                nValue = Single.Parse(sValue)
            End If

            'Disable events
            RemoveHandler maoValueRange(nIndex).ValueChanged, AddressOf ParamValue_Changed

            ' CInt rounds half to even, so 40.5 becomes 40 and 41.5 becomes 42.
            nValue2 = CInt(nValue)

            'Update the scroll val and check range.
            If nValue2 < maoValueRange(nIndex).Minimum Then
                maoValueRange(nIndex).Value = maoValueRange(nIndex).Minimum
            ElseIf nValue2 > maoValueRange(nIndex).Maximum Then
                maoValueRange(nIndex).Value = maoValueRange(nIndex).Maximum
            Else
                maoValueRange(nIndex).Value = nValue2
            End If

            'Enable events
            AddHandler maoValueRange(nIndex).ValueChanged, AddressOf ParamValue_Changed

            'Update the visuals accordingly.
            ApplyParameters()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Wired to cmdClose. Settings are saved and the form closed only when the sample count is
    ''' valid; otherwise the form stays open with a message. Each threshold is saved only if its
    ''' text is numeric.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Dim sError As String = String.Empty
        Dim nNumSamples As Integer

        Try
            If ValidateNumSamples(nNumSamples) Then
                With New CIni(msPath, msUniqueID)
                    .SaveData(SECTION, "ShowLong", mbShowLong)
                    .SaveData(SECTION, "NumSamples", nNumSamples)
                    If IsNumeric(maoRangeEdit(0).Text) Then .SaveData(SECTION, "LowScore", NumericToUS(CInt(maoRangeEdit(0).Text)))
                    If IsNumeric(maoRangeEdit(1).Text) Then .SaveData(SECTION, "HighScore", NumericToUS(CInt(maoRangeEdit(1).Text)))
                    If IsNumeric(maoRangeEdit(2).Text) Then .SaveData(SECTION, "DeltaScore", NumericToUS(CInt(maoRangeEdit(2).Text)))
                    .Dispose()
                End With
                Me.Close()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Both option buttons share this handler. Acting only when optLongs differs from mbShowLong
    ''' makes the two events from one click do the work once. Copy/paste stays enabled only when
    ''' both networks are reset.
    ''' </summary>
    Private Sub optShowLongs_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optLongs.CheckedChanged, optShorts.CheckedChanged
        Dim sError As String = String.Empty

        Try
            If mbShowLong <> optLongs.Checked Then
                mbShowLong = optLongs.Checked
                ctlAIEditor1.Initialize(mcolInputs, IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName, False, modAITypes.enuAIType.enuNeuralNetwork, False, True, mbShowLong, IIf(mbShowLong, mbLongReset, mbShortReset), Nothing)
                ctlAIEditor1.EnableCopyPaste = mbLongReset And mbShortReset

                If mbInitialized Then
                    ApplyParameters()
                    ' Setting index 0 redraws through cmbPlot_SelectedIndexChanged when the index
                    ' changes; the explicit ShowPlot covers the case where it was already 0.
                    cmbPlot.SelectedIndex = 0
                    ShowPlot()
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

    Private Sub cmbPlot_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPlot.SelectedIndexChanged
        Dim sError As String = String.Empty

        Try
            ' Update is disabled for the Range plot, and Analyze All is disabled for the
            ' Regression plot.
            cmdUpdate.Enabled = (cmbPlot.SelectedItem.ToString <> RANGE)
            cmdAnalyzeAll.Enabled = (cmbPlot.SelectedItem.ToString <> REGRESSION)
            ShowPlot()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

#Region "Analysis Functions"

    ''' <summary>
    ''' Needs exactly one selected input. Data-mining networks only redraw; otherwise samples are
    ''' loaded, the selected input's sensitivity curve is drawn and its min/max score updated, and
    ''' the grayed list is refreshed.
    ''' </summary>
    Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpdate.Click
        Dim sError As String = String.Empty
        Dim anSelected() As Integer
        Dim nNumSamples As Integer

        Try
            If ctlAIEditor1.tdbAIEditor.SelectedRows.Count = 1 Then
                If If(moLongNN, moShortNN).DataMining Then ShowPlot() : Exit Sub
                If Not ValidateNumSamples(nNumSamples) Then Exit Sub
                If InitSampleData(nNumSamples) Then
                    anSelected = ctlAIEditor1.GetSelection()
                    DisplayStats(anSelected(0), True)
                    ApplyParameters()
                End If
            Else
                MsgBox(TL("Select one input to analyze!"), MsgBoxStyle.Exclamation, TL("NN Post-Training Analysis"))
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the shown direction's score arrays, sweeps every input belonging to that direction,
    ''' then marks the direction analyzed, which lets GetInputListByParams return a list.
    ''' </summary>
    Private Sub cmdAnalyzeAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAnalyzeAll.Click
        Dim sError As String = String.Empty
        Dim nNumSamples As Integer

        Try
            If Not ValidateNumSamples(nNumSamples) Then Exit Sub
            If InitSampleData(nNumSamples) Then
                If mbShowLong Then
                    ReDim mafLongMinScore(mcolInputs.Count)
                    ReDim mafLongMaxScore(mcolInputs.Count)
                Else
                    ReDim mafShortMinScore(mcolInputs.Count)
                    ReDim mafShortMaxScore(mcolInputs.Count)
                End If
                For i As Integer = 1 To mcolInputs.Count
                    Dim tInput As TypeInput = CType(mcolInputs.Item(i), TypeInput)
                    ' Long view takes every input that is not short-only, and short view every
                    ' input that is not long-only. Inputs of the other direction keep 0 as both
                    ' min and max.
                    If IIf(mbShowLong, tInput.nSignal <> modAITypes.enuAISignalType.enuShort, tInput.nSignal <> modAITypes.enuAISignalType.enuLong) Then
                        DisplayStats(i, False)
                    End If
                Next
                If mbShowLong Then mbLongAnalyzed = True Else mbShortAnalyzed = True
                ApplyParameters()
                ShowPlot()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Research-only dump: loads samples with a requested count of 100000000, then writes them to a
    ''' table through CreateRescaledDataTable.
    ''' </summary>
    Private Sub cmdCreateDataDump_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCreateDataDump.Click
        Dim sError As String = String.Empty

        Try
            If InitSampleData(100000000) Then
                CreateRescaledDataTable()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Drops and recreates &lt;UniqueID&gt;_RescaledData-L or -S. It writes one row per sample with
    ''' a 1-based Rec, the rescaled target, the target after InvRescale, the network's output before
    ''' and after InvRescale, and the rescaled inputs, using one INSERT per row.
    ''' </summary>
    Private Sub CreateRescaledDataTable()
        Dim tDB As CADOConnection
        Dim sSQL As String
        Dim sSQL2 As String
        Dim sTableName As String
        Dim afInputs() As Single
        Dim fTarget As Single
        Dim i As Integer
        Dim j As Integer
        Dim nInputs As Integer
        Dim nNumSamples As Integer

        goMouse.Busy()
        tDB = New CADOConnection("Provider=" & Chr(34) & "Microsoft.Jet.OLEDB.4.0" & Chr(34) & ";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)

        sTableName = msUniqueID & IIf(mbShowLong, "_RescaledData-L", "_RescaledData-S")
        If mbShowLong Then
            nInputs = moLongNN.Inputs
            nNumSamples = mnLongSamples
        Else
            nInputs = moShortNN.Inputs
            nNumSamples = mnShortSamples
        End If
        sSQL = "CREATE TABLE [" & sTableName
        sSQL &= "] ([Rec]                  INT NOT NULL, " & _
                "[RescaledTarget]       FLOAT NOT NULL, " & _
                "[Target]                FLOAT NOT NULL, " & _
                "[PredictedRescaledTarget] FLOAT NOT NULL, " & _
                "[PredictedTarget]        FLOAT NOT NULL, "

        For i = 1 To nInputs
            sSQL &= "[RescaledInput" & i & "]   FLOAT NOT NULL, "
        Next
        sSQL &= "Primary Key ([Rec]))"
        tDB.Open()
        If tDB.TableExists(sTableName) Then tDB.ExecuteNonQuery("DROP TABLE [" & sTableName & "]")
        tDB.ExecuteNonQuery(sSQL)

        sSQL = "INSERT INTO [" & sTableName & "]"
        sSQL &= " ([Rec], [RescaledTarget], [Target], [PredictedRescaledTarget], [PredictedTarget]"
        For i = 1 To nInputs
            sSQL &= ", [RescaledInput" & i & "]"
        Next
        ReDim afInputs(nInputs - 1)

        ' The first five values are written as quoted text, and the input columns are appended
        ' unquoted through NumericToUS.
        sSQL &= ") VALUES ('"
        For i = 0 To nNumSamples - 1
            sSQL2 = sSQL & CStr(i + 1) & "', '"
            For j = 0 To nInputs - 1
                If mbShowLong Then
                    afInputs(j) = mafSamplesLong(i, j)
                Else
                    afInputs(j) = mafSamplesShort(i, j)
                End If
            Next j
            ' Rescaled Target
            If mbShowLong Then
                fTarget = mafTargetLong(i)
            Else
                fTarget = mafTargetShort(i)
            End If
            sSQL2 &= fTarget & "', '"

            ' Target
            If mbShowLong Then
                ' InvRescale takes a column index; moLongNN.Inputs, one past the last input column
                ' (0..Inputs-1), is the index used here for the target.
                fTarget = moLongNN.InvRescale(mafTargetLong(i), moLongNN.Inputs)
            Else
                fTarget = moShortNN.InvRescale(mafTargetShort(i), moShortNN.Inputs)
            End If
            sSQL2 &= fTarget & "', '"

            ' Predicted Rescaled Target
            If mbShowLong Then
                fTarget = CSng(moLongNN.RunNetwork(afInputs))
            Else
                fTarget = CSng(moShortNN.RunNetwork(afInputs))
            End If
            sSQL2 &= fTarget & "', '"

            ' Predicted Target
            If mbShowLong Then
                fTarget = moLongNN.InvRescale(moLongNN.RunNetwork(afInputs), moLongNN.Inputs)
            Else
                fTarget = moShortNN.InvRescale(moShortNN.RunNetwork(afInputs), moShortNN.Inputs)
            End If
            sSQL2 &= fTarget & "'"


            For j = 0 To nInputs - 1
                sSQL2 &= ", " & NumericToUS(afInputs(j))
            Next
            sSQL2 &= ")"

            tDB.ExecuteNonQuery(sSQL2)

        Next

        tDB.Close()
        tDB = Nothing

        goMouse.Done()
    End Sub

    ''' <summary>
    ''' Only validates the count, so a bad value is reported when focus leaves the box.
    ''' </summary>
    Private Sub txtNumSamples_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumSamples.Leave
        Dim sError As String = String.Empty
        Dim nNumSamples As Integer

        Try
            If Not ValidateNumSamples(nNumSamples) Then Exit Sub

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the chosen plot whenever the editor selection changes.
    ''' </summary>
    Private Sub ctlAIEditor1_SelectedInputChanged() Handles ctlAIEditor1.SelectedInputChanged
        Dim sError As String = String.Empty

        Try
            ShowPlot()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Three paths. A direction already reset only removes the selected inputs from the editor.
    ''' Before analysis, the editor selection is removed (none selected means reset without
    ''' removal). After analysis, the threshold list is removed. On Yes the network is reset, then
    ''' the data is rewritten or deleted and the stats reloaded.
    ''' </summary>
    Private Sub ctlAIEditor1_RemoveListOfInputs() Handles ctlAIEditor1.RemoveListOfInputs
        Dim sError As String = String.Empty
        Dim anInputList() As Integer
        Dim nInput As Integer

        Try
            Dim sInputList As String
            Dim nInputListCount As Integer
            Dim sMsg As String

            sInputList = Nothing
            If IIf(mbShowLong, mbLongReset, mbShortReset) Then
                RemoveInputList(ctlAIEditor1.GetSelection)
            Else
                If Not CBool(IIf(mbShowLong, mbLongAnalyzed, mbShortAnalyzed)) Then

                    anInputList = ctlAIEditor1.GetSelection
                    If anInputList Is Nothing OrElse anInputList.Length = 0 Then
                        ' The "not yet run" line is left out for data-mining networks; %1 becomes
                        ' Long or Short.
                        sMsg = TL(IIf(If(moLongNN, moShortNN).DataMining, "", "Post-Training Analysis was not yet run on the %1 Network." & vbCrLf) & _
                        "Are you sure you want to reset the Network without removing any Inputs?", IIf(mbShowLong, "Long", "Short"))
                    Else
                        nInputListCount = anInputList.Length

                        For nInput = 0 To nInputListCount - 1
                            ' Builds a list such as "3, 5, " and then trims the trailing separator
                            ' to "3, 5".
                            sInputList = sInputList & anInputList(nInput) & ", "
                        Next
                        If sInputList.EndsWith(", ") Then
                            sInputList = sInputList.Substring(0, sInputList.Length - 2)
                        End If
                        sMsg = TL(IIf(If(moLongNN, moShortNN).DataMining, "", "Post-Training Analysis was not yet run on the %1 Network." & vbCrLf) & _
                            "Are you sure you want to reset the Network and remove the following input" & IIf(nInputListCount > 1, "s: ", ": ") & sInputList & "?", IIf(mbShowLong, "Long", "Short"))
                    End If
                Else

                    anInputList = GetInputListByParams()
                    If anInputList Is Nothing Then
                        sMsg = TL("Are you sure you want to reset the %1 Network without removing any Inputs?", IIf(mbShowLong, "Long", "Short"))
                    Else
                        nInputListCount = anInputList.Length

                        For nInput = 0 To nInputListCount - 1
                            sInputList = sInputList & anInputList(nInput) & ", "
                        Next
                        If sInputList.EndsWith(", ") Then
                            sInputList = sInputList.Substring(0, sInputList.Length - 2)
                        End If
                        sMsg = TL("You are about to remove the following input" & IIf(nInputListCount > 1, "s: ", ": ") & sInputList & ", " & _
                            "and reset the %1 Network." & vbCrLf & _
                            "Do you want to proceed?", IIf(mbShowLong, "Long", "Short"))
                    End If
                End If

                If MsgBox(sMsg, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, TL("NN Post-Training Analysis")) = MsgBoxResult.Yes Then
                    If mbShowLong Then
                        mbLongReset = True
                        ' The score arrays are dropped here; InitStats recreates them for the
                        ' reduced input set.
                        Erase mafLongMinScore
                        Erase mafLongMaxScore
                    Else
                        mbShortReset = True
                        Erase mafShortMinScore
                        Erase mafShortMaxScore
                    End If
                    ' With no input list, the stored network for this direction is deleted
                    ' outright.
                    If anInputList Is Nothing Then
                        If mbShowLong Then
                            CNeuralNetwork.DeleteNetwork(msPath, msUniqueID, True, False)
                        Else
                            CNeuralNetwork.DeleteNetwork(msPath, msUniqueID, False, False)
                        End If
                    Else
                        Dim sDataTable As String
                        Dim sWiHTable As String
                        Dim sWHOTable As String
                        Dim sWOTable As String
                        Dim sGridTable As String
                        Dim sCertaintyTable As String
                        Dim sStatTableName As String

                        Dim sTestStatSuffix As String
                        Dim sSQL As String
                        Dim nGridIndex As Integer
                        Dim nInputIndex As Integer
                        Dim tDB As CADOConnection

                        Dim bDataTable As Boolean
                        Dim bGridTable As Boolean

                        Dim nStatGridIndex As Integer
                        Dim nRemovedInput As Integer
                        Dim i As Integer
                        Dim j As Integer

                        ' Table names take the direction suffix -L or -S; per-input stats tables
                        ' are named <UniqueID>_Stats<n>-L/-S.
                        sDataTable = msUniqueID & IIf(mbShowLong, "_Data-L", "_Data-S")
                        sWiHTable = msUniqueID & IIf(mbShowLong, "_Winputhidden-L", "_Winputhidden-S")
                        sWHOTable = msUniqueID & IIf(mbShowLong, "_Whiddenhidden-L", "_Whiddenhidden-S")
                        sWOTable = msUniqueID & IIf(mbShowLong, "_Whiddenoutput-L", "_Whiddenoutput-S")
                        sGridTable = msUniqueID & IIf(mbShowLong, "_Grid-L", "_Grid-S")
                        sCertaintyTable = msUniqueID & IIf(mbShowLong, "_Certainty-L", "_Certainty-S")
                        sStatTableName = msUniqueID & "_Stats"
                        sTestStatSuffix = IIf(mbShowLong, "-L", "-S")

                        ' Serves as the highest input column number in the data table and the
                        ' per-input stats tables, and drops by one after each removal.
                        nInputIndex = GetInputIndex(matInputs, matInputs.Length - 1, mbShowLong)
                        For i = 0 To anInputList.Length - 1
                            nRemovedInput = anInputList(i)

                            ' A fresh connection is opened for each removed input and closed at
                            ' the end of that pass.
                            tDB = New CADOConnection("Provider=" & Chr(34) & "Microsoft.Jet.OLEDB.4.0" & Chr(34) & ";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
                            tDB.Open()
                            bDataTable = tDB.TableExists(sDataTable)
                            bGridTable = tDB.TableExists(sGridTable)

                            ' The weight, certainty and grid tables are dropped; later passes find
                            ' them gone and skip.
                            If tDB.TableExists(sWiHTable) Then
                                sSQL = "DROP TABLE [" & sWiHTable & "]"
                                tDB.ExecuteNonQuery(sSQL)
                            End If

                            If tDB.TableExists(sWHOTable) Then
                                sSQL = "DROP TABLE [" & sWHOTable & "]"
                                tDB.ExecuteNonQuery(sSQL)
                            End If

                            If tDB.TableExists(sWOTable) Then
                                sSQL = "DROP TABLE [" & sWOTable & "]"
                                tDB.ExecuteNonQuery(sSQL)
                            End If

                            If tDB.TableExists(sCertaintyTable) Then
                                sSQL = "DROP TABLE [" & sCertaintyTable & "]"
                                tDB.ExecuteNonQuery(sSQL)
                            End If

                            If bGridTable Then
                                sSQL = "DROP TABLE [" & sGridTable & "]"
                                tDB.ExecuteNonQuery(sSQL)
                            End If

                            ' With only one input column left, nothing is shifted or dropped.
                            If nInputIndex > 1 Then
                                ' GetInputIndex reads matInputs as it stood before removal;
                                ' matInputs is rebuilt only in InitStats. The i inputs removed
                                ' before this one stood lower (the list is ascending), so its
                                ' column has moved down by i.
                                nGridIndex = GetInputIndex(matInputs, nRemovedInput, mbShowLong) - 1 - i

                                ' Shifts each later input column down by one and drops the last.
                                ' Removing column 2 of 5 copies Input3 into Input2, Input4 into
                                ' Input3 and Input5 into Input4, then drops Input5.
                                If bDataTable Then
                                    For j = nGridIndex + 1 To nInputIndex - 1
                                        sSQL = "UPDATE [" & sDataTable & "] SET [Input" & j & "] = [Input" & j + 1 & "]"
                                        tDB.ExecuteNonQuery(sSQL)
                                    Next

                                    sSQL = "ALTER TABLE [" & sDataTable & "] DROP [Input" & nInputIndex & "]"
                                    tDB.ExecuteNonQuery(sSQL)
                                End If
                                '
                                ' Now use the grid
                                '
                                sSQL = "DROP TABLE [" & sStatTableName & (nGridIndex + 1) & sTestStatSuffix & "]"
                                tDB.ExecuteNonQuery(sSQL)

                                ' Removing column 2 of 5 drops Stats2, then copies Stats3 to
                                ' Stats2, Stats4 to Stats3 and Stats5 to Stats4, dropping each
                                ' source so the numbers stay contiguous.
                                For nStatGridIndex = nGridIndex + 2 To nInputIndex
                                    tDB.CopyTable(msPath, sStatTableName & nStatGridIndex & sTestStatSuffix, sStatTableName & (nStatGridIndex - 1) & sTestStatSuffix)
                                    sSQL = "DROP TABLE [" & sStatTableName & nStatGridIndex & sTestStatSuffix & "]"
                                    tDB.ExecuteNonQuery(sSQL)
                                Next

                                If mbShowLong Then
                                    ' The network's input count falls by one for each removed
                                    ' input, matching the dropped column.
                                    moLongNN.Inputs -= 1
                                Else
                                    moShortNN.Inputs -= 1
                                End If
                                ' End of using the grid
                            End If

                            tDB.Close()
                            tDB.Dispose()

                            ' The next removal sees one fewer column.
                            nInputIndex -= 1

                        Next
                    End If

                    If mbShowLong Then
                        mbLongAnalyzed = False
                    Else
                        mbShortAnalyzed = False
                    End If
                    ' From here on both networks report DataMining, so cmdUpdate only redraws and
                    ' ShowPlot shows grid statistics for a selected input.
                    If Not moLongNN Is Nothing Then
                        moLongNN.DataMining = True
                    End If
                    If Not moShortNN Is Nothing Then
                        moShortNN.DataMining = True
                    End If
                    ' RemoveInputList must update mcolInputs before InitStats rebuilds the
                    ' snapshot and reloads statistics with the new counts.
                    RemoveInputList(anInputList)
                    InitStats()

                    ShowPlot()
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sensitivity sweep for one input. For each sample s, that input takes row s's value while
    ''' every other input takes row i's values. The network runs over all rows i, and the mean
    ''' output times 100 is score(s). The lowest and highest scores are stored, and with bPlot the
    ''' curve is drawn sorted by the input's value.
    ''' </summary>
    Private Sub DisplayStats(ByVal nInput As Integer, ByVal bPlot As Boolean)
        ' A reset direction has no data to sweep, so nothing is computed or drawn.
        If IIf(mbShowLong, mbLongReset, mbShortReset) Then Exit Sub

        goMouse.Busy()

        Dim nNumSamples As Integer
        Dim afInputs() As Single
        Dim afTarget() As Single
        Dim afSamples(,) As Single
        Dim afScore() As Single
        Dim afOutput() As Single
        Dim afDistance() As Single
        Dim afSD() As Single
        Dim afUnTarget() As Single

        Dim fTarget As Double
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim nSample As Integer

        Dim nParam As Integer

        ' IIf evaluates both branches, so both sample arrays and both networks are read here even
        ' though only one is used.
        nNumSamples = IIf(mbShowLong, mnLongSamples, mnShortSamples)
        With CType(IIf(mbShowLong, moLongNN, moShortNN), VTNeuralNetworkSolver110.CNeuralNetwork)
            afSamples = IIf(mbShowLong, mafSamplesLong, mafSamplesShort)
            ReDim afInputs(.Inputs - 1)

            ReDim afScore(nNumSamples - 1)
            ReDim afOutput(nNumSamples - 1)
            ReDim afTarget(nNumSamples - 1)
            ReDim afSD(nNumSamples - 1)
            ReDim afDistance(nNumSamples - 1)

            If mbShowLong Then
                ' Starting min at 100 and max at 0 lets the first score replace both. Scores 55,
                ' 48 and 62 leave min 48 and max 62.
                mafLongMinScore(nInput) = 100
                mafLongMaxScore(nInput) = 0
            Else
                mafShortMinScore(nInput) = 100
                mafShortMaxScore(nInput) = 0
            End If

            For nSample = 0 To nNumSamples - 1

                ' DoEvents keeps the form responsive during the sweep, which costs nNumSamples
                ' squared network runs: 1000 samples means 1,000,000 runs.
                goProcess.DoEvents(True)
                ' Package the data
                sbMainStatus.Panels(0).Text = TL("Analyzing Data Samples for %1 Network: %2 of %3. Input: %4.", _
                                                 IIf(mbShowLong, "Long", "Short"), nSample + 1, nNumSamples, nInput)
                Dim tAIInput As TypeInput
                For i = 0 To nNumSamples - 1
                    j = 0
                    For n = 1 To mcolInputs.Count
                        tAIInput = CType(mcolInputs.Item(n), TypeInput)
                        If IIf(mbShowLong, tAIInput.nSignal <> modAITypes.enuAISignalType.enuShort, tAIInput.nSignal <> modAITypes.enuAISignalType.enuLong) Then
                            ' j counts network columns in input order. The swept input reads row
                            ' nSample and every other input reads row i.
                            nParam = IIf(n = nInput, nSample, i)
                            afInputs(j) = afSamples(nParam, j)
                            j = j + 1
                        End If
                    Next
                    'Run the data through the network
                    afOutput(i) = .RunNetwork(afInputs)
                    afScore(nSample) += afOutput(i)
                Next

                'Convert score to percent
                afScore(nSample) = afScore(nSample) / nNumSamples * 100

                ' The score is the mean output as a percent. An output sum of 520 over 1000 rows
                ' gives 52.
                If mbShowLong Then
                    If afScore(nSample) < mafLongMinScore(nInput) Then mafLongMinScore(nInput) = afScore(nSample)
                    If afScore(nSample) > mafLongMaxScore(nInput) Then mafLongMaxScore(nInput) = afScore(nSample)
                Else
                    If afScore(nSample) < mafShortMinScore(nInput) Then mafShortMinScore(nInput) = afScore(nSample)
                    If afScore(nSample) > mafShortMaxScore(nInput) Then mafShortMaxScore(nInput) = afScore(nSample)
                End If

                'Calculate the standard deviation for each sample
                For i = 0 To nNumSamples - 1
                    ' Adds the squared distance of each output percent from the score. The root
                    ' mean square is then halved, and afSD is the score minus that half spread.
                    afDistance(nSample) += ((afOutput(i) * 100 - afScore(nSample)) ^ 2)
                Next

                'Calculate Standard Deviation
                afDistance(nSample) = (afDistance(nSample) / nNumSamples) ^ 0.5 / 2

                'Add target to array
                afTarget(nSample) = .InvRescale(afSamples(nSample, GetNetworkIndex(nInput) - 1), GetNetworkIndex(nInput) - 1)

                'Calculate the range high and low from this sample
                afSD(nSample) = afScore(nSample) - afDistance(nSample)
            Next

            'Bubble Sort Results
            afUnTarget = afScore
            ' afUnTarget is the same array object as afScore, so this exchange sort reorders the
            ' scores too. Score, lower band and input value are swapped together so each triple
            ' stays aligned in ascending input order.
            For i = 0 To nNumSamples - 1
                For j = i + 1 To nNumSamples - 1
                    If afTarget(i) > afTarget(j) Then
                        fTarget = afUnTarget(j)
                        afUnTarget(j) = afUnTarget(i)
                        afUnTarget(i) = CSng(fTarget)
                        fTarget = afSD(j)
                        afSD(j) = afSD(i)
                        afSD(i) = CSng(fTarget)
                        fTarget = afTarget(j)
                        afTarget(j) = afTarget(i)
                        afTarget(i) = CSng(fTarget)
                    End If
                Next
            Next

            sbMainStatus.Panels(0).Text = TL("Done.")

            If bPlot Then
                If mbShowLong Then
                    ' Long curves go into the long argument slots with mnLongSamples and short
                    ' curves into the short slots, while the other slots are left empty.
                    ctlCurvePlot1.Initialize(TL("Avg Score (Input " & nInput & ")"), "", TL("Input Range"), 99, True, mnLongSamples, afTarget, afSD, afUnTarget, 0, Nothing, Nothing, True)
                Else
                    ctlCurvePlot1.Initialize(TL("Avg Score (Input " & nInput & ")"), "", TL("Input Range"), 99, True, 0, afTarget, Nothing, Nothing, mnShortSamples, afSD, afUnTarget, True)
                End If
                ctlCurvePlot1.Refresh()
            End If
        End With
        goMouse.Done()
    End Sub

#End Region

#Region "Plot Functions"

    ''' <summary>
    ''' Reads the single selected input, if any. For data-mining networks it shows that input's grid
    ''' statistics by grid row index, then draws the plot chosen in cmbPlot.
    ''' </summary>
    Private Sub ShowPlot()
        ' -1 means no single input is selected; the Sensitivity and Regression plots then show
        ' "Select an Input".
        Dim nInput As Integer = -1
        Dim nIndex As Integer
        Dim nType As Integer
        Dim anSelected() As Integer
        Dim tStats As tVariableStatistics
        Dim tNN As VTNeuralNetworkSolver110.CNeuralNetwork
        Dim tInput As TypeInput

        If ctlAIEditor1.tdbAIEditor.SelectedRows.Count = 1 Then
            anSelected = ctlAIEditor1.GetSelection
            nInput = anSelected(0)
            tNN = IIf(mbShowLong, moLongNN, moShortNN)
            tInput = CType(mcolInputs.Item(nInput), TypeInput)
            nType = tInput.nType
            nIndex = ctlAIEditor1.tdbAIEditor.SelectedRows.Item(0)
            If tNN.DataMining Then
                ' matVariableStats is indexed by the editor's grid row, not by the input number.
                tStats = tNN.matVariableStats(nIndex)
                ctlAIStats1.DisplayGridStats(tStats, nType)
            End If
        End If

        Select Case cmbPlot.SelectedItem.ToString
            Case RANGE
                ctlCurvePlot1.Hide()
                ctlHistoPlot1.Show()
                If mbShowLong Then
                    ' Bars show each input's lowest and highest average score on a fixed 0..100
                    ' scale; slot 0 of the arrays is unused.
                    ctlHistoPlot1.Initialize(TL("Score Range"), "", TL("Inputs"), mafLongMinScore, mafLongMaxScore, True, False, 0, False, False, 100, 100, 0, 0, True, False)
                Else
                    ctlHistoPlot1.Initialize(TL("Score Range"), "", TL("Inputs"), mafShortMinScore, mafShortMaxScore, False, False, 0, False, False, 100, 100, 0, 0, True, False)
                End If
                ctlHistoPlot1.Refresh()

            Case SENSITIVITY
                If nInput > 0 Then
                    ctlHistoPlot1.CenterLabel = False
                    ctlHistoPlot1.Clear = False
                    ' The sweep is recomputed on every redraw. DisplayStats returns at once for a
                    ' reset direction.
                    DisplayStats(nInput, True)
                Else
                    ctlHistoPlot1.CenterLabel = True
                    ctlHistoPlot1.LabelMessage = "Select an Input"
                    ctlHistoPlot1.Clear = True
                End If

                ctlHistoPlot1.Hide()
                ctlCurvePlot1.Show()

            Case REGRESSION
                Dim afRegTargets() As Single
                Dim fMinTarget As Single
                Dim nTarget As Integer
                Dim fMaxTarget As Single

                ctlCurvePlot1.Hide()
                ctlHistoPlot1.Show()
                ctlHistoPlot1.Clear = False

                If nInput > 0 Then
                    ctlHistoPlot1.CenterLabel = False
                    ' tStats is filled only for data-mining networks, the only ones that list this
                    ' plot. Averages are copied to slots 1..Length, leaving slot 0 at 0 to match
                    ' the 1-based layout.
                    ReDim afRegTargets(tStats.afAvg.Length)
                    fMinTarget = Single.PositiveInfinity
                    fMaxTarget = Single.NegativeInfinity

                    For nTarget = 0 To tStats.afAvg.Length - 1
                        afRegTargets(nTarget + 1) = tStats.afAvg(nTarget)
                        fMinTarget = Math.Min(fMinTarget, afRegTargets(nTarget + 1))
                        fMaxTarget = Math.Max(fMaxTarget, afRegTargets(nTarget + 1))
                    Next
                    ' A maximum of exactly 0, for example when all averages are 0, is raised to
                    ' 0.0001 so the scale is never zero.
                    If fMaxTarget = 0 Then fMaxTarget = 0.0001

                    ctlHistoPlot1.Initialize("Average Target", "Average Target", TL("Input " & nInput), afRegTargets, afRegTargets, mbShowLong, False, nType, True, True, fMaxTarget, fMaxTarget, fMinTarget, fMinTarget, False, False)
                Else
                    ctlHistoPlot1.CenterLabel = True
                    ctlHistoPlot1.LabelMessage = "Select an Input"
                    ctlHistoPlot1.Clear = True
                End If

                ctlHistoPlot1.Refresh()

        End Select
    End Sub
#End Region

#Region "Input Pruning"

    ''' <summary>
    ''' Grays out in the editor the inputs that the thresholds mark for removal; before analysis the
    ''' list is Nothing.
    ''' </summary>
    Private Sub ApplyParameters()
        Dim anSelect() As Integer

        anSelect = GetInputListByParams()
        ctlAIEditor1.GrayOutInputs(anSelect)
    End Sub

    ''' <summary>
    ''' An input of the shown direction is flagged when min ≤ Low, max &lt; High, or max−min &lt;
    ''' Delta. With 40/60/20, min 45 and max 70 is kept; max 58 is flagged; min 50 and max 65 is
    ''' flagged because its range of 15 is below 20. Returns Nothing when not analyzed, when any box
    ''' is non-numeric, or when no input is flagged.
    ''' </summary>
    Private Function GetInputListByParams() As Integer()
        Dim nCount As Integer
        Dim afMin() As Single
        Dim afMax() As Single
        Dim anList() As Integer


        If Not CBool(IIf(mbShowLong, mbLongAnalyzed, mbShortAnalyzed)) Then Return Nothing

        Dim nInput As Integer
        Dim nMinParam As Integer
        Dim nMaxParam As Integer
        Dim nDeltaMaxParam As Integer
        Dim tInput As TypeInput

        If Not IsNumeric(maoRangeEdit(0).Text) Then Return Nothing
        nMinParam = CInt(maoRangeEdit(0).Text)

        If Not IsNumeric(maoRangeEdit(1).Text) Then Return Nothing
        nMaxParam = CInt(maoRangeEdit(1).Text)

        If Not IsNumeric(maoRangeEdit(2).Text) Then Return Nothing
        nDeltaMaxParam = CInt(maoRangeEdit(2).Text)

        afMin = IIf(mbShowLong, mafLongMinScore, mafShortMinScore)
        afMax = IIf(mbShowLong, mafLongMaxScore, mafShortMaxScore)

        For nInput = 1 To mcolInputs.Count
            tInput = CType(mcolInputs.Item(nInput), TypeInput)
            If IIf(mbShowLong, tInput.nSignal <> modAITypes.enuAISignalType.enuShort, tInput.nSignal <> modAITypes.enuAISignalType.enuLong) Then
                If (afMin(nInput) <= nMinParam) OrElse (afMax(nInput) < nMaxParam) OrElse (afMax(nInput) - afMin(nInput) < nDeltaMaxParam) Then
                    ReDim Preserve anList(nCount)
                    anList(nCount) = nInput
                    nCount += 1
                End If
            End If
        Next

        Return anList

    End Function

    ''' <summary>
    ''' Maps an input number to its 1-based column among the shown direction's inputs; DisplayStats
    ''' subtracts 1. In long view, with inputs 1 (long), 2 (short) and 3 (both), input 3 gives 2.
    ''' Returns 0 when nothing matches.
    ''' </summary>
    Private Function GetNetworkIndex(ByVal nIndex As Integer) As Integer
        Dim nNetworkIndex As Integer
        Dim tInput As TypeInput

        For i As Integer = 1 To mcolInputs.Count
            tInput = CType(mcolInputs.Item(i), TypeInput)
            If IIf(mbShowLong, tInput.nSignal <> modAITypes.enuAISignalType.enuShort, tInput.nSignal <> modAITypes.enuAISignalType.enuLong) Then
                If tInput.nNumber > nIndex Then Return nNetworkIndex
                nNetworkIndex += 1
            End If
            ' An input of the other direction whose number reaches nIndex stops the search at the
            ' count reached so far.
            If tInput.nNumber >= nIndex Then
                Return nNetworkIndex
            End If
        Next
    End Function
#End Region

    ''' <summary>
    ''' Accepts any positive number and returns it through nNumSamples; otherwise it shows a message
    ''' and returns False. CInt rounds fractions, so 2.5 becomes 2.
    ''' </summary>
    Private Function ValidateNumSamples(ByRef nNumSamples As Integer) As Boolean
        Dim sCaption As String

        sCaption = TL("NN Post-Training Analysis")
        If txtNumSamples.Text.Length = 0 Then nNumSamples = 100000
        If Not IsNumeric(txtNumSamples.Text) OrElse CSng(txtNumSamples.Text) <= 0 Then MsgBox(TL("The 'Number of Samples' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, sCaption) : Return False
        nNumSamples = CInt(txtNumSamples.Text)
        Return True
    End Function

#Region "Input Removal"
    ''' <summary>
    ''' The editor drops the inputs, mcolInputs is refreshed from the editor, and the editor is
    ''' reloaded from the refreshed collection, in that order.
    ''' </summary>
    Private Sub RemoveInputList(ByVal anInputList() As Integer)
        ctlAIEditor1.RemoveInputs(anInputList, mbShowLong)
        ctlAIEditor1.GetValues(mcolInputs)
        ctlAIEditor1.InitData(mcolInputs, mbShowLong)
    End Sub
#End Region

    ''' <summary>
    ''' Hands the edited inputs and both networks back to the caller. A direction without a network
    ''' leaves the caller's reference unchanged.
    ''' </summary>
    Public Sub GetValues(ByRef colInputs As Collection, ByRef oLongNN As VTNeuralNetworkSolver110.CNeuralNetwork, ByRef oShortNN As VTNeuralNetworkSolver110.CNeuralNetwork)
        ctlAIEditor1.GetValues(colInputs)
        If Not moLongNN Is Nothing Then oLongNN = moLongNN
        If Not moShortNN Is Nothing Then oShortNN = moShortNN
    End Sub

    ''' <summary>
    ''' Default indexed property: True for a direction that had no network or was reset here, so the
    ''' caller can tell which network must be retrained.
    ''' </summary>
    Default Friend ReadOnly Property NNReset(ByVal bLong As Boolean) As Boolean
        Get
            If bLong Then
                Return mbLongReset
            Else
                Return mbShortReset
            End If
        End Get
    End Property

End Class

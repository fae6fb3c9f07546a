' Shows and edits the scoring settings of a neural-network strategy block: long and short cutoffs,
' an ignore-samples count, a cluster method and a filter type, next to the stored long and short
' network information and the training and validation certainty curves for a chosen symbol, date
' and individual. A caller must run Initialize before showing the form. Initialize copies the
' settings into fields, fills the selection lists from the Jet database at msPath and draws the
' current network. After an OK close the caller reads the edited values back through GetValues and
' the NNResetLong and NNResetShort properties. Picking a symbol, date or individual updates the
' shared msSymbol, mdDate and mnIndividual fields, then redraws the info, the curves and the
' Analyze button state. When a parameter delegate is supplied, the form only displays values, and
' clicks on the parameter fields pass that parameter's name to the delegate instead.
Imports ZenveLor
Imports VelnoMex
Imports VTReportingEngine110
Imports VTVBA110
Imports VTDataStoreAPI110
Imports VTGeneticAlgorithmSolver110
Imports VTNeuralNetworkSolver110
Imports VTConsensusMatrixSolver110
Imports System.IO
Imports System.Runtime.InteropServices

Friend Class frmBlockScore
    Inherits frmBase

	''' <summary>
	''' Database path of the block: every CADOConnection here uses it as its data source, and
	''' cmdDeleteLog_Click builds the log file names from it.
	''' </summary>
	Private msPath As String
    ''' <summary>
    ''' Identifies this block's rows when networks are queried and its section of the settings read
    ''' through CIni; it is also appended to the log file names.
    ''' </summary>
    Private msUniqueID As String
    Private msVBABaseName As String
	
	Private mdsData As DataSet
    Private mdtSystemParams As DataTable

    ''' <summary>
    ''' Input collection handed to the AI editor and to both settings dialogs; when it is empty, the
    ''' symbol, date and individual lists are not filled.
    ''' </summary>
    Private mcolInputs As Collection
    Private moStopNBar As CStopBase
    Private moStopNPP As CStopBase
    Private mnTargetType As CNeuralNetwork.enuTargetType
	''' <summary>
	''' Flags set by the settings and analysis dialogs and later returned through GetValues.
	''' </summary>
	Private mbRetrain As Boolean
    Private mbCollect As Boolean
	''' <summary>
	''' Combined with Or after each dialog, so once a reset is reported it stays True while the form
	''' lives; cmdAnalyze_Click saves that side's inputs when it is set, and the NNReset properties
	''' expose it to the caller.
	''' </summary>
	Private mbNNResetLong As Boolean
    Private mbNNResetShort As Boolean

    Private mbShowLong As Boolean
    ''' <summary>
    ''' The long network's Global, Dynamic and Cluster flags decide which selection lists apply;
    ''' several methods dereference it without a check, so Initialize must receive a non-Nothing
    ''' value.
    ''' </summary>
    Private moLongNN As CNeuralNetwork
    Private moShortNN As CNeuralNetwork
    ''' <summary>
    ''' Current selection shared by the list handlers, DisplayNNInfo, DisplayCurves and GetValues;
    ''' mnIndividual is zero-based, while lstIndividual shows one-based numbers.
    ''' </summary>
    Private msSymbol As String
    Private mdDate As Date
    Private mnIndividual As Integer

    Private mbExtraTargets As Boolean
	Private mfParameter As Single
	Private msVBATargetLong As String
	Private msVBATargetShort As String
	''' <summary>
	''' Kept False while Initialize fills the lists, so SelectedIndexChanged events raised during
	''' filling do not redraw with half-set state.
	''' </summary>
	Private mbInitialized As Boolean
    ''' <summary>
    ''' Filter type given to Initialize; True matches list index 1 ("Target") and False matches
    ''' index 0 ("Score").
    ''' </summary>
    Private mbTargetCutoff As Boolean
	Private mnClusterMethod As CBlockScoring.enuClusterMethod
    ''' <summary>
    ''' When not Nothing, the form works as a parameter picker: editing is locked and MouseUp on a
    ''' parameter field calls this delegate.
    ''' </summary>
    Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

	''' <summary>
	''' Created in code rather than by the designer; InitializeNSComponents places it over the
	''' lblctlAIEditor placeholder.
	''' </summary>
	Friend ctlAIEditor1 As New ctlAIEditor
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The icon is read from the Bitmaps folder under AppPath; a missing file makes the Icon
        ' constructor throw, so the form cannot be created.
        Me.Icon = New Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub

    Protected Overrides Sub InitializeNSComponents()
        ' The placeholder label is passed in so the plot takes its size from it.
        ctlCurvePlot1.SetControlSize(lblctlCurvePlot1)

        ' Parent, size, location, anchor and dock are copied from the placeholder label, so the
        ' editor sits exactly where the designer label is and resizes the same way.
        ctlAIEditor1.Parent = lblctlAIEditor.Parent
        ctlAIEditor1.Width = lblctlAIEditor.Width
        ctlAIEditor1.Height = lblctlAIEditor.Height
        ctlAIEditor1.Location = lblctlAIEditor.Location
        ctlAIEditor1.Anchor = lblctlAIEditor.Anchor
        ctlAIEditor1.Dock = lblctlAIEditor.Dock

    End Sub
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("NN Score")
        fraFilter.Text = TL("Filter")
        fraNNInfo.Text = TL("NN Information")
        fraFitnessResults.Text = TL("Certainty Results")
        lblCutoff.Text = TL("Use signals with")
        lblGreater.Text = TL(">=")

        ' With a delegate present, nothing is edited, so OK becomes Close and Cancel and Analyze
        ' are hidden; without one, the usual OK and Cancel captions apply.
        If mdelAddParam Is Nothing Then
            cmdOK.Text = TL("&OK")
            cmdCancel.Text = TL("&Cancel")
        Else
            cmdOK.Text = TL("&Close")
            cmdCancel.Visible = False
            cmdAnalyze.Visible = False
        End If

        cmdEditSettings.Text = TL("&Settings")

        Me.ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        Me.ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        Me.ToolTip1.SetToolTip(cmdEditSettings, TL("Edit the settings of the Neural Network."))

    End Sub

    Private Sub cmdDeleteLog_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDeleteLog.Click
        Const PROC_NAME As String = "cmdDeleteLog_Click"
        Dim sEstimationPath As String = String.Empty
		
		Try
			
			' Example: msPath "D:\x\Run.mdb" with msUniqueID "7" gives "D:\x\Run_7", and the files
			' checked are "D:\x\Run_7-L.txt" and "D:\x\Run_7-S.txt".
			Dim sBasePath = System.IO.Path.GetDirectoryName(msPath) & "\" & System.IO.Path.GetFileNameWithoutExtension(msPath) & "_" & msUniqueID
			
			' Each file is deleted only if present, so one side's log can be missing without the
			' other being skipped.
			If FileExists(sBasePath & "-L.txt") Then
				File.Delete(sBasePath & "-L.txt")
			End If
			
			If FileExists(sBasePath & "-S.txt") Then
				File.Delete(sBasePath & "-S.txt")
			End If
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
		End Try
		
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Const PROC_NAME As String = "cmdOK_Click"
        Dim sEstimationPath As String = String.Empty

        Try

            ' In read-only mode the Load handler has relabelled this button Cancel, so the click
            ' returns Cancel; setting DialogResult on a modal form also closes it.
            If mbBlockReadOnly Then
                'A cancel
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub

            ElseIf Not mdelAddParam Is Nothing Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Me.Close()

            Else
                ' ValidateInput shows its own message on failure, and the form stays open so the
                ' user can correct the field.
                If ValidateInput() Then
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub frmBlockScore_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Const PROC_NAME As String = "frmBlockScore_Load"
        Dim sEstimationPath As String = String.Empty

        Try

            ' Read-only mode leaves only this one button, which now cancels; settings and analysis
            ' cannot be reached.
            If mbBlockReadOnly Then
                cmdOK.Text = TL("Cancel")
                cmdCancel.Visible = False
                cmdAnalyze.Visible = False
                cmdEditSettings.Visible = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Const PROC_NAME As String = "cmdCancel_Click"
        Dim sEstimationPath As String = String.Empty

        Try

            Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub cmdEditSettings_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEditSettings.Click
        Const PROC_NAME As String = "cmdEditSettings_Click"
        Dim sEstimationPath As String = String.Empty

        Try
            ' The settings dialog receives every current value, and on OK GetValues writes the
            ' edited ones back into these same fields through ByRef arguments.
            Dim OFrmScoreSettings As New frmBlockScoring
            OFrmScoreSettings.BlockReadOnly = Me.BlockReadOnly
            OFrmScoreSettings.Initialize(msPath, msUniqueID, mcolInputs, moStopNBar, moStopNPP, mnTargetType, mbRetrain, mbShowLong, moLongNN, moShortNN, msVBABaseName, mbExtraTargets, mfParameter, msVBATargetLong, msVBATargetShort, mbCollect, mdelAddParam)
            If OFrmScoreSettings.ShowDialog() = Windows.Forms.DialogResult.OK Then
                OFrmScoreSettings.GetValues(mcolInputs, moStopNBar, moStopNPP, mnTargetType, mbRetrain, mbShowLong, moLongNN, moShortNN, mfParameter, msVBATargetLong, msVBATargetShort, mbCollect)

                ' The editor is rebuilt because the settings dialog may have replaced the input
                ' collection.
                ctlAIEditor1.Initialize(mcolInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", True, modAITypes.enuAIType.enuNeuralNetwork, False, False, True, False, Nothing)

                ' The current selection is passed back in, so the lists keep it when it is still
                ' available.
                If mcolInputs.Count > 0 Then
                    InitSymbols(msSymbol)
                    InitDates(mdDate)
                    InitIndividuals(mnIndividual)
                End If

                ' Info, curves and the Analyze state are redrawn, since the networks may have
                ' changed.
                DisplayNNInfo(msSymbol, mdDate, mnIndividual)
                DisplayCurves(msSymbol, mdDate, mnIndividual)
                EnablePostTrainingAnalisis()
            End If
            ' Reset flags are merged whether the dialog returned OK or not.
            mbNNResetLong = mbNNResetLong Or OFrmScoreSettings.NNReset
            mbNNResetShort = mbNNResetShort Or OFrmScoreSettings.NNReset
            OFrmScoreSettings.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub cmdAnalyze_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAnalyze.Click
        Const PROC_NAME As String = "cmdAnalyze_Click"
        Dim sEstimationPath As String = String.Empty

        Try
            Dim bLongTarget As Boolean
            Dim bShortTarget As Boolean
            Dim bLongHasNN As Boolean
            Dim bShortHasNN As Boolean
            Dim bLongNNExists As Boolean
            Dim bLongFitnessExists As Boolean
            Dim bShortNNExists As Boolean
            Dim bShortFitnessExists As Boolean
            ' Stays at this default for networks that are not dynamic; only the dynamic case below
            ' computes a target date.
            Dim dTargetDate As Date = #1/1/1970#

            ' Fresh long and short networks are loaded from disk for the analysis, separate from
            ' moLongNN and moShortNN.
            Dim oScoring As New CBlockScoring
            Dim oNNL As New CNeuralNetwork
            Dim oNNS As New CNeuralNetwork

            Dim oIni As CIni = New CIni(msPath, msUniqueID)

            oNNL.Path = msPath
            ' The third argument selects the long (True) or short (False) settings from the same
            ' CIni.
            oScoring.LoadINISettings(oNNL, oIni, True)
            ' The return value says whether the network was loaded; the two ByRef flags report
            ' whether a stored network and fitness data exist for this symbol, date and
            ' individual.
            bLongHasNN = oNNL.LoadNetwork(True, msUniqueID, msSymbol, mdDate, mnIndividual, modAIUtils.GetInputTypes(mcolInputs, True), bLongNNExists, bLongFitnessExists)

            oNNS.Path = msPath
            oScoring.LoadINISettings(oNNS, oIni, False)
            bShortHasNN = oNNS.LoadNetwork(False, msUniqueID, msSymbol, mdDate, mnIndividual, modAIUtils.GetInputTypes(mcolInputs, False), bShortNNExists, bShortFitnessExists)

            oIni.Dispose()
            oIni = Nothing

            ' Analysis opens only when at least one side has a loaded or stored network; otherwise
            ' the click does nothing.
            If Not (bLongHasNN Or bShortHasNN Or bLongNNExists Or bShortNNExists) Then Exit Sub

            ' Target date = selected date minus BarsPriorTo days; for example, BarsPriorTo 5 gives
            ' a date five days before mdDate.
            If moLongNN.Dynamic Then dTargetDate = mdDate.Subtract(TimeSpan.FromDays(moLongNN.BarsPriorTo))

            Dim OFrmScoreAnalysis As New frmBlockScoreAnalysis
            OFrmScoreAnalysis.Initialize(mcolInputs, msPath, msUniqueID, msVBABaseName, bLongNNExists, bShortNNExists, bLongHasNN, bShortHasNN, oNNL, oNNS, (bLongHasNN And bLongNNExists), msSymbol, dTargetDate, mdDate, mnIndividual, mbExtraTargets)
            OFrmScoreAnalysis.ShowDialog()
            ' Inputs and both networks are taken back from the analysis dialog whatever way it was
            ' closed.
            OFrmScoreAnalysis.GetValues(mcolInputs, moLongNN, moShortNN)
            OFrmScoreAnalysis.Dispose()

            ' True asks for the long side's reset and False for the short side's; each result is
            ' merged with Or like the settings dialog's flag.
            mbNNResetLong = mbNNResetLong Or OFrmScoreAnalysis.NNReset(True)
            mbNNResetShort = mbNNResetShort Or OFrmScoreAnalysis.NNReset(False)

            ' The editor is rebuilt because the analysis may have changed the inputs.
            ctlAIEditor1.Initialize(mcolInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", True, modAITypes.enuAIType.enuNeuralNetwork, False, False, True, False, Nothing)

            oIni = New CIni(msPath, msUniqueID)
            ' Only a side marked as reset has its input list written under Settings, so the stored
            ' inputs match the network the analysis left behind.
            If mbNNResetLong Then oIni.SaveData("Settings", "InputsLong", moLongNN.Inputs)
            If mbNNResetShort Then oIni.SaveData("Settings", "InputsShort", moShortNN.Inputs)
            oIni.Dispose()
            oIni = Nothing

            DisplayNNInfo(msSymbol, mdDate, mnIndividual)
            DisplayCurves(msSymbol, mdDate, mnIndividual)
            EnablePostTrainingAnalisis()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub lstSymbol_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstSymbol.SelectedIndexChanged
        Const PROC_NAME As String = "lstSymbol_SelectedIndexChanged"
        Dim sEstimationPath As String = String.Empty

        Try

            ' Ignores the events raised while Initialize fills the list.
            If Not mbInitialized Then Exit Sub

            ' The selection is stored before redrawing, because DisplayNNInfo, DisplayCurves and
            ' GetValues all read these fields.
            msSymbol = lstSymbol.SelectedItem
            DisplayNNInfo(msSymbol, mdDate, mnIndividual)
            DisplayCurves(msSymbol, mdDate, mnIndividual)
            EnablePostTrainingAnalisis()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub lstDate_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstDate.SelectedIndexChanged
        Const PROC_NAME As String = "lstDate_SelectedIndexChanged"
        Dim sEstimationPath As String = String.Empty

        Try

            If Not mbInitialized Then Exit Sub

            ' Items are stored as Date strings, and this assignment converts the selected string
            ' back to a Date.
            mdDate = lstDate.SelectedItem
            DisplayNNInfo(msSymbol, mdDate, mnIndividual)
            DisplayCurves(msSymbol, mdDate, mnIndividual)
            EnablePostTrainingAnalisis()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub lstIndividual_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstIndividual.SelectedIndexChanged
        Const PROC_NAME As String = "lstIndividual_SelectedIndexChanged"
        Dim sEstimationPath As String = String.Empty

        Try

            If Not mbInitialized Then Exit Sub

            ' The list shows one-based numbers, while networks are addressed zero-based: item "3"
            ' becomes individual 2.
            mnIndividual = CInt(lstIndividual.SelectedItem) - 1
            DisplayNNInfo(msSymbol, mdDate, mnIndividual)
            DisplayCurves(msSymbol, mdDate, mnIndividual)
            EnablePostTrainingAnalisis()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub txtLongCutoff_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles txtLongCutoff.MouseUp
        Const PROC_NAME As String = "txtLongCutoff_MouseUp"
        Dim sEstimationPath As String = String.Empty
        Dim vParams() As String

        Try

            ' Outside parameter-picker mode a click on the field only edits it.
            If mdelAddParam Is Nothing Then Exit Sub

            ' The third element carries the parameter name; the field type tells the delegate to
            ' treat it as a Single.
            vParams = New String() {Nothing, Nothing, "Long Cutoff"}
            mdelAddParam.Invoke(vParams, enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub txtShortCutoff_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles txtShortCutoff.MouseUp
        Const PROC_NAME As String = "txtShortCutoff_MouseUp"
        Dim sEstimationPath As String = String.Empty
        Dim vParams() As String

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            ' Same as the long cutoff, but registered under the short cutoff name.
            vParams = New String() {Nothing, Nothing, "Short Cutoff"}
            mdelAddParam.Invoke(vParams, enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub
    Private Sub txtIgnore_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles txtIgnore.MouseUp
        Const PROC_NAME As String = "txtIgnore_MouseUp"
        Dim sEstimationPath As String = String.Empty
        Dim vParams() As String

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            ' Registered with the Long field type because the ignore count is a whole number.
            vParams = New String() {Nothing, Nothing, "Ingore Samples"}
            mdelAddParam.Invoke(vParams, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub lstClusterMethod_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstClusterMethod.SelectedIndexChanged
        Const PROC_NAME As String = "lstClusterMethod_SelectedIndexChanged"
        Dim sEstimationPath As String = String.Empty

        Try

            ' In parameter-picker mode the selection is put back to the value given to Initialize,
            ' so a click picks the parameter instead of changing it.
            If mdelAddParam Is Nothing Then Exit Sub
            lstClusterMethod.SelectedIndex = mnClusterMethod

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub lstFilterType_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstFilterType.SelectedIndexChanged
        Const PROC_NAME As String = "lstFilterType_SelectedIndexChanged"
        Dim sEstimationPath As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then Exit Sub
            ' Restores the filter type from mbTargetCutoff: True selects index 1 and False selects
            ' index 0.
            lstFilterType.SelectedIndex = IIf(mbTargetCutoff, 1, 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    Private Sub lstClusterMethod_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lstClusterMethod.MouseUp
        Const PROC_NAME As String = "lstClusterMethod_MouseUp"
        Dim sEstimationPath As String = String.Empty
        Dim vParams() As String

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            ' A click on the cluster list registers it as a whole-number parameter.
            vParams = New String() {Nothing, Nothing, "Cluster Method"}
            mdelAddParam.Invoke(vParams, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub


    Private Sub lstFilterType_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles lstFilterType.MouseUp
        Const PROC_NAME As String = "lstFilterType_MouseUp"
        Dim sEstimationPath As String = String.Empty
        Dim vParams() As String

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            ' A click on the filter-type list registers it as a whole-number parameter.
            vParams = New String() {Nothing, Nothing, "Filter Type"}
            mdelAddParam.Invoke(vParams, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEstimationPath)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sEstimationPath, True)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the form's state and must run before ShowDialog. Fields are set first, then the lists
    ''' are filled and the network is drawn, and only then is mbInitialized set, so list events
    ''' during filling are ignored. A parameter delegate switches the form to picker mode.
    ''' </summary>
    Public Sub Initialize(ByVal sPath As String, _
                          ByVal sUniqueID As String, _
                          ByVal colInputs As Collection, _
                          ByVal oStopNBar As CStopBase, _
                          ByVal oStopNPP As CStopBase, _
                          ByVal nTargetType As CNeuralNetwork.enuTargetType, _
                          ByVal bRetrain As Boolean, _
                          ByVal fLongCutoff As Single, _
                          ByVal fShortCutoff As Single, _
                          ByVal bShowLong As Boolean, _
                          ByVal oLongNN As CNeuralNetwork, _
                          ByVal oShortNN As CNeuralNetwork, _
                          ByVal sVBABaseName As String, _
                          ByVal sSelectedSymbol As String, _
                          ByVal dSelectedDate As Date, _
                          ByVal nSelectedIndividual As Integer, _
                          ByVal nIgnoreSamples As Integer, _
                          ByVal bLogScore As Boolean, _
                          ByVal bExtraTargets As Boolean, _
                          ByVal fParameter As Single, _
                          ByVal sVBATargetLong As String, _
                          ByVal sVBATargetShort As String, _
                          ByVal bCollect As Boolean, _
                          ByVal bTargetCutoff As Boolean, _
                          ByVal fTickMultiplier As Single, _
                          ByVal nClusterMethod As CBlockScoring.enuClusterMethod, _
                          ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        ' Stored first because the rest of this method and the event handlers branch on it.
        mdelAddParam = delAddParam

        mbInitialized = False

        msPath = sPath
        msUniqueID = sUniqueID

        mcolInputs = colInputs
        moStopNBar = oStopNBar
        moStopNPP = oStopNPP
        mnTargetType = nTargetType
        mbRetrain = bRetrain

        mbShowLong = bShowLong
        moLongNN = oLongNN
        moShortNN = oShortNN

        msVBABaseName = sVBABaseName

        ' The selection is cleared before the Init methods set it; with no inputs it keeps the
        ' defaults: Nothing, Date.MinValue and individual 0.
        msSymbol = Nothing
        mdDate = Nothing
        mnIndividual = Nothing

        mbExtraTargets = bExtraTargets
		mfParameter = fParameter
		msVBATargetLong = sVBATargetLong
		msVBATargetShort = sVBATargetShort
        mbCollect = bCollect
        mbTargetCutoff = bTargetCutoff
        mnClusterMethod = nClusterMethod

        ' Picker mode disables Settings and gives the parameter fields a hand cursor to show they
        ' are clickable.
        If Not mdelAddParam Is Nothing Then
            cmdEditSettings.Enabled = False
            lstClusterMethod.Cursor = Cursors.Hand
            lstFilterType.Cursor = Cursors.Hand
            txtLongCutoff.Cursor = Cursors.Hand
            txtShortCutoff.Cursor = Cursors.Hand
            txtIgnore.Cursor = Cursors.Hand
        End If

        ' The tick-multiplier controls are always hidden here, yet their text is still set,
        ' checked by ValidateInput and returned by GetValues.
        lblTickMultiplier.Visible = False
        txtTickMultiplier.Visible = False

        ' The integer is converted to text implicitly; GetValues converts it back.
        txtIgnore.Text = nIgnoreSamples

        ctlAIEditor1.Initialize(colInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", True, modAITypes.enuAIType.enuNeuralNetwork, False, False, True, False, Nothing)

        txtLongCutoff.Text = fLongCutoff.ToString
        txtShortCutoff.Text = fShortCutoff.ToString
        txtTickMultiplier.Text = fTickMultiplier.ToString

        ' The delete-log button is only offered when score logging is on.
        cmdDeleteLog.Visible = bLogScore

        ' Must run after moLongNN is set, because InitClusterMethod reads its Cluster flag.
        InitClusterMethod(nClusterMethod)
        InitFilterType(bTargetCutoff)

        ' The lists are only filled when there are inputs, matching the check in
        ' cmdEditSettings_Click.
        If colInputs.Count > 0 Then
            InitSymbols(sSelectedSymbol)
            InitDates(dSelectedDate)
            InitIndividuals(nSelectedIndividual)
        End If

        DisplayNNInfo(msSymbol, mdDate, mnIndividual)
        DisplayCurves(msSymbol, mdDate, mnIndividual)

        ' Set only after all lists are filled, so later user selections trigger redraws.
        mbInitialized = True

        ' Runs after the flag is set and after the lists hold their selections, because the
        ' Analyze rule checks the list indexes.
        EnablePostTrainingAnalisis()

        ' Runs after the Init methods, which may have enabled these frames, so picker mode always
        ' ends with the selections locked.
        If Not mdelAddParam Is Nothing Then
            fraDynamic.Enabled = False
            fraIndividual.Enabled = False
            fraSymbol.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Index 0 is "Score" and index 1 is "Target"; ValidateInput and GetValues both treat index 1
    ''' as the target filter.
    ''' </summary>
    Private Sub InitFilterType(ByVal bTargetCutoff As Boolean)

        lstFilterType.Items.Clear()
        lstFilterType.Items.Add("Score")
        lstFilterType.Items.Add("Target")
        lstFilterType.SelectedIndex = IIf(bTargetCutoff, 1, 0)

    End Sub

    ''' <summary>
    ''' The enum value is used directly as the list index here and read back as the enum in
    ''' GetValues, so the item order must follow the enum's numbering.
    ''' </summary>
    Private Sub InitClusterMethod(ByVal nClusterMethod As CBlockScoring.enuClusterMethod)

        lstClusterMethod.Items.Clear()
        lstClusterMethod.Items.Add("Average")
        lstClusterMethod.Items.Add("Minimum")
        lstClusterMethod.Items.Add("Maximum")
        lstClusterMethod.SelectedIndex = nClusterMethod

        ' The cluster method only applies to clustered networks, so the list is disabled
        ' otherwise.
        lstClusterMethod.Enabled = moLongNN.Cluster

    End Sub
	
    ''' <summary>
    ''' Fills the symbol list from the networks trained for this block. The frame stays disabled
    ''' unless symbols are returned, and global networks get no symbol list at all.
    ''' </summary>
    Private Sub InitSymbols(ByVal sSelectedSymbol As String)
		
        Dim sSymbols() As String
        Dim sSymbol As String

        fraSymbol.Enabled = False

        ' A network without a path has nothing to query.
        If moLongNN.Path Is Nothing Then Exit Sub

        If Not moLongNN.Global Then
			
			Dim oConn As CADOConnection
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			oConn.Open()
			
			lstSymbol.Items.Clear()
			' Asks for the symbol list only; the date and individual outputs are passed as
			' Nothing.
			If moLongNN.GetTrainedNets(oConn, msUniqueID, CNeuralNetwork.enuNetworkType.enuSymbol, sSymbols, Nothing, Nothing) Then
				
				msSymbol = sSelectedSymbol
				
				If Not sSymbols Is Nothing Then
					
					fraSymbol.Enabled = True
					
					For Each sSymbol In sSymbols
						lstSymbol.Items.Add(sSymbol)
					Next
					
					' With no selected symbol, the first returned symbol is used; an empty array
					' leaves msSymbol empty.
					If msSymbol Is Nothing OrElse msSymbol.Length = 0 Then
						If sSymbols.Length > 0 Then
							msSymbol = sSymbols(0)
						End If
					End If
					
				End If
				
				' After Initialize has finished, this assignment raises SelectedIndexChanged,
				' which redraws for the chosen symbol.
				lstSymbol.SelectedItem = msSymbol
				
			End If
			
			oConn.Close()
			oConn.Dispose()
			
		End If
		
	End Sub
	
    ''' <summary>
    ''' Fills the date list, but only for dynamic networks. Dates are shown and matched as
    ''' Date.ToString text, so the selected date is found only if its string form equals an entry.
    ''' </summary>
    Private Sub InitDates(ByVal dSelectedDate As Date)
		
        Dim dDates() As Date
        Dim dDate As Date
        Dim oConn As CADOConnection

        fraDynamic.Enabled = False

        If moLongNN.Path Is Nothing Then Exit Sub

        If moLongNN.Dynamic Then

            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            lstDate.Items.Clear()
            If moLongNN.GetTrainedNets(oConn, msUniqueID, CNeuralNetwork.enuNetworkType.enuDate, Nothing, dDates, Nothing) Then

                ' The requested date is tried first and replaced below if the list does not
                ' contain it.
                mdDate = dSelectedDate

                If Not dDates Is Nothing Then

                    fraDynamic.Enabled = True

                    For Each dDate In dDates
                        lstDate.Items.Add(dDate.ToString)
                    Next

                End If

                lstDate.SelectedItem = mdDate.ToString
                ' When the requested date is not listed, the last entry is used; the string item
                ' is converted back to a Date on assignment.
                If lstDate.SelectedItem Is Nothing AndAlso _
                        lstDate.Items.Count > 0 Then

                    mdDate = lstDate.Items(lstDate.Items.Count - 1)
                End If
                lstDate.SelectedItem = mdDate.ToString

            End If

            oConn.Close()
            oConn.Dispose()

        End If

    End Sub

	''' <summary>
	''' Fills the individual list for clustered networks, with numbers sorted ascending and shown
	''' one-based: stored individuals {2, 0, 5} appear as "1", "3" and "6".
	''' </summary>
	Private Sub InitIndividuals(ByVal nSelectedIndividual As Integer)
		
        Dim nIndividuals() As Integer
        Dim nIndividual As Integer
        Dim oConn As CADOConnection

        fraIndividual.Enabled = False

        If moLongNN.Path Is Nothing Then Exit Sub
		
		If moLongNN.Cluster Then
			
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			oConn.Open()
			
			lstIndividual.Items.Clear()
            If moLongNN.GetTrainedNets(oConn, msUniqueID, CNeuralNetwork.enuNetworkType.enuIndividual, Nothing, Nothing, nIndividuals) Then
				
				' mnIndividual takes the requested value even when the list has no matching entry.
				mnIndividual = nSelectedIndividual
				
				If Not nIndividuals Is Nothing Then
					
					' The array is sorted in place so the list reads in ascending order whatever
					' order GetTrainedNets returned.
					System.Array.Sort(nIndividuals)
					
					fraIndividual.Enabled = True
					
					For Each nIndividual In nIndividuals
						lstIndividual.Items.Add((nIndividual + 1).ToString)
					Next
					
					lstIndividual.SelectedItem = (nSelectedIndividual + 1).ToString
					
				End If
				
			End If
			
			oConn.Close()
			oConn.Dispose()
			
		End If
		
	End Sub
	
    ''' <summary>
    ''' Returns the edited state through ByRef arguments. The cutoff, ignore and tick-multiplier
    ''' texts are converted to numbers implicitly, so a text that is not numeric throws; callers
    ''' should read values only after an OK close, which requires ValidateInput to pass.
    ''' </summary>
    Public Sub GetValues(ByRef colInputs As Collection, _
                         ByRef oStopNBar As CStopBase, _
                         ByRef oStopNPP As CStopBase, _
                         ByRef nTargetType As CNeuralNetwork.enuTargetType, _
                         ByRef bRetrain As Boolean, _
                         ByRef fLongCutoff As Single, _
                         ByRef fShortCutoff As Single, _
                         ByRef bShowLong As Boolean, _
                         ByRef oLongNN As CNeuralNetwork, _
                         ByRef oShortNN As CNeuralNetwork, _
                         ByRef sSelectedSymbol As String, _
                         ByRef nIgnoreSamples As Integer, _
                         ByRef sVBATargetLong As String, _
                         ByRef sVBATargetShort As String, _
                         ByRef bCollect As Boolean, _
                         ByRef bTargetCutoff As Boolean, _
                         ByRef fTickMultiplier As Single, _
                         ByRef dSelectedDate As Date, _
                         ByRef nSelectedIndividual As Integer, _
                         ByRef nClusterMethod As CBlockScoring.enuClusterMethod)

        colInputs = mcolInputs
        oStopNBar = moStopNBar
        oStopNPP = moStopNPP
        nTargetType = mnTargetType
        bRetrain = mbRetrain

        ' Implicit conversion from the text box: "55.5" becomes 55.5.
        fLongCutoff = txtLongCutoff.Text
        fShortCutoff = txtShortCutoff.Text
        bShowLong = mbShowLong
        oLongNN = moLongNN
        oShortNN = moShortNN
        sSelectedSymbol = msSymbol
        nIgnoreSamples = txtIgnore.Text
		sVBATargetLong = msVBATargetLong
		sVBATargetShort = msVBATargetShort
        bCollect = mbCollect
        ' Index 1 ("Target") maps to True, and any other index to False.
        bTargetCutoff = (lstFilterType.SelectedIndex = 1)
        fTickMultiplier = txtTickMultiplier.Text
        dSelectedDate = mdDate
        nSelectedIndividual = mnIndividual

        ' The cluster method is written only for clustered networks; otherwise the caller's
        ' variable keeps its value.
        If moLongNN.Cluster Then
            nClusterMethod = lstClusterMethod.SelectedIndex
        End If

	End Sub
	
    ''' <summary>
    ''' Enables Analyze when one side has a current or best network together with fitness data, and
    ''' each selection the network needs has been made. A symbol is needed unless the network is
    ''' global, a date when it is dynamic, and an individual when it is clustered. For example, a
    ''' non-global long network with no symbol selected leaves Analyze disabled.
    ''' </summary>
    Private Sub EnablePostTrainingAnalisis()
	
        Dim bLongFitnessExists As Boolean
        Dim bLongNNExists As Boolean
        Dim bLongBestNNExists As Boolean
        Dim bShortFitnessExists As Boolean
        Dim bShortNNExists As Boolean
        Dim bShortBestNNExists As Boolean
        Dim oConn As CADOConnection
        Dim oNN As New CNeuralNetwork
		
		oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()
        ' A fresh network object is used only to query which networks and fitness rows exist for
        ' msUniqueID; the six flags come back ByRef.
        oNN.CheckNetworkExistance(oConn, msUniqueID, bLongNNExists, bShortNNExists, bLongBestNNExists, bShortBestNNExists, bLongFitnessExists, bShortFitnessExists)
        oConn.Close()
        oConn.Dispose()

		' The existence checks cover the whole block, while the list checks use only the long
		' network's Global, Dynamic and Cluster flags for both sides.
		cmdAnalyze.Enabled = (((bLongNNExists Or bLongBestNNExists) And bLongFitnessExists) Or ((bShortNNExists Or bShortBestNNExists) And bShortFitnessExists)) _
		And CBool(IIf(moLongNN.Global, True, Not (lstSymbol.SelectedIndex = -1))) _
		And CBool(IIf(moLongNN.Dynamic, Not (lstDate.SelectedIndex = -1), True)) _
		And CBool(IIf(moLongNN.Cluster, Not (lstIndividual.SelectedIndex = -1), True))

    End Sub

	''' <summary>
	''' Loads description text for both sides for the given selection and shows it in the two
	''' information labels; moLongNN and moShortNN are passed along with the other arguments.
	''' </summary>
	Private Sub DisplayNNInfo(ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer)
		
        Dim bLongExists As Boolean
        Dim bShortExists As Boolean
        Dim sLongInfo As String
        Dim sShortInfo As String

		moLongNN.GetNetworkInfo(msPath, msUniqueID, sSymbol, dDate, nIndividual, bLongExists, bShortExists, sLongInfo, sShortInfo, moLongNN, moShortNN)
		
		lblInformationLong.Text = sLongInfo
		lblInformationShort.Text = sShortInfo

    End Sub

    ''' <summary>
    ''' Shows a message and returns False at the first bad value. Blank fields are refused,
    ''' because GetValues converts them to numbers.
    ''' </summary>
    Private Function ValidateInput() As Boolean

        Dim nValue As Integer

        ValidateInput = False

        If Not IsNumeric(Trim(txtLongCutoff.Text)) Then
            MsgBox(TL("The long filter cutoff value needs to be a numeric value!"), MsgBoxStyle.Exclamation)
            Exit Function
        ElseIf Not IsNumeric(Trim(txtShortCutoff.Text)) Then
            MsgBox(TL("The short filter cutoff value needs to be a numeric value!"), MsgBoxStyle.Exclamation)
            Exit Function
        Else
            ' With the Target filter the cutoffs only have to be numeric. The tick multiplier is
            ' checked only when extra targets are on, and must then be numeric and not zero.
            If lstFilterType.SelectedIndex = 1 Then
                If mbExtraTargets Then
                    If Not IsNumeric(Trim(txtTickMultiplier.Text)) Then
                        MsgBox(TL("The tick multiplier value needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                        Exit Function
                    ElseIf CSng(Trim(txtTickMultiplier.Text)) = 0.0F Then
                        MsgBox(TL("The tick multiplier cannot be zero!"), MsgBoxStyle.Exclamation)
                        Exit Function
                    End If
                End If
            Else
                ' With the Score filter each cutoff is assigned to an Integer before the range
                ' check, so "100.4" rounds to 100 and passes, while "-0.6" rounds to -1 and fails;
                ' the accepted range is 0 to 100 inclusive.
                nValue = Trim(txtLongCutoff.Text)
                If nValue < 0 Or nValue > 100 Then
                    MsgBox(TL("The long score cutoff value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation)
                    Exit Function
                End If

                nValue = Trim(txtShortCutoff.Text)
                If nValue < 0 Or nValue > 100 Then
                    MsgBox(TL("The short score cutoff value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation)
                    Exit Function
                End If
            End If
        End If

        ' The ignore count is checked for every filter type and must round to between 0 and 49
        ' inclusive.
        If Not IsNumeric(Trim(txtIgnore.Text)) Then
            MsgBox(TL("The sample validation value needs to be a numeric value!"), MsgBoxStyle.Exclamation)
            Exit Function
        Else
            nValue = Trim(txtIgnore.Text)
            If nValue < 0 Or nValue > 49 Then
                MsgBox(TL("The sample validation value needs to be between 0 and 49!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        ValidateInput = True

    End Function

    ''' <summary>
    ''' Reads the training and validation certainty series for the selection and hands both to the
    ''' curve plot. With no data the plot shows a centred message: "Data Mining Run Only" for
    ''' data-mining networks, otherwise "Not Yet Trained".
    ''' </summary>
    Private Sub DisplayCurves(ByVal sSymbol As String, _
                              ByVal dDate As Date, _
                              ByVal nIndividual As Integer)

        Dim nTrainCertainties As Integer
        Dim nValidateCertainties As Integer
        Dim bLabelCentered As Boolean
        Dim fTrainCertainties() As Single
        Dim fValidateCertainties() As Single
        Dim fTrainGrades() As Single
        Dim fValidateGrades() As Single

		moLongNN.GetCertainty(msPath, msUniqueID, moLongNN.Global, sSymbol, dDate, nIndividual, nTrainCertainties, fTrainCertainties, fTrainGrades, nValidateCertainties, fValidateCertainties, fValidateGrades)

        ' Example: 0 training and 0 validation points give CenterLabel True; 20 training points on
        ' a network that is not data-mining give False; a data-mining network always gives True.
        bLabelCentered = (nTrainCertainties > 0 Or nValidateCertainties > 0)
        ctlCurvePlot1.CenterLabel = Not (bLabelCentered AndAlso Not moLongNN.DataMining)
        ctlCurvePlot1.LabelMessage = IIf(moLongNN.DataMining, _
                                         "Data Mining Run Only", _
                                         "Not Yet Trained")

        Dim sLabelTitle As String
        Dim sSecondaryLabel As String
        ' The validation title is only used when validation is on; otherwise the second title is
        ' left empty.
        If moLongNN.Validation Then
            sLabelTitle = TL("Training Certainty")
            sSecondaryLabel = TL("Validation Certainty")
        Else
            sLabelTitle = TL("Certainty")
            sSecondaryLabel = ""
        End If

        ctlCurvePlot1.Initialize(sLabelTitle, sSecondaryLabel, TL("Epochs"), 99, True, nTrainCertainties, Nothing, fTrainGrades, fTrainCertainties, nValidateCertainties, fValidateGrades, fValidateCertainties, False)

        ctlCurvePlot1.Refresh()

    End Sub

    ''' <summary>
    ''' Merged result of every reset reported by the settings and analysis dialogs for the long
    ''' side; read by the caller after the dialog closes.
    ''' </summary>
    Friend ReadOnly Property NNResetLong() As Boolean
        Get
            NNResetLong = mbNNResetLong
        End Get
    End Property
    ''' <summary>
    ''' Same as NNResetLong, for the short network.
    ''' </summary>
    Friend ReadOnly Property NNResetShort() As Boolean
        Get
            NNResetShort = mbNNResetShort
        End Get
    End Property
End Class

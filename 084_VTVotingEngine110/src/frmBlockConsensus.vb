' Implements a dialog for viewing and editing a consensus block: long and short cutoffs, filter
' type, trained symbol, network information and certainty curves, all read from a Jet database at
' msPath and keyed by msUniqueID. Initialize loads the state into fields and controls, and
' GetValues hands it back, so Initialize must run first and GetValues only after OK. The Settings
' and Analysis dialogs edit the same shared fields. After each edit, DisplayInfo, DisplayCurves
' and EnablePostTrainingAnalisis refresh the view. When a parameter delegate is passed, the form
' becomes a picker: clicking the cutoff or filter controls sends a parameter path through the
' delegate, and edits are blocked.
Imports ZenveLor
Imports VTConsensusMatrixSolver110
Imports VTStops110
Imports VTVotingEngineResource110
Imports VTGeneticAlgorithmSolver110
Imports VTNeuralNetworkSolver110
Imports VelnoMex
Imports QuareRo

Friend Class frmBlockConsensus
    Inherits frmBase

#Region " Windows Form Designer generated code "

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The icon file is loaded from the Bitmaps folder under the application path at
        ' construction, so a missing file makes the constructor throw.
        Me.Icon = New Icon(modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    Private ctlCurvePlot1 As New ctlCurvePlot

    Private msPath As String
	Private msUniqueID As String
	Private msVBABaseName As String
    ''' <summary>
    ''' Held together with mdtSystemParams but never assigned in this form.
    ''' </summary>
    Private mdsData As DataSet
    Private mdtSystemParams As DataTable
    Private mcolInputs As Collection
    Private moStopNBar As CStopBase
    Private moStopNPP As CStopBase
    ''' <summary>
    ''' Passed to and returned from the Settings dialog, then echoed back through GetValues.
    ''' </summary>
    Private mnTargetType As CMatrix.enuTargetType
    Private mbRetrain As Boolean
	''' <summary>
	''' Set through the sticky OR in cmdEditSettings_Click, so once any Settings session reports a
	''' matrix reset, the flag stays True for the life of the form.
	''' </summary>
	Private mbResetLong As Boolean
	Private mbResetShort As Boolean
    Private moLongMatrix As CMatrix
	Private moShortMatrix As CMatrix
	Private msSymbol As String
	Private mfParameter As Single
    Private msVBATargetLong As String
    Private msVBATargetShort As String
    ''' <summary>
    ''' Stays False while Initialize fills the controls, so lstSymbol_SelectedIndexChanged ignores
    ''' the selection changes raised during setup.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' The filter type given to Initialize, kept so that picker mode can force lstFilterType back
    ''' to it.
    ''' </summary>
    Private mbTargetCutoff As Boolean
    Private mbResearch As Boolean
    Private mbCollect As Boolean
    Private mnClusterMethod As CBlockConsensus.enuClusterMethod
    ''' <summary>
    ''' When not Nothing, the form works as a parameter picker rather than an editor.
    ''' </summary>
    Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

    Private ctlAIEditor1 As New ctlAIEditor

    ''' <summary>
    ''' The AI editor copies the parent, size, location, anchor and dock of the placeholder label,
    ''' so it covers exactly the area laid out in the designer.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        ctlCurvePlot1.SetControlSize(lblctlCurvePlot1)

		ctlAIEditor1.Parent = lblctlAIEditor.Parent
		ctlAIEditor1.Width = lblctlAIEditor.Width
		ctlAIEditor1.Height = lblctlAIEditor.Height
		ctlAIEditor1.Location = lblctlAIEditor.Location
		ctlAIEditor1.Anchor = lblctlAIEditor.Anchor
		ctlAIEditor1.Dock = lblctlAIEditor.Dock
	End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Consensus")

        fraFilter.Text = TL("Filter")

        fraMatrixInfo.Text = TL("Consensus Information")
        fraFitnessResults.Text = TL("Convergence Results")
        lblCutoff.Text = TL("Long signals when")
        lblGreater.Text = TL(">=")
        ' Picker mode turns OK into Close and hides Cancel and Analyze, because nothing edited
        ' here is saved in that mode.
        If mdelAddParam Is Nothing Then
            cmdOK.Text = TL("&OK")
            cmdCancel.Text = TL("&Cancel")
        Else
            cmdOK.Text = TL("&Close")
            cmdCancel.Visible = False
            cmdAnalyze.Visible = False
        End If
        cmdEditSettings.Text = TL("&Settings")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        ToolTip1.SetToolTip(cmdEditSettings, TL("Edit the Consensus settings."))
    End Sub

    Private Sub cmdDeleteLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteLog.Click
        Try
            Dim sFile As String

            ' Builds the log base name from the database folder, file name and unique ID. For
            ' example, folder\Sys.mdb with ID 7 gives folder\Sys_7, and the long and short logs
            ' are then Sys_7-L.txt and Sys_7-S.txt.
            sFile = System.IO.Path.GetDirectoryName(msPath) & "\" & System.IO.Path.GetFileNameWithoutExtension(msPath) & "_" & msUniqueID
            If FileExists(sFile & "-L.txt") Then
                System.IO.File.Delete(sFile & "-L.txt")
            End If
            If FileExists(sFile & "-S.txt") Then
                System.IO.File.Delete(sFile & "-S.txt")
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

	Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
		Try
			' Read-only mode closes with Cancel and skips validation, so the caller sees no
			' change.
			If mbBlockReadOnly = True Then
				Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If

            If mdelAddParam Is Nothing = False Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Me.Close()
                Exit Sub
            End If

            ' The short cutoff is checked only after the long one passes, so at most one message
            ' box appears per click, and the form stays open while either check fails.
            If ValidateInput(True) = True Then
				If ValidateInput(False) = True Then
					Me.DialogResult = Windows.Forms.DialogResult.OK
					Me.Close()
				End If
			End If

		Catch ex As Exception
			LogError(ex)
		End Try
	End Sub

	''' <summary>
	''' Both this handler and frmBlockConsensusSettings_Load are attached to MyBase.Load, so in
	''' read-only mode both run on the same load.
	''' </summary>
	Private Sub frmBlockConsensus_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Try

			If mbBlockReadOnly = True Then
				cmdOK.Text = TL("Close")
				cmdCancel.Visible = False
			End If

		Catch ex As Exception
			LogError(ex)
		End Try
	End Sub

	Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
		Try
			Me.Close()
		Catch ex As Exception
			LogError(ex)
		End Try
	End Sub

	Private Sub frmBlockConsensusSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Try

			If mbBlockReadOnly = True Then
				cmdOK.Text = TL("Cancel")
				cmdCancel.Visible = False
				cmdEditSettings.Visible = False
				cmdAnalyze.Visible = False
			End If

		Catch ex As Exception
			LogError(ex)
		End Try
    End Sub

    Private Sub cmdEditSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditSettings.Click
        Try
            Dim oForm As New frmBlockConsensusSettings()

            oForm.BlockReadOnly = mbBlockReadOnly
            ' Passes the current field values to the Settings dialog. GetValues writes the edited
            ' values back into the same fields, but only when the dialog returns OK.
            oForm.Initialize(msPath, msUniqueID, mcolInputs, moStopNBar, moStopNPP, mnTargetType, mbRetrain, moLongMatrix, moShortMatrix, msVBABaseName, mfParameter, msVBATargetLong, msVBATargetShort, mbResearch, mbCollect, mdelAddParam)
            If oForm.ShowDialog() = DialogResult.OK Then
                oForm.GetValues(mcolInputs, moStopNBar, moStopNPP, mnTargetType, mbRetrain, moLongMatrix, moShortMatrix, mfParameter, msVBATargetLong, msVBATargetShort, mbCollect)
                ' The AI editor is rebuilt from the edited inputs. The symbol list is refreshed
                ' only when at least one input exists, and the current msSymbol is kept as the
                ' preferred selection.
                ctlAIEditor1.Initialize(mcolInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", True, modAITypes.enuAIType.enuFuzzyLogic, False, False, True, False, Nothing)
                If mcolInputs.Count > 0 Then InitSymbols(msSymbol)
                DisplayInfo()
                DisplayCurves()
                EnablePostTrainingAnalisis()
            End If
            ' This runs whether the dialog was accepted or cancelled, and OR keeps any earlier
            ' reset flag set.
            mbResetLong = mbResetLong Or oForm.MatrixReset
            mbResetShort = mbResetShort Or oForm.MatrixReset
            oForm.Dispose()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub cmdAnalyze_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnalyze.Click
        Try
            Dim oForm As frmBlockConsensusAnalysis

            Dim dt As Date = #1/1/1970#
            Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            Dim bExists As Boolean
            Dim bMultiDimentional As Boolean
            Dim bMDExists As Boolean

            oConn.Open()
            ' Only the long matrix is asked whether statistics exist. Its answers decide which
            ' analysis modes the dialog offers.
            moLongMatrix.CheckStatsExistance(oConn, msUniqueID, bExists, bMDExists)
            oConn.Close()
            oConn.Dispose()

            oForm = New frmBlockConsensusAnalysis

            bMultiDimentional = bExists
            oForm.Initialize(mcolInputs, msPath, msUniqueID, msVBABaseName, moLongMatrix, moShortMatrix, bExists, bMDExists, bMultiDimentional, msSymbol, mbResearch)
            oForm.ShowDialog()
            ' The analysis dialog may replace the inputs and both matrices, so the editor,
            ' information, curves and Analyze button are all refreshed afterwards, whatever the
            ' dialog result.
            oForm.GetValues(mcolInputs, moLongMatrix, moShortMatrix)
            oForm.Dispose()

            ctlAIEditor1.Initialize(mcolInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", True, modAITypes.enuAIType.enuFuzzyLogic, False, False, True, False, Nothing)

            DisplayInfo()
            DisplayCurves()
            EnablePostTrainingAnalisis()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub lstSymbol_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstSymbol.SelectedIndexChanged
        Try
            If mbInitialized = False Then Exit Sub

            ' The new symbol drives DisplayInfo and DisplayCurves, which read the network
            ' information and certainty for that symbol from the database.
            msSymbol = CStr(lstSymbol.SelectedItem())

            DisplayInfo()
            DisplayCurves()

            EnablePostTrainingAnalisis()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub txtLongCutoff_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtLongCutoff.MouseUp
        Try
            ' Outside picker mode, clicking a cutoff box does nothing extra.
            If mdelAddParam Is Nothing = True Then Exit Sub

            ' The array has indices 0 to 2, and only the last slot is filled with the parameter
            ' name before it goes to the delegate.
            Dim oPath(2) As String
            oPath(2) = "Long Cutoff"

            mdelAddParam.Invoke(oPath, enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub txtShortCutoff_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtShortCutoff.MouseUp
        Try
            If mdelAddParam Is Nothing = True Then Exit Sub

            Dim oPath(2) As String
            oPath(2) = "Short Cutoff"

            mdelAddParam.Invoke(oPath, enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This handler has no Handles clause, so it runs only if it is wired up elsewhere.
    ''' </summary>
    Private Sub txtIgnore_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If mdelAddParam Is Nothing = True Then Exit Sub

            Dim oPath(2) As String
            oPath(2) = "Ingore Samples"

            mdelAddParam.Invoke(oPath, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This handler has no Handles clause, so it runs only if it is wired up elsewhere.
    ''' </summary>
    Private Sub lstClusterMethod_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If mdelAddParam Is Nothing = True Then Exit Sub

            Dim oPath(2) As String
            oPath(2) = "Cluster Method"

            mdelAddParam.Invoke(oPath, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub lstFilterType_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstFilterType.MouseUp
        Try
            If mdelAddParam Is Nothing = True Then Exit Sub

            Dim oPath(2) As String
            oPath(2) = "Filter Type"

            mdelAddParam.Invoke(oPath, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Sub lstFilterType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstFilterType.SelectedIndexChanged
        Try
            If mdelAddParam Is Nothing = True Then Exit Sub

            ' In picker mode, any change the user makes is put back to the stored filter type.
            ' Setting the same index again raises no further change event, so the reset does not
            ' loop.
            lstFilterType.SelectedIndex = IIf(mbTargetCutoff, 1, 0)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub Initialize(ByVal sPath As String, _
                          ByVal sUniqueID As String, _
                          ByVal colInputs As Collection, _
                          ByVal oStopNBar As CStopBase, _
                          ByVal oStopNPP As CStopBase, _
                          ByVal nTargetType As CMatrix.enuTargetType, _
                          ByVal bRetrain As Boolean, _
                          ByVal fLongCutoff As Single, _
                          ByVal fShortCutoff As Single, _
                          ByVal oLongFL As CMatrix, _
                          ByVal oShortFL As CMatrix, _
                          ByVal sVBABaseName As String, _
                          ByVal sSelectedSymbol As String, _
                          ByVal bLogScore As Boolean, _
                          ByVal fParameter As Single, _
                          ByVal sVBATargetLong As String, _
                          ByVal sVBATargetShort As String, _
                          ByVal bTargetCutoff As Boolean, _
                          ByVal bResearch As Boolean, _
                          ByVal bCollect As Boolean, _
                          ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        ' The delegate is stored first, so the picker checks later in this method see it.
        mdelAddParam = delAddParam
        mbInitialized = False

        msPath = sPath
        msUniqueID = sUniqueID
        mcolInputs = colInputs
        moStopNBar = oStopNBar
        moStopNPP = oStopNPP
        mnTargetType = nTargetType
        mbRetrain = bRetrain
        moLongMatrix = oLongFL
        moShortMatrix = oShortFL
        msVBABaseName = sVBABaseName
        ' The symbol is cleared here and chosen again by InitSymbols from sSelectedSymbol or the
        ' first trained symbol.
        msSymbol = Nothing
        mfParameter = fParameter
        msVBATargetLong = sVBATargetLong
        msVBATargetShort = sVBATargetShort
        mbTargetCutoff = bTargetCutoff
        mbResearch = bResearch
        mbCollect = bCollect

        If mdelAddParam Is Nothing = False Then
            cmdEditSettings.Enabled = False
            txtLongCutoff.Cursor = Cursors.Hand
            txtShortCutoff.Cursor = Cursors.Hand
            lstFilterType.Cursor = Cursors.Hand
        End If

        ctlAIEditor1.Initialize(colInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Variable", True, modAITypes.enuAIType.enuFuzzyLogic, False, False, True, False, Nothing)

        txtLongCutoff.Text = fLongCutoff.ToString
        txtShortCutoff.Text = fShortCutoff.ToString
        cmdDeleteLog.Visible = bLogScore

        ' Must run before the first validation, because ValidateInput reads the filter index to
        ' decide whether the 0 to 100 range applies.
        InitFilterType(mbTargetCutoff)

        InitSymbols(sSelectedSymbol)

        DisplayInfo()
        DisplayCurves()

        ' Set only after the first display, so the SelectedItem assignment in InitSymbols does not
        ' trigger a second refresh.
        mbInitialized = True

        EnablePostTrainingAnalisis()

        ' In picker mode the symbol frame is disabled at the end, overriding any enabling done by
        ' InitSymbols.
        If mdelAddParam Is Nothing = False Then fraSymbol.Enabled = False
    End Sub

    Private Sub InitSymbols(ByVal sSelectedSymbol As String)
        Dim asSymbols() As String
        Dim sSymbol As String
		Dim oConn As CADOConnection

		' The frame stays disabled when the matrix has no path, when it is global, or when no
		' trained symbols are returned. For a global matrix the list is not cleared.
		fraSymbol.Enabled = False
		If moLongMatrix.Path Is Nothing Then Exit Sub

		If moLongMatrix.Global = False Then
			oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			oConn.Open()

			lstSymbol.Items.Clear()
			' When GetTrainedNets returns False, msSymbol keeps its previous value and the list
			' stays empty.
			If moLongMatrix.GetTrainedNets(oConn, msUniqueID, asSymbols) Then
                msSymbol = sSelectedSymbol
                If asSymbols Is Nothing = False Then
                    fraSymbol.Enabled = True
                    For Each sSymbol In asSymbols
                        lstSymbol.Items.Add(sSymbol)
                    Next

                    ' With no preferred symbol, the first trained symbol is chosen. An empty
                    ' symbol array leaves msSymbol empty.
                    If msSymbol Is Nothing OrElse msSymbol.Length = 0 Then
                        If asSymbols.Length > 0 Then
                            msSymbol = asSymbols(0)
                        End If
                    End If
                End If

                lstSymbol.SelectedItem = msSymbol
            End If

			oConn.Close()
			oConn.Dispose()
		End If
	End Sub

	Private Sub InitFilterType(ByVal bTargetCutoff As Boolean)
		lstFilterType.Items.Clear()
		lstFilterType.Items.Add("Score")
        lstFilterType.Items.Add("Target")

        ' Index 0 means Score and index 1 means Target, matching the test in GetValues.
        lstFilterType.SelectedIndex = IIf(bTargetCutoff, 1, 0)
    End Sub

    Public Sub GetValues(ByRef colInputs As Collection, _
                         ByRef oStopNBar As CStopBase, _
                         ByRef oStopNPP As CStopBase, _
                         ByRef nTargetType As CMatrix.enuTargetType, _
                         ByRef bRetrain As Boolean, _
                         ByRef fLongCutoff As Single, _
                         ByRef fShortCutoff As Single, _
                         ByRef oLongMatrix As CMatrix, _
                         ByRef oShortMatrix As CMatrix, _
                         ByRef sSelectedSymbol As String, _
                         ByRef sVBATargetLong As String, _
                         ByRef sVBATargetShort As String, _
                         ByRef bTargetCutoff As Boolean, _
                         ByRef bCollect As Boolean)
		colInputs = mcolInputs
        oStopNBar = moStopNBar
        oStopNPP = moStopNPP
        nTargetType = mnTargetType
        bRetrain = mbRetrain
        ' CSng parses with the current culture. ValidateInput rejects a blank cutoff, so the text
        ' can be converted here.
        fLongCutoff = CSng(txtLongCutoff.Text)
        fShortCutoff = CSng(txtShortCutoff.Text)
        oLongMatrix = moLongMatrix
		oShortMatrix = moShortMatrix
		sSelectedSymbol = msSymbol
		sVBATargetLong = msVBATargetLong
		sVBATargetShort = msVBATargetShort
		' Reads the filter type from the list rather than from mbTargetCutoff, so the user's
		' choice is returned.
		bTargetCutoff = lstFilterType.SelectedIndex = 1
		bCollect = mbCollect
	End Sub

	Private Sub EnablePostTrainingAnalisis()
		Dim bExists As Boolean
		Dim bMDExists As Boolean
		Dim oConn As CADOConnection
        Dim oMatrix As New CMatrix 'has to be defined has CMatrix for reference, else its going to be CPNNMatrix

        oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()
		' Uses a fresh matrix only to query whether statistics exist in the database under
		' msUniqueID.
		oMatrix.CheckStatsExistance(oConn, msUniqueID, bExists, bMDExists)
		oConn.Close()
		oConn.Dispose()

		' Analyze is enabled only when some statistics exist and the matrix is either global or
		' has a symbol selected.
		cmdAnalyze.Enabled = (bExists Or bMDExists) And (moLongMatrix.Global Or (lstSymbol.SelectedIndex <> -1))
	End Sub

	Private Sub DisplayInfo()
		Dim sInfoLong As String
		Dim sInfoShort As String

		' Both the long and short information texts come from one call on the long matrix, for the
		' current symbol.
		moLongMatrix.GetNetworkInfo(msPath, msUniqueID, msSymbol, sInfoLong, sInfoShort)

		lblInformationLong.Text = sInfoLong
		lblInformationShort.Text = sInfoShort

	End Sub

	''' <summary>
	''' Returns False, with a message, when the text is not numeric or when a Score cutoff is
	''' outside 0 to 100. A blank cutoff counts as not numeric. Once the text is numeric, a Target filter (index 1)
	''' skips the range check and takes any number.
	''' </summary>
	Private Function ValidateInput(ByVal bLong As Boolean) As Boolean
		Dim iCutOff As Integer
		Dim sCutoff As String

		If bLong = True Then
			sCutoff = Trim(txtLongCutoff.Text)
		Else
			sCutoff = Trim(txtShortCutoff.Text)
		End If
		' A blank or non-numeric entry stops here. Exit Function leaves the default False as the
		' result.
		If IsNumeric(sCutoff) = False Then
			MsgBox(TL("The " & CStr(IIf(bLong, "long", "short")) & " filter cutoff value needs to be a numeric value!"), MsgBoxStyle.Exclamation)
			Exit Function
		Else
			If lstFilterType.SelectedIndex > 0 Then Return True
			' CInt rounds rather than truncates, using banker's rounding. So 100.4 becomes 100 and
			' passes, 100.6 becomes 101 and fails, and -0.4 becomes 0 and passes.
			iCutOff = CInt(sCutoff)
			If iCutOff < 0 Or iCutOff > 100 Then
				MsgBox(TL("The " & CStr(IIf(bLong, "long", "short")) & " score cutoff value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation)
				Exit Function
			End If
		End If
		Return True
	End Function

	Private Sub DisplayCurves()
		Dim iGenerations As Integer
		Dim afCertainty() As Single
		Dim iEvaluationCount As Integer
		Dim afEvaluation() As Single
		Dim bExists As Boolean
		Dim bMDExists As Boolean
		Dim bAnyExists As Boolean
		Dim oConn As CADOConnection

		' Fills the generation count, the certainty values, the evaluation count and the
		' evaluation values for the current symbol. Global matrices are read without a symbol
		' filter.
		moLongMatrix.GetCertainty(msPath, msUniqueID, moLongMatrix.Global, msSymbol, iGenerations, afCertainty, iEvaluationCount, afEvaluation)

        oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()
		moLongMatrix.CheckMatrixExistance(oConn, msUniqueID, bExists, bMDExists)
		oConn.Close()
		oConn.Dispose()
		bAnyExists = bExists Or bMDExists

		' There are three cases. A matrix that exists and is not from data mining gets an
		' uncentered label. A data mining matrix gets a centered "Data Mining Run Only". No matrix
		' at all gets a centered "Not Yet Trained".
		ctlCurvePlot1.CenterLabel = Not (bAnyExists And moLongMatrix.DataMining = False)
        ctlCurvePlot1.LabelMessage = IIf(bAnyExists, "Data Mining Run Only", "Not Yet Trained")
        ctlCurvePlot1.Initialize(TL("Certainty"), "", TL("Iterations"), 100, False, iGenerations, Nothing, Nothing, afCertainty, iEvaluationCount, Nothing, afEvaluation, False)
        ctlCurvePlot1.Refresh()

    End Sub

    ''' <summary>
    ''' Read by the caller after the dialog closes to learn whether the long matrix needs resetting.
    ''' </summary>
    Friend ReadOnly Property ResetLong() As Boolean
		Get
			Return mbResetLong
		End Get
	End Property

	''' <summary>
	''' Set at the same moment as ResetLong, so both properties always report the same value.
	''' </summary>
	Friend ReadOnly Property ResetShort() As Boolean
		Get
			Return mbResetShort
		End Get
	End Property
End Class

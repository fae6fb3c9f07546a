' Hosts the editor for one genetic-algorithm signals block. Initialize copies the caller's genes,
' stops, GA object and settings into the form's fields, then fills the child controls, the date
' list and the symbol filter, and draws the info text and fitness curves. The Settings and KB
' buttons open sub-dialogs that write back into the same fields, and then the displays are
' rebuilt. Every display is keyed on mdDate. After the dialog closes with OK, the caller reads
' everything back through GetValues.
#Region "Imports"

Imports VTGeneticAlgorithmSolver110.CGeneticAlgorithm
Imports VTVotingEngine110.CBlockGASignals
Imports VTGeneticAlgorithmSolver110
Imports VelnoMex
Imports VTVBA110
Imports System.IO
Imports ZenveLor

#End Region

Partial Friend Class frmBlockGA
	Inherits ZenveLor.frmBase

#Region "Classwide Declarations"
    ''' <summary>
    ''' Shows fitness and rules found per iteration for the long and short sides, and is refilled by
    ''' DisplayCurves whenever the date or settings change.
    ''' </summary>
    Dim ctlCurvePlot1 As New VelnoMex.ctlCurvePlot

	Private msPath As String
	Private msUniqueID As String
	Private msVBABaseName As String

	''' <summary>
	''' The GA object received in Initialize; it supplies knowledge-base state, trained dates and
	''' fitness history, and the Settings dialog may replace it through its ByRef GetValues.
	''' </summary>
	Private moGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm
	Private moStopNBar As ZenveLor.CStopBase
	Private moStopNPP As ZenveLor.CStopBase
   ''' <summary>
   ''' Gene collection shared with ctlAIEditor1 and ctlGAAccuracy; items are read as TypeInput with
   ''' 1-based indexes.
   ''' </summary>
   Private mcolGenes As Microsoft.VisualBasic.Collection
   Private mcolDataFilters As Microsoft.VisualBasic.Collection

	''' <summary>
	''' The live copy of the canned accuracy setting and lookup table sits in ctlGAAccuracy, so
	''' these fields are refreshed from it before each use.
	''' </summary>
	Private mnCannedSetting As CBlockGASignals.enuCannedAccuracy
	Private matCannedSettings() As TypeGALookup
	Private mtSymbolFilter As TypeSymbolFilter
	Private msVBATargetLong As String
	Private msVBATargetShort As String
	''' <summary>
	''' Training date for a dynamic GA; KB checks, info text, rule info and curves all query moGA
	''' for this date.
	''' </summary>
	Private mdDate As Date
	Private mbSemaphore As Boolean
	''' <summary>
	''' Declared WithEvents so its AdjustFilter event reaches ctlGAAccuracy_AdjustFilter below.
	''' </summary>
	Dim WithEvents ctlGAAccuracy As New ctlGAAccuracy
   Friend ctlAIEditor1 As New ctlAIEditor
#End Region

	Public Sub New()
		MyBase.New()

         'This call is required by the Windows Form Designer.
         InitializeComponent()
		' The icon file is read from the Bitmaps folder under the application path each time the
		' form is constructed.
		Me.Icon = New System.Drawing.Icon(modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
	End Sub

	'------------------------------------------------------
    'initialize the form
    Protected Overrides Sub InitializeNSComponents()
      ' Each control created in code is sized against the matching placeholder label laid out in
      ' the designer.
      Call ctlCurvePlot1.SetControlSize(lblctlCurvePlot1)
      Call ctlAIEditor1.SetControlSize(lblctlAIEditor)
      Call ctlGAAccuracy.SetControlSize(lblctlGAAccuracy)
    End Sub

    'translate the form
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Genetic Algorithm")
        fraSymbolFilter.Text = TL("Generate Signals for:")
        fraGAInfo.Text = TL("GA Information")
        fraFitnessResults.Text = TL("Fitness Results")
        optSymbolFilterAll.Text = TL("All Symbols")
        optSymbolFilterCommodityGroup.Text = TL("Commodity Group:")
        optSymbolFilterList.Text = TL("Specific Symbols:")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        cmdEditSettings.Text = TL("&Settings")

        ToolTip1.SetToolTip(optSymbolFilterAll, TL("GA generates signals for all symbols."))
        ToolTip1.SetToolTip(optSymbolFilterCommodityGroup, TL("GA generates signals for futures contracts in this commodity group."))
        ToolTip1.SetToolTip(optSymbolFilterList, TL("GA generates signals for symbols in this list, or for futures contracts with these commodity bases."))
        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        ToolTip1.SetToolTip(cmdEditSettings, TL("Edit the settings of the Genetic Algorithm."))
   End Sub

   ''' <summary>
   ''' OK only closes with DialogResult.OK when the filter text and ctlGAAccuracy input both pass;
   ''' on any failed check the form stays open for correction.
   ''' </summary>
   Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
      Dim sNative As String = ""

      Try

         ' A read-only block always returns Cancel, so the caller never reads values back through
         ' GetValues.
         If mbBlockReadOnly Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Exit Sub
         End If

         ' Trimming first rejects text that is only spaces.
         If optSymbolFilterCommodityGroup.Checked Then
            If Len(Trim(txtCommodityGroup.Text)) = 0 Then
               MsgBox(TL("You must enter a valid commodity group!"), MsgBoxStyle.Exclamation, "GA Signals")
               Exit Sub
            End If
         ElseIf optSymbolFilterList.Checked Then
            If Len(Trim(txtSymbolList.Text)) = 0 Then
               MsgBox(TL("You must enter aat least one symbol!"), MsgBoxStyle.Exclamation, "GA Signals")
               Exit Sub
            End If
         End If

         'make sure the ctlGAAccuracy control has valid input
         If ctlGAAccuracy.ValidateInput Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
         End If
      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNative, True)
      End Try

   End Sub

   ''' <summary>
   ''' In read-only mode every editing button is hidden and OK is relabelled, matching cmdOK_Click
   ''' returning Cancel.
   ''' </summary>
   Private Sub frmBlockGA_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
      Dim sNative As String = ""

      Try
         If mbBlockReadOnly Then
            cmdOK.Text = TL("Cancel")
            cmdCancel.Visible = False
            cmdEditKBs.Visible = False
            cmdEditSettings.Visible = False
         End If
      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNative, True)
      End Try
   End Sub

   Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
      Dim sNative As String = ""

      Try
         Me.Close()

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNative, True)
      End Try

   End Sub

   ''' <summary>
   ''' Opens the settings dialog on the current fields and, on OK, takes back the edited objects,
   ''' then rebuilds the gene editor, dates, rule info, text and curves. Dates are rebuilt only when
   ''' genes exist.
   ''' </summary>
   Private Sub cmdEditSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditSettings.Click
      Dim sNative As String = ""

      Try

         With New frmBlockGASignals

            .BlockReadOnly = mbBlockReadOnly

            .Initialize(msPath, msUniqueID, mcolGenes, mcolDataFilters, moStopNBar, moStopNPP, moGA, msVBABaseName, msVBATargetLong, msVBATargetShort)
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
               ' The ByRef parameters overwrite the form's fields, so the refresh calls below work
               ' on the objects returned by the dialog.
               .GetValues(mcolGenes, mcolDataFilters, moStopNBar, moStopNPP, moGA, msVBATargetLong, msVBATargetShort)

               ctlAIEditor1.Initialize(mcolGenes, IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName + "Gene", True, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, False, True, False, Nothing)
               If mcolGenes.Count > 0 Then
                  InitDates(mdDate)
               End If
               ctlGAAccuracy.DisplayRuleInfo(mdDate)

               DisplayGAInfo()
               DisplayCurves()

            End If
            ' A form shown with ShowDialog is not disposed by closing, so it is disposed here
            ' whichever result it returned.
            .Dispose()
         End With

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNative, True)
      End Try

   End Sub

   ''' <summary>
   ''' Opens the knowledge-base editor. The current canned settings come from ctlGAAccuracy, and
   ''' redundancy is allowed only for the APR, hit-rate and profit-per-trade fitness types. Genes
   ''' and canned settings are read back however the dialog closed, and the gene editor and accuracy
   ''' control are then re-initialised on them.
   ''' </summary>
   Private Sub cmdEditKBs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditKBs.Click
      Dim sNative As String = ""

      Try

         Dim bHasKB As Boolean
         Dim bHasKBShorts As Boolean
         Dim bAllowRedundancy As Boolean

         moGA.CheckKBs(Nothing, bHasKB, bHasKBShorts, False, vbNullString, vbNullString, vbNullString)

         ' Pulls the live accuracy values first so edits made in the control reach the KB editor
         ' instead of the stale fields.
         ctlGAAccuracy.GetValues(mnCannedSetting, matCannedSettings)

         bAllowRedundancy = (moGA.FitnessType = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eAPR) Or
                           (moGA.FitnessType = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eHitRate) Or (moGA.FitnessType = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eProfitPerTrade)

         Dim fmKB As New frmBlockGAKBEditor(moGA, mcolGenes, msPath, msUniqueID, bHasKB, msVBABaseName, moGA.Discretization, moGA.ConstraintMinNumActiveGenes, mnCannedSetting, matCannedSettings, bAllowRedundancy)

         fmKB.ShowDialog()

         ' Read back regardless of the dialog result, so the editor's GetValues decides what a
         ' cancel leaves unchanged.
         fmKB.GetValues(mcolGenes, mnCannedSetting, matCannedSettings)
         fmKB.Dispose()

         ctlAIEditor1.Initialize(mcolGenes, IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName + "Gene", True, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, False, True, False, Nothing)
         ctlGAAccuracy.Initialize(mnCannedSetting, matCannedSettings, True, moGA, mcolGenes)
         ctlGAAccuracy.DisplayRuleInfo(mdDate)
         DisplayGAInfo()

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNative, True)
      End Try

   End Sub

   'the user hits ctl+alt+shift+<KEY>.  If they hit ctl+alt+shift+"RULE", we show the textbox to allow
   'them to filter on a specific rule #"
   Private Sub frmBlockGA_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
      ' sFilter is Static, so it keeps its value between key-ups. With Ctrl+Alt+Shift held, typing
      ' R, U, L, E builds "RULE" and toggles the rule-number box. A key-up without all three
      ' modifiers clears it. Typing R, X, U, L, E never matches until the modifiers are released
      ' and the sequence is typed again.
      Dim sNative As String = ""

      Try

         Static sFilter As String

         If e.Control And e.Alt And e.Shift Then
            sFilter = sFilter + e.KeyCode.ToString
            If StrComp(sFilter, "RULE", vbTextCompare) = 0 Then
               txtRuleFilter.Visible = Not txtRuleFilter.Visible
               sFilter = ""
            End If
         Else
            sFilter = ""
         End If

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNative, True)
      End Try
   End Sub

   ''' <summary>
   ''' Answers ctlGAAccuracy's request for the filter value that yields fDesiredSignals.
   ''' fAdjustedValue is written only when moGA.AdjustFilter succeeds; if the genes are missing, the
   ''' block is untrained or the search fails, the caller's value is left as it was.
   ''' </summary>
   Private Sub ctlGAAccuracy_AdjustFilter(ByVal nLookup As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType, ByVal fDesiredSignals As Single, ByRef fAdjustedValue As Single) Handles ctlGAAccuracy.AdjustFilter
      Dim sNative As String = ""

      Try

         If mcolGenes Is Nothing Then Exit Sub

         Dim fFitness As Single
         Dim bHasKBLongs As Boolean
         Dim bHasKBShorts As Boolean
         Dim nNumRules As Integer
         Dim nNumLongSignals As Integer
         Dim nNumShortSignals As Integer
         Dim nCount1 As Integer
         Dim nCount2 As Integer
         Dim nCount3 As Integer

         Dim sDisabledLongs As String
         Dim sDisabledShorts As String

         Dim tLookup As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup

         ' Reads the accuracy control's current filter settings and builds the disabled-gene
         ' statements, so the GA evaluates exactly the configuration on screen at mdDate.
         ctlGAAccuracy.GetFilterValues(tLookup, False)

         Call modAIUtils.DisabledGenesStatement(mcolGenes, sDisabledLongs, sDisabledShorts)

         moGA.CheckKBs(tLookup, mdDate, sDisabledLongs, sDisabledShorts, nNumRules, bHasKBLongs, nNumLongSignals,
                       nNumShortSignals, bHasKBShorts, nCount1, nCount2, nCount3)

         ' Neither a long nor a short knowledge base exists for this date, so there is nothing to
         ' adjust.
         If Not bHasKBLongs And Not bHasKBShorts Then
            MsgBox(TL("This GA Signals block was not trained yet!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Sub
         End If

         If moGA.AdjustFilter(tLookup, mdDate, nLookup, sDisabledLongs, sDisabledShorts, fDesiredSignals, nNumRules, fFitness) Then
            fAdjustedValue = fFitness
         End If

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNative, True)
      End Try

   End Sub

   Private Sub lstDate_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstDate.SelectedIndexChanged
      Dim sNative As String = ""

      Try

         ' The list holds each date's ToString text, so the selection is parsed back with CDate
         ' before all displays are refreshed for it.
         mdDate = CDate(lstDate.SelectedItem)
         ctlGAAccuracy.DisplayRuleInfo(mdDate)
         DisplayGAInfo()
         DisplayCurves()
         ctlGAAccuracy.InitFilter(True)

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNative, True)
      End Try

   End Sub

   ''' <summary>
   ''' Must run before the form is shown, because every display reads moGA and mcolGenes; colGenes
   ''' and oGA must not be Nothing. Dates are initialised only when genes exist, otherwise mdDate
   ''' keeps the default Date value for the displays. The child controls receive the caller's
   ''' collection and array directly.
   ''' </summary>
   Public Sub Initialize(ByVal sPath As String, ByVal sUniqueID As String, ByVal nCannedSetting As enuCannedAccuracy,
                         ByVal atCannedSettings() As TypeGALookup, ByVal tSymbolFilter As TypeSymbolFilter, ByVal colGenes As Microsoft.VisualBasic.Collection,
                         ByVal colDataFilters As Microsoft.VisualBasic.Collection, ByVal oStopNBar As ZenveLor.CStopBase, ByVal oStopNPP As ZenveLor.CStopBase,
                         ByVal oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm, ByVal sVBABaseName As String,
                         ByVal sVBATargetLong As String, ByVal sVBATargetShort As String, ByVal dSelectedDate As Date)

		msPath = sPath
		msUniqueID = sUniqueID
		msVBABaseName = sVBABaseName
		msVBATargetLong = sVBATargetLong
		msVBATargetShort = sVBATargetShort

		mnCannedSetting = nCannedSetting
		matCannedSettings = atCannedSettings

		mtSymbolFilter = tSymbolFilter

		moGA = oGA
		moStopNBar = oStopNBar
		moStopNPP = oStopNPP

         ctlAIEditor1.Initialize(colGenes, IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName + "Gene", True, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, False, True, False, Nothing)

		ctlGAAccuracy.Initialize(nCannedSetting, atCannedSettings, True, oGA, colGenes)

      mcolGenes = colGenes
      mcolDataFilters = colDataFilters

      If mcolGenes.Count > 0 Then
         InitDates(dSelectedDate)
      End If

      InitSymbolFilter()
		ctlGAAccuracy.DisplayRuleInfo(mdDate)
		DisplayGAInfo()
		DisplayCurves()
	End Sub

	''' <summary>
	''' Fills the date list only for a dynamic GA that has a path; fraDynamic stays disabled
	''' otherwise, or when no trained dates come back. If GetTrainedDates fails, the list stays
	''' cleared and mdDate is not changed.
	''' </summary>
	Private Sub InitDates(ByVal dSelectedDate As Date)
      Dim adDates() As Date
      Dim dDate As Date

		fraDynamic.Enabled = False

		If moGA.Path Is Nothing Then Exit Sub

		If moGA.Dynamic Then

         lstDate.Items.Clear()
			If moGA.GetTrainedDates(msUniqueID, adDates) Then
            mdDate = dSelectedDate

            If Not adDates Is Nothing Then
               fraDynamic.Enabled = True
               For Each dDate In adDates
                  lstDate.Items.Add(dDate.ToString)
               Next
            End If

            ' A requested date not among the trained ones falls back to the last listed date; for
            ' example, with dates d1, d2, d3 and an unknown request, d3 is chosen.
            If Not lstDate.Items.Contains(mdDate.ToString) Then
               If lstDate.Items.Count > 0 Then
                  mdDate = lstDate.Items(lstDate.Items.Count - 1)
               End If
            End If

            ' When this changes the selection, SelectedIndexChanged fires and refreshes the
            ' displays as well.
            lstDate.SelectedItem = mdDate.ToString
			End If

		End If
	End Sub

	''' <summary>
	''' Returns the fields, now possibly replaced by the sub-dialogs, and rebuilds the symbol filter
	''' from the form's controls. The rule-number filter is written onto the returned GA object
	''' itself.
	''' </summary>
	Public Sub GetValues(ByRef nCannedSetting As enuCannedAccuracy, ByRef atCannedSettings() As TypeGALookup,
                        ByRef tSymbolFilter As TypeSymbolFilter, ByRef colGenes As Microsoft.VisualBasic.Collection,
                        ByRef colDataFilters As Microsoft.VisualBasic.Collection, ByRef oStopNBar As ZenveLor.CStopBase, ByRef oStopNPP As ZenveLor.CStopBase,
                        ByRef oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm, ByRef sVBATargetLong As String, ByRef sVBATargetShort As String,
                        ByRef dSelectedDate As Date)

      colGenes = mcolGenes
      colDataFilters = mcolDataFilters
		oStopNBar = moStopNBar
		oStopNPP = moStopNPP

		oGA = moGA
		sVBATargetLong = msVBATargetLong
		sVBATargetShort = msVBATargetShort

		' The accuracy control holds the edited canned values, so they are copied into the fields
		' before being returned.
		ctlGAAccuracy.GetValues(mnCannedSetting, matCannedSettings)

		atCannedSettings = matCannedSettings
		nCannedSetting = mnCannedSetting

		GetSymbolFilterValues(tSymbolFilter)

		' A numeric entry turns the rule filter on; for example, "12" sets rule 12, and CInt
		' rounds a decimal entry. Blank or non-numeric text resets it to 0 and disables it.
		If txtRuleFilter.Text.Trim.Length > 0 And IsNumeric(txtRuleFilter.Text.Trim) Then
			oGA.FilterRuleNumber = CInt(txtRuleFilter.Text.Trim)
			oGA.FilterRuleNumberEnabled = True
		Else
			oGA.FilterRuleNumber = 0
			oGA.FilterRuleNumberEnabled = False
		End If
		dSelectedDate = mdDate
	End Sub

	''' <summary>
	''' The checked option sets the filter kind, with All as the fallback when none is checked. The
	''' group is trimmed and upper-cased, and the list is parsed line by line.
	''' </summary>
	Private Sub GetSymbolFilterValues(ByRef tSymbolFilter As TypeSymbolFilter)
		Dim sCommodities() As String
		Dim i As Integer
		Dim nNumCommodities As Integer

		With tSymbolFilter
			If optSymbolFilterAll.Checked Then
				.nFilter = enuSymbolFilter.enuSymbolFilterAll
			ElseIf optSymbolFilterCommodityGroup.Checked Then
				.nFilter = enuSymbolFilter.enuSymbolFilterCommodityGroup
			ElseIf optSymbolFilterList.Checked Then
				.nFilter = enuSymbolFilter.enuSymbolFilterSymbolList
			Else
				.nFilter = enuSymbolFilter.enuSymbolFilterAll
			End If

			.sCommodityGroup = txtCommodityGroup.Text.Trim.ToUpper

			If Len(txtSymbolList.Text.Trim.Length) > 0 Then
				' CRLF is reduced to CR so one split handles both line endings; "es\r\n\r\n nq "
				' becomes ES and NQ, with the blank line dropped.
				sCommodities = txtSymbolList.Text.Replace(vbCrLf, vbCr).Split(vbCr)
				ReDim .asCommodities(sCommodities.Length)

				For i = 0 To sCommodities.Length - 1
					If sCommodities(i).Trim.Length > 0 Then
						.asCommodities(nNumCommodities) = sCommodities(i).Trim.ToUpper
						nNumCommodities = nNumCommodities + 1
					End If
				Next

				' The array was sized one beyond the line count; this trims it to the kept
				' entries, giving an empty array when every line was blank. Sorting follows, and
				' the count is taken from the final length.
				ReDim Preserve .asCommodities(nNumCommodities - 1)

				System.Array.Sort(.asCommodities)
				.nNumCommodities = .asCommodities.Length
			Else
				.nNumCommodities = 0
			End If
		End With
	End Sub

   ''' <summary>
   ''' Reverses GetSymbolFilterValues, checking the option that matches nFilter. The symbol list is
   ''' shown one symbol per line; when the filter has no symbols, the designer's text is left in the
   ''' box.
   ''' </summary>
   Private Sub InitSymbolFilter()

      optSymbolFilterAll.Checked = (mtSymbolFilter.nFilter = enuSymbolFilter.enuSymbolFilterAll)
      optSymbolFilterCommodityGroup.Checked = (mtSymbolFilter.nFilter = enuSymbolFilter.enuSymbolFilterCommodityGroup)
      optSymbolFilterList.Checked = (mtSymbolFilter.nFilter = enuSymbolFilter.enuSymbolFilterSymbolList)

      txtCommodityGroup.Text = mtSymbolFilter.sCommodityGroup

      If mtSymbolFilter.nNumCommodities > 0 Then
         txtSymbolList.Text = String.Join(vbCrLf, mtSymbolFilter.asCommodities)
      End If
   End Sub

	Private Sub DisplayGAInfo()
      Dim bHasKBLongs As Boolean
      Dim bHasKBShorts As Boolean
      Dim bHasSamples As Boolean
      Dim dPermutations As Double
      Dim nIndex As Integer
      Dim tInput As TypeInput

      Dim sDisabledLongs As String = ""
      Dim sDisabledShorts As String = ""
      Dim sInformationLong As String
      Dim sInformationShort As String
      Dim sInformationKB As String

      ' Fills the knowledge-base and sample flags and the long, short and KB information text for
      ' mdDate.
      Call moGA.CheckKBs(mdDate, bHasKBLongs, bHasKBShorts, bHasSamples, sInformationLong, sInformationShort, sInformationKB)

      ' Builds 1-based lists of disabled genes. A gene counts for the long list unless it is
      ' short-only, and for the short list unless it is long-only; for example, genes 1 and 4
      ' disabled long give "Disabled genes: 1, 4.".
      For nIndex = 0 To mcolGenes.Count - 1
         tInput = mcolGenes(nIndex + 1)
         If tInput.nSignal <> modAITypes.enuAISignalType.enuShort Then
            If tInput.bDisabledLong Then
               If sDisabledLongs.Length = 0 Then sDisabledLongs = sDisabledLongs + "Disabled genes: "
               sDisabledLongs = sDisabledLongs + CStr(nIndex + 1) + ", "
            End If
         End If

         If tInput.nSignal <> modAITypes.enuAISignalType.enuLong Then
            If tInput.bDisabledShort Then
               If sDisabledShorts.Length = 0 Then sDisabledShorts = sDisabledShorts + "Disabled genes: "
               sDisabledShorts = sDisabledShorts + CStr(nIndex + 1) + ", "
            End If
         End If
      Next

      If sDisabledLongs.EndsWith(", ") Then
         sDisabledLongs = sDisabledLongs.Substring(0, sDisabledLongs.Length - 2)
         sDisabledLongs = sDisabledLongs + "." + vbCrLf
      End If
      If sDisabledShorts.EndsWith(", ") Then
         sDisabledShorts = sDisabledShorts.Substring(0, sDisabledShorts.Length - 2)
         sDisabledShorts = sDisabledShorts + "."
      End If


      ' Trained blocks show the GA's text. Untrained blocks show either that samples exist or,
      ' when none do, the number of possible chromosome configurations.
      If bHasKBLongs Or bHasKBShorts Then
         lblInformationLong.Text = sInformationLong + sDisabledLongs + sInformationKB
         lblInformationShort.Text = sInformationShort + sDisabledShorts
      Else
         lblInformationShort.Text = ""
         If bHasSamples Then
            lblInformationLong.Text = TL("The Genetic Algorithm has not been run yet." + vbCrLf + "Data samples were collected.")
         Else
            dPermutations = CalculatePermutations()

            lblInformationLong.Text = TL("The Genetic Algorithm has not been run yet." + vbCrLf + vbCrLf + "There are %1 possible chromosome configurations.", dPermutations)
         End If
      End If
      ' KB editing is offered only for a trained, non-dynamic GA that uses don't-care states.
      cmdEditKBs.Visible = (bHasKBLongs OrElse bHasKBShorts) AndAlso (moGA.DontCare AndAlso Not moGA.Dynamic)
   End Sub

	''' <summary>
	''' Multiplies the number of states for each gene, adding one state to each when DontCare is on.
	''' Binary genes have 2 states, trinary genes have Discretization states and continuous genes
	''' have 3. For example, with DontCare on and Discretization 5, a binary, a continuous and a
	''' trinary gene give 3 × 4 × 6 = 72. No genes returns 0. A Double holds products too large for
	''' an Integer.
	''' </summary>
	Private Function CalculatePermutations() As Double
		Dim dPermutations As Double = 1
		Dim nDontCare As Integer
		Dim i As Integer
		Dim nSize As Integer
		Dim tInput As TypeInput

      'creating permution counter by simulating a base 3 counter
      nDontCare = CInt(IIf(moGA.DontCare, 1, 0))

      nSize = mcolGenes.Count

		If nSize = 0 Then
			Return 0
		End If

		' Genes of any other measurement type leave the product unchanged.
		For i = 1 To nSize
         tInput = mcolGenes(i)
         Select Case tInput.nType
            Case VelnoMex.modAITypes.enuAIMeasurementType.enuBinary
               dPermutations = dPermutations * (2 + nDontCare)
            Case VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary, VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary
               dPermutations = dPermutations * (moGA.Discretization + nDontCare)
            Case VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous
               dPermutations = dPermutations * (3 + nDontCare)
         End Select
      Next

		Return dPermutations
	End Function

	Private Sub DisplayCurves()
		Dim sFitness As String
		Dim sngFitness() As Single
		Dim sngFitnessShort() As Single
		Dim anRulesFound() As Integer
		Dim anRulesFoundShort() As Integer
		Dim nNumIterations As Integer
      Dim nNumIterationsShort As Integer
      Dim asngRulesFound() As Single = Nothing
      Dim asngRulesFoundShort() As Single = Nothing

      ' Fitness types not listed here are labelled "?" on the curve axis.
      Select Case moGA.FitnessType
         Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eProfitPerTrade
            sFitness = TL("Profit per Trade")
         Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eAPR
            sFitness = TL("APR")
         Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eHitRate
            sFitness = TL("Hit Rate")
         Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eSignalToNoise
            sFitness = TL("Signal To Noise Ratio")
         Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eExcursion
            sFitness = TL("Profit vs.Excursion")
         Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eWilders
            sFitness = TL("Signal vs. Wilders Risk")
         Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eFormula
            sFitness = TL("OmniLanguage Formula")
         Case Else
            sFitness = "?"
      End Select

      ' Returns the iteration counts, rules found and fitness per iteration for the long and short
      ' sides at mdDate; arrays the GA does not fill stay Nothing.
      moGA.GetFitness(mdDate, nNumIterations, anRulesFound, sngFitness, nNumIterationsShort, anRulesFoundShort, sngFitnessShort)

         ' The plot takes Single arrays, so the integer rule counts are copied over, with
         ' Array.CopyTo widening each value.
         If Not anRulesFound Is Nothing Then
            ReDim asngRulesFound(anRulesFound.Length - 1)
            anRulesFound.CopyTo(asngRulesFound, 0)
         End If

         If Not anRulesFoundShort Is Nothing Then
            ReDim asngRulesFoundShort(anRulesFoundShort.Length - 1)
            anRulesFoundShort.CopyTo(asngRulesFoundShort, 0)
         End If

         ' The "Not Yet Trained" message is centred only when neither side has any iterations.
         ctlCurvePlot1.CenterLabel = Not (nNumIterations > 0 OrElse nNumIterationsShort > 0)
         ctlCurvePlot1.LabelMessage = "Not Yet Trained"

         ctlCurvePlot1.Initialize(sFitness, TL("Rules Found"), TL("Iterations"), 0, False, nNumIterations, Nothing, asngRulesFound, sngFitness,
            nNumIterationsShort, asngRulesFoundShort, sngFitnessShort, False)

         ctlCurvePlot1.Refresh()
	End Sub

End Class

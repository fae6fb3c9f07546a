' Edits the genetic-algorithm knowledge bases kept in a Jet database, where each table name starts
' with a unique ID and ends with a long (L) or short (S) suffix. The form shows rule statistics
' and plots for one side at a time, and lets the user remove genes or add new ones. The
' constructor copies the genes into a 1-based array, restores its settings from an INI section and
' initializes the embedded accuracy and AI editor controls. It then builds the statistics grid and
' draws the first plot. Most user actions end in DisplayStats, which reads the genes back from the
' editor, counts and averages rules through SQL, and refills the grid and plot. Adding or removing
' a gene alters the rules and grid tables first, then rebuilds the editor, the plot list and the
' statistics; mbInitialized keeps event handlers from redrawing before the constructor has
' finished.
Option Explicit On

Imports VTVBA110

Imports VTConsensusMatrixSolver110
Imports VTGeneticAlgorithmSolver110

''' <summary>
''' Dialog form built on the shared base form; the caller constructs it with the genes and accuracy
''' settings and reads the edited values back through GetValues.
''' </summary>
Friend Class frmBlockGAKBEditor
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Prefix for every table name used here (_Data, _Rules-L/S, _Grid-L/S, _Info-L/S) and the INI
    ''' section key passed to CIni.
    ''' </summary>
    Private msUniqueID As String
    ''' <summary>
    ''' Path of the knowledge-base database; it is also the INI location, and its file name without
    ''' extension is the script project name passed to the AI editor and to the script calls.
    ''' </summary>
    Private msPath As String
    ''' <summary>
    ''' Backing table for the statistics grid; InitStats clears it and refills it on each redraw.
    ''' </summary>
    Private mdtStatistics As System.Data.DataTable
    ''' <summary>
    ''' View bound to the grid; rows are added through AddNew on this view so the grid sees them.
    ''' </summary>
    Private mdvStatistics As System.Data.DataView
    ''' <summary>
    ''' Genes indexed from 1; element 0 is never read, so Length - 1 is the gene count and the
    ''' highest gene number.
    ''' </summary>
    Private matGenes() As TypeInput
    ''' <summary>
    ''' Selects which side is shown and queried: True uses the "-L" tables and long flags, False the
    ''' "-S" ones. The Add methods flip it briefly to reach the other side's tables.
    ''' </summary>
    Private mbShowLong As Boolean
    ''' <summary>
    ''' Set only at the end of the constructor; handlers check it so that control events raised
    ''' during setup do not run DisplayStats against a half-built form.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Prefix for the temporary script names the Add methods create, with the new gene number
    ''' appended.
    ''' </summary>
    Private msVBABaseName As String
    ''' <summary>
    ''' Bin count used in two places: the grid-table row inserted for a new gene and the bin plot
    ''' for continuous genes.
    ''' </summary>
    Private mnDiscretization As Integer
    ''' <summary>
    ''' Lower limit on how many genes must remain after a multi-gene removal.
    ''' </summary>
    Private mnActiveGenes As Integer
    ''' <summary>
    ''' Passed unchanged to the usage/fitness plot.
    ''' </summary>
    Private mbPercentFitness As Boolean

    ''' <summary>
    ''' Histogram control created in code and sized to a placeholder label in
    ''' InitializeNSComponents.
    ''' </summary>
    Private ctlPlotStats1 As New VelnoMex.ctlHistogramPlot
    ''' <summary>
    ''' Accuracy control; its filter values feed every SQL count, and its DisplayStats event
    ''' triggers a redraw.
    ''' </summary>
    Private WithEvents ctlGAAccuracy As New ctlGAAccuracy
    ''' <summary>
    ''' Gene editor; DisplayStats pulls the current genes back from it, and its events drive adding
    ''' and removing genes.
    ''' </summary>
    Private WithEvents ctlAIEditor1 As New ctlAIEditor


    ''' <summary>
    ''' The order matters here: genes must be copied before the plot list is built, and the editor
    ''' must be initialized before DisplayStats reads genes back from it.
    ''' </summary>
    Public Sub New(ByVal oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm, ByVal colGenes As Collection, ByVal sPath As String, ByVal sUniqueID As String, ByVal bShowLong As Boolean, ByVal sVBABaseName As String, ByVal nDiscretization As Integer, ByVal nActiveGenes As Integer, _
                ByVal nCannedSetting As CBlockGASignals.enuCannedAccuracy, ByVal atCannedSettings() As CGeneticAlgorithm.TypeGALookup, ByVal bPercentFitness As Boolean)
        Dim i As Integer
        Dim fFitnessValue As Single
        Dim fUsageValue As Single


        'This call is required by the Win Form Designer.
        InitializeComponent()

        ' The icon is loaded from the application's Bitmaps folder, so the file must exist there.
        Me.Icon = New Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

        ' Sizing the array to Count keeps indexes 1..Count aligned with the 1-based Collection.
        ' For example, three genes give slots 0..3, and slot 0 stays default.
        ReDim matGenes(colGenes.Count)
        For i = 1 To colGenes.Count
            matGenes(i) = CType(colGenes(i), TypeInput)
        Next i
        ' Builds one bin-distribution entry per gene, so it needs matGenes filled first.
        InitPlotList()

        msPath = sPath
        msUniqueID = sUniqueID
        msVBABaseName = sVBABaseName
        mnDiscretization = nDiscretization
        mnActiveGenes = nActiveGenes
        mbPercentFitness = bPercentFitness

        ' Settings are read from the "KBEditor" section; each LoadData call gets the value to use
        ' when nothing has been stored yet.
        With New VelnoMex.CIni(msPath, msUniqueID)
            ' A stored ShowLong value overrides the bShowLong argument, which is only the default.
            mbShowLong = .LoadData("KBEditor", "ShowLong", bShowLong)

            ' The accuracy control gets the canned settings and the GA object; later filter
            ' lookups read from it.
            ctlGAAccuracy.Initialize(nCannedSetting, atCannedSettings, False, oGA, colGenes)
            ' The editor is loaded for the restored side, so its enable flags match the side the
            ' statistics will query.
            ctlAIEditor1.Initialize(matGenes, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Gene", False, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, True, mbShowLong, False, Nothing)

            ' True selects the selected-gene mode, False the threshold (all-below) pruning mode.
            If .LoadData("KBEditor", "SelectedGene", True) Then
                optSelectedGene.Checked = True
            Else
                optAllBelow.Checked = True
            End If

            chkUsage.Checked = .LoadData("KBEditor", "UsageEnabled", False)
            chkFitness.Checked = .LoadData("KBEditor", "FitnessEnabled", False)

            'Handle this way so the user can clear the values
            fFitnessValue = .LoadData("KBEditor", "FitnessValue", 0)
            txtFitness.Text = CStr(IIf(fFitnessValue > 0, fFitnessValue, ""))
            fUsageValue = .LoadData("KBEditor", "UsageValue", 0)
            txtUsage.Text = CStr(IIf(fUsageValue > 0, fUsageValue, ""))

            ' Dispose is called inside the With block because the CIni instance has no other
            ' reference.
            .Dispose()
        End With

        ' Setting the option raises CheckedChanged, but mbShowLong already matches and
        ' mbInitialized is still False, so the handler does nothing.
        If mbShowLong Then
            optLongs.Checked = True
        Else
            optShorts.Checked = True
        End If

        ' Switches back to selected-gene mode when the restored thresholds are missing or invalid.
        SetGenePruning()

        ' The table has to exist before binding, and DisplayStats adds rows through the bound
        ' view, so these four calls must stay in this order.
        InitializeDataTable()
        InitGrid()
        BindDataTables()
        DisplayStats()

        ' From here on, plot, option and editor events recompute the statistics.
        mbInitialized = True
    End Sub

    ''' <summary>
    ''' Sets the plot index mapping that DisplayStats relies on: 0 is usage/fitness, 1 is
    ''' iterations, and index k from 2 on is the bin distribution for gene k - 1. For example, index
    ''' 4 shows gene 3.
    ''' </summary>
    Private Sub InitPlotList()
        cmbPlot.Items.Clear()
        cmbPlot.Items.Add(ZenveLor.modLocalize.TL("Gene Usage/Fitness"))
        cmbPlot.Items.Add(ZenveLor.modLocalize.TL("Iterations"))
        Dim i As Integer
        For i = 1 To matGenes.Length - 1
            cmbPlot.Items.Add(ZenveLor.modLocalize.TL("Bin Distribution for Gene " & CStr(i)))
        Next i
        ' Items.Clear resets the selection, so selecting index 0 again can raise
        ' SelectedIndexChanged; once the form is initialized, that redraws the stats.
        cmbPlot.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' All four grid columns are locked, so users can read the statistics but not edit them.
    ''' </summary>
    Private Sub InitGrid()
        tdbStatistics.Splits(0).DisplayColumns("Statistics").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Current KB's").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Affected Rules").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Remaining Rules").Locked = True
    End Sub

    ''' <summary>
    ''' One text column holds the statistic name. The three Single columns hold the value over all
    ''' rules, over rules that use the chosen genes, and over rules that do not.
    ''' </summary>
    Private Sub InitializeDataTable()
        mdtStatistics = New System.Data.DataTable
        mdtStatistics.Columns.Add("Statistics", System.Type.GetType("System.String"))
        mdtStatistics.Columns.Add("Current KB's", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Affected Rules", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Remaining Rules", System.Type.GetType("System.Single"))

    End Sub

    ''' <summary>
    ''' The grid is bound to the view rather than the table, so rows added with AddNew appear in the
    ''' grid.
    ''' </summary>
    Private Sub BindDataTables()
        mdvStatistics = New DataView(mdtStatistics)
        tdbStatistics.SetDataBinding(mdvStatistics, "", True)
    End Sub

    ''' <summary>
    ''' Called by the base form to apply localized captions and tooltips.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = ZenveLor.modLocalize.TL("GA Signals Knowledge Base Editor")

        cmdClose.Text = ZenveLor.modLocalize.TL("&Close")


        ToolTip1.SetToolTip(cmdClose, ZenveLor.modLocalize.TL("Close the KB editor."))
        ToolTip1.SetToolTip(cmbPlot, ZenveLor.modLocalize.TL("Choose which plot to display."))
    End Sub

    ''' <summary>
    ''' Called by the base form to place and size the code-created controls over their placeholder
    ''' labels.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        ctlPlotStats1.SetControlSize(lblctlPlotStats1)
        ctlGAAccuracy.SetControlSize(lblctlGAAccuracy)
        ctlAIEditor1.SetControlSize(lblctlAIEditor)
    End Sub

    ''' <summary>
    ''' The Close button checks its inputs and saves settings before closing; if any check fails, a
    ''' message is shown and the form stays open.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Dim sTemp As String
        Dim fUsage As Single
        Dim fFitness As Single

        Try
            sTemp = String.Empty

            'Update the gene prune settings
            SetGenePruning()

            'Gene Pruning
            Dim bAllBelow As Boolean = optAllBelow.Checked

            ' In pruning mode, ValidateControls both checks the text boxes and fills fUsage and
            ' fFitness through ByRef. In selected-gene mode, the threshold check is skipped.
            If (ctlGAAccuracy.ValidateInput And (bAllBelow = False OrElse ValidateControls(fUsage, fFitness))) Then
                With New VelnoMex.CIni(msPath, msUniqueID)
                    ' In selected-gene mode the thresholds were not validated, so numeric text is
                    ' parsed here to keep the user's entries for next time.
                    If Not bAllBelow Then
                        If IsNumeric(txtUsage.Text) Then fUsage = CSng(txtUsage.Text)
                        If IsNumeric(txtFitness.Text) Then fFitness = CSng(txtFitness.Text)
                    End If

                    .SaveData("KBEditor", "SelectedGene", optSelectedGene.Checked)
                    .SaveData("KBEditor", "ShowLong", mbShowLong)
                    .SaveData("KBEditor", "UsageEnabled", chkUsage.Checked)
                    .SaveData("KBEditor", "FitnessEnabled", chkFitness.Checked)

                    ' A threshold is written only when its box holds a number; a blank box writes
                    ' nothing, so any earlier stored value stays in the INI.
                    If IsNumeric(txtFitness.Text) Then .SaveData("KBEditor", "FitnessValue", VelnoMex.modDBUtils.NumericToUS(fFitness))
                    If IsNumeric(txtUsage.Text) Then .SaveData("KBEditor", "UsageValue", VelnoMex.modDBUtils.NumericToUS(fUsage))

                    .Dispose()
                End With
                Me.Close()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTemp)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try

    End Sub

    ''' <summary>
    ''' Both option buttons raise CheckedChanged on one switch. Comparing against mbShowLong lets
    ''' only the first event do the work, and the second sees no change.
    ''' </summary>
    Private Sub optShowLongs_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optShorts.CheckedChanged, optLongs.CheckedChanged
        Dim sTemp As String

        Try
            sTemp = String.Empty

            If mbShowLong <> optLongs.Checked Then
                mbShowLong = optLongs.Checked

                If mbInitialized Then
                    ' The editor is reloaded for the new side so its gene flags and iterations
                    ' belong to that side; DisplayStats then queries that side's rules table.
                    ctlAIEditor1.Initialize(matGenes, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Gene", False, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, True, mbShowLong, False, Nothing)
                    DisplayStats()
                End If
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTemp)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try

    End Sub

    ''' <summary>
    ''' Changing the plot choice redraws, since DisplayStats reads the selected index to pick the
    ''' plot.
    ''' </summary>
    Private Sub cmbPlot_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPlot.SelectedIndexChanged
        Dim sTemp As String

        Try
            sTemp = String.Empty

            If mbInitialized Then
                DisplayStats()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTemp)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the editor's AddNewInput event and recomputes the statistics when the form is ready.
    ''' </summary>
    Private Sub ctlAIEditor1_DisableGene() Handles ctlAIEditor1.AddNewInput
        Dim sTemp As String

        Try
            sTemp = String.Empty

            If mbInitialized Then
                DisplayStats()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTemp)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try

    End Sub

    ''' <summary>
    ''' Removes genes from the current side: it builds the candidate list, checks the minimum gene
    ''' count, asks for confirmation, then edits the tables and the gene array.
    ''' </summary>
    Private Sub ctlAIEditor1_RemoveListOfInputs() Handles ctlAIEditor1.RemoveListOfInputs
        Dim i As Integer
        Dim j As Integer
        Dim nDeleteGene As Integer
        Dim sTemp As String

        Try
            sTemp = String.Empty

            Dim anDeleteGenes() As Integer
            Dim nResult As MsgBoxResult
            Dim sList As String = Nothing
            Dim nUb As Integer
            Dim nOffset As Integer

            ' The candidates come from the current mode: the editor selection, or the genes below
            ' the thresholds. Nothing means there is no selection or the thresholds were rejected
            ' with a message.
            anDeleteGenes = GetGeneList(CountRules(0))
            If anDeleteGenes Is Nothing Then Exit Sub

            nUb = anDeleteGenes.Length

            If Not (anDeleteGenes Is Nothing) AndAlso (nUb > 0) Then
                ' Blocks a removal that would leave too few genes. For example, with 8 genes, 3
                ' chosen and a minimum of 6, 8 - 3 = 5 < 6, so the removal is refused.
                If ctlAIEditor1.Count - nUb < mnActiveGenes Then
                    MsgBox(ZenveLor.modLocalize.TL("This operation is not valid. " & vbCrLf & "You are trying to delete " & CStr(nUb) & " gene" & CStr(IIf(nUb > 1, "s. ", ". ")) & vbCrLf & "The minimum number of active genes is " & CStr(mnActiveGenes) & "!"), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("AI"))
                    Exit Sub
                End If

                ' Builds the list for the prompt, such as "2, 5", and trims the trailing
                ' separator.
                For i = 0 To nUb - 1
                    sList = sList & anDeleteGenes(i) & ", "
                Next
                If sList.EndsWith(", ") Then sList = sList.Substring(0, sList.Length - 2)

                nResult = MsgBox(ZenveLor.modLocalize.TL("You are about to remove the following gene" & CStr(IIf(nUb > 1, "s: ", ": ")) & sList & "." & vbCrLf & "The knowledge bases will be edited and rules may be lost.  " & vbCrLf & "This operation will affect all rules, regardless of your 'Target Accuracy' settings, and is irreversible.  " & vbCrLf & "Do you want to proceed?"), MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, ZenveLor.modLocalize.TL("AI"))

                If nResult = MsgBoxResult.Yes Then
                    ' The gene numbers were collected before any deletion. Each gene fully removed
                    ' from the array shifts the later ones down by one, and nOffset corrects for
                    ' that. For example, when removing 2 and then 5, the old gene 5 sits at 4
                    ' after the first removal, so 5 - 1 = 4 is used.
                    For i = 0 To nUb - 1
                        Dim uBound As Integer = matGenes.Length - 1

                        ' Guards against an empty gene array; nothing is removed when only slot 0
                        ' remains.
                        If uBound > 0 Then
                            nDeleteGene = anDeleteGenes(i) - nOffset
                            ' The database is edited before the array changes, because
                            ' RemoveGeneFromKBs maps gene numbers to columns using the array as it
                            ' still stands.
                            RemoveGeneFromKBs(nDeleteGene, mbShowLong)

                            ' A gene on both sides keeps its array slot; only its signal changes
                            ' to the current side's value. The visibility tests in DisplayStats
                            ' and GetGeneList then leave it out on this side while the other side
                            ' still counts it.
                            If matGenes(nDeleteGene).nSignal = VelnoMex.modAITypes.enuAISignalType.enuBoth Then
                                matGenes(nDeleteGene).nSignal = CType(IIf(mbShowLong, VelnoMex.modAITypes.enuAISignalType.enuLong, VelnoMex.modAITypes.enuAISignalType.enuShort), VelnoMex.modAITypes.enuAISignalType)
                            Else
                                ' A gene on one side only is dropped from the array: later genes
                                ' move down one slot and get their nNumber renumbered to match
                                ' their new position.
                                For j = nDeleteGene To uBound - 1
                                    matGenes(j) = matGenes(j + 1)
                                    matGenes(j).nNumber = j
                                Next j
                                ReDim Preserve matGenes(uBound - 1)
                                nOffset += 1
                            End If
                        End If
                    Next i

                    ' The gene count may have changed, so the editor, the plot list with its
                    ' per-gene entries, and the statistics are all rebuilt.
                    ctlAIEditor1.Initialize(matGenes, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName, False, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, True, mbShowLong, False, Nothing)
                    InitPlotList()
                    DisplayStats()

                End If
            Else
                ' Reached when the candidate list exists but is empty.
                MsgBox(ZenveLor.modLocalize.TL("No gene to delete!"), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("AI"))
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTemp)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches on the measurement type chosen in the editor. The plot list is rebuilt afterwards
    ''' so a newly added gene gets its own bin-distribution entry.
    ''' </summary>
    Private Sub ctlAIEditor1_AddGeneToKBs(ByVal nType As VelnoMex.modAITypes.enuAIMeasurementType) Handles ctlAIEditor1.AddGeneToKBs
        Dim sTemp As String

        Try
            sTemp = String.Empty

            Select Case nType
                Case VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous : AddMeasurement()
                Case VelnoMex.modAITypes.enuAIMeasurementType.enuBinary : AddBoolean()
                Case VelnoMex.modAITypes.enuAIMeasurementType.enuSystemMeas : AddSystem()
            End Select
            InitPlotList()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTemp)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try

    End Sub
    ''' <summary>
    ''' Adds a continuous gene in several steps. The formula from the builder is saved as a
    ''' temporary script and the strategies project is compiled to check it. On success, a column
    ''' for the gene is added to both sides' tables and the gene is appended to the array.
    ''' </summary>
    Private Sub AddMeasurement()
        Dim index As Integer
        Dim formulasDlg As VTVBA110.frmFormulaBuilder
        Dim sError As String
        Dim aVBAErrors() As VTVBA110.CIDE.VBAErrorMsg
        Dim sName As String = System.IO.Path.GetFileNameWithoutExtension(msPath)
        Dim sMsg As String

        formulasDlg = New VTVBA110.frmFormulaBuilder
        ' The current highest gene number; the new gene becomes index + 1. For example, genes 1..4
        ' give Length 5, index 4, and a new gene 5.
        index = matGenes.Length - 1

        formulasDlg.Initialize(ZenveLor.modLocalize.TL("Add Measurement Input " & CStr(index + 1)), Editor.Enums.UserType.Gene)
        formulasDlg.ShowSaveToLibraryButton = False
        If formulasDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim g As TypeInput
            Dim sScriptName As String
            Dim sCode As String
            Dim sCreationAlert As String
            sScriptName = msVBABaseName & CStr(index + 1)
            ' Line breaks are flattened so the formula stays a single expression after "Return ".
            g.sFormula = formulasDlg.FormulaText.Replace(vbNewLine, " ")
            g.sSymbol = formulasDlg.Symbol
            formulasDlg.Dispose()

            'Save the script
            sCode = "Return " & g.sFormula
            ' The script is saved under the base name plus the new gene number so the compile step
            ' below includes it.
            sCreationAlert = VTVBA110.CIDE.SaveScript(ZenveLor.enumVBAScriptType.enuFloatFunc, sName, sScriptName, sCode, True)

            ' The whole strategies project is compiled; compile errors come back as text in
            ' sError.
            VTVBA110.CIDE.GetInstance.Compile(ZenveLor.enuVBACompileProject.enuCompileStrategies, sName, False, False, False, True, Nothing, sError)

            ' On errors, the failed scripts are removed and the parsed messages are shown. The
            ' gene is not added.
            If sError IsNot Nothing AndAlso sError.Trim.Length > 0 Then
                aVBAErrors = VTVBA110.CIDE.GetFailedFileVBAErrorMsg(sError)
                VTVBA110.CIDE.DeleteFailedScripts(aVBAErrors, ZenveLor.enumVBAScriptType.enuFloatFunc, sName)
                sMsg = VTVBA110.CIDE.ConvertErrorMsgIntoString(aVBAErrors, False, True, "AI block")
                MsgBox(ZenveLor.modLocalize.TL("This measurement input has compiling errors: %1", vbNewLine & sMsg & vbNewLine), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Compile error"))

            Else
                ' New measurement genes start with a tolerance of -1.
                g.nTolerance = -1
                g.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous
                ' AddGeneToKBs picks the table from mbShowLong, so the flag is flipped to add the
                ' column on the other side too and then restored. The column number is worked out
                ' separately for each side because GetInputIndex depends on the side.
                AddGeneToKBs(modAIUtils.GetInputIndex(matGenes, index, mbShowLong) + 1, CInt(VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous))

                mbShowLong = Not mbShowLong
                AddGeneToKBs(modAIUtils.GetInputIndex(matGenes, index, mbShowLong) + 1, CInt(VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous))
                mbShowLong = Not mbShowLong

                ' The new gene is present on both sides. The array grows by one and the gene takes
                ' the new last slot with its number set to match.
                g.nSignal = VelnoMex.modAITypes.enuAISignalType.enuBoth
                ReDim Preserve matGenes(index + 1)
                g.nNumber = index + 1
                matGenes(index + 1) = g

                ctlAIEditor1.Initialize(matGenes, sName, msVBABaseName, False, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, True, mbShowLong, False, Nothing)
                DisplayStats()
            End If

            'Delete the script
            VTVBA110.CIDE.DeleteScript(sScriptName, ZenveLor.enumVBAScriptType.enuFloatFunc, sName)

        End If
    End Sub
    ''' <summary>
    ''' Same flow as AddMeasurement, but the gene is stored with the binary measurement type.
    ''' </summary>
    Private Sub AddBoolean()
        Dim index As Integer
        Dim formulasDlg As VTVBA110.frmFormulaBuilder
        Dim sError As String
        Dim aVBAErrors() As VTVBA110.CIDE.VBAErrorMsg
        Dim sName As String = System.IO.Path.GetFileNameWithoutExtension(msPath)
        Dim sMsg As String

        formulasDlg = New VTVBA110.frmFormulaBuilder
        ' The new gene becomes index + 1, one past the current highest gene number.
        index = matGenes.Length - 1

        formulasDlg.Initialize(ZenveLor.modLocalize.TL("Add Boolean Input " & CStr(index + 1)), Editor.Enums.UserType.Gene)
        formulasDlg.ShowSaveToLibraryButton = False
        If formulasDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim g As TypeInput
            Dim sScriptName As String
            Dim sCode As String
            Dim sCreationAlert As String
            sScriptName = msVBABaseName & CStr(index + 1)
            g.sFormula = formulasDlg.FormulaText.Replace(vbNewLine, " ")
            g.sSymbol = formulasDlg.Symbol
            formulasDlg.Dispose()

            'Save the script
            sCode = "Return " & g.sFormula
            ' The saved script is what the compile below checks; it is deleted again at the end
            ' either way.
            sCreationAlert = VTVBA110.CIDE.SaveScript(ZenveLor.enumVBAScriptType.enuFloatFunc, sName, sScriptName, sCode, True)

            VTVBA110.CIDE.GetInstance.Compile(ZenveLor.enuVBACompileProject.enuCompileStrategies, sName, False, False, False, True, Nothing, sError)

            If sError IsNot Nothing AndAlso sError.Trim.Length > 0 Then
                aVBAErrors = VTVBA110.CIDE.GetFailedFileVBAErrorMsg(sError)
                VTVBA110.CIDE.DeleteFailedScripts(aVBAErrors, ZenveLor.enumVBAScriptType.enuFloatFunc, sName)
                sMsg = VTVBA110.CIDE.ConvertErrorMsgIntoString(aVBAErrors, False, True, "AI block")
                MsgBox(ZenveLor.modLocalize.TL("This boolean input has compiling errors: %1", vbNewLine & sMsg & vbNewLine), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Compile error"))

            Else
                g.nTolerance = -1
                g.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary
                ' Adds the column on the current side, then flips mbShowLong to add it on the
                ' other side, and flips it back.
                AddGeneToKBs(modAIUtils.GetInputIndex(matGenes, index, mbShowLong) + 1, CInt(VelnoMex.modAITypes.enuAIMeasurementType.enuBinary))

                mbShowLong = Not mbShowLong
                AddGeneToKBs(modAIUtils.GetInputIndex(matGenes, index, mbShowLong) + 1, CInt(VelnoMex.modAITypes.enuAIMeasurementType.enuBinary))
                mbShowLong = Not mbShowLong

                ' The new gene starts on both sides in the last slot of the grown array.
                g.nSignal = VelnoMex.modAITypes.enuAISignalType.enuBoth
                ReDim Preserve matGenes(index + 1)
                g.nNumber = index + 1
                matGenes(index + 1) = g

                ctlAIEditor1.Initialize(matGenes, sName, msVBABaseName, False, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, True, mbShowLong, False, Nothing)
                DisplayStats()
            End If

            'Delete the script
            VTVBA110.CIDE.DeleteScript(sScriptName, ZenveLor.enumVBAScriptType.enuFloatFunc, sName)
        End If
    End Sub

    ''' <summary>
    ''' Adds a system-based gene picked in a selection dialog. No script is compiled; the tables and
    ''' the array are extended the same way as for the other gene types.
    ''' </summary>
    Private Sub AddSystem()
        Dim index As Integer
        Dim systms() As ZenveLor.CSystemBase
        Dim systmsDlg As frmAISystemSelection
        Dim sFormula As String

        systmsDlg = New frmAISystemSelection
        systmsDlg.Initialize(False)
        If systmsDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim g As TypeInput
            ' The dialog fills the formula, the systems array, the tolerance and the symbol
            ' directly into the new gene and a local array.
            systmsDlg.GetValues(g.sFormula, systms, g.nTolerance, g.sSymbol)
            ' Only the first selected system is stored on the gene.
            g.oSystem = systms(0)
            g.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuSystemMeas
            index = matGenes.Length - 1

            sFormula = g.sFormula
            If g.oSystem IsNot Nothing Then
                With g.oSystem
                    If .NumParameters > 0 Then
                        sFormula &= "("
                        For i As Integer = 0 To .NumParameters - 1
                            sFormula &= CStr(.ParameterValue(i)) & ", "
                        Next
                        sFormula = sFormula.Substring(0, sFormula.Length - 2)
                        sFormula &= ")"
                    End If
                End With
            End If
            If g.nTolerance > 0 Then sFormula &= "[" & CStr(g.nTolerance) & "]"

            ' As in the other Add methods, the column is added for the current side, then for the
            ' other side with mbShowLong flipped, which is then restored.
            AddGeneToKBs(modAIUtils.GetInputIndex(matGenes, index, mbShowLong) + 1, CInt(VelnoMex.modAITypes.enuAIMeasurementType.enuSystemMeas))

            mbShowLong = Not mbShowLong
            AddGeneToKBs(modAIUtils.GetInputIndex(matGenes, index, mbShowLong) + 1, CInt(VelnoMex.modAITypes.enuAIMeasurementType.enuSystemMeas))
            mbShowLong = Not mbShowLong

            ' Starts on both sides as the new last gene.
            g.nSignal = VelnoMex.modAITypes.enuAISignalType.enuBoth
            ReDim Preserve matGenes(index + 1)
            g.nNumber = index + 1
            matGenes(index + 1) = g

            ctlAIEditor1.Initialize(matGenes, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName, False, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, True, mbShowLong, False, Nothing)
            DisplayStats()

        End If

        ' The dialog is disposed on both the OK and cancel paths.
        systmsDlg.Dispose()
    End Sub

    ''' <summary>
    ''' Recomputes on demand, for example after the thresholds have been typed without any other
    ''' event firing.
    ''' </summary>
    Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
        Dim sTemp As String

        Try
            sTemp = String.Empty

            DisplayStats()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTemp)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs when the accuracy control raises DisplayStats, so changed filters are reflected in the
    ''' counts.
    ''' </summary>
    Private Sub ctlGAAccuracy_DisplayRuleInfo() Handles ctlGAAccuracy.DisplayStats
        Dim sTemp As String

        Try
            sTemp = String.Empty

            If mbInitialized Then
                DisplayStats()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTemp)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the grid with three views. Current covers all rules passing the filters. Remaining
    ''' covers rules where every listed gene is -1. Affected covers rules that use at least one
    ''' listed gene.
    ''' </summary>
    Private Sub InitStats(ByVal anGeneList() As Integer)
        Dim bIsAffected As Boolean
        Dim fAvgHits As Single
        Dim fAvgFitness As Single
        Dim fAvgStDev As Single
        Dim fAvgPPT As Single
        Dim fAvgHitRate As Single
        Dim fAvgAPR As Single
        Dim fAvgSNR As Single
        Dim fAvgWildersRisk As Single
        Dim fAvgExcursion As Single
        Dim fAvgBarsInTrade As Single
        Dim fAvgUniqueness As Single
        Dim fAvgCurHits As Single
        Dim fAvgCurFitness As Single
        Dim fAvgCurStDev As Single
        Dim fAvgCurPPT As Single
        Dim fAvgCurHitRate As Single
        Dim fAvgCurAPR As Single
        Dim fAvgCurSNR As Single
        Dim fAvgCurWildersRisk As Single
        Dim fAvgCurExcursion As Single
        Dim fAvgCurBarsInTrade As Single
        Dim fAvgCurUniqueness As Single
        Dim fAvgRemHits As Single
        Dim fAvgRemFitness As Single
        Dim fAvgRemStDev As Single
        Dim fAvgRemPPT As Single
        Dim fAvgRemHitRate As Single
        Dim fAvgRemAPR As Single
        Dim fAvgRemSNR As Single
        Dim fAvgRemWildersRisk As Single
        Dim fAvgRemExcursion As Single
        Dim fAvgRemBarsInTrade As Single
        Dim fAvgRemUniqueness As Single
        Dim nCurrentRules As Integer
        Dim nAffectedRules As Integer
        Dim nRemainingRules As Integer

        'All genes
        nCurrentRules = CalculateStats(0, True, fAvgCurHits, fAvgCurFitness, fAvgCurStDev, fAvgCurPPT, fAvgCurHitRate, fAvgCurAPR, fAvgCurSNR, fAvgCurWildersRisk, fAvgCurExcursion, fAvgCurBarsInTrade, fAvgCurUniqueness)

        ' Without a gene list, only the Current column is computed; the other two cells stay
        ' empty.
        If Not anGeneList Is Nothing Then
            nRemainingRules = CalculateStats(anGeneList, True, fAvgRemHits, fAvgRemFitness, fAvgRemStDev, fAvgRemPPT, fAvgRemHitRate, fAvgRemAPR, fAvgRemSNR, fAvgRemWildersRisk, fAvgRemExcursion, fAvgRemBarsInTrade, fAvgRemUniqueness)
            nAffectedRules = CalculateStats(anGeneList, False, fAvgHits, fAvgFitness, fAvgStDev, fAvgPPT, fAvgHitRate, fAvgAPR, fAvgSNR, fAvgWildersRisk, fAvgExcursion, fAvgBarsInTrade, fAvgUniqueness)
        End If

        'Populate the data table
        mdtStatistics.Clear()

        'Number of rules
        bIsAffected = Not anGeneList Is Nothing

        ' The first row holds the rule counts; the averages follow only when the current KB has
        ' rules.
        With mdvStatistics.AddNew()
            .Item("Statistics") = "Number of Rules"
            .Item("Current KB's") = nCurrentRules
            If bIsAffected Then
                .Item("Affected Rules") = nAffectedRules
                .Item("Remaining Rules") = nRemainingRules
            End If

            .EndEdit()
        End With

        ' Fitness, standard deviation, SNR and the risk ratio are rounded to 5 decimals; the other
        ' statistics to 2.
        If nCurrentRules > 0 Then
            'Fitness
            AddStat(fAvgCurFitness, fAvgFitness, fAvgRemFitness, 5, bIsAffected, nRemainingRules, nCurrentRules, "Average Fitness (%)")

            'Hits
            AddStat(fAvgCurHits, fAvgHits, fAvgRemHits, 2, bIsAffected, nRemainingRules, nCurrentRules, "Average Hits")

            'STDEV
            AddStat(fAvgCurStDev, fAvgStDev, fAvgRemStDev, 5, bIsAffected, nRemainingRules, nCurrentRules, "Average Standard Deviation (%)")

            'PPT
            AddStat(fAvgCurPPT, fAvgPPT, fAvgRemPPT, 2, bIsAffected, nRemainingRules, nCurrentRules, "Average Profit Per Trade (%)")

            'APR
            AddStat(fAvgCurAPR, fAvgAPR, fAvgRemAPR, 2, bIsAffected, nRemainingRules, nCurrentRules, "Average APR (%)")

            'Hit Rate
            AddStat(fAvgCurHitRate, fAvgHitRate, fAvgRemHitRate, 2, bIsAffected, nRemainingRules, nCurrentRules, "Average Hit Rate (%)")

            'SNR
            AddStat(fAvgCurSNR, fAvgSNR, fAvgRemSNR, 5, bIsAffected, nRemainingRules, nCurrentRules, "Average Signal To Noise Ratio")

            'Excursion
            AddStat(fAvgCurExcursion, fAvgExcursion, fAvgRemExcursion, 2, bIsAffected, nRemainingRules, nCurrentRules, "Average Profit vs. Excursion")

            'WildersRisk
            AddStat(fAvgCurWildersRisk, fAvgWildersRisk, fAvgRemWildersRisk, 5, bIsAffected, nRemainingRules, nCurrentRules, "Average Signal vs. Wilders Risk")

            'BarsInTrade
            AddStat(fAvgCurBarsInTrade, fAvgBarsInTrade, fAvgRemBarsInTrade, 2, bIsAffected, nRemainingRules, nCurrentRules, "Average Bars In Trade")

            'Uniqueness
            AddStat(fAvgCurUniqueness, fAvgUniqueness, fAvgRemUniqueness, 2, bIsAffected, nRemainingRules, nCurrentRules, "Average Uniqueness")

        End If

    End Sub

    ''' <summary>
    ''' Adds one statistic row through the view. The affected cell is left blank when no rule uses
    ''' the listed genes, which shows as remaining equal to current; the remaining cell is left
    ''' blank when no rules remain.
    ''' </summary>
    Private Sub AddStat(ByVal fAvgCur As Single, ByVal fAvgDel As Single, ByVal fAvgRem As Single, ByVal nDecimalPoints As Integer, ByVal bAffected As Boolean, ByVal nRulesRem As Integer, _
                ByVal nRulesCur As Integer, ByVal sStatName As String)

        With mdvStatistics.AddNew()
            .Item("Statistics") = sStatName
            .Item("Current KB's") = System.Math.Round(fAvgCur, nDecimalPoints)
            If bAffected Then
                ' For example, with current 100 and remaining 100, nothing is affected and the
                ' cell stays blank; with remaining 70 it shows the average over the other 30
                ' rules.
                If nRulesRem <> nRulesCur Then
                    .Item("Affected Rules") = System.Math.Round(fAvgDel, nDecimalPoints)
                End If
                If nRulesRem > 0 Then
                    .Item("Remaining Rules") = System.Math.Round(fAvgRem, nDecimalPoints)
                End If
            End If
            .EndEdit()
        End With

    End Sub

    ''' <summary>
    ''' Adds the column Gene&lt;nIndex&gt; to the current side's rules table and a matching row to
    ''' its grid table, for the side chosen by mbShowLong.
    ''' </summary>
    Private Sub AddGeneToKBs(ByVal nIndex As Integer, ByVal nType As Integer)
        Dim i As Integer
        Dim sSql As String
        ' Each call opens its own connection to the database at msPath with the Jet OLE DB
        ' provider and closes it at the end.
        With New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            Dim sDataTable As String = msUniqueID & "_Data"
            Dim sRulesTable As String = msUniqueID & "_Rules-" & IIf(mbShowLong, "L", "S")
            Dim sGridTable As String = msUniqueID & "_Grid-" & IIf(mbShowLong, "L", "S")

            .Open()
            ' The _Data table is dropped whenever the gene set changes.
            If .TableExists(sDataTable) Then
                sSql = "DROP TABLE [" & sDataTable & "]"
                .ExecuteNonQuery(sSql)
            End If

            If .TableExists(sRulesTable) Then
                'Drop the index if it exists
                If nIndex < 11 Then
                    sSql = "DROP INDEX UniqueGenes ON [" & sRulesTable & "]"
                    .ExecuteNonQuery(sSql)
                End If

                'Add the column
                sSql = "ALTER TABLE [" & sRulesTable & "] ADD [Gene" & nIndex & "] INT NOT NULL"
                .ExecuteNonQuery(sSql)

                'Set the genes to be disabled
                sSql = "UPDATE [" & sRulesTable & "] SET [Gene" & nIndex & "] = -1"
                .ExecuteNonQuery(sSql)

                'Re-create the index
                If nIndex < 10 Then
                    ' The rebuilt index covers Gene1 up to the new column. For example, nIndex 3
                    ' gives (Gene1, Gene2, Gene3).
                    sSql = "CREATE UNIQUE INDEX UniqueGenes ON [" & sRulesTable & "] ("
                    For i = 1 To nIndex
                        sSql &= "Gene" & i
                        If i < nIndex Then sSql &= ", "
                    Next
                    sSql &= ")"
                    .ExecuteNonQuery(sSql)
                End If
            End If

            If .TableExists(sGridTable) Then
                ' The row holds the gene number, its type and mnDiscretization - 1 zeros. For
                ' example, with mnDiscretization 5 it is VALUES(n, t, 0, 0, 0, 0).
                sSql = "INSERT INTO [" & sGridTable & "] VALUES(" & nIndex & ", " & nType
                For i = 0 To mnDiscretization - 2
                    sSql &= ", " & "0"
                Next
                sSql &= ")"
                .ExecuteNonQuery(sSql)
            End If

            .Close()
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' Removes one gene from one side's tables; it also handles the editor's RemoveGeneFromKBs
    ''' event. Rules that use the gene are deleted, then later gene columns shift left by one and
    ''' the last column is dropped, so the column numbers stay contiguous.
    ''' </summary>
    Private Sub RemoveGeneFromKBs(ByVal nIndex As Integer, ByVal bLong As Boolean) Handles ctlAIEditor1.RemoveGeneFromKBs
        Dim sSql As String
        Dim i As Integer
        Dim nBoundDeleteGene As Integer
        Dim nBoundlastGene As Integer
        Dim nLastGene As Integer
        Dim nReorderBlockSize As Integer
        Dim sTemp As String

        Try
            sTemp = String.Empty

            With New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
                Dim sDataTable As String = msUniqueID & "_Data"
                Dim sRulesTable As String
                Dim sGridTable As String
                Dim sInfoTable As String

                nBoundlastGene = matGenes.Length - 1
                ' GetInputIndex maps a gene number to its column number on the given side.
                ' nLastGene is the highest column on that side.
                nBoundDeleteGene = GetInputIndex(matGenes, nIndex, bLong)
                nLastGene = GetInputIndex(matGenes, matGenes.Length - 1, bLong)
                sRulesTable = msUniqueID & IIf(bLong, "_Rules-L", "_Rules-S")
                sGridTable = msUniqueID & IIf(bLong, "_Grid-L", "_Grid-S")
                sInfoTable = msUniqueID & IIf(bLong, "_Info-L", "_Info-S")
                ' Rows are reordered in blocks of this many rules.
                nReorderBlockSize = 5000

                .Open()

                If .TableExists(sDataTable) Then
                    sSql = "DROP TABLE [" & sDataTable & "]"
                    .ExecuteNonQuery(sSql)
                End If

                ' With at most one column left, removing the gene would leave no genes, so the
                ' side's rules, grid and info tables are dropped and the method returns.
                If nLastGene <= 1 Then
                    sSql = "DROP TABLE [" & sRulesTable & "]"
                    .ExecuteNonQuery(sSql)
                    sSql = "DROP TABLE [" & sGridTable & "]"
                    .ExecuteNonQuery(sSql)
                    sSql = "DROP TABLE [" & sInfoTable & "]"
                    .ExecuteNonQuery(sSql)

                    .Close()
                    .Dispose()

                    Exit Sub
                End If

                'Rules (data) table
                If .TableExists(sRulesTable) Then
                    ' Rules that use the gene (any value other than -1) are deleted before its
                    ' column is overwritten.
                    sSql = "DELETE FROM [" & sRulesTable & "] WHERE Gene" & nBoundDeleteGene & " <> -1"
                    .ExecuteNonQuery(sSql)

                    'Update the genes numbers
                    For i = GetInputIndex(matGenes, nIndex, bLong) To nLastGene - 1
                        sSql = "UPDATE [" & sRulesTable & "] SET [Gene" & i & "] = [Gene" & i + 1 & "]"
                        .ExecuteNonQuery(sSql)
                    Next

                    'Drop the column
                    If nLastGene < 10 Then
                        ' The unique index includes the gene columns, so it is dropped before a
                        ' column is removed.
                        sSql = "DROP INDEX UniqueGenes ON [" & sRulesTable & "]"
                        .ExecuteNonQuery(sSql)
                    End If
                    sSql = "ALTER TABLE [" & sRulesTable & "] DROP [Gene" & nLastGene & "]"
                    .ExecuteNonQuery(sSql)
                    .Close()

                    ' The connection is closed while ReorderTable runs once per block and reopened
                    ' afterwards. The block count is floor(rules / 5000) + 1; for example, 12000
                    ' rules give 3 blocks.
                    For i = 1 To CInt(Math.Floor(CountRules(0) / CDbl(nReorderBlockSize)) + 1)
                        Call ReorderTable(sRulesTable, i, nReorderBlockSize, msPath, False)
                    Next

                    .Open()

                    'Re-create the index
                    If nLastGene < 11 Then
                        ' The index is rebuilt over the remaining columns Gene1..Gene(nLastGene -
                        ' 1).
                        sSql = "CREATE UNIQUE INDEX UniqueGenes ON [" & sRulesTable & "] ("
                        For i = 1 To nLastGene - 1
                            sSql &= "Gene" & i
                            If i < nLastGene - 1 Then sSql &= ", "
                        Next
                        sSql &= ")"
                        .ExecuteNonQuery(sSql)
                    End If
                End If

                'Grid table
                If .TableExists(sGridTable) Then
                    ' The grid row whose ID equals the deleted column is removed, then the grid
                    ' table is reordered with the connection closed.
                    sSql = "DELETE FROM [" & sGridTable & "] WHERE ID = " & nBoundDeleteGene
                    .ExecuteNonQuery(sSql)
                    .Close()

                    Call ReorderTable(sGridTable, 0, nReorderBlockSize, msPath, False)

                    .Open()
                End If
                .Close()
                .Dispose()
            End With

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sTemp)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, True)
        End Try

    End Sub

    ''' <summary>
    ''' A gene number of zero or less becomes an empty list, meaning no gene condition.
    ''' </summary>
    Private Function CalculateStats(ByVal nGene As Integer, ByVal bRemaining As Boolean, ByRef fAvgHits As Single, ByRef fAvgFitness As Single, ByRef fAvgStDev As Single, ByRef fAvgPPT As Single, ByRef fAvgHitRate As Single, _
            ByRef fAvgAPR As Single, ByRef fAvgSNR As Single, ByRef fAvgWildersRisk As Single, ByRef fAvgExcursion As Single, ByRef fAvgBarsInTrade As Single, ByRef fAvgUniqueness As Single) As Integer

        Dim anGeneList() As Integer = Nothing

        If (nGene > 0) Then
            ReDim anGeneList(0)
            anGeneList(0) = nGene
        End If

        Return CalculateStats(anGeneList, bRemaining, fAvgHits, fAvgFitness, fAvgStDev, fAvgPPT, fAvgHitRate, fAvgAPR, fAvgSNR, fAvgWildersRisk, fAvgExcursion, fAvgBarsInTrade, fAvgUniqueness)
    End Function

    ''' <summary>
    ''' Returns the rule count for one view and the averages of eleven rule statistics through
    ''' ByRef. bRemaining True selects rules where every listed gene is -1. False selects rules
    ''' where at least one listed gene is set.
    ''' </summary>
    Private Function CalculateStats(ByVal anGeneList() As Integer, ByVal bRemaining As Boolean, ByRef fAvgHits As Single, ByRef fAvgFitness As Single, ByRef fAvgStDev As Single, ByRef fAvgPPT As Single, ByRef fAvgHitRate As Single, _
            ByRef fAvgAPR As Single, ByRef fAvgSNR As Single, ByRef fAvgWildersRisk As Single, ByRef fAvgExcursion As Single, ByRef fAvgBarsInTrade As Single, ByRef fAvgUniqueness As Single) As Integer
        Dim i As Integer
        Dim str As String
        Dim nRuleCount As Integer
        Dim nTemp As Integer
        Dim nHitCount As Integer

        With New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            Dim sRulesTable As String = msUniqueID & "_Rules-" & IIf(mbShowLong, "L", "S")
            Dim db As dao.Database
            Dim ds As dao.Recordset
            Dim sSql As String

            ' Outputs are zeroed first so the caller gets zeros when the table is missing or no
            ' rules match.
            fAvgHits = 0.0F
            fAvgFitness = 0
            fAvgStDev = 0.0F
            fAvgPPT = 0.0F
            fAvgHitRate = 0.0F
            fAvgAPR = 0.0F
            fAvgSNR = 0.0F
            fAvgWildersRisk = 0.0F
            fAvgExcursion = 0.0F
            fAvgBarsInTrade = 0.0F
            fAvgUniqueness = 0.0F

            .Open()
            If .TableExists(sRulesTable) Then
                ' The rule records are read through the DAO engine, while the ADO connection is
                ' only used to check that the table exists.
                db = VelnoMex.modUtility.goDBEngine.OpenDatabase(msPath)
                sSql = "SELECT * FROM [" & sRulesTable & "]"

                ' This block only scopes its locals. The accuracy control's filter values are
                ' turned into a SQL condition by a new CGeneticAlgorithm.
                With True
                    Dim ga As VTGeneticAlgorithmSolver110.CGeneticAlgorithm
                    Dim filter As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup
                    Dim sSqlFilter As String
                    Call ctlGAAccuracy.GetFilterValues(filter, False)
                    ga = New VTGeneticAlgorithmSolver110.CGeneticAlgorithm
                    sSqlFilter = ga.GetSQLFilter(filter, System.DateTime.MinValue, False, VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.Standard)

                    If sSqlFilter.Length > 0 Then
                        sSql &= " WHERE " & sSqlFilter
                    End If
                    ga = Nothing
                End With


                For i = 1 To matGenes.Length - 1
                    ' Rules that use a gene disabled on this side are excluded. On the long side,
                    ' that means the gene's long-disabled flag is set and its signal is not
                    ' enuLong; the short side is the mirror case.
                    If CBool(IIf(mbShowLong, matGenes(i).bDisabledLong AndAlso matGenes(i).nSignal <> VelnoMex.modAITypes.enuAISignalType.enuLong, _
                        matGenes(i).bDisabledShort AndAlso matGenes(i).nSignal <> VelnoMex.modAITypes.enuAISignalType.enuShort)) Then
                        ' LastIndexOf("WHERE") decides whether to start the WHERE clause or add to
                        ' it with AND.
                        sSql &= IIf(sSql.LastIndexOf("WHERE") > 0, " AND ", " WHERE ") & "Gene" & GetInputIndex(matGenes, i, mbShowLong) & " = -1"
                    End If
                Next

                str = ""

                ' The listed genes go into one bracketed group, joined by AND for remaining or OR
                ' for affected. For genes 2 and 5 in the affected view this gives (Gene2 <> -1 OR
                ' Gene5 <> -1) once the trailing connector is trimmed.
                If Not anGeneList Is Nothing Then
                    For i = 0 To anGeneList.Length - 1
                        If str.Length = 0 Then str = IIf(sSql.LastIndexOf("WHERE") > 0, " AND (", " WHERE (")
                        str &= "Gene" & GetInputIndex(matGenes, anGeneList(i), mbShowLong) & IIf(bRemaining, " = - 1 AND ", " <> -1 OR ")
                    Next

                    If str.EndsWith(" AND ") OrElse str.EndsWith(" OR ") Then
                        str = str.Substring(0, str.Length - 4)
                        str &= ")"

                        sSql &= str
                    End If
                End If

                ' Sums each statistic over the matching records; the division by the count happens
                ' below.
                ds = db.OpenRecordset(sSql, dao.RecordsetTypeEnum.dbOpenDynaset)
                Do While Not ds.EOF
                    nTemp = CInt(ds.Fields("Hits").Value)
                    nHitCount += nTemp
                    fAvgFitness += CSng(ds.Fields("Fitness").Value)
                    fAvgStDev += CSng(ds.Fields("StDeviation").Value)
                    fAvgPPT += CSng(ds.Fields("Profit").Value)
                    fAvgHitRate += CSng(ds.Fields("HitRate").Value)
                    fAvgAPR += CSng(ds.Fields("APR").Value)
                    fAvgSNR += CSng(ds.Fields("SNR").Value)
                    fAvgWildersRisk += CSng(ds.Fields("WildersRisk").Value)
                    fAvgExcursion += CSng(ds.Fields("Excursion").Value)
                    fAvgBarsInTrade += CSng(ds.Fields("AvgBarsInTrade").Value)
                    fAvgUniqueness += CSng(ds.Fields("Uniqueness").Value)

                    ds.MoveNext()
                Loop
                ds.Close()
                db.Close()
                db = Nothing
            End If
            .Close()
            .Dispose()
        End With

        ' The divisor comes from CountRules, not from the records read. For affected, it is total
        ' minus remaining; for example, 100 rules with 70 remaining gives 30, and each sum is
        ' divided by 30.
        nRuleCount = CInt(IIf(bRemaining, CountRules(anGeneList), CountRules(0) - CountRules(anGeneList)))
        If nRuleCount > 0 Then
            fAvgHits = CSng(nHitCount / nRuleCount)
            fAvgFitness /= CSng(nRuleCount)
            fAvgStDev /= CSng(nRuleCount)
            fAvgPPT /= CSng(nRuleCount)
            fAvgHitRate /= CSng(nRuleCount)
            fAvgAPR /= CSng(nRuleCount)
            fAvgSNR /= CSng(nRuleCount)
            fAvgWildersRisk /= CSng(nRuleCount)
            fAvgExcursion /= CSng(nRuleCount)
            fAvgBarsInTrade /= CSng(nRuleCount)
            fAvgUniqueness /= CSng(nRuleCount)
        End If

        Return nRuleCount

    End Function

    ''' <summary>
    ''' A gene number of zero or less counts every rule that passes the filters.
    ''' </summary>
    Private Function CountRules(ByVal nGene As Integer) As Integer
        Dim anGeneList() As Integer = Nothing

        If (nGene > 0) Then
            ReDim anGeneList(0)
            anGeneList(0) = nGene
        End If

        Return CountRules(anGeneList)
    End Function
    ''' <summary>
    ''' Counts rules in the current side's table that pass the accuracy filter, use no disabled gene
    ''' and have every listed gene at -1. Returns 0 when the table does not exist.
    ''' </summary>
    Private Function CountRules(ByVal anGeneList() As Integer) As Integer
        Dim nRuleCount As Integer
        Dim i As Integer

        With New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            .Open()
            If Not .TableExists(msUniqueID & "_Rules-" & IIf(mbShowLong, "L", "S")) Then
                .Close()
                .Dispose()
                Return 0
            End If
            .Close()

            ' The count is read through DAO after the ADO connection has been closed.
            Dim db As dao.Database = VelnoMex.modUtility.goDBEngine.OpenDatabase(msPath)
            Dim ds As dao.Recordset
            Dim sSql As String = "SELECT COUNT(*) AS RecNum FROM [" & msUniqueID & "_Rules-"

            sSql &= IIf(mbShowLong, "L]", "S]")

            With True
                Dim ga As VTGeneticAlgorithmSolver110.CGeneticAlgorithm
                Dim filter As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup
                Dim sSqlFilter As String

                Call ctlGAAccuracy.GetFilterValues(filter, False)
                ga = New VTGeneticAlgorithmSolver110.CGeneticAlgorithm
                sSqlFilter = ga.GetSQLFilter(filter, System.DateTime.MinValue, False, VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.Standard)

                If sSqlFilter.Length > 0 Then
                    sSql &= " WHERE " & sSqlFilter
                End If
                ga = Nothing
            End With

            For i = 1 To matGenes.Length - 1
                If CBool(IIf(mbShowLong, matGenes(i).bDisabledLong AndAlso matGenes(i).nSignal <> VelnoMex.modAITypes.enuAISignalType.enuLong, _
                        matGenes(i).bDisabledShort AndAlso matGenes(i).nSignal <> VelnoMex.modAITypes.enuAISignalType.enuShort)) Then
                    sSql &= IIf(sSql.LastIndexOf("WHERE") > 0, " AND ", " WHERE ") & "Gene" & GetInputIndex(matGenes, i, mbShowLong) & " = -1"
                End If
            Next

            ' Each listed gene adds its own "= -1" term, so a rule must leave all of them unused
            ' to be counted.
            If Not anGeneList Is Nothing Then
                For i = 0 To anGeneList.Length - 1
                    sSql &= IIf(sSql.LastIndexOf("WHERE") > 0, " AND ", " WHERE ") & "Gene" & GetInputIndex(matGenes, anGeneList(i), mbShowLong) & " = -1"
                Next
            End If

            ds = db.OpenRecordset(sSql, dao.RecordsetTypeEnum.dbOpenDynaset)
            nRuleCount = CInt(ds.Fields("RecNum").Value)
            ds.Close()
            db.Close()
            db = Nothing

            .Dispose()
        End With

        Return nRuleCount
    End Function

    ''' <summary>
    ''' Counts rules whose column nGene holds the bin value nBin, with the same accuracy and
    ''' disabled-gene conditions. nGene is used directly as a column number, and a positive
    ''' nDeleteGene also requires that column to be -1.
    ''' </summary>
    Private Function CountBin(ByVal nDeleteGene As Integer, ByVal nGene As Integer, ByVal nBin As Integer) As Integer
        Dim i As Integer
        Dim nRuleCount As Integer

        With New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            .Open()
            If Not .TableExists(msUniqueID & "_Rules-" & IIf(mbShowLong, "L", "S")) Then
                .Close()
                Return 0
            End If
            .Close()

            Dim db As dao.Database = VelnoMex.modUtility.goDBEngine.OpenDatabase(msPath)
            Dim ds As dao.Recordset
            Dim sSql As String = "SELECT COUNT(*) AS RecNum FROM [" & msUniqueID & "_Rules-"
            sSql &= IIf(mbShowLong, "L]", "S]")
            ' The bin condition opens the WHERE clause, so every later condition here is joined
            ' with AND.
            sSql &= " WHERE Gene" & nGene & " = " & nBin

            With True
                Dim ga As VTGeneticAlgorithmSolver110.CGeneticAlgorithm
                Dim filter As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup
                Dim sSqlFilter As String

                Call ctlGAAccuracy.GetFilterValues(filter, False)
                ga = New VTGeneticAlgorithmSolver110.CGeneticAlgorithm
                sSqlFilter = ga.GetSQLFilter(filter, System.DateTime.MinValue, False, VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.Standard)

                If sSqlFilter.Length > 0 Then
                    sSql &= " AND " & sSqlFilter
                End If

                ga = Nothing
            End With

            For i = 1 To matGenes.Length - 1
                If CBool(IIf(mbShowLong, matGenes(i).bDisabledLong AndAlso matGenes(i).nSignal <> VelnoMex.modAITypes.enuAISignalType.enuLong, _
                    matGenes(i).bDisabledShort AndAlso matGenes(i).nSignal <> VelnoMex.modAITypes.enuAISignalType.enuShort)) Then
                    sSql &= " AND Gene" & GetInputIndex(matGenes, i, mbShowLong) & " = -1"
                End If
            Next

            If nDeleteGene > 0 Then
                sSql &= " AND Gene" & nDeleteGene & " = -1"
            End If

            ds = db.OpenRecordset(sSql, dao.RecordsetTypeEnum.dbOpenDynaset)
            nRuleCount = CInt(ds.Fields("RecNum").Value)
            ds.Close()
            db.Close()
            db = Nothing
        End With

        Return nRuleCount
    End Function
    ''' <summary>
    ''' Recomputes everything on screen. It reads the genes from the editor, counts the rules,
    ''' builds the candidate list, fills per-gene values for the selected plot, refills the grid and
    ''' initializes the plot.
    ''' </summary>
    Private Sub DisplayStats()
        Dim i As Integer
        Dim fUsage() As Single
        Dim fMaxUsage As Single
        Dim fFitness() As Single
        Dim fMaxFitness As Single
        Dim anGeneList() As Integer
        Dim nBinRules As Integer
        Dim nMaxIterations As Integer
        Dim oType As TypeInput
        Dim nType As Integer
        Dim nDeleteGene As Integer
        Dim nTotalRules As Integer

        ZenveLor.modMain.goMouse.Busy()

        ' Pulls the edited genes back from the editor so enable flags and signals changed there
        ' are used in the counts.
        ctlAIEditor1.GetValues(matGenes)
        nTotalRules = CountRules(0)
        anGeneList = GetGeneList(nTotalRules)
        ' The plot index follows the InitPlotList mapping; for bin plots, the gene is nType - 1.
        nType = cmbPlot.SelectedIndex

        'Determine if a gene was deleted for every rule in the KB
        ReDim fUsage(matGenes.Length - 1)
        ReDim fFitness(matGenes.Length - 1)

        For i = 1 To matGenes.Length - 1
            oType = matGenes(i)

            ' Only genes present on the current side are measured. A gene is skipped when its
            ' signal equals the current side's value, which is the mark a partial removal leaves.
            If (oType.nSignal = VelnoMex.modAITypes.enuAISignalType.enuBoth Or _
                (mbShowLong And oType.nSignal = VelnoMex.modAITypes.enuAISignalType.enuShort) Or _
                (Not mbShowLong And oType.nSignal = VelnoMex.modAITypes.enuAISignalType.enuLong)) Then

                ' The bin plot needs the chosen gene's column number on this side. It stays 0 when
                ' that gene is not present here, which leads to the empty bin plot below.
                If (nType - 1) = i Then nDeleteGene = GetInputIndex(matGenes, nType - 1, mbShowLong)
                If nTotalRules > 0 And nType = 0 Then
                    ' Usage is the percentage of rules that use the gene. For example, 200 rules
                    ' with 150 not using it give 100 * (1 - 150/200) = 25.
                    fUsage(i) = CSng(100 * (1 - CountRules(i) / nTotalRules))
                    If fUsage(i) > fMaxUsage Then fMaxUsage = fUsage(i)
                    ' Only the fitness output is kept: the average fitness of the rules that use
                    ' this gene.
                    Call CalculateStats(i, False, 0.0F, fFitness(i), 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F)
                    If fFitness(i) > fMaxFitness Then fMaxFitness = fFitness(i)

                ElseIf nType = 1 Then
                    ' The iterations plot shows each gene's iteration count for the current side;
                    ' the largest one sets the axis maximum.
                    fUsage(i) = CSng(IIf(mbShowLong, oType.nIterationsLong, oType.nIterationsShort))
                    nMaxIterations = CInt(Math.Max(fUsage(i), nMaxIterations))
                End If
            End If
        Next i

        'Prepare the stats grid and initialize the plot
        InitStats(anGeneList)

        If nDeleteGene > 0 Then
            'Get the number of bins
            Select Case matGenes(nType - 1).nType
                Case VelnoMex.modAITypes.enuAIMeasurementType.enuBinary : nBinRules = 3
                Case VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous, VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous : nBinRules = mnDiscretization + 1
                Case VelnoMex.modAITypes.enuAIMeasurementType.enuSystemMeas : nBinRules = 4
            End Select

            ReDim fUsage(nBinRules)
            If nTotalRules > 0 Then
                For i = 1 To nBinRules
                    ' Bin values start at -1, so the first bar is rules not using the gene. For a
                    ' binary gene, bars 1..3 count the values -1, 0 and 1 as percentages of all
                    ' rules.
                    fUsage(i) = CSng(100 * CountBin(0, nDeleteGene, i - 2) / nTotalRules)
                Next
            End If
            ctlPlotStats1.Initialize("Bin Distribution (Gene " & nType - 1 & ")", "Bin", fUsage, mbShowLong, True, CInt(matGenes(nType - 1).nType), True, 100)

        ElseIf nType = 0 Then
            ctlPlotStats1.Initialize("Usage", "Fitness", "Gene", fUsage, fFitness, mbShowLong, False, 0, True, mbPercentFitness, fMaxUsage, fMaxFitness, 0, 0, False, False)
        ElseIf nType = 1 Then
            ctlPlotStats1.Initialize("Iterations", "Gene", fUsage, mbShowLong, False, 0, False, nMaxIterations)
        Else
            ' When the chosen gene is not present on this side, an empty bin plot is shown.
            ctlPlotStats1.Initialize("Bin Distribution (Gene " & nType - 1 & ")", "Bin", Nothing, mbShowLong, True, 0, True, 100)
        End If
        ctlPlotStats1.Refresh()

        ZenveLor.modMain.goMouse.Done()

        ' Clears the global process caption once the redraw is finished.
        ZenveLor.modMain.goProcess.ProcessMajor = ""

    End Sub

    ''' <summary>
    ''' Returns the gene numbers to remove or preview. In selected-gene mode they come from the
    ''' editor selection. In pruning mode they are the genes present on this side that fall below
    ''' the thresholds. Returns Nothing when nothing qualifies or the thresholds fail validation.
    ''' </summary>
    Private Function GetGeneList(ByVal nTotalRules As Integer) As Integer()
        Dim i As Integer
        Dim nDelIndex As Integer
        Dim anDelGene() As Integer = Nothing
        Dim oType As TypeInput
        Dim fFitness As Single
        Dim afFitness() As Single
        Dim fMaxFitness As Single
        Dim fUsage() As Single
        Dim fMaxUsage As Single

        ' In pruning mode, ValidateControls fills fMaxUsage and fMaxFitness with the thresholds
        ' and shows a message when they are invalid.
        If optSelectedGene.Checked Then
            anDelGene = ctlAIEditor1.GetSelection
        ElseIf ValidateControls(fMaxUsage, fMaxFitness) Then
            'Gene Pruning
            'Determine if a gene was deleted for every rule in the KB
            ReDim fUsage(matGenes.Length - 1)
            ReDim afFitness(matGenes.Length - 1)

            For i = 1 To matGenes.Length - 1
                oType = matGenes(i)

                If (oType.nSignal = VelnoMex.modAITypes.enuAISignalType.enuBoth Or _
                    (mbShowLong And oType.nSignal = VelnoMex.modAITypes.enuAISignalType.enuShort) Or _
                    (Not mbShowLong And oType.nSignal = VelnoMex.modAITypes.enuAISignalType.enuLong)) Then

                    ' With both boxes checked, a gene must fall below both thresholds. For
                    ' example, with usage 10 and fitness 50, a gene used by 5% of rules whose
                    ' affected fitness is 40 is listed.
                    If chkUsage.Checked And chkFitness.Checked Then
                        Call CalculateStats(i, False, 0.0F, fFitness, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F)

                        If fFitness < fMaxFitness And CSng(100 * (1 - CountRules(i) / nTotalRules)) < fMaxUsage Then
                            ' The result array grows one slot for each gene that qualifies.
                            ReDim Preserve anDelGene(nDelIndex)
                            anDelGene(nDelIndex) = i
                            nDelIndex += 1
                        End If

                    ElseIf chkUsage.Checked Then
                        ' Usage here is the same percentage of rules using the gene that
                        ' DisplayStats plots.
                        If CSng(100 * (1 - CountRules(i) / nTotalRules)) < fMaxUsage Then
                            ReDim Preserve anDelGene(nDelIndex)
                            anDelGene(nDelIndex) = i
                            nDelIndex += 1
                        End If

                    ElseIf chkFitness.Checked Then
                        ' The fitness compared is the average over the rules that use the gene.
                        Call CalculateStats(i, False, 0.0F, fFitness, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F)

                        If fFitness < fMaxFitness Then
                            ReDim Preserve anDelGene(nDelIndex)
                            anDelGene(nDelIndex) = i
                            nDelIndex += 1
                        End If
                    End If
                End If
            Next i
        End If

        Return anDelGene
    End Function

    ''' <summary>
    ''' Switches to selected-gene mode when pruning is chosen but neither box is checked, or a
    ''' checked threshold is invalid. Usage must be a number from 0 to 100; fitness only has to be
    ''' numeric.
    ''' </summary>
    Private Sub SetGenePruning()
        'Check the pruning settings, set it to 'selected genes' if any of them is wrong
        If optSelectedGene.Checked Then Exit Sub

        If chkUsage.Checked Or chkFitness.Checked Then
            If chkUsage.Checked Then
                If Not IsNumeric(txtUsage.Text) OrElse CSng(txtUsage.Text) < 0 OrElse CSng(txtUsage.Text) > 100 Then
                    ' The GoTo lands on the label inside the Else branch, so every failing case
                    ' ends in the same fallback.
                    GoTo Exit_Function
                End If
            End If
            If chkFitness.Checked Then
                If Not IsNumeric(txtFitness.Text) Then
                    GoTo Exit_Function
                End If
            End If
        Else
Exit_Function:
            optSelectedGene.Checked = True
        End If

    End Sub

    ''' <summary>
    ''' Checks the pruning thresholds and stops at the first problem, showing a message and
    ''' returning False. The ByRef outputs are set only for checked boxes and keep the caller's
    ''' values otherwise.
    ''' </summary>
    Private Function ValidateControls(ByRef fUsage As Single, ByRef fFitness As Single) As Boolean

        If Not chkUsage.Checked And Not chkFitness.Checked Then
            MsgBox(ZenveLor.modLocalize.TL("You must specify at least one value for 'Fitness' or 'Usage'!"), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("GA KB Editor"))
            Return False
        End If

        If chkUsage.Checked Then
            If Not IsNumeric(txtUsage.Text) OrElse CSng(txtUsage.Text) < 0 OrElse CSng(txtUsage.Text) > 100 Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Usage' value needs to be a numeric value between 0 and 100!"), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("GA KB Editor"))
                Return False
            End If
            fUsage = CSng(txtUsage.Text)
        End If

        If chkFitness.Checked Then
            If Not IsNumeric(txtFitness.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Fitness' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("GA KB Editor"))
                Return False
            End If
            fFitness = CSng(txtFitness.Text)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Read by the caller after the form closes: the genes come from the editor, and the accuracy
    ''' choice and canned settings from the accuracy control.
    ''' </summary>
    Public Sub GetValues(ByRef colGenes As Collection, ByRef nCannedSetting As CBlockGASignals.enuCannedAccuracy, ByRef atCannedSettings() As CGeneticAlgorithm.TypeGALookup)
        ctlAIEditor1.GetValues(colGenes)
        ctlGAAccuracy.GetValues(nCannedSetting, atCannedSettings)
    End Sub

End Class

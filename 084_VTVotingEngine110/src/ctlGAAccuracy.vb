' Hosts the accuracy filter panel of a genetic-algorithm signal block. It holds text boxes for the
' knowledge-base rule thresholds, a choice of Custom, Low, Medium and High canned presets, and an
' optional automatic adjustment toward a desired signal frequency. A host calls Initialize with
' the preset array, the GA solver and the gene collection; InitFilter then copies the selected
' preset into the controls, and DisplayRuleInfo asks the solver's CheckKBs how many long and short
' rules the current filter admits. Switching presets first stores the edited values back into the
' slot being left, then loads the new one, while threshold calibration is delegated to whoever
' handles the AdjustFilter event. mbSemaphore suppresses the control event handlers while
' InitFilter sets controls from code.
Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Friend Class ctlGAAccuracy
    ''' <summary>
    ''' Raised after the user switches to a different canned preset, once the controls and rule
    ''' summary have been reloaded, so the host can refresh its statistics.
    ''' </summary>
    Public Event DisplayStats()
    ''' <summary>
    ''' Raised by CalibrateFilter with the metric to tune and the desired signals per bar per 1000
    ''' symbols; the handler writes the new threshold into fAdjustedValue, and leaving it at zero
    ''' tells CalibrateFilter to change nothing.
    ''' </summary>
    Public Event AdjustFilter(ByVal nLookup As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType, ByVal fDesiredSignals As Single, ByRef fAdjustedValue As Single)
    ''' <summary>
    ''' Selected preset; its enum value is used directly as the index into matCannedSettings, so
    ''' every value that reaches here must be a valid index of that array.
    ''' </summary>
    Private mnCannedSetting As CBlockGASignals.enuCannedAccuracy
    ''' <summary>
    ''' Holds the caller's array itself, since arrays are reference types, so saving edits into a
    ''' slot here also changes the array the host passed to Initialize.
    ''' </summary>
    Private matCannedSettings() As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup
    ''' <summary>
    ''' Solver queried by DisplayRuleInfo through CheckKBs.
    ''' </summary>
    Private moGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm
    ''' <summary>
    ''' Genes used to build the disabled and enabled gene statements; while this is Nothing,
    ''' DisplayRuleInfo stores its date and returns without touching the summary.
    ''' </summary>
    Private mcolGenes As Collection
    ''' <summary>
    ''' Last date passed to DisplayRuleInfo, reused by every later refresh; until a caller supplies
    ''' one it holds Date's default value.
    ''' </summary>
    Private mdDate As Date
    ''' <summary>
    ''' True while InitFilter sets controls from code, so the CheckedChanged, SelectedIndexChanged
    ''' and Click handlers return at once instead of re-entering InitFilter or saving presets
    ''' mid-load.
    ''' </summary>
    Private mbSemaphore As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Sets the captions of the panel's frames, labels, options and Update button and the tooltips
    ''' of the threshold boxes, calibrate buttons and presets through modLocalize.TL.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        fraLookup.Text = modLocalize.TL("Knowledge Base Lookup")
        fraCannedSettings.Text = modLocalize.TL("Canned Settings")
        fraSignalsPerBar.Text = modLocalize.TL("Signals / Bar / 1000 Symbols")

        lblMinValues.Text = modLocalize.TL("Minimum Requirements:")
        lblProfitPerTrade.Text = modLocalize.TL("Profit per Trade:")
        lblHitRate.Text = modLocalize.TL("Hit Rate:")
        lblAPR.Text = modLocalize.TL("APR:")
        lblHits.Text = modLocalize.TL("Hits:")
        lblStdDeviation.Text = modLocalize.TL("Max Std. Deviation:")
        lblUniqueness.Text = modLocalize.TL("Min Uniqueness:")
        lblSNR.Text = modLocalize.TL("Signal to Noise Ratio:")
        lblExcursion.Text = modLocalize.TL("Profit vs. Excursion:")
        lblWildersRisk.Text = modLocalize.TL("Signal vs. Wilders Risk:")
        lblMinBarsInTrade.Text = modLocalize.TL("Min Bars in Trade:")
        lblBarsInTrade.Text = modLocalize.TL("Max Bars in Trade:")
        lblActiveGenes.Text = modLocalize.TL("Min Active Genes:")
        lblMaxActiveGenes.Text = modLocalize.TL("Max Active Genes:")


        optCannedHigh.Text = modLocalize.TL("High")
        optCannedMedium.Text = modLocalize.TL("Medium")
        optCannedLow.Text = modLocalize.TL("Low")
        optCannedCustom.Text = modLocalize.TL("Custom")

        cmdInfo.Text = modLocalize.TL("&Update")
        lbltargetAccuracy.Text = modLocalize.TL("Target Accuracy")


        ToolTip1.SetToolTip(txtAPR, modLocalize.TL("Enter the minimum APR to consider a KB rule."))
        ToolTip1.SetToolTip(txtHitRate, modLocalize.TL("Enter the minimum HitRate to consider a KB rule."))
        ToolTip1.SetToolTip(txtHits, modLocalize.TL("Enter the minimum Number of Hist to consider a KB rule."))
        ToolTip1.SetToolTip(txtProfitPerTrade, modLocalize.TL("Enter the minimum Profit per Trade to consider a KB rule."))
        ToolTip1.SetToolTip(txtStdDeviation, modLocalize.TL("Enter the maximum standard deviation to consider a KB rule."))
        ToolTip1.SetToolTip(txtUniqueness, modLocalize.TL("Enter the minimum uniqueness to consider a KB rule."))

        ToolTip1.SetToolTip(cmdPPT, modLocalize.TL("Automatically adjust PPT to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdAPR, modLocalize.TL("Automatically adjust APR to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdHits, modLocalize.TL("Automatically adjust Hits to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdHR, modLocalize.TL("Automatically adjust Hit Rate to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdStDev, modLocalize.TL("Automatically adjust Max St. Deviation to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdUniqueness, modLocalize.TL("Automatically adjust Min Uniqueness to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdSNR, modLocalize.TL("Automatically adjust Signal to Noise Ratio to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdWildersRisk, modLocalize.TL("Automatically adjust Signal vs Wilders' Risk to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdMinBIT, modLocalize.TL("Automatically adjust Min Bars in Trade to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdMaxBIT, modLocalize.TL("Automatically adjust Max Bars in Trade to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdExcursion, modLocalize.TL("Automatically adjust Profit vs Excursion to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdMinActiveGenes, modLocalize.TL("Automatically adjust Min Active Genes to obtain the desired Signal Frequency."))
        ToolTip1.SetToolTip(cmdMaxActiveGenes, modLocalize.TL("Automatically adjust Max Active Genes to obtain the desired Signal Frequency."))

        ToolTip1.SetToolTip(optCannedHigh, modLocalize.TL("Canned settings producing the lowest number of signals with the highest profit/accuracy."))
        ToolTip1.SetToolTip(optCannedMedium, modLocalize.TL("Canned settings producing a medium number of signals with a high profit/accuracy."))
        ToolTip1.SetToolTip(optCannedLow, modLocalize.TL("Canned settings producing the highest number of signals with a high profit/accuracy."))
        ToolTip1.SetToolTip(optCannedCustom, modLocalize.TL("Custom settings"))

        ToolTip1.SetToolTip(cmdInfo, modLocalize.TL("Update the displayed information"))


    End Sub

    ''' <summary>
    ''' Stores the preset state, solver and genes, fills the metric list, loads the selected preset
    ''' into the controls and shows or hides the automatic-adjustment UI. The fields must be set and
    ''' the list filled before InitFilter(False), because it indexes matCannedSettings by
    ''' mnCannedSetting and sets lstAutoMetric.SelectedIndex.
    ''' </summary>
    Friend Sub Initialize(ByVal nCannedSetting As CBlockGASignals.enuCannedAccuracy, ByVal atCannedSettings() As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup, ByVal bEnableAdjustFilter As Boolean, ByVal oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm, ByVal colGenes As Collection)
        mnCannedSetting = nCannedSetting
        matCannedSettings = atCannedSettings
        moGA = oGA
        mcolGenes = colGenes

        ' The list order matters: InitFilter compares SelectedIndex with each enuGALookupType
        ' value and CalibrateFilter receives SelectedIndex as the lookup, so index 0 must be the
        ' profit-per-trade type through index 12 for max bars in trade, matching the enum
        ' numbering; reordering these items breaks both mappings.
        lstAutoMetric.Items.Clear()
        lstAutoMetric.Items.Add("Profit per Trade")
        lstAutoMetric.Items.Add("Hit Rate")
        lstAutoMetric.Items.Add("APR")
        lstAutoMetric.Items.Add("Hits")
        lstAutoMetric.Items.Add("Max St. Deviation")
        lstAutoMetric.Items.Add("Min Uniqueness")
        lstAutoMetric.Items.Add("Signal to Noise Ratio")
        lstAutoMetric.Items.Add("Profit vs. Excursion")
        lstAutoMetric.Items.Add("Signal vs. Wilders Risk")
        lstAutoMetric.Items.Add("Min Active Genes")
        lstAutoMetric.Items.Add("Max Active Genes")
        lstAutoMetric.Items.Add("Min Bars in Trade")
        lstAutoMetric.Items.Add("Max Bars in Trade")

        InitFilter(False)

        ' With bEnableAdjustFilter False every calibrate button and the desired-signals,
        ' automatic-adjustment and metric controls are hidden, leaving only manual thresholds.
        cmdPPT.Visible = bEnableAdjustFilter
        cmdHR.Visible = bEnableAdjustFilter
        cmdAPR.Visible = bEnableAdjustFilter
        cmdStDev.Visible = bEnableAdjustFilter
        cmdHits.Visible = bEnableAdjustFilter
        cmdUniqueness.Visible = bEnableAdjustFilter
        cmdSNR.Visible = bEnableAdjustFilter
        cmdExcursion.Visible = bEnableAdjustFilter
        cmdWildersRisk.Visible = bEnableAdjustFilter
        cmdMinActiveGenes.Visible = bEnableAdjustFilter
        cmdMaxActiveGenes.Visible = bEnableAdjustFilter
        cmdMinBIT.Visible = bEnableAdjustFilter
        cmdMaxBIT.Visible = bEnableAdjustFilter
        lblDesiredSignals.Visible = bEnableAdjustFilter
        txtDesiredSignals.Visible = bEnableAdjustFilter
        chkAutomaticAdjustment.Visible = bEnableAdjustFilter
        lblMetric.Visible = bEnableAdjustFilter
        lstAutoMetric.Visible = bEnableAdjustFilter
        fraSignalsPerBar.Visible = bEnableAdjustFilter


    End Sub

    ''' <summary>
    ''' Commits the current control values into the selected preset's slot and hands back the
    ''' selection and the array. GetCannedValue runs first so the values land in the preset whose
    ''' radio is checked now, not in one chosen earlier.
    ''' </summary>
    Friend Sub GetValues(ByRef nCannedSetting As CBlockGASignals.enuCannedAccuracy, ByRef atCannedSettings() As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup)
        GetCannedValue()
        Dim tCustomSetting As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup
        GetFilterValues(tCustomSetting, False)
        matCannedSettings(mnCannedSetting) = tCustomSetting

        nCannedSetting = mnCannedSetting
        ' This is the same array object as matCannedSettings, so later edits made through this
        ' control stay visible to the caller.
        atCannedSettings = matCannedSettings

    End Sub

    ''' <summary>
    ''' Pushes state into the controls and re-derives which filter fields are editable. With
    ''' bAutoOnly False it loads the whole selected preset (radio, thresholds, automatic options);
    ''' with True it keeps the typed values and only refreshes enabling, calibration and the
    ''' summary, as when the auto checkbox or metric changes.
    ''' </summary>
    Public Sub InitFilter(ByVal bAutoOnly As Boolean)
        Dim nLookup As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType

        Dim bEnabled As Boolean

        Try
            ' Setting Checked, Text and SelectedIndex below raises control events; the flag makes
            ' those handlers exit, and the Finally clears it even if a step throws.
            mbSemaphore = True

            ' bAutoOnly = 0 is True when bAutoOnly is False, since False converts to 0.
            If bAutoOnly = 0 Then
                ' An unknown enum value checks the Custom radio, but the fields below are still
                ' read from matCannedSettings at that same index.
                Select Case mnCannedSetting
                    Case CBlockGASignals.enuCannedAccuracy.enuCustom
                        optCannedCustom.Checked = True
                    Case CBlockGASignals.enuCannedAccuracy.enuLow
                        optCannedLow.Checked = True
                    Case CBlockGASignals.enuCannedAccuracy.enuMedium
                        optCannedMedium.Checked = True
                    Case CBlockGASignals.enuCannedAccuracy.enuHigh
                        optCannedHigh.Checked = True
                    Case Else
                        optCannedCustom.Checked = True
                End Select

                ' Basic
                If matCannedSettings(mnCannedSetting).EnableMinAPR Then
                    ' Each threshold is shown only when its Enable flag is set in the preset;
                    ' otherwise the stored number is not written to the box.
                    txtAPR.Text = matCannedSettings(mnCannedSetting).MinAPR.ToString
                Else
                    txtAPR.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMinHitRate Then
                    txtHitRate.Text = matCannedSettings(mnCannedSetting).MinHitRate.ToString
                Else
                    txtHitRate.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMinHits Then
                    txtHits.Text = matCannedSettings(mnCannedSetting).MinHits.ToString
                Else
                    txtHits.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMinPPT Then
                    txtProfitPerTrade.Text = matCannedSettings(mnCannedSetting).MinPPT.ToString
                Else
                    txtProfitPerTrade.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMaxDeviation Then
                    txtStdDeviation.Text = matCannedSettings(mnCannedSetting).MaxDeviation.ToString
                Else
                    txtStdDeviation.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMinSNR Then
                    txtSNR.Text = matCannedSettings(mnCannedSetting).MinSNR.ToString
                Else
                    txtSNR.Text = modLocalize.TL("")
                End If

                ' Advanced
                If matCannedSettings(mnCannedSetting).EnableMinExcursion Then
                    txtExcursion.Text = matCannedSettings(mnCannedSetting).MinExcursion.ToString
                Else
                    txtExcursion.Text = modLocalize.TL("")
                End If

                If matCannedSettings(mnCannedSetting).EnableMinWildersRisk Then
                    txtWildersRisk.Text = matCannedSettings(mnCannedSetting).MinWildersRisk.ToString
                Else
                    txtWildersRisk.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMinBarsInTrade Then
                    txtMinBarsInTrade.Text = matCannedSettings(mnCannedSetting).MinBarsInTrade.ToString
                Else
                    txtMinBarsInTrade.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMaxBarsInTrade Then
                    txtMaxBarsInTrade.Text = matCannedSettings(mnCannedSetting).MaxBarsInTrade.ToString
                Else
                    txtMaxBarsInTrade.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMinNumActiveGenes Then
                    txtMinActiveGenes.Text = matCannedSettings(mnCannedSetting).MinNumActiveGenes.ToString
                Else
                    txtMinActiveGenes.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMaxNumActiveGenes Then
                    txtMaxActiveGenes.Text = matCannedSettings(mnCannedSetting).MaxNumActiveGenes.ToString
                Else
                    txtMaxActiveGenes.Text = modLocalize.TL("")
                End If
                If matCannedSettings(mnCannedSetting).EnableMinUniqueness Then
                    txtUniqueness.Text = matCannedSettings(mnCannedSetting).MinUniqueness.ToString
                Else
                    txtUniqueness.Text = modLocalize.TL("")
                End If

                chkAutomaticAdjustment.Checked = matCannedSettings(mnCannedSetting).AutomaticAdjustment
                ' AutomaticMetric is used directly as the list index, so it has to fall within the
                ' 13 entries Initialize adds.
                lstAutoMetric.SelectedIndex = matCannedSettings(mnCannedSetting).AutomaticMetric
                txtDesiredSignals.Text = matCannedSettings(mnCannedSetting).DesiredSignals.ToString
            End If


            'enable / disable form items
            bEnabled = chkAutomaticAdjustment.Checked

            ' A field is editable unless automatic adjustment is on and it is the selected auto
            ' metric; e.g. with auto on and SelectedIndex 1, only txtHitRate and cmdHR are
            ' disabled, while with auto off every case enables its field. Each calibrate button
            ' follows its text box, and bEnabled is read after the load above, so in full mode it
            ' reflects the preset.
            For nLookup = 0 To 12
                Select Case nLookup
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuPPT
                        txtProfitPerTrade.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdPPT.Enabled = txtProfitPerTrade.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuHR
                        txtHitRate.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdHR.Enabled = txtHitRate.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuAPR
                        txtAPR.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdAPR.Enabled = txtAPR.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuHits
                        txtHits.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdHits.Enabled = txtHits.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuStDev
                        txtStdDeviation.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdStDev.Enabled = txtStdDeviation.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuUniqueness
                        txtUniqueness.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdUniqueness.Enabled = txtUniqueness.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuSNR
                        txtSNR.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdSNR.Enabled = txtSNR.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuExcursion
                        txtExcursion.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdExcursion.Enabled = txtExcursion.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuWildersRisk
                        txtWildersRisk.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdWildersRisk.Enabled = txtWildersRisk.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuActiveGenes
                        txtMinActiveGenes.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdMinActiveGenes.Enabled = txtMinActiveGenes.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuMaxActiveGenes
                        txtMaxActiveGenes.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdMaxActiveGenes.Enabled = txtMaxActiveGenes.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuMaxBarsInTrade
                        txtMaxBarsInTrade.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdMaxBIT.Enabled = txtMaxBarsInTrade.Enabled
                    Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuMinBarsInTrade
                        txtMinBarsInTrade.Enabled = (bEnabled = 0) Or (lstAutoMetric.SelectedIndex <> nLookup)
                        cmdMinBIT.Enabled = txtMinBarsInTrade.Enabled
                End Select
            Next

        Finally
            ' Cleared before calibration and the summary refresh below, so those run with the
            ' handlers live again.
            mbSemaphore = False
        End Try


        'Calibrate Autofilter Enabled items
        If bEnabled Then Call CalibrateFilter(lstAutoMetric.SelectedIndex)

        ' Before this, an enabled automatic adjustment calibrates the selected metric, which needs
        ' txtDesiredSignals to hold a number. This call then refreshes the summary for the filter
        ' just loaded, using the last date given to DisplayRuleInfo.
        Call DisplayRuleInfo(mdDate)

    End Sub

    ''' <summary>
    ''' Maps the checked radio back to mnCannedSetting, testing Custom, Low, Medium, High in that
    ''' order; with none checked it falls back to Custom, matching InitFilter's Case Else.
    ''' </summary>
    Private Sub GetCannedValue()
        Select Case True
            Case optCannedCustom.Checked
                mnCannedSetting = CBlockGASignals.enuCannedAccuracy.enuCustom
            Case optCannedLow.Checked
                mnCannedSetting = CBlockGASignals.enuCannedAccuracy.enuLow
            Case optCannedMedium.Checked
                mnCannedSetting = CBlockGASignals.enuCannedAccuracy.enuMedium
            Case optCannedHigh.Checked
                mnCannedSetting = CBlockGASignals.enuCannedAccuracy.enuHigh
            Case Else
                mnCannedSetting = CBlockGASignals.enuCannedAccuracy.enuCustom
        End Select
    End Sub

    ''' <summary>
    ''' Asks the AdjustFilter handler for a threshold that yields the desired signal frequency,
    ''' writes it into nLookup's text box and refreshes the summary.
    ''' </summary>
    Private Sub CalibrateFilter(ByVal nLookup As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType)
        'Rasies an event to reach into the GA Solver and adjust the filter to match the adjustment
        Dim fDesiredSignals, fAdjustedValue As Single

        ' CType to Single throws on non-numeric text, so callers check txtDesiredSignals first
        ' with ValidateDesiredSignals.
        fDesiredSignals = CType(txtDesiredSignals.Text.Trim, Single)
        fAdjustedValue = 0

        ' Handlers run synchronously, so fAdjustedValue holds the write-back by the next line;
        ' with several handlers the last one to write wins.
        RaiseEvent AdjustFilter(nLookup, fDesiredSignals, fAdjustedValue)

        ' Zero is the no-result marker: with no handler attached, or one that leaves the value
        ' unchanged, no box is touched. An adjusted value of exactly 0 is discarded the same way.
        If fAdjustedValue = 0 Then Exit Sub

        Select Case nLookup
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuPPT
                txtProfitPerTrade.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuHR
                txtHitRate.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuAPR
                txtAPR.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuHits
                txtHits.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuStDev
                txtStdDeviation.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuUniqueness
                txtUniqueness.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuSNR
                txtSNR.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuExcursion
                txtExcursion.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuWildersRisk
                txtWildersRisk.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuActiveGenes
                txtMinActiveGenes.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuMaxActiveGenes
                txtMaxActiveGenes.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuMaxBarsInTrade
                txtMaxBarsInTrade.Text = fAdjustedValue.ToString
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuMinBarsInTrade
                txtMinBarsInTrade.Text = fAdjustedValue.ToString
        End Select

        ' Refreshes the summary so the counts reflect the threshold just written.
        Call DisplayRuleInfo(mdDate)

    End Sub

    ''' <summary>
    ''' Passes only trimmed text that IsNumeric accepts and whose Single value is above zero;
    ''' AndAlso makes CType run only after IsNumeric succeeds. E.g. "2.5" passes, while empty text,
    ''' "0" and "-1" show the warning and return False.
    ''' </summary>
    Public Function ValidateDesiredSignals() As Boolean
        If Len(txtDesiredSignals.Text.Trim) > 0 Then
            If IsNumeric(txtDesiredSignals.Text.Trim) AndAlso CType(txtDesiredSignals.Text.Trim, Single) > 0 Then
                Return True
            End If
        End If

        MsgBox(modLocalize.TL("Signal Frequency must be a positive numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
        Return False

    End Function

    ''' <summary>
    ''' Checks each filter box in turn and stops at the first bad one with a message; leaving
    ''' through Exit Function returns the Boolean default False, and True comes only when every
    ''' check passes. Empty boxes are accepted as unset limits.
    ''' </summary>
    Public Function ValidateInput() As Boolean
        Dim nDesiredSignals, nMinUniqueness As Single
        Dim nHitRate As Int32
        Dim nHits As Int32

        If Len(Trim(txtProfitPerTrade.Text)) > 0 AndAlso Not IsNumeric(Trim(txtProfitPerTrade.Text)) Then
            MsgBox(modLocalize.TL("The minimum profit per trade needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtHitRate.Text)) > 0 Then
            ' The first branch is taken only on an error that exits, so the ElseIf chains still
            ' check every field in order.
            If Not IsNumeric(Trim(txtHitRate.Text)) Then
                MsgBox(modLocalize.TL("The minimum hitrate needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
                Exit Function
            Else
                ' CType to Int32 rounds a fractional entry: 99.6 becomes 100 and passes the 0 to
                ' 100 range, while 100.6 becomes 101 and fails.
                nHitRate = CType(Trim(txtHitRate.Text), Int32)
                If (nHitRate < 0) Or (nHitRate > 100) Then
                    MsgBox(modLocalize.TL("The minimum hitrate needs to be between 0 and 100!"), MsgBoxStyle.Exclamation, "GA Signals")
                    Exit Function
                End If
            End If
        End If

        If Len(Trim(txtAPR.Text)) > 0 AndAlso Not IsNumeric(Trim(txtAPR.Text)) Then
            MsgBox(modLocalize.TL("The minimum APR needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtHits.Text)) > 0 Then
            If Not IsNumeric(Trim(txtHits.Text)) Then
                MsgBox(modLocalize.TL("The minimum number of hits needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
                Exit Function
            Else
                ' Hits are rounded to Int32 the same way; only negative values are rejected, with
                ' no upper limit.
                nHits = CType(Trim(txtHits.Text), Int32)
                If (nHits < 0) Then
                    MsgBox(modLocalize.TL("The minimum number of hits cannot be negative!"), MsgBoxStyle.Exclamation, "GA Signals")
                    Exit Function
                End If
            End If
        End If

        If Len(Trim(txtStdDeviation.Text)) > 0 AndAlso Not IsNumeric(Trim(txtStdDeviation.Text)) Then
            MsgBox(modLocalize.TL("The maximum standard deviation needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtUniqueness.Text)) > 0 Then
            If Not IsNumeric(Trim(txtUniqueness.Text)) Then
                MsgBox(modLocalize.TL("The minimum uniqueness needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
                Exit Function
            Else
                ' Uniqueness is rounded to Int32 before being held as Single, so 100.4 becomes 100
                ' and passes the 0 to 100 check.
                nMinUniqueness = CType(Trim(txtUniqueness.Text), Int32)
                If (nMinUniqueness < 0) Or (nMinUniqueness > 100) Then
                    MsgBox(modLocalize.TL("The minimum uniqueness needs to be between 0 and 100!"), MsgBoxStyle.Exclamation, "GA Signals")
                    Exit Function
                End If
            End If
        End If

        ' The remaining threshold boxes only need to be numeric when filled; no range is checked
        ' for them.
        If Len(Trim(txtSNR.Text)) > 0 AndAlso Not IsNumeric(Trim(txtSNR.Text)) Then
            MsgBox(modLocalize.TL("The minimum signal to noise ratio needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtExcursion.Text)) > 0 AndAlso Not IsNumeric(Trim(txtExcursion.Text)) Then
            MsgBox(modLocalize.TL("The minimum profit vs. excursion needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtWildersRisk.Text)) > 0 AndAlso Not IsNumeric(Trim(txtWildersRisk.Text)) Then
            MsgBox(modLocalize.TL("The minimum signal vs. Wilders risk needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtMinActiveGenes.Text)) > 0 AndAlso Not IsNumeric(Trim(txtMinActiveGenes.Text)) Then
            MsgBox(modLocalize.TL("The minimum number of active genes needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtMaxActiveGenes.Text)) > 0 AndAlso Not IsNumeric(Trim(txtMaxActiveGenes.Text)) Then
            MsgBox(modLocalize.TL("The maximum number of active genes needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtMinBarsInTrade.Text)) > 0 AndAlso Not IsNumeric(Trim(txtMinBarsInTrade.Text)) Then
            MsgBox(modLocalize.TL("The minimum average numbers of bars in trade needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtMaxBarsInTrade.Text)) > 0 AndAlso Not IsNumeric(Trim(txtMaxBarsInTrade.Text)) Then
            MsgBox(modLocalize.TL("The maximum average numbers of bars in trade needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
            Exit Function

        ElseIf Len(Trim(txtDesiredSignals.Text)) > 0 Then
            If Not IsNumeric(Trim(txtDesiredSignals.Text)) Then
                MsgBox(modLocalize.TL("The desired signals needs to be a numeric value!"), MsgBoxStyle.Exclamation, "GA Signals")
                Exit Function
            Else
                ' Desired signals must be above zero when given, the same rule as
                ' ValidateDesiredSignals, but here an empty box is accepted.
                nDesiredSignals = CType(Trim(txtDesiredSignals.Text), Single)
                If nDesiredSignals <= 0 Then
                    MsgBox(modLocalize.TL("The minimum uniqueness needs to be a positive number!"), MsgBoxStyle.Exclamation, "GA Signals")
                    Exit Function
                End If
            End If

        End If

        Return True


    End Function


    ''' <summary>
    ''' Stores dDate for later refreshes, builds the filter from the current controls and asks the
    ''' solver through CheckKBs for long and short rule counts, then writes the summary into
    ''' lblSignalsPerBar. When neither side is mergeable it reports the GA as untrained and disables
    ''' cmdInfo.
    ''' </summary>
    Public Sub DisplayRuleInfo(ByVal dDate As Date)
        Dim tFilter As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup
        Dim bLongKeyMergeable As Boolean
        Dim bShortKeyMergeable As Boolean
        Dim nLongSignals As Int32
        Dim nLongSignalTriggers As Int32
        Dim nLongRuleCount As Int32
        Dim nShortSignals As Int32
        Dim nShortSignalTriggers As Int32
        Dim nShortRuleCount As Int32
        Dim sDisabledGenesStatement, sOnlyEnabledGenesStatement As String
        Dim sInfo As String = ""

        ' Stored before the Nothing check below, so the date is kept even when no genes are set
        ' yet.
        mdDate = dDate

        If mcolGenes Is Nothing Then Exit Sub

        'figure out what the filter is supposed to look like at the moment
        GetFilterValues(tFilter, False)

        ' Builds the disabled-gene and only-enabled-gene statements from mcolGenes; CheckKBs
        ' receives them with the filter and date and returns the counts and mergeable flags
        ' through its ByRef arguments.
        Call modAIUtils.DisabledGenesStatement(mcolGenes, sDisabledGenesStatement, sOnlyEnabledGenesStatement)
        Call moGA.CheckKBs(tFilter, mdDate, sDisabledGenesStatement, sOnlyEnabledGenesStatement, nLongSignalTriggers, bLongKeyMergeable, nLongSignals, nLongRuleCount, bShortKeyMergeable, nShortSignals, nShortRuleCount, nShortSignalTriggers)

        'Long Numbers
        If bLongKeyMergeable Or bShortKeyMergeable Then
            ' Any mergeable side produces the two-part long and short text; a side that is not
            ' mergeable gets its own no-rules line.
            If bLongKeyMergeable Then
                sInfo &= modLocalize.TL("Long Signals\nNumber of rules: %1", nLongSignals)

                If nLongSignalTriggers > 0 Then
                    ' Per-thousand figure: nLongRuleCount / nLongSignalTriggers * 1000, e.g. 30 /
                    ' 12000 * 1000 = 2.5, which CInt rounds half to even to 2, while 35 / 10000 *
                    ' 1000 = 3.5 rounds to 4. The guard above keeps a zero trigger count out of
                    ' the division.
                    sInfo &= vbCrLf & modLocalize.TL("Number of signals: %1", CInt(nLongRuleCount / nLongSignalTriggers * 1000))
                End If
            Else
                sInfo &= modLocalize.TL("No rules for Long Signals.")
            End If

            sInfo &= vbCrLf & vbCrLf

            'Short Numbers
            If bShortKeyMergeable Then
                sInfo &= modLocalize.TL("Short Signals\nNumber of rules: %1", nShortSignals)

                If nShortSignalTriggers > 0 Then
                    ' Same per-thousand computation for the short side, with the same guard
                    ' against zero triggers.
                    sInfo &= vbCrLf & modLocalize.TL("Number of signals: %1", CInt(nShortRuleCount / nShortSignalTriggers * 1000))
                End If
            Else
                sInfo &= modLocalize.TL("No rules for Short Signals.")
            End If

        Else
            sInfo = modLocalize.TL("The GA has not been trained yet.")

        End If

        ' The Update button is usable only once the solver reports at least one mergeable side.
        cmdInfo.Enabled = (bLongKeyMergeable Or bShortKeyMergeable)
        lblSignalsPerBar.Text = sInfo

    End Sub

    ''' <summary>
    ''' Handles both the auto checkbox and the metric list. Turning auto on with an invalid
    ''' desired-signals box shows the warning and unticks the box; that untick re-enters this
    ''' handler, which then finds auto off and runs InitFilter(True) to re-enable every field. When
    ''' the list raised the event, the checkbox is left as is and nothing is recalculated.
    ''' </summary>
    Private Sub chkAutomaticAdjustment_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutomaticAdjustment.CheckedChanged, lstAutoMetric.SelectedIndexChanged

        Dim sStackTrace As String = String.Empty
        ' Ignores changes made by InitFilter itself, which sets both controls while loading a
        ' preset.
        If mbSemaphore Then Exit Sub

        Try
            If chkAutomaticAdjustment.Checked AndAlso Not ValidateDesiredSignals() Then
                If sender Is chkAutomaticAdjustment Then chkAutomaticAdjustment.Checked = Not chkAutomaticAdjustment.Checked
                Exit Try
            End If

            ' Only re-derives enabling and recalibrates; typed threshold values are kept.
            InitFilter(True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' The When filter runs FilterNativeException while the exception is still in flight,
            ' so Marshal.GetExceptionPointers can still see it; only exceptions the filter accepts
            ' are logged here, with the text left in sStackTrace appended, and others propagate.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Wired to all four preset radios; switching raises CheckedChanged on both the old and the new
    ''' radio.
    ''' </summary>
    Private Sub CannedSettingChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optCannedCustom.CheckedChanged, optCannedLow.CheckedChanged, optCannedMedium.CheckedChanged, optCannedHigh.CheckedChanged
        Dim sStackTrace As String = String.Empty
        Dim oRadio As RadioButton

        Try

            oRadio = CType(sender, RadioButton)

            ' Checked after the cast so InitFilter's own radio setting is ignored; without it,
            ' loading a preset would write whatever the boxes held at that moment into the preset
            ' being loaded.
            If mbSemaphore Then Exit Sub
            ' Only the newly checked radio acts. Saving must come before GetCannedValue:
            ' mnCannedSetting still names the previous preset, so the edits go into the slot being
            ' left, and the ByRef argument writes straight into that array element.
            If oRadio.Checked = True Then
                'Save the old canned setting before changing to the new one
                Call GetFilterValues(matCannedSettings(mnCannedSetting), True)

                'Load the new values
                Call GetCannedValue()
                Call InitFilter(False)
                ' InitFilter already refreshed the summary; this repeats it before hosts are told
                ' through DisplayStats.
                Call DisplayRuleInfo(mdDate)
                RaiseEvent DisplayStats()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' One handler for all thirteen calibrate buttons; it maps the clicked button to its lookup
    ''' type and calibrates that threshold once.
    ''' </summary>
    Private Sub AdjustFilterClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUniqueness.Click, cmdStDev.Click, cmdHits.Click, cmdAPR.Click, cmdHR.Click, cmdPPT.Click, cmdMinBIT.Click, cmdMinActiveGenes.Click, cmdSNR.Click, cmdExcursion.Click, cmdWildersRisk.Click, cmdMaxBIT.Click, cmdMaxActiveGenes.Click
        Dim sStackTrace As String = String.Empty
        Dim nLookup As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType
        Dim oButton As Button

        Try

            oButton = CType(sender, Button)
            If mbSemaphore Then Exit Sub

            ' CalibrateFilter converts txtDesiredSignals without its own check, so the value is
            ' validated here first.
            If Not ValidateDesiredSignals() Then Exit Sub

            ' Each of the thirteen wired buttons has a case, so nLookup is set for every click; an
            ' unmatched sender would leave it at the enum's zero value.
            Select Case True
                Case oButton Is cmdPPT
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuPPT
                Case oButton Is cmdHR
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuHR
                Case oButton Is cmdAPR
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuAPR
                Case oButton Is cmdHits
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuHits
                Case oButton Is cmdStDev
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuStDev
                Case oButton Is cmdUniqueness
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuUniqueness
                Case oButton Is cmdSNR
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuSNR
                Case oButton Is cmdExcursion
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuExcursion
                Case oButton Is cmdWildersRisk
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuWildersRisk
                Case oButton Is cmdMinActiveGenes
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuActiveGenes
                Case oButton Is cmdMaxActiveGenes
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuMaxActiveGenes
                Case oButton Is cmdMaxBIT
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuMaxBarsInTrade
                Case oButton Is cmdMinBIT
                    nLookup = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuGALookupType.enuMinBarsInTrade
            End Select

            Call CalibrateFilter(nLookup)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Besides the Update button, leaving any threshold box refreshes the summary, so edited limits
    ''' show their effect as soon as focus moves on. txtDesiredSignals is not wired here, and this
    ''' handler does not test mbSemaphore.
    ''' </summary>
    Private Sub cmdInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInfo.Click, txtAPR.Leave, txtHits.Leave, txtHitRate.Leave, txtMaxActiveGenes.Leave, txtMaxBarsInTrade.Leave, txtMinActiveGenes.Leave, txtMinBarsInTrade.Leave, txtProfitPerTrade.Leave, txtSNR.Leave, txtStdDeviation.Leave, txtUniqueness.Leave, txtWildersRisk.Leave, txtExcursion.Leave
        Dim sStackTrace As String = String.Empty

        Try
            Call DisplayRuleInfo(mdDate)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

End Class

' Dialog for editing a genetic-algorithm signals block: its genes, data filters, target,
' data-collection period, training constraints and GA tuning. The caller must call Initialize
' before showing the form. Initialize copies the passed CGeneticAlgorithm into a private working
' object, moGA, and loads the controls from it. After an OK result the caller calls GetValues,
' which writes the controls back into that same working object and hands it out. Control events
' raise two shared flags, mbDirty and mbNeedNewSamples. cmdOK_Click compares them with the
' existence flags filled by CheckExistance to decide what to delete, after asking the user.
Option Strict Off
Option Explicit On
Imports ZenveLor

Friend Class frmBlockGASignals
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Block path given to Initialize. It is passed to the CGeneticAlgorithm constructor and to
    ''' DBCompact, and its file name without extension is handed to all three editor controls.
    ''' </summary>
    Private msPath As String
    ''' <summary>
    ''' Block ID given to Initialize. Together with msPath it is given to the CGeneticAlgorithm
    ''' constructor and to the CIni created when the form closes.
    ''' </summary>
    Private msUniqueID As String
    ''' <summary>
    ''' Prefix for VBA names; Initialize appends "Gene", "Filter" and "Target" to it for the three
    ''' editor controls.
    ''' </summary>
    Private msVBABaseName As String

    ''' <summary>
    ''' Set by most setting changes. In cmdOK_Click a True value means existing knowledge bases no
    ''' longer match the settings. Initialize clears it as its last step, so loading the controls
    ''' does not count as a change.
    ''' </summary>
    Private mbDirty As Boolean
    ''' <summary>
    ''' Set only by changes to the data period, dynamic mode, genes, filters or target. Every
    ''' handler that sets it also sets mbDirty, as does cmdOK_Click, so True here implies mbDirty is
    ''' True.
    ''' </summary>
    Private mbNeedNewSamples As Boolean
    ''' <summary>
    ''' Working GA object built by InitGA. Edits go here, not into the object passed to Initialize,
    ''' and GetValues returns this instance. It is Nothing until Initialize runs, so
    ''' chkAutomatic_CheckedChanged, ctlAIEditor1_AddNewInput and CheckExistance test it before use.
    ''' </summary>
    Private moGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm

    ''' <summary>
    ''' Existence flags passed to moGA.CheckKBs in CheckExistance. The long and short flags stand
    ''' for knowledge bases and mbSamples for collected data samples. Together they choose the
    ''' prompt in cmdOK_Click and what frmGAReset is told exists.
    ''' </summary>
    Private mbLong As Boolean
    Private mbShort As Boolean
    Private mbSamples As Boolean

    ''' <summary>
    ''' The gene editor and the data-filter editor share the ctlAIEditor type; Initialize tells them
    ''' apart by the "Gene" or "Filter" suffix and one differing flag. WithEvents lets the
    ''' AddNewInput handlers below update tab captions and the dirty flags.
    ''' </summary>
    Friend WithEvents ctlAIEditor1 As New ctlAIEditor
    Friend WithEvents ctlAIDataFilters1 As New ctlAIEditor
    ''' <summary>
    ''' Not declared WithEvents; changes made in the target editor are picked up only through its
    ''' Dirty property when OK is pressed.
    ''' </summary>
    Friend ctlAITarget1 As New ctlAITarget

    ''' <summary>
    ''' Localized caption used as the title of every message box this form shows.
    ''' </summary>
    Private BLOCK As String = ZenveLor.modLocalize.TL("GA Signals Block")
    ''' <summary>
    ''' Builds the designer controls, then loads the form icon from the Bitmaps folder under the
    ''' application path. A missing icon file makes the Icon constructor, and so this constructor,
    ''' throw.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

    End Sub

    ''' <summary>
    ''' frmBase hook that sets the localized window caption, button captions and tooltips. Every
    ''' string passes through modLocalize.TL before it is shown.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = ZenveLor.modLocalize.TL("GA Signals")
        Me.cmdOK.Text = ZenveLor.modLocalize.TL("&OK")
        Me.cmdCancel.Text = ZenveLor.modLocalize.TL("&Cancel")

        Me.ToolTip1.SetToolTip(Me.optLongs, ZenveLor.modLocalize.TL("Train the GA for longs only."))
        Me.ToolTip1.SetToolTip(Me.optShorts, ZenveLor.modLocalize.TL("Train the GA for shorts only."))
        Me.ToolTip1.SetToolTip(Me.optBoth, ZenveLor.modLocalize.TL("Train the GA for both longs and shorts."))

        Me.ToolTip1.SetToolTip(Me.optBacktest, ZenveLor.modLocalize.TL("Use the baktest period for data collection."))
        Me.ToolTip1.SetToolTip(Me.optCustomDate, ZenveLor.modLocalize.TL("Use a custom data collection period."))
        Me.ToolTip1.SetToolTip(Me.txtBarsPriorTo, ZenveLor.modLocalize.TL("Number of bars used for data collection."))
        Me.ToolTip1.SetToolTip(Me.tpLastDate, ZenveLor.modLocalize.TL("Date of the last bar used for data collection."))

        Me.ToolTip1.SetToolTip(Me.chkProfit, ZenveLor.modLocalize.TL("Enable the Profit requirement for training."))
        Me.ToolTip1.SetToolTip(Me.chkHitRate, ZenveLor.modLocalize.TL("Enable the Hit Rate requirement for training."))
        Me.ToolTip1.SetToolTip(Me.chkAPR, ZenveLor.modLocalize.TL("Enable the APR requirement for training."))
        Me.ToolTip1.SetToolTip(Me.chkHits, ZenveLor.modLocalize.TL("Enable the Hits requirement for training."))

        Me.ToolTip1.SetToolTip(Me.txtProfit, ZenveLor.modLocalize.TL("Specify the minimum required Average Profit for rules."))
        Me.ToolTip1.SetToolTip(Me.txtHitRate, ZenveLor.modLocalize.TL("Specify the minimum required Average Hit Rate for rules."))
        Me.ToolTip1.SetToolTip(Me.txtMinProfit, ZenveLor.modLocalize.TL("Specify the minimum Profit required for successful hits."))
        Me.ToolTip1.SetToolTip(Me.txtAPR, ZenveLor.modLocalize.TL("Specify the minimum required Average APR for rules."))
        Me.ToolTip1.SetToolTip(Me.txtHits, ZenveLor.modLocalize.TL("Specify the minimum required number of Hits for rules."))
        Me.ToolTip1.SetToolTip(Me.txtUniqueness, ZenveLor.modLocalize.TL("Specify the minimum required Uniqueness for rules."))

        Me.ToolTip1.SetToolTip(Me.chkAutomatic, ZenveLor.modLocalize.TL("Automatically conifgure the GA."))
        Me.ToolTip1.SetToolTip(Me.chkDontCare, ZenveLor.modLocalize.TL("Allow Don't Care genes during training."))
        Me.ToolTip1.SetToolTip(Me.txtMinGenes, ZenveLor.modLocalize.TL("Specify the minimum number of active genes when Don't Care genes are allowed."))
        Me.ToolTip1.SetToolTip(Me.txtNumRules, ZenveLor.modLocalize.TL("Specify the number of surviving chromosomes at the end of each iteration."))
        Me.ToolTip1.SetToolTip(Me.txtDiscretization, ZenveLor.modLocalize.TL("Specify the number of intervals in which to discretize the continuous measurements."))
        Me.ToolTip1.SetToolTip(Me.txtPopSize, ZenveLor.modLocalize.TL("Specify the total number of population size."))
        Me.ToolTip1.SetToolTip(Me.txtMutation, ZenveLor.modLocalize.TL("Specify the percentage of chromosomes that undergo mutation at each iteration."))

        Me.ToolTip1.SetToolTip(Me.optManual, ZenveLor.modLocalize.TL("Manually stop the training session."))
        Me.ToolTip1.SetToolTip(Me.optMaxIter, ZenveLor.modLocalize.TL("Stop training after a set number of iterations."))
        Me.ToolTip1.SetToolTip(Me.txtIterations, ZenveLor.modLocalize.TL("Specify the total number of iterations."))
        Me.ToolTip1.SetToolTip(Me.txtReInitialize, ZenveLor.modLocalize.TL("Specify the number of iteration after which the population is randomly reinitialized."))

        Me.ToolTip1.SetToolTip(Me.chkRerun, ZenveLor.modLocalize.TL("Enable training."))
        Me.ToolTip1.SetToolTip(Me.cmdReset, ZenveLor.modLocalize.TL("Delete current Knowledge Bases and/or collected Samples."))
        Me.ToolTip1.SetToolTip(Me.cmdCancel, ZenveLor.modLocalize.TL("Cancel any changes made."))
        Me.ToolTip1.SetToolTip(Me.cmdOK, ZenveLor.modLocalize.TL("Accept the changes."))
    End Sub

    ''' <summary>
    ''' Sizes the three editor controls created in code, the New fields above, by passing each one
    ''' the designer label that matches it.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        Me.ctlAIEditor1.SetControlSize(Me.lblctlAIEditor)
        Me.ctlAIDataFilters1.SetControlSize(Me.lblctlAIDataFilters)
        Me.ctlAITarget1.SetControlSize(Me.lblctlAITarget)
    End Sub


    ''' <summary>
    ''' Refreshes the training caption and the reset button from the existing knowledge bases and
    ''' samples. If moGA is still Nothing, CheckExistance returns at once. The Catch clause runs
    ''' only when FilterNativeException returns True, and the native detail it writes into strError
    ''' is appended to the logged stack trace.
    ''' </summary>
    Private Sub frmBlockGASignals_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strError As String = String.Empty
        Try
            CheckExistance()
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    Private Sub frmBlockGASignals_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Dim strError As String = String.Empty
        Try
            ' Only when both a path and an ID were given does it create a CIni for the block and
            ' dispose it at once; with either one empty, nothing happens.
            If Len(msPath) > 0 And Len(msUniqueID) > 0 Then
                Dim oIni As New VelnoMex.CIni(msPath, msUniqueID)
                oIni.Dispose()
            End If
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the form, asks before deleting anything the changes invalidate, compacts the block
    ''' database, and then closes with OK. Any failed check, empty gene list or declined prompt
    ''' leaves the dialog open with nothing deleted. Settings are not copied into moGA here, apart
    ''' from Genes; that happens later in GetValues.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim strError As String = String.Empty
        Dim orphGenes As Collection
        Try
            ' A read-only block returns Cancel without validating, so nothing is checked, deleted
            ' or compacted.
            If mbBlockReadOnly Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If
            ' orphGenes receives the current gene list from the gene editor. An empty list keeps
            ' the dialog open with a message, before any validation runs.
            ctlAIEditor1.GetValues(orphGenes)

            Dim nGenes As Integer = orphGenes.Count

            If nGenes = 0 Then
                MsgBox(ZenveLor.modLocalize.TL("No genes were specified!"), MsgBoxStyle.OkOnly, BLOCK)
                Exit Sub
            End If

            If ValidateInput(nGenes) Then
                ' Target-editor changes are folded in only after validation passes, and they raise
                ' both flags, so a new target is treated as invalidating both samples and
                ' knowledge bases.
                mbNeedNewSamples = mbNeedNewSamples Or Me.ctlAITarget1.Dirty
                mbDirty = mbDirty Or Me.ctlAITarget1.Dirty

                Dim msg As String = ZenveLor.modLocalize.TL("The changes you have made require that you delete the ")
                ' The first branch that matches wins. Example: knowledge bases and samples both
                ' exist and the date range changed, so the first branch deletes both. If the same
                ' change is made when only samples exist, the first two branches fail and the
                ' third deletes the samples. If knowledge bases exist and only a constraint
                ' changed, the second branch deletes them and keeps the samples.
                If mbNeedNewSamples And mbSamples And mbDirty And (mbLong Or mbShort) Then
                    msg = msg & ZenveLor.modLocalize.TL("knowledge bases and data samples. Are you sure?")

                    If MsgBox(msg, MsgBoxStyle.YesNo, BLOCK) = MsgBoxResult.Yes Then
                        moGA.DeleteKBs()
                        moGA.DeleteSamples()
                        moGA.DeleteInfoTable(True)
                        moGA.DeleteInfoTable(False)

                        ' Checking chkRerun makes GetValues report ReRun as True after the
                        ' deletion.
                        chkRerun.Checked = True
                    Else
                        Exit Sub
                    End If
                ElseIf mbDirty And (mbLong Or mbShort) Then
                    msg = msg & ZenveLor.modLocalize.TL("knowledge bases. Are you sure?")
                    If MsgBox(msg, MsgBoxStyle.YesNo, BLOCK) = MsgBoxResult.Yes Then
                        moGA.DeleteKBs()
                        moGA.DeleteInfoTable(True)
                        moGA.DeleteInfoTable(False)

                        chkRerun.Checked = True
                    Else
                        Exit Sub
                    End If
                ElseIf mbNeedNewSamples And mbSamples Then
                    msg = msg & ZenveLor.modLocalize.TL("data samples. Are you sure?")
                    If MsgBox(msg, MsgBoxStyle.YesNo, BLOCK) = MsgBoxResult.Yes Then
                        moGA.DeleteSamples()

                        chkRerun.Checked = True
                    Else
                        Exit Sub
                    End If
                End If

                ' Compaction runs on every accepted OK, whether or not anything was deleted above.
                Call VelnoMex.modDBUtils.DBCompact(msPath)

                ' A GA with no genes, or with no minimum active-gene value, gets default settings
                ' first. Only then is Genes set to the new count, so those defaults cannot
                ' overwrite it. The values typed in the form still reach moGA later through
                ' GetSettings.
                If moGA.Genes = 0 Or moGA.ConstraintMinNumActiveGenes = 0 Then
                    moGA.InitializeSettings(True)
                End If
                moGA.Genes = nGenes

                Me.DialogResult = Windows.Forms.DialogResult.OK

                Me.Close()
            End If
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Closes without touching moGA or the flags. On a modal dialog, Close with no DialogResult set
    ''' leaves the result as Cancel.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim strError As String = String.Empty
        Try
            Me.Close()
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Offers a separate dialog to delete knowledge bases and/or samples, telling it which exist.
    ''' Deletions happen at once, before OK or Cancel is pressed on this form, and pressing Cancel
    ''' later does not restore them.
    ''' </summary>
    Private Sub cmdReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReset.Click
        Dim strError As String = String.Empty
        Dim bReset As Boolean
        Dim bResample As Boolean
        Try
            Dim ofrm As New VTGeneticAlgorithmSolver110.frmGAReset
            ofrm.Initialize(mbLong Or mbShort, mbSamples)
            If ofrm.ShowDialog = Windows.Forms.DialogResult.OK Then
                ofrm.GetValues(bReset, bResample)
                If bReset Then
                    moGA.DeleteKBs()
                    moGA.DeleteInfoTable(True)
                    moGA.DeleteInfoTable(False)
                End If
                If bResample Then
                    moGA.DeleteSamples()
                End If

                If bReset Or bResample Then
                    chkRerun.Checked = True
                End If
            End If
            ' CheckExistance runs even when the reset dialog was cancelled, so the caption and
            ' reset button always reflect the current state.
            ofrm.Dispose()

            CheckExistance()
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Turning Automatic on replaces moGA's tuning values with InitializeSettings(False) and
    ''' reloads only the tuning fields. Turning it off keeps the current values but makes them
    ''' editable. Either way the knowledge bases are marked stale.
    ''' </summary>
    Private Sub chkAutomatic_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutomatic.CheckedChanged
        Dim strError As String = String.Empty
        Try
            If Not (moGA Is Nothing) And chkAutomatic.Checked = True Then
                moGA.InitializeSettings(False)
                InitSettings(True)
            End If

            chkDontCare.Enabled = Not chkAutomatic.Checked

            ' Not binds tighter than And, so this reads (Not Automatic) And DontCare: the
            ' minimum-genes field is editable only in manual mode with Don't Care genes allowed.
            txtMinGenes.Enabled = Not chkAutomatic.Checked And chkDontCare.Checked
            txtNumRules.Enabled = Not chkAutomatic.Checked
            txtPopSize.Enabled = Not chkAutomatic.Checked
            txtDiscretization.Enabled = Not chkAutomatic.Checked
            txtMutation.Enabled = Not chkAutomatic.Checked

            mbDirty = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the enabled state of the tuning fields consistent when Don't Care is toggled.
    ''' GenericUIEvent also handles this event and marks the knowledge bases stale.
    ''' </summary>
    Private Sub chkDontCare_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDontCare.CheckedChanged
        Dim strError As String = String.Empty
        Try
            txtMinGenes.Enabled = Not chkAutomatic.Checked And chkDontCare.Checked
            If txtMinGenes.Enabled Then
                ' The field is enabled only when chkDontCare is checked, so this branch always
                ' writes 3. Unchecking leaves the old text in place, but the field is disabled.
                txtMinGenes.Text = CStr(IIf(chkDontCare.Checked = True, 3, 1))
            End If

            txtNumRules.Enabled = Not chkAutomatic.Checked
            txtPopSize.Enabled = Not chkAutomatic.Checked
            txtDiscretization.Enabled = Not chkAutomatic.Checked
            txtMutation.Enabled = Not chkAutomatic.Checked

            ' Mirrors optManual_CheckedChanged so the iteration field stays in step when this
            ' handler runs.
            txtIterations.Enabled = Not optManual.Checked
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Each constraint checkbox enables its own value field and marks the knowledge bases stale;
    ''' samples stay valid because no sampling setting changed.
    ''' </summary>
    Private Sub chkProfit_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkProfit.CheckedChanged
        Dim strError As String = String.Empty
        Try
            txtProfit.Enabled = chkProfit.Checked
            mbDirty = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    Private Sub chkHitRate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkHitRate.CheckedChanged
        Dim strError As String = String.Empty
        Try
            ' Hit rate and its minimum profit share one checkbox, matching ValidateInput and
            ' GetSettings, which check and store the two values as a pair.
            txtHitRate.Enabled = chkHitRate.Checked
            txtMinProfit.Enabled = chkHitRate.Checked
            mbDirty = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    Private Sub chkAPR_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAPR.CheckedChanged
        Dim strError As String = String.Empty
        Try
            ' A disabled constraint keeps its old value in moGA, because GetSettings writes the
            ' value only when the box is checked.
            txtAPR.Enabled = chkAPR.Checked
            mbDirty = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    Private Sub chkHits_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkHits.CheckedChanged
        Dim strError As String = String.Empty
        Try
            ' ValidateInput requires at least 1 hit when this box is checked.
            txtHits.Enabled = chkHits.Checked
            mbDirty = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    Private Sub chkUniqueness_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUniqueness.CheckedChanged
        Dim strError As String = String.Empty
        Try
            ' ValidateInput limits the uniqueness value to 0 through 100 when this box is checked.
            txtUniqueness.Enabled = chkUniqueness.Checked
            mbDirty = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both radio buttons, so one switch fires it twice with the same end state. Only a
    ''' custom period enables the bar count and the last date. Any switch invalidates both samples
    ''' and knowledge bases.
    ''' </summary>
    Private Sub optBacktest_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optCustomDate.CheckedChanged, optBacktest.CheckedChanged
        Dim strError As String = String.Empty
        Try
            txtBarsPriorTo.Enabled = optCustomDate.Checked
            tpLastDate.Enabled = optCustomDate.Checked

            mbDirty = True
            mbNeedNewSamples = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only toggles the iteration field. Changing the stopping rule does not mark anything dirty.
    ''' </summary>
    Private Sub optManual_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optManual.CheckedChanged, optMaxIter.CheckedChanged
        Dim strError As String = String.Empty
        Try
            txtIterations.Enabled = optMaxIter.Checked
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shared handler for edits that make knowledge bases stale but not samples. Edits to
    ''' iterations, the reinitialize interval, population size, rule count, mutation rate and the
    ''' long/short/both choice are not wired to any handler that sets mbDirty. On their own they do
    ''' not trigger the deletion prompt.
    ''' </summary>
    Private Sub GenericUIEvent(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDiscretization.TextChanged, txtHitRate.TextChanged, txtHits.TextChanged, txtProfit.TextChanged, txtAPR.TextChanged, txtMinProfit.TextChanged, txtMinGenes.TextChanged, chkDontCare.CheckedChanged, txtUniqueness.TextChanged
        Dim strError As String = String.Empty
        Try
            mbDirty = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Dynamic mode forces optCustomDate on, which fires optBacktest_CheckedChanged, and locks out
    ''' the backtest option until dynamic mode is turned off again. GenericUIEvent2 also handles
    ''' this event.
    ''' </summary>
    Private Sub optDynamic_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDynamic.CheckedChanged
        Dim strError As String = String.Empty
        Try
            If optDynamic.Checked Then
                optCustomDate.Checked = True
            End If

            optBacktest.Enabled = Not optDynamic.Checked
            lstDynamicStep.Enabled = optDynamic.Checked

            mbNeedNewSamples = True
            mbDirty = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Edits to the data window invalidate both samples and knowledge bases.
    ''' </summary>
    Private Sub GenericUIEvent2(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBarsPriorTo.TextChanged, optDynamic.CheckedChanged, tpLastDate.TextChanged
        Dim strError As String = String.Empty
        Try
            mbDirty = True
            mbNeedNewSamples = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Raised by the gene editor when its list changes. Re-reads the genes to refresh the tab
    ''' caption, and in Automatic mode re-derives the tuning values for the new gene count.
    ''' </summary>
    Private Sub ctlAIEditor1_AddNewInput() Handles ctlAIEditor1.AddNewInput
        Dim strError As String = String.Empty
        Dim colInputs As Collection
        Try
            ctlAIEditor1.GetValues(colInputs)

            If Not (moGA Is Nothing) And chkAutomatic.Checked = True Then
                ' Example: with Automatic on, adding a fourth gene sets Genes to 4 first.
                ' InitializeSettings(False) then recomputes the tuning values for four genes, and
                ' InitSettings(True) shows them.
                moGA.Genes = colInputs.Count
                moGA.InitializeSettings(False)
                InitSettings(True)
            End If

            If colInputs.Count = 0 Then
                ' An empty list shows the plain caption; otherwise the count is appended, for
                ' example "Genes (4)".
                tabGenes.Text = String.Format("Genes")
            Else
                tabGenes.Text = String.Format("Genes ({0})", colInputs.Count)
            End If

            mbDirty = True
            mbNeedNewSamples = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Filter changes only update the tab caption and flags. Unlike genes, they do not touch moGA's
    ''' settings, but they still invalidate samples.
    ''' </summary>
    Private Sub ctlAIDataFilters1_AddNewInput() Handles ctlAIDataFilters1.AddNewInput
        Dim strError As String = String.Empty
        Dim colInputs As Collection
        Try
            ctlAIDataFilters1.GetValues(colInputs)

            If colInputs.Count = 0 Then
                tabFilters.Text = String.Format("Data Filters")
            Else
                tabFilters.Text = String.Format("Data Filters ({0})", colInputs.Count)
            End If

            mbDirty = True
            mbNeedNewSamples = True
        Catch exc As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before the form is shown. It stores the block identity, sets up the three editors,
    ''' builds moGA as a copy of oGA and loads every control from it, then clears the dirty flags.
    ''' It reads colInputs.Count, colFilters.Count and oGA.FitnessType, so none of these may be
    ''' Nothing.
    ''' </summary>
    Public Sub Initialize(ByVal sPath As String, ByVal sUniqueID As String, ByVal colInputs As Collection, ByVal colFilters As Collection, ByVal oStopNBar As ZenveLor.CStopBase, ByVal oStopNPP As ZenveLor.CStopBase, ByVal oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm, ByVal sVBABaseName As String, ByVal sVBATargetLong As String, ByVal sVBATargetShort As String)
        msPath = sPath
        msUniqueID = sUniqueID
        msVBABaseName = sVBABaseName

        ' The order of these items must match the DynamicStep values. InitSettings uses
        ' moGA.DynamicStep directly as SelectedIndex, and GetSettings stores SelectedIndex back.
        lstDynamicStep.Items.Clear()
        lstDynamicStep.Items.Add(ZenveLor.modLocalize.TL("Daily"))
        lstDynamicStep.Items.Add(ZenveLor.modLocalize.TL("Weekly"))
        lstDynamicStep.Items.Add(ZenveLor.modLocalize.TL("Monthly"))
        lstDynamicStep.Items.Add(ZenveLor.modLocalize.TL("Quarterly"))
        lstDynamicStep.Items.Add(ZenveLor.modLocalize.TL("Biyearly"))
        lstDynamicStep.Items.Add(ZenveLor.modLocalize.TL("Yearly"))

        ' Both editors get the block file name without extension and their own VBA name prefix.
        ' The filter editor differs by one flag argument.
        Me.ctlAIEditor1.Initialize(colInputs, IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Gene", False, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, False, False, True, False, Nothing)
        Me.ctlAIDataFilters1.Initialize(colFilters, IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Filter", False, VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm, True, False, True, False, Nothing)
        Dim nFitnessType As Integer
        ' The target editor starts from oGA's fitness type. GetValues later reads the chosen type
        ' back from the editor into the returned GA.
        Me.ctlAITarget1.Initialize(IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Target", oStopNBar, oStopNPP, oGA.FitnessType, True, False, nFitnessType, sVBATargetLong, sVBATargetShort, Nothing)

        ' InitGA copies oGA's settings only when there are genes. With none, the new GA is set to
        ' Automatic and then given default settings here.
        Call InitGA(sUniqueID, colInputs.Count, sPath, oGA)
        If colInputs.Count = 0 Then
            moGA.InitializeSettings(True)
        End If

        ' Setting the controls here fires their change handlers, which set mbDirty and
        ' mbNeedNewSamples. That is why both flags are cleared at the end.
        InitSettings(False)

        Me.chkRerun.Checked = oGA.ReRun
        ' Tab captions show counts only when there is something to count, matching the AddNewInput
        ' handlers.
        If colInputs.Count <> 0 Then
            Me.tabGenes.Text = String.Format("Genes ({0})", colInputs.Count)
        End If
        If colFilters.Count <> 0 Then
            Me.tabFilters.Text = String.Format("Data Filters ({0})", colFilters.Count)
        End If

        mbDirty = False
        mbNeedNewSamples = False
    End Sub

    ''' <summary>
    ''' Builds a separate GA object for editing, so Cancel leaves the caller's oGA unchanged. nCount
    ''' is a Short, so the Integer count passed in is narrowed implicitly under Option Strict Off; a
    ''' count above 32767 throws an OverflowException.
    ''' </summary>
    Private Sub InitGA(ByVal sUniqueID As String, ByVal nCount As Short, ByVal sPath As String, ByVal oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm)
        moGA = New VTGeneticAlgorithmSolver110.CGeneticAlgorithm(sUniqueID, nCount, sPath)
        If nCount = 0 Then
            moGA.Automatic = True
        Else
            ' Copies every user-visible setting, constraint and tuning value from the caller's GA,
            ' including Genes and Path.
            moGA.Automatic = oGA.Automatic
            moGA.RunFor = oGA.RunFor
            moGA.Dynamic = oGA.Dynamic
            moGA.DynamicStep = oGA.DynamicStep
            moGA.DataPeriod = oGA.DataPeriod
            moGA.BarsPriorTo = oGA.BarsPriorTo
            moGA.LastDate = oGA.LastDate
            moGA.ConstraintMinProfitEnabled = oGA.ConstraintMinProfitEnabled
            moGA.ConstraintMinProfit = oGA.ConstraintMinProfit
            moGA.ConstraintMinAPREnabled = oGA.ConstraintMinAPREnabled
            moGA.ConstraintMinAPR = oGA.ConstraintMinAPR
            moGA.ConstraintMinHitsEnabled = oGA.ConstraintMinHitsEnabled
            moGA.ConstraintMinHits = oGA.ConstraintMinHits
            moGA.ConstraintMinHitRateEnabled = oGA.ConstraintMinHitRateEnabled
            moGA.ConstraintMinHitRate = oGA.ConstraintMinHitRate
            moGA.ConstraintMinHRProfit = oGA.ConstraintMinHRProfit
            moGA.ConstraintMinUniquenessEnabled = oGA.ConstraintMinUniquenessEnabled
            moGA.ConstraintMinUniqueness = oGA.ConstraintMinUniqueness
            moGA.Manual = oGA.Manual
            moGA.Iterations = oGA.Iterations
            moGA.Reinitialize = oGA.Reinitialize
            moGA.Genes = oGA.Genes
            moGA.Discretization = oGA.Discretization
            moGA.PopulationSize = oGA.PopulationSize
            moGA.NoOfRules = oGA.NoOfRules
            moGA.MutationRate = oGA.MutationRate
            moGA.DontCare = oGA.DontCare
            moGA.ConstraintMinNumActiveGenes = oGA.ConstraintMinNumActiveGenes
            moGA.Path = oGA.Path
        End If
    End Sub

    ''' <summary>
    ''' Loads controls from moGA. With bOnlyGASettings True, only the Automatic box and the tuning
    ''' fields are refreshed; the caller uses this after moGA's tuning values have been recomputed.
    ''' </summary>
    Private Sub InitSettings(ByVal bOnlyGASettings As Boolean)
        ' If this changes the box to checked, chkAutomatic_CheckedChanged runs before the fields
        ' below are filled. It recomputes moGA's tuning values and calls this method again with
        ' True.
        chkAutomatic.Checked = moGA.Automatic
        If Not bOnlyGASettings Then
            Select Case moGA.RunFor
                Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuRunFor.Both
                    optBoth.Select()
                Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuRunFor.Longs
                    optLongs.Select()
                Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuRunFor.Shorts
                    optShorts.Select()
            End Select

            Me.optStatic.Checked = Not moGA.Dynamic
            Me.optDynamic.Checked = moGA.Dynamic
            ' DynamicStep is used as a list index, so it must lie within the six items Initialize
            ' adds.
            lstDynamicStep.SelectedIndex = moGA.DynamicStep

            ' DataPeriod True means a custom date range and False means the backtest period, so
            ' exactly one of the two radio buttons is set.
            optBacktest.Checked = Not moGA.DataPeriod
            optCustomDate.Checked = moGA.DataPeriod
            txtBarsPriorTo.Enabled = moGA.DataPeriod
            tpLastDate.Enabled = moGA.DataPeriod
            ' Numbers and the date are turned into text by implicit conversion under Option Strict
            ' Off.
            txtBarsPriorTo.Text = moGA.BarsPriorTo
            tpLastDate.Text = moGA.LastDate

            chkProfit.Checked = moGA.ConstraintMinProfitEnabled
            txtProfit.Text = moGA.ConstraintMinProfit
            chkAPR.Checked = moGA.ConstraintMinAPREnabled
            txtAPR.Text = moGA.ConstraintMinAPR
            chkHits.Checked = moGA.ConstraintMinHitsEnabled
            txtHits.Text = moGA.ConstraintMinHits
            chkUniqueness.Checked = moGA.ConstraintMinUniquenessEnabled
            txtUniqueness.Text = moGA.ConstraintMinUniqueness
            chkHitRate.Checked = moGA.ConstraintMinHitRateEnabled
            txtHitRate.Text = moGA.ConstraintMinHitRate
            txtMinProfit.Text = moGA.ConstraintMinHRProfit

            ' Field enabling is set directly from the checkboxes. The constraint handlers already
            ' do this when a box changes, but they do not fire when a box keeps its value.
            txtProfit.Enabled = chkProfit.Checked
            txtAPR.Enabled = chkAPR.Checked
            txtHits.Enabled = chkHits.Checked
            txtUniqueness.Enabled = chkUniqueness.Checked
            txtHitRate.Enabled = chkHitRate.Checked
            txtMinProfit.Enabled = chkHitRate.Checked

            optManual.Checked = moGA.Manual
            optMaxIter.Checked = Not moGA.Manual
            txtIterations.Text = moGA.Iterations
            txtReInitialize.Text = moGA.Reinitialize

            txtIterations.Enabled = Not optManual.Checked
        End If

        txtPopSize.Text = moGA.PopulationSize
        txtNumRules.Text = moGA.NoOfRules
        txtDiscretization.Text = moGA.Discretization
        txtMutation.Text = moGA.MutationRate
        chkDontCare.Checked = moGA.DontCare
        ' A stored minimum of 0 or less is shown as 1. For example, 0 displays as 1, and
        ' GetSettings then saves 1 unless the user edits the field.
        txtMinGenes.Text = Math.Max(moGA.ConstraintMinNumActiveGenes, 1)

        ' Tuning fields are editable only when Automatic is off, the same rule
        ' chkAutomatic_CheckedChanged applies.
        txtPopSize.Enabled = Not chkAutomatic.Checked
        txtNumRules.Enabled = Not chkAutomatic.Checked
        txtDiscretization.Enabled = Not chkAutomatic.Checked
        txtMutation.Enabled = Not chkAutomatic.Checked

        chkDontCare.Enabled = Not chkAutomatic.Checked
    End Sub

    ''' <summary>
    ''' Called by the owner after an OK result. It returns the editors' gene and filter collections,
    ''' the target's stops and VBA target names, and moGA itself, filled from the controls. The
    ''' returned oGA is this form's working object, not the one passed to Initialize.
    ''' </summary>
    Public Sub GetValues(ByRef colGenes As Collection, ByRef colFilters As Collection, ByRef _
            oStopNBar As ZenveLor.CStopBase, ByRef oStopNPP As ZenveLor.CStopBase, _
            ByRef oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm, ByRef sVBATargetLong As String, ByRef sVBATargetShort As String)
        Dim dTol As Single
        Dim nFitnessType As Integer
        ctlAIEditor1.GetValues(colGenes)
        ctlAIDataFilters1.GetValues(colFilters)
        Me.ctlAITarget1.GetValues(oStopNBar, oStopNPP, nFitnessType, dTol, sVBATargetLong, sVBATargetShort)

        oGA = moGA
        oGA.FitnessType = nFitnessType
        oGA.ReRun = Me.chkRerun.Checked
        ' GetSettings converts text fields with CSng and CShort, so it assumes ValidateInput has
        ' already accepted the form as cmdOK_Click does; unvalidated text can throw here.
        Call GetSettings(oGA)
    End Sub

    ''' <summary>
    ''' Copies control states into oGA. Some fields are written only when enabled or parsable, so in
    ''' those cases the previous value in oGA is kept.
    ''' </summary>
    Private Sub GetSettings(ByVal oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm)
        oGA.Automatic = chkAutomatic.Checked

        ' Select Case True picks the first checked radio button. If none is checked, RunFor falls
        ' back to Both.
        Select Case True
            Case optBoth.Checked
                oGA.RunFor = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuRunFor.Both
            Case optLongs.Checked
                oGA.RunFor = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuRunFor.Longs
            Case optShorts.Checked
                oGA.RunFor = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuRunFor.Shorts
            Case Else
                oGA.RunFor = VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuRunFor.Both
        End Select

        oGA.Dynamic = optDynamic.Checked
        oGA.DynamicStep = lstDynamicStep.SelectedIndex

        oGA.DataPeriod = optCustomDate.Checked
        ' Bar count, last date and iterations are stored only when the text parses. Otherwise oGA
        ' keeps its previous value.
        If IsNumeric(txtBarsPriorTo.Text) Then oGA.BarsPriorTo = CInt(txtBarsPriorTo.Text)
        If IsDate(tpLastDate.Text) Then oGA.LastDate = CDate(tpLastDate.Text)

        oGA.ConstraintMinProfitEnabled = chkProfit.Checked
        ' A disabled constraint keeps its last value, so re-enabling it later in Initialize shows
        ' the old number.
        If oGA.ConstraintMinProfitEnabled Then
            oGA.ConstraintMinProfit = CSng(txtProfit.Text)
        End If

        oGA.ConstraintMinAPREnabled = chkAPR.Checked
        If oGA.ConstraintMinAPREnabled Then
            oGA.ConstraintMinAPR = CSng(txtAPR.Text)
        End If

        oGA.ConstraintMinHitsEnabled = chkHits.Checked
        If oGA.ConstraintMinHitsEnabled Then
            oGA.ConstraintMinHits = CInt(txtHits.Text)
        End If

        oGA.ConstraintMinUniquenessEnabled = chkUniqueness.Checked
        If oGA.ConstraintMinUniquenessEnabled Then
            oGA.ConstraintMinUniqueness = CSng(txtUniqueness.Text)
        End If

        oGA.ConstraintMinHitRateEnabled = chkHitRate.Checked
        If oGA.ConstraintMinHitRateEnabled Then
            oGA.ConstraintMinHitRate = CSng(txtHitRate.Text)
            oGA.ConstraintMinHRProfit = CSng(txtMinProfit.Text)
        End If

        oGA.Manual = optManual.Checked
        If IsNumeric(txtIterations.Text) Then oGA.Iterations = CInt(txtIterations.Text)
        ' These conversions rely on ValidateInput having accepted the text, which also keeps the
        ' values converted with CShort below within the Short range.
        oGA.Reinitialize = CInt(txtReInitialize.Text)

        oGA.PopulationSize = CShort(txtPopSize.Text)
        oGA.NoOfRules = CShort(txtNumRules.Text)
        oGA.Discretization = CShort(txtDiscretization.Text)
        ' MutationRate is validated as a Single from 0 to 100, but CShort rounds it to a whole
        ' number, to even on halves: 12.5 becomes 12 and 13.5 becomes 14.
        oGA.MutationRate = CShort(txtMutation.Text)
        oGA.DontCare = chkDontCare.Checked
        oGA.ConstraintMinNumActiveGenes = CShort(txtMinGenes.Text)
    End Sub

    ''' <summary>
    ''' Returns True only if every check passes; it stops at the first failure after showing a
    ''' message. The function result starts as False and is set to True only in the very last check.
    ''' nInput is the number of genes, used as the upper bound for the minimum active genes.
    ''' </summary>
    Private Function ValidateInput(ByVal nInput As Integer) As Boolean
        Dim nValue As Integer
        Dim fValue As Single

        ' The target editor validates first; when it fails, no further message comes from this
        ' form.
        If Not Me.ctlAITarget1.ValidateInput() Then
            Exit Function
        End If

        If optCustomDate.Checked Then
            If Not IsNumeric(txtBarsPriorTo.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Bars prior to' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            Else
                ' Zero bars is accepted; only negative counts are rejected.
                nValue = CInt(txtBarsPriorTo.Text)
                If nValue < 0 Then
                    MsgBox(ZenveLor.modLocalize.TL("The 'Bars prior to' value needs to be a positive value."), MsgBoxStyle.Exclamation, BLOCK)
                    Exit Function
                End If
            End If

            If Not IsDate(tpLastDate.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'date' value needs to be a valid date!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            End If
        End If

        ' Profit and APR are only checked to be numeric, so negative minimums pass.
        If chkProfit.Checked Then
            If Not IsNumeric(txtProfit.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Proft per Trade' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            End If
        End If
        ' The hit-rate value must be numeric and not negative; its companion minimum profit only
        ' has to be numeric.
        If chkHitRate.Checked Then
            If Not IsNumeric(txtHitRate.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Hits' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            Else
                fValue = CSng(txtHitRate.Text)
                If fValue < 0 Then
                    MsgBox(ZenveLor.modLocalize.TL("The 'HitRate' value needs to be a positive value!"), MsgBoxStyle.Exclamation, BLOCK)
                    Exit Function
                End If
            End If

            If Not IsNumeric(txtMinProfit.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Min Profit for Hit Rate' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            End If
        End If
        If chkAPR.Checked Then
            If Not IsNumeric(txtAPR.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Hit Rate' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            End If
        End If
        If chkHits.Checked Then
            If Not IsNumeric(txtHits.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Hits' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            Else
                nValue = CInt(txtHits.Text)
                If nValue < 1 Then
                    MsgBox(ZenveLor.modLocalize.TL("The 'Hits' value needs to be at least 1!"), MsgBoxStyle.Exclamation, BLOCK)
                    Exit Function
                End If
            End If
        End If
        If chkUniqueness.Checked Then
            If Not IsNumeric(txtUniqueness.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Uniqueness' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            Else
                fValue = CSng(txtUniqueness.Text)
                If fValue < 0 OrElse fValue > 100 Then
                    MsgBox(ZenveLor.modLocalize.TL("The 'Uniqueness' value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation, BLOCK)
                    Exit Function
                End If
            End If
        End If

        ' The minimum-genes field is checked even when Don't Care is off. Example: with 5 genes, 6
        ' is rejected; 0 is rejected only when Don't Care is checked.
        If Not IsNumeric(txtMinGenes.Text) Then
            MsgBox(ZenveLor.modLocalize.TL("The 'Min Active Genes' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            Exit Function
        Else
            nValue = CInt(txtMinGenes.Text)
            If nValue > nInput Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Min Active Genes' value cannot be greater than the number of genes specified!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            ElseIf nValue <= 0 And chkDontCare.Checked Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Min Active Genes' value must be greater than zero!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            End If
        End If

        If Not IsNumeric(txtNumRules.Text) Then
            MsgBox(ZenveLor.modLocalize.TL("The 'Number of Rules' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            Exit Function
        Else
            nValue = CInt(txtNumRules.Text)
            If nValue < 1 Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Number of Rules' value needs to be a positive value."), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            End If
        End If
        If Not IsNumeric(txtPopSize.Text) Then
            MsgBox(ZenveLor.modLocalize.TL("The 'Population Size' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            Exit Function
        Else
            nValue = CInt(txtPopSize.Text)
            If nValue < 1 Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Population Size' value needs to be a positive value."), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            ElseIf nValue > Short.MaxValue Then
                MsgBox(String.Format(ZenveLor.modLocalize.TL("The 'Population Size' value cannot be greater than {0}."), Short.MaxValue), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            ElseIf CInt(txtNumRules.Text) >= CInt(txtPopSize.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Number of Rules' needs to be smaller than the 'Population Size'."), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            End If
        End If

        If Not IsNumeric(txtDiscretization.Text) Then
            MsgBox(ZenveLor.modLocalize.TL("The 'Discretization intervals' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            Exit Function
        Else
            nValue = CInt(txtDiscretization.Text)
            ' At least three intervals are required, so 2 is rejected and 3 passes.
            If nValue < 3 Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Discretization intervals' value needs to be greater than 2."), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            ElseIf nValue > Short.MaxValue Then
                MsgBox(String.Format(ZenveLor.modLocalize.TL("The 'Discretization intervals' value cannot be greater than {0}."), Short.MaxValue), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            End If
        End If

        If Not IsNumeric(txtMutation.Text) Then
            MsgBox(ZenveLor.modLocalize.TL("The 'Mutation Rate' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
            Exit Function
        Else
            fValue = CSng(txtMutation.Text)
            ' Fractional rates within 0 to 100 pass here; GetSettings later rounds them.
            If fValue < 0 Or fValue > 100 Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Mutation Rate' value needs to be between 0% and 100%."), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            End If
        End If

        ' The iteration count is checked only when a maximum is in use; in manual mode any text is
        ' accepted.
        If optMaxIter.Checked Then
            If Not IsNumeric(txtIterations.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Convergence - Stops After' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
                Exit Function
            Else
                nValue = CInt(txtIterations.Text)
                If nValue < 1 Then
                    MsgBox(ZenveLor.modLocalize.TL("The 'Convergence - Stops After' value needs to be a positive value."), MsgBoxStyle.Exclamation, BLOCK)
                    Exit Function
                End If
            End If
        End If
        ' This check has no Exit Function: a failure falls through to the end, where the result is
        ' still False.
        If Not IsNumeric(txtReInitialize.Text) Then
            MsgBox(ZenveLor.modLocalize.TL("The 'Reinitialize population' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, BLOCK)
        Else
            nValue = CInt(txtReInitialize.Text)
            If nValue < 1 Then
                MsgBox(ZenveLor.modLocalize.TL("The 'Reinitialize population' value needs to be a positive value."), MsgBoxStyle.Exclamation, BLOCK)
            Else
                ValidateInput = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets the chkRerun caption and the reset button's visibility from what CheckKBs reports. The
    ''' button is hidden only when no knowledge base and no samples exist. Nothing in this form
    ''' makes it visible again, so it stays hidden for the rest of the session.
    ''' </summary>
    Private Sub CheckExistance()
        If moGA Is Nothing Then Exit Sub
        moGA.CheckKBs(mbLong, mbShort, mbSamples)
        If Not (mbLong Or mbShort) Then
            chkRerun.Text = ZenveLor.modLocalize.TL("Train GA")
            If Not mbSamples Then
                cmdReset.Visible = False
            End If
        Else
            chkRerun.Text = ZenveLor.modLocalize.TL("Resume training GA")
        End If
    End Sub
End Class

' Edits the entry filters of one strategy block: a filter table, a parameter table keyed by filter
' name and a long/short condition table, all handed in by Initialize and changed in place through
' DataViews bound to two grids. Selecting a filter row runs DisplayParameters, which narrows the
' parameter and condition views to that filter, records msCurrentFilterName and loads the two
' condition boxes. Typed text, formula builder results and library insertions all pass through
' EditCondition, which replaces the condition row and sets mbReCompile. On OK, ValidateInput
' checks the consensus value and rights, re-saves scripts for enabled filters and compiles when
' flagged; the caller then reads settings through GetValues. When a parameter delegate is
' supplied, grid edits are cancelled and clicks are reported through that delegate instead.
Option Strict Off
Option Explicit On
Imports VelnoMex.modDBUtils
Imports ZenveLor.modCollections
Imports ZenveLor.modEnumarations
Imports QuareRo.modthresholds
Imports ZenveLor
Partial Friend Class frmBlockFilter
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Raised by RightClickRename after the filter row has its new name, carrying the old and new
    ''' names so listeners can update anything that refers to the filter by name.
    ''' </summary>
    Friend Event UpdateVBAFunctionName(ByVal sOldName As String, ByVal sNewName As String)

    ''' <summary>
    ''' By implicit numbering the values are 0 for both conditions, 1 for long only and 2 for short
    ''' only.
    ''' </summary>
    Public Enum FilterConditions
        AllConditions = 0
        LongCodition
        ShortCondition
    End Enum

    ''' <summary>
    ''' Chooses between two modes. When Nothing, the form is a normal editor. When set, grid edits
    ''' are cancelled and cell clicks are forwarded through this delegate as strategy finder
    ''' parameters. Many Enabled states below are computed as "mdelAddParam Is Nothing" for this
    ''' reason.
    ''' </summary>
    Private mdelAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' Holds the stop, reversing-signal and optimize-by settings. Initialize fills it, GetValues
    ''' reads it back, and its own ValidateInput supplies the final result of this form's
    ''' ValidateInput.
    ''' </summary>
    Private WithEvents ctlOptimization As New ctlOptimizationMetrics()

    ' filter file specific
    Private msPath As String
    ''' <summary>
    ''' Path and id together name the ini section where grid layouts are stored. The path's file
    ''' name without extension is also the project name used to save and compile scripts.
    ''' DisplayParameters returns at once while the id is empty, which keeps it inert before
    ''' Initialize runs.
    ''' </summary>
    Private msUniqueID As String

    ' symbol and time frame
    Private mnTimeFrame As Integer

    ' filter data
    Private mdtFilters As DataTable
    ''' <summary>
    ''' Sorted by Name so that Find can return a filter's row index in the grid, as cmdAdd_Click and
    ''' cmdAddParam_Click need.
    ''' </summary>
    Private mdvFilters As DataView

    ' parameter data
    Private mdtParameters As DataTable
    ''' <summary>
    ''' Sorted by Name then ParameterName. Its RowFilter is narrowed to the selected filter by
    ''' DisplayParameters and is reused by DeleteFilter to remove a deleted filter's parameters.
    ''' </summary>
    Private mdvParameters As DataView

    ' conditions
    Private mdtConditions As DataTable
    ''' <summary>
    ''' Not bound to a grid; it only feeds the two condition boxes. GetCondition, AddCondition and
    ''' DeleteCondition each reset its RowFilter to one filter name before using it.
    ''' </summary>
    Private mdvConditions As DataView

    ' grid objects
    Private WithEvents moGridFilters As VelnoMex.CGrid
    ''' <summary>
    ''' Created in InitGrids and declared WithEvents so that their SelectionChanged events reach the
    ''' handlers below.
    ''' </summary>
    Private WithEvents moGridParameters As VelnoMex.CGrid

    ' variables to save before open formula builder
    Private msShortOldScript As String
    ''' <summary>
    ''' Snapshot of a condition's text, taken when its box gains focus, when the formula builder
    ''' opens or when GetCondition loads a filter. EditCondition compares the current text against
    ''' it to decide whether anything changed.
    ''' </summary>
    Private msLongOldScript As String
    ''' <summary>
    ''' Exposed through Compiled. ValidateInput clears it on entry and sets it only after a compile
    ''' that the user accepted.
    ''' </summary>
    Private mbReCompiled As Boolean
    ''' <summary>
    ''' Set by every change that alters the enabled filters, their names or their condition scripts.
    ''' ValidateInput compiles only while it is set and clears it after an accepted compile.
    ''' </summary>
    Private mbReCompile As Boolean
    ''' <summary>
    ''' Prefix put before each filter name to form its script names, and the key handed to the
    ''' cleanup calls in ValidateInput.
    ''' </summary>
    Private msNameRoot As String
    ''' <summary>
    ''' Filter shown in the selection, set by DisplayParameters. Condition and parameter edits apply
    ''' to this name, so it must be current before any of them run.
    ''' </summary>
    Private msCurrentFilterName As String
    ' object to cancel condition div
    Private mbConditionLock As Boolean
    ''' <summary>
    ''' True only while Initialize sets the option buttons from stored values, so
    ''' optFormingBar_CheckedChanged does not warn about a choice the user did not make.
    ''' </summary>
    Private mbUISetProgrammatic As Boolean


    ''' <summary>
    ''' Sizes the optimization control from the placeholder label lblctlOptimization and gives it
    ''' its tab position.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        ctlOptimization.SetControlSize(lblctlOptimization)
        ctlOptimization.TabIndex = 9
    End Sub

    ''' <summary>
    ''' Sets captions and tooltips, each passed through TL. The doubled ampersand in the symbol
    ''' frame caption shows a literal ampersand rather than marking an access key.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Filter")
        fraConfirmation.Text = TL("Symbol && Timeframe")
        fraParameters.Text = TL("Parameters")
        fraFilterConsensus.Text = TL("Entry filter Consensus")
        fraConditions.Text = TL("Conditions")
        lblSymbol.Text = TL("Symbol:")
        lblTimeFrame.Text = TL("Timeframe:")
        lblPercent.Text = TL("%")
        lblLongCondition.Text = TL("Long")
        lblShortCondition.Text = TL("Short")

        CtlLibraryLong.Text = TL("Li&brary")
        CtlLibraryShort.Text = TL("Libra&ry")

        ' With a delegate no edits can be kept, so the dialog offers a single Close button and
        ' hides Cancel.
        If mdelAddParam Is Nothing Then
            cmdOK.Text = TL("&OK")
            cmdCancel.Text = TL("&Cancel")
        Else
            cmdOK.Text = TL("&Close")
            cmdCancel.Visible = False
        End If
        cmdDelete.Text = TL("D&elete")
        cmdAdd.Text = TL("&Add")
        cmdEditLong.Text = TL("For&mula Builder")
        cmdEditShort.Text = TL("Formula B&uilder")
        cmdAddParam.Text = TL("Add")
        cmdDelParam.Text = TL("Delete")

        mnuAddFilter.Text = TL("Add")
        mnuDelFilter.Text = TL("Delete")
        mnuRename.Text = TL("Rename")

        optAny.Text = TL("An&y")
        optAll.Text = TL("All")
        optPercent.Text = TL("At &Least")

        chkEnable.Text = TL("&Enable")
        chkOptimize.Text = TL("O&ptimize")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        ToolTip1.SetToolTip(cmdAdd, TL("Add a new filter."))
        ToolTip1.SetToolTip(cmdDelete, TL("Delete the selected filter."))
        ToolTip1.SetToolTip(cmdAddParam, TL("Add a new parameter."))
        ToolTip1.SetToolTip(cmdDelParam, TL("Delete the selected parameter."))
        ToolTip1.SetToolTip(chkEnable, TL("Enable the selected filters."))
        ToolTip1.SetToolTip(chkOptimize, TL("Optimize the selected filters."))
        ToolTip1.SetToolTip(txtSymbol, TL("Specific symbol to analyze, or blank to analyze the current symbol."))
        ToolTip1.SetToolTip(txtTimeFrame, TL("Relative timeframe to analyze."))
        ToolTip1.SetToolTip(cmdAdvanced, TL("Edit advanced settings."))
        ToolTip1.SetToolTip(optAny, TL("A single signal is enough to confirm."))
        ToolTip1.SetToolTip(optAll, TL("All need to fire to confirm."))
        ToolTip1.SetToolTip(optPercent, TL("The specified percentage of signals is required to confirm."))
        ToolTip1.SetToolTip(txtFilterPct, TL("Enter the minimum required consensus percentage"))

        ToolTip1.SetToolTip(CtlLibraryLong, TL("Use named formula from library"))
        ToolTip1.SetToolTip(CtlLibraryShort, TL("Use named formula from library"))
        ToolTip1.SetToolTip(cmdEditLong, TL("Edit Long Condition."))
        ToolTip1.SetToolTip(cmdEditShort, TL("Edit Short Condition."))

        ToolTip1.SetToolTip(txtLongCondition, TL("Display the long condition."))
        ToolTip1.SetToolTip(txtShortCondition, TL("Display the short condition."))
    End Sub

    ''' <summary>
    ''' True when the last ValidateInput compiled the strategy project and the user accepted the
    ''' result. It is false after a failed check or a declined compile.
    ''' </summary>
    Friend ReadOnly Property Compiled() As Boolean
        Get
            Return mbReCompiled
        End Get
    End Property

    ''' <summary>
    ''' InitializeFormulaBuilder sets SetApplyButton to False on the builder, and this handler takes
    ''' no action.
    ''' </summary>
    Public Sub frmFormulaBuilder_ApplyButtonClicked(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs)
        Dim sDetailedC As String = String.Empty
        Try
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Discards the builder's text: the handlers are detached and the builder closed, and no
    ''' condition changes.
    ''' </summary>
    Public Sub frmFormulaBuilder_CancelButtonClicked(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs)
        Dim sDetailedC As String = String.Empty
        Try
            TerminateFormulaBuilder(CType(sender, VTVBA110.frmFormulaBuilder))
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' The builder's LongCondition flag, set in InitializeFormulaBuilder, picks the box that
    ''' receives the text. EditCondition then compares the text with the snapshot taken when the
    ''' builder opened and updates the condition table and the recompile flag.
    ''' </summary>
    Public Sub frmFormulaBuilder_OKButtonClicked(ByVal sender As Object, ByVal e As VTVBA110.FormulaBuilderEventArgs)
        Dim sDetailedC As String = String.Empty
        Try
            If CType(sender, VTVBA110.frmFormulaBuilder).LongCondition Then
                txtLongCondition.Text = e.FormulaText
                EditCondition(msLongOldScript, txtLongCondition.Text, True)
            Else
                txtShortCondition.Text = e.FormulaText
                EditCondition(msShortOldScript, txtShortCondition.Text, False)
            End If
            ' Detaching before closing keeps a closed builder from calling back into this form.
            TerminateFormulaBuilder(CType(sender, VTVBA110.frmFormulaBuilder))
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Seeds the builder from the snapshot rather than from the box, so callers must refresh
    ''' msLongOldScript or msShortOldScript first, as cmdEditLong_Click and cmdEditShort_Click do.
    ''' The three handlers attached here are removed again in TerminateFormulaBuilder.
    ''' </summary>
    Private Sub InitializeFormulaBuilder(ByVal oFrm As VTVBA110.frmFormulaBuilder, ByVal bLong As Boolean)
        ' set form title
        oFrm.Initialize(ZenveLor.modLocalize.TL("Edit Filter : %1", msCurrentFilterName), Editor.Enums.UserType.UT_Advanced)
        ' The library save, apply and symbol buttons of the builder are all turned off for this
        ' use.
        oFrm.ShowSaveToLibraryButton = False
        oFrm.SetApplyButton = False
        oFrm.ShowSymbolButton = False
        If bLong Then
            oFrm.FormulaText = msLongOldScript 'initialize script with the long script
            oFrm.LongCondition = True                    'long condition
        Else
            oFrm.FormulaText = msShortOldScript 'initialize script with the short script
            oFrm.LongCondition = False
        End If
        AddHandler oFrm.ApplyButtonClick, AddressOf frmFormulaBuilder_ApplyButtonClicked
        AddHandler oFrm.CancelButtonClick, AddressOf frmFormulaBuilder_CancelButtonClicked
        AddHandler oFrm.OKButtonClick, AddressOf frmFormulaBuilder_OKButtonClicked
    End Sub

    ''' <summary>
    ''' Reverse of InitializeFormulaBuilder; called from the builder's OK and Cancel handlers before
    ''' the builder closes.
    ''' </summary>
    Private Sub TerminateFormulaBuilder(ByVal oFrm As VTVBA110.frmFormulaBuilder)
        RemoveHandler oFrm.ApplyButtonClick, AddressOf frmFormulaBuilder_ApplyButtonClicked
        RemoveHandler oFrm.CancelButtonClick, AddressOf frmFormulaBuilder_CancelButtonClicked
        RemoveHandler oFrm.OKButtonClick, AddressOf frmFormulaBuilder_OKButtonClicked
        oFrm.Close()
    End Sub

    ''' <summary>
    ''' Opens the parameter dialog with the parameter table and the current filter name. On OK the
    ''' returned values become a new parameter row, and the parameter grid is refreshed when the
    ''' filter named in those values is found in the filter view.
    ''' </summary>
    Private Sub cmdAddParam_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddParam.Click
        Dim sDetailedC As String = String.Empty
        Try

            ' add a parameter to the selected filter
            Dim frmParam As New frmFilterParameters
            Dim tParam As CBlockFilter.FilterParameters
            Dim nIndex As Integer

            ' initialize form
            frmParam.Initialize(mdtParameters, msCurrentFilterName)
            ' Any result other than OK leaves the parameter table unchanged.
            If frmParam.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                tParam = frmParam.GetValues
                AddParameter(tParam)
                ' Find relies on mdvFilters being sorted by Name; it returns -1 when the name is
                ' not present.
                nIndex = mdvFilters.Find(tParam.sFilterName)
                If nIndex >= 0 Then
                    ' re-display parameters
                    DisplayParameters()
                End If
            End If
            ' Disposed on both the OK and the cancel path.
            frmParam.Dispose()
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes both grids' column layouts to the same ini section that InitGrids reads them from.
    ''' Nothing is written when the path or the id is empty.
    ''' </summary>
    Private Sub frmBlockFilter_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Dim sDetailedC As String = String.Empty
        Try

            ' save grid layout
            If Len(msPath) > 0 And Len(msUniqueID) > 0 Then
                Dim oIni As New VelnoMex.CIni(msPath, msUniqueID)
                VelnoMex.CGrid.SaveGrid(oIni, tdbFilters)
                VelnoMex.CGrid.SaveGrid(oIni, tdbParameters)
                oIni.Dispose()
            End If
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' When the block is read-only, the result is Cancel so the caller keeps nothing. Otherwise the
    ''' form closes with OK only when ValidateInput succeeds; any failed check leaves it open for
    ''' correction.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sDetailedC As String = String.Empty
        Try


            If mbBlockReadOnly Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If
            ' save
            If Me.ValidateInput = True Then Me.DialogResult = Windows.Forms.DialogResult.OK : Me.Close()
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Snapshot taken as editing starts; the LostFocus handler compares the box against it.
    ''' </summary>
    Private Sub txtLongCondition_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLongCondition.GotFocus
        Dim sDetailedC As String = String.Empty
        Try


            ' save current multiline text
            msLongOldScript = txtLongCondition.Text
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Short-side snapshot, used the same way as the long one above.
    ''' </summary>
    Private Sub txtShortCondition_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtShortCondition.GotFocus
        Dim sDetailedC As String = String.Empty
        Try


            ' save current multiline text
            msShortOldScript = txtShortCondition.Text
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Typed edits reach the condition table only here. Text that differs from the snapshot only in
    ''' case or surrounding spaces changes nothing.
    ''' </summary>
    Private Sub txtLongCondition_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtLongCondition.LostFocus
        Dim sDetailedC As String = String.Empty
        Try


            ' lost focus, check multiline text changes
            EditCondition(msLongOldScript, txtLongCondition.Text, True)
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Commits typed short-side edits in the same way as the long side.
    ''' </summary>
    Private Sub txtShortCondition_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtShortCondition.LostFocus
        Dim sDetailedC As String = String.Empty
        Try


            ' lost focus, check multiline text changes
            EditCondition(msShortOldScript, txtShortCondition.Text, False)
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the snapshot from the box so the builder opens on the current text, and so the
    ''' builder's OK compares against that same text.
    ''' </summary>
    Private Sub cmdEditLong_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditLong.Click
        Dim sDetailedC As String = String.Empty
        Try


            Dim oFrm As New VTVBA110.frmFormulaBuilder

            ' query if the user changed the multiline textbox, update its actual script
            msLongOldScript = Me.txtLongCondition.Text
            InitializeFormulaBuilder(oFrm, True)
            ' The builder is modal. Its OK and Cancel handlers close it and detach themselves
            ' before ShowDialog returns, so Dispose follows a closed form.
            oFrm.ShowDialog()
            oFrm.Dispose()
            oFrm = Nothing
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    Private Sub cmdEditShort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditShort.Click
        Dim sDetailedC As String = String.Empty
        Try


            Dim oFrm As New VTVBA110.frmFormulaBuilder

            ' query if the user changed the multiline textbox, update its actual script
            msShortOldScript = Me.txtShortCondition.Text
            InitializeFormulaBuilder(oFrm, False)
            oFrm.ShowDialog()
            oFrm.Dispose()
            oFrm = Nothing
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Closes without validating, saving scripts or compiling, so none of the checks in
    ''' ValidateInput run on this path.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sDetailedC As String = String.Empty
        Try


            Me.Close()
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Edits the symbol and relative timeframe in a separate dialog. GetValues writes straight into
    ''' mnTimeFrame, then InitTimeFrame with enforced checks refreshes the label and the
    ''' higher-timeframe options. For example, moving from 0 to 2 enables the align and previous-bar
    ''' options and checks align, even if previous-bar had been chosen.
    ''' </summary>
    Private Sub cmdAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdvanced.Click
        Dim sDetailedC As String = String.Empty
        Try


            ' get symbol and time frame
            Dim frmAdv As frmSymbolTimeframe
            Dim sSymbol As String

            frmAdv = New frmSymbolTimeframe
            frmAdv.Initialize(txtSymbol.Text, mnTimeFrame)
            If frmAdv.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                ' The new timeframe must be in mnTimeFrame before InitTimeFrame runs, because
                ' UpdateTimeframesMethodUI reads the field and not its argument.
                frmAdv.GetValues(sSymbol, mnTimeFrame)
                Me.txtSymbol.Text = sSymbol
                Me.InitTimeFrame(mnTimeFrame, True)
            End If
            frmAdv.Dispose()

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' SetFields receives the filter grid, the key column Name, the filter table, the Enabled
    ''' column and the checkbox value.
    ''' </summary>
    Private Sub chkEnable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnable.Click
        Dim sDetailedC As String = String.Empty
        Try

            ' The Enabled flag decides which filters ValidateInput saves scripts for, so changing
            ' it flags a recompile.
            VelnoMex.CGrid.SetFields(tdbFilters, "Name", mdtFilters, "Enabled", chkEnable.Checked)
            Me.mbReCompile = True

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Does not set mbReCompile, because script saving ignores the Optimize flag. ValidateInput
    ''' reads the flag only for the authorization check.
    ''' </summary>
    Private Sub chkOptimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOptimize.Click
        Dim sDetailedC As String = String.Empty
        Try

            VelnoMex.CGrid.SetFields(tdbFilters, "Name", mdtFilters, "Optimize", chkOptimize.Checked)

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row under a generated unique name, then locates it in the Name-sorted view so the new
    ''' filter becomes the selection before its parameters and conditions are displayed.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        Dim sDetailedC As String = String.Empty
        Try


            Dim sFilterName As String
            Dim nIndex As Integer

            ' Taking the name before AddFilter matters: GetUniqueFilterName counts the rows
            ' already present.
            sFilterName = Me.GetUniqueFilterName
            Me.AddFilter(sFilterName)
            ' select the new filter
            nIndex = mdvFilters.Find(sFilterName)
            ' Selection is skipped when Find returns -1.
            If nIndex >= 0 Then Me.moGridFilters.SelectRow(nIndex)
            ' display parameters
            DisplayParameters()
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub


    ''' <summary>
    ''' Requires exactly one selected filter. On Yes the filter, its parameters and its conditions
    ''' are removed and the first row is selected. No and Cancel both leave everything unchanged.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim sDetailedC As String = String.Empty
        Try


            Dim nOption As MsgBoxResult
            Dim nRow As Integer
            Dim sFilterName As String

            ' Zero or several selected rows only produce a message; nothing is deleted.
            If tdbFilters.SelectedRows.Count > 1 Then
                MsgBox(TL("Select only 1 filter, which you want to delete."), MsgBoxStyle.OkOnly, TL("Too many filters selected"))
            ElseIf tdbFilters.SelectedRows.Count = 0 Then
                MsgBox(TL("Select a filter, which you want to delete."), MsgBoxStyle.OkOnly, TL("No filter selected"))
            Else
                nRow = tdbFilters.SelectedRows.Item(0)
                sFilterName = CStr(tdbFilters.Columns("Name").CellValue(nRow))
                nOption = MsgBox(TL("Do you want to delete filter '%1'?", sFilterName), MsgBoxStyle.YesNoCancel, TL("Delete filter?"))
                If nOption = MsgBoxResult.Yes Then
                    DeleteFilter(sFilterName)
                    ' Reselects the first row, and the following DisplayParameters resets the
                    ' parameter and condition views that DeleteFilter left filtered on the deleted
                    ' name.
                    Me.moGridFilters.SelectRow(0)
                    Me.DisplayParameters()
                End If
            End If

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same one-selection rule as filter deletion. DeleteParams limits the removal to
    ''' msCurrentFilterName, so parameters of the same name under other filters are untouched.
    ''' </summary>
    Private Sub cmdDelParam_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelParam.Click
        Dim sDetailedC As String = String.Empty
        Try


            Dim nOption As MsgBoxResult
            Dim nRow As Integer
            Dim sParameterName As String

            If tdbParameters.SelectedRows.Count > 1 Then
                MsgBox(TL("Select only 1 Parameter, which you want to delete."), MsgBoxStyle.OkOnly, TL("Too many Parameters selected"))
                ' An invalid selection also disables the button; moGridParameters_SelectionChanged
                ' enables it again when the selection changes.
                cmdDelParam.Enabled = False
            ElseIf tdbParameters.SelectedRows.Count = 0 Then
                MsgBox(TL("Select a Parameter, which you want to delete."), MsgBoxStyle.OkOnly, TL("No Parameter selected"))
                cmdDelParam.Enabled = False
            Else
                nRow = tdbParameters.SelectedRows.Item(0)
                sParameterName = CStr(tdbParameters.Columns("ParameterName").CellValue(nRow))
                nOption = MsgBox(TL("Do you want to delete parameter '%1'?", sParameterName), MsgBoxStyle.YesNoCancel, TL("Delete parameter?"))
                If nOption = MsgBoxResult.Yes Then
                    DeleteParams(sParameterName)
                    Me.DisplayParameters()
                End If
            End If

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' In read-only mode the OK button is relabelled and Cancel hidden. cmdOK_Click then returns
    ''' Cancel without validating anything.
    ''' </summary>
    Private Sub frmBlockFilter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sDetailedC As String = String.Empty
        Try


            If mbBlockReadOnly Then
                cmdOK.Text = ZenveLor.modLocalize.TL("Cancel")
                cmdCancel.Visible = False
            End If
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Each change of filter selection reloads the parameters, flags and condition text through
    ''' DisplayParameters.
    ''' </summary>
    Private Sub moGridFilters_SelectionChanged() Handles moGridFilters.SelectionChanged
        Dim sDetailedC As String = String.Empty
        Try


            DisplayParameters()
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Enables parameter deletion once the user picks a parameter, except when a delegate is set.
    ''' </summary>
    Private Sub moGridParameters_SelectionChanged() Handles moGridParameters.SelectionChanged
        Dim sDetailedC As String = String.Empty
        Try

            cmdDelParam.Enabled = mdelAddParam Is Nothing
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Any cell edit in the filter grid reloads the check boxes from the first selected row and
    ''' flags a recompile, since the Enabled column may have changed.
    ''' </summary>
    Private Sub tdbFilters_Change(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbFilters.Change
        Dim sDetailedC As String = String.Empty
        Try


            Me.cmdDelParam.Enabled = False
            Me.GetFlags()
            Me.mbReCompile = True  ' <-- this will be used to delete compile and determine if the BlockBuySell will need recalculation its signals
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' A right click opens the add, delete and rename menu, and only in normal mode. The
    ''' left-button handling in moGridFilters.MouseDown runs first for every click.
    ''' </summary>
    Private Sub tdbFilters_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbFilters.MouseDown
        Dim sDetailedC As String = String.Empty
        Try


            ' Passed on before the right-button test, so a right click also goes through the grid
            ' wrapper's handling.
            Me.moGridFilters.MouseDown(sender, e)

            If e.Button = Windows.Forms.MouseButtons.Right Then

                If mdelAddParam IsNot Nothing Then
                    'right clicking is disabled when this dialog is used to add a new
                    'strategy finder block.
                    Exit Sub
                End If

                ' Menu handlers are attached only while this popup is open and removed afterwards,
                ' so each menu showing carries one set of handlers and a click cannot run twice.
                AddHandler mnuAddFilter.Click, AddressOf RightClickAddFilter
                AddHandler mnuDelFilter.Click, AddressOf RightClickDelFilter
                AddHandler mnuRename.Click, AddressOf RightClickRename

                If tdbFilters.SelectedRows.Count = 0 Then
                    mnuDelFilter.Enabled = False
                    mnuRename.Enabled = False
                Else
                    mnuDelFilter.Enabled = (mdelAddParam Is Nothing)
                    mnuRename.Enabled = (mdelAddParam Is Nothing)
                End If

                ' show filter menu
                mnuPopup.Show(tdbFilters, New Point(e.X, e.Y))

                ' goProcess.DoEvents runs while the handlers are still attached, so a menu click
                ' processed there still reaches them.
                goProcess.DoEvents(False)

                RemoveHandler mnuAddFilter.Click, AddressOf RightClickAddFilter
                RemoveHandler mnuDelFilter.Click, AddressOf RightClickDelFilter
                RemoveHandler mnuRename.Click, AddressOf RightClickRename
            End If

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' A header click passes -1 to SelectRow on the filter grid wrapper.
    ''' </summary>
    Private Sub ttdbFilters_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbFilters.HeadClick
        Dim sDetailedC As String = String.Empty
        Try


            Me.moGridFilters.SelectRow(-1)

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' In normal mode ValidateGridData checks the typed text against the column's DataType in
    ''' mdtFilters, and on failure the cell text is put back to the old value. When a delegate is
    ''' set, every edit is cancelled.
    ''' </summary>
    Private Sub tdbFilters_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbFilters.BeforeColUpdate
        Dim sDetailedC As String = String.Empty
        Try


            Dim sCol As String

            sCol = e.Column.DataColumn.DataField

            If mdelAddParam Is Nothing Then
                If Not VelnoMex.CGrid.ValidateGridData(e, mdtFilters.Columns(sCol).DataType, tdbFilters.Columns(e.ColIndex).Text) Then
                    tdbFilters.Columns(e.ColIndex).Text = CStr(e.OldValue)
                    Exit Sub
                End If
            Else
                ' In this mode the edit is cancelled first; only a click on the Enabled column is
                ' reported.
                e.Cancel = True
                Dim sFilterName As String
                sFilterName = tdbFilters.Columns("Filter").Text

                If StrComp(e.Column.Name, "Enabled", vbTextCompare) = 0 Then
                    ' Reports the filter's Enabled column as a boolean parameter; the path array
                    ' carries Nothing in its first two slots, then the filter name and the column
                    ' name.
                    mdelAddParam(New String() {Nothing, Nothing, sFilterName, "Enabled"}, ZenveLor.enuFieldType.enuFieldTypeBoolean, True, -1, 0, 1)
                End If

            End If

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Three checks run in order, each reached only if the one before passed: the data type check,
    ''' the numeric limit check with a message, then CheckIterations on the row's max, min and
    ''' increment. Any failure restores the old text. When a delegate is set, every edit is
    ''' cancelled.
    ''' </summary>
    Private Sub tdbParameters_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbParameters.BeforeColUpdate
        Dim sDetailedC As String = String.Empty
        Try


            Dim sCol As String

            sCol = e.Column.DataColumn.DataField

            If mdelAddParam Is Nothing Then
                ' A type failure restores the old text without a message.
                If VelnoMex.CGrid.ValidateGridData(e, mdtParameters.Columns(sCol).DataType, tdbParameters.Columns(e.ColIndex).Text) = False Then
                    tdbParameters.Columns(e.ColIndex).Text = CStr(e.OldValue)
                Else
                    If Not CBlockFilter.CheckLimitsOfParameters(tdbParameters.Columns(e.ColIndex).Text, True) Then
                        MsgBox(TL("'%1' is not a valid numeric value for '%2'.", tdbParameters.Columns(e.ColIndex).Text, sCol), MsgBoxStyle.OkOnly, TL("Invalid Data"))
                        tdbParameters.Columns(e.ColIndex).Text = CStr(e.OldValue)
                    Else
                        ' Reads max, min and increment from the current row's cell text and
                        ' converts them with CSng, so all three cells must hold numbers at this
                        ' point.
                        If CBlockFilter.CheckIterations(CSng(tdbParameters.Columns("Max Value").Text), CSng(tdbParameters.Columns("Min Value").Text), CSng(tdbParameters.Columns("Increment").Text)) = False Then
                            tdbParameters.Columns(e.ColIndex).Text = CStr(e.OldValue)
                        End If
                    End If
                End If
            Else
                e.Cancel = True
            End If

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only when a delegate is set and exactly one filter is selected: the clicked parameter's
    ''' default value is reported through the delegate as a single-typed strategy finder parameter.
    ''' </summary>
    Private Sub tdbParameters_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbParameters.MouseUp
        Dim sDetailedC As String = String.Empty
        Try


            If mdelAddParam Is Nothing Then Exit Sub
            ' With zero or several selected filters there is no single filter to name, so nothing
            ' is reported.
            If tdbFilters.SelectedRows.Count <> 1 Then Exit Sub

            Dim nRow As Integer
            Dim sFilterName As String
            Dim sParameterName As String

            nRow = tdbFilters.SelectedRows.Item(0)
            sFilterName = CStr(tdbFilters.Columns("Name").CellValue(nRow))
            sParameterName = CStr(tdbParameters.Columns("Parameter").CellValue(tdbParameters.Row))

            ' Path array: two Nothing slots, then the filter name, the parameter name and the
            ' Default field.
            mdelAddParam(New String() {Nothing, Nothing, sFilterName, sParameterName, "Default"}, ZenveLor.enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before the form is used, because DisplayParameters and the grid handlers depend on
    ''' the views and grid wrappers it creates. The three tables are held by reference, so the
    ''' caller's tables see every change made here. Grids, then timeframe UI, then data views are
    ''' set up in that order, since InitData selects a row through the wrapper that InitGrids
    ''' creates.
    ''' </summary>
    Public Sub Initialize(ByVal sPath As String, ByVal sUniqueID As String, ByVal dtFilters As DataTable, ByVal dtParameters As DataTable, ByVal dtConditions As DataTable, ByVal nFilterMethod As CBlockFilter.enuFilterMethod, ByVal fFilterPct As Single, ByVal sSymbol As String, ByVal nTimeFrame As Integer, ByVal nHigherTimeframesMethod As enuHigherTimeframesMethod, ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, ByVal bReversingSignals As Boolean, ByVal nOptimizeBy As enuCalculationType, ByVal sNameRoot As String, ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        ' Stored first because later steps read it to choose cursors and enabled states.
        mdelAddParam = delAddParam

        msPath = sPath
        msUniqueID = sUniqueID
        'initialize Datatable
        mdtFilters = dtFilters
        mdtParameters = dtParameters
        mdtConditions = dtConditions
        ' initialize symbol and time frame
        txtSymbol.Text = sSymbol
        mnTimeFrame = nTimeFrame
        msNameRoot = sNameRoot

        ' Set around the option button setup so that checking forming bar here raises no warning.
        mbUISetProgrammatic = True

        If mdelAddParam IsNot Nothing Then
            tdbFilters.Cursor = Cursors.Hand
            tdbParameters.Cursor = Cursors.Hand
        End If

        ' initialize consensus control values
        Me.txtFilterPct.Text = (100 * fFilterPct).ToString

        ' A method outside these three cases leaves all consensus options as designed.
        Select Case nFilterMethod
            Case CBlockFilter.enuFilterMethod.enuAny : Me.optAny.Checked = True
            Case CBlockFilter.enuFilterMethod.enuAll : Me.optAll.Checked = True
            Case CBlockFilter.enuFilterMethod.enuPercent : Me.optPercent.Checked = True
        End Select

        ' At most one of the three options matches the stored method. InitTimeFrame below can
        ' still change the choice for the current timeframe.
        optAlignHigherTimeframes.Checked = (nHigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign)
        optUsePreviousFullBar.Checked = (nHigherTimeframesMethod = enuHigherTimeframesMethod.enuUsePreviousBar)
        optFormingBar.Checked = (nHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar)
        fraHigherTimeframes.Visible = True

        Me.InitGrids()
        ' Runs without enforced checks so a stored choice is kept. The only change it can make is
        ' to switch an align or previous-bar choice to forming bar when the timeframe is 0 or
        ' below.
        Me.InitTimeFrame(nTimeFrame, False)
        Me.InitData()

        ctlOptimization.Initialize(oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy, Nothing)

        ' Without the advanced strategies right, the advanced button, the optimize box and both
        ' grids' Optimize columns are disabled. ValidateInput also rejects any Optimize flag in
        ' this case.
        If Not goSecurity.AuthorizedRunAdvancedStrategies Then
            cmdAdvanced.Enabled = False
            chkOptimize.Enabled = False
            VelnoMex.CGrid.DisableColumn(tdbFilters, "Optimize")
            VelnoMex.CGrid.DisableColumn(tdbParameters, "Optimize")
        End If

        ' With a delegate, every control that changes data is disabled. The grids stay active so
        ' that their clicks can be forwarded.
        If delAddParam IsNot Nothing Then
            chkEnable.Enabled = False
            chkOptimize.Enabled = False
            cmdAdd.Enabled = False
            cmdAddParam.Enabled = False
            cmdDelete.Enabled = False
            cmdDelParam.Enabled = False
            fraConditions.Enabled = False
            fraConfirmation.Enabled = False
            fraFilterConsensus.Enabled = False
            ctlOptimization.Enabled = False
        End If

        ' Cleared only at the end, after every option button has been set.
        mbUISetProgrammatic = False

    End Sub

    ''' <summary>
    ''' Shows the relative timeframe in three forms chosen by sign. The positive format adds a plus
    ''' sign; the negative format adds none because the value already carries its minus.
    ''' </summary>
    Private Sub InitTimeFrame(ByVal nTimeFrame As Integer, ByVal bEnforceChecks As Boolean)
        If nTimeFrame = 0 Then
            txtTimeFrame.Text = ZenveLor.modLocalize.TL("Current")
        ElseIf nTimeFrame > 0 Then
            txtTimeFrame.Text = ZenveLor.modLocalize.TL("Current +%1", nTimeFrame)
        Else
            txtTimeFrame.Text = ZenveLor.modLocalize.TL("Current %1", nTimeFrame)
        End If

        ' UpdateTimeframesMethodUI reads mnTimeFrame, so callers set that field before calling
        ' here.
        UpdateTimeframesMethodUI(bEnforceChecks)
    End Sub

    ''' <summary>
    ''' Sets up both grids, applies saved layouts from the ini section that frmBlockFilter_Closed
    ''' writes, and creates the wrappers whose events the handlers above receive.
    ''' </summary>
    Private Sub InitGrids()
        Dim oIni As VelnoMex.CIni
        Dim anFilterWidth() As Integer
        Dim anConditionWidth() As Integer

        oIni = New VelnoMex.CIni(msPath, msUniqueID)
        ' Default widths handed to LoadGrid: four for the filter grid and six for the parameter
        ' grid.
        anFilterWidth = New Integer() {55, 55, 70, 1}
        anConditionWidth = New Integer() {130, 32, 32, 32, 32, 40}

        ' initialize grids
        VelnoMex.CGrid.InitGrid(Me.tdbFilters)
        VelnoMex.CGrid.InitGrid(Me.tdbParameters)

        ' load sizing if any
        VelnoMex.CGrid.LoadGrid(oIni, tdbFilters, anFilterWidth)
        VelnoMex.CGrid.LoadGrid(oIni, tdbParameters, anConditionWidth)

        ' initialize grid manager
        Me.moGridFilters = New VelnoMex.CGrid(Me.tdbFilters, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectSimple, True)
        Me.moGridParameters = New VelnoMex.CGrid(Me.tdbParameters, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectExtended, False)

        ' lock and hide fields
        Me.tdbFilters.Splits(0).DisplayColumns("Name").Locked = True
        Me.tdbFilters.Splits(0).DisplayColumns("FilterBaseName").Visible = False
        Me.tdbParameters.Splits(0).DisplayColumns("Parameter").Locked = True

        ' clean-up
        oIni.Dispose()
        oIni = Nothing
    End Sub

    ''' <summary>
    ''' Creates the three sorted views, binds two of them to the grids, then selects the first
    ''' filter so the panels show data from the start.
    ''' </summary>
    Private Sub InitData()
        ' initialize data views

        mdvFilters = New DataView(Me.mdtFilters)
        ' The Name sort is what lets mdvFilters.Find return a row index.
        mdvFilters.Sort = "Name"
        Me.tdbFilters.SetDataBinding(mdvFilters, "", True)

        mdvParameters = New DataView(Me.mdtParameters)
        mdvParameters.Sort = "Name, ParameterName"
        Me.tdbParameters.SetDataBinding(mdvParameters, "", True)

        ' Not bound to a grid; it only feeds the condition boxes.
        mdvConditions = New DataView(Me.mdtConditions)
        mdvConditions.Sort = "Name"

        ' set default row
        Me.moGridFilters.SelectRow(0)

        ' With an empty filter table there is no row to select, so DisplayParameters is called
        ' directly and the condition area ends up disabled.
        If mdtFilters.Rows.Count = 0 Then
            Me.DisplayParameters()
        End If

    End Sub

    ''' <summary>
    ''' Reads back every setting except the tables, which the caller already shares. It assumes the
    ''' percentage text is numeric, which ValidateInput checks before OK is allowed.
    ''' </summary>
    Public Sub GetValues(ByRef nFilterMethod As CBlockFilter.enuFilterMethod, ByRef fFilterPct As Single, ByRef sSymbol As String, ByRef nTimeFrame As Integer, ByRef oStopNBar As CStopBase, ByRef oStopNPP As CStopBase, ByRef bReversingSignals As Boolean, ByRef nOptimizeBy As enuCalculationType, ByRef nHigherTimeframesMethod As enuHigherTimeframesMethod)
        ' Select Case True takes the first checked option; with none checked, nFilterMethod keeps
        ' its incoming value.
        Select Case True
            Case Me.optAny.Checked : nFilterMethod = CBlockFilter.enuFilterMethod.enuAny
            Case Me.optAll.Checked : nFilterMethod = CBlockFilter.enuFilterMethod.enuAll
            Case Me.optPercent.Checked : nFilterMethod = CBlockFilter.enuFilterMethod.enuPercent
        End Select

        If optAlignHigherTimeframes.Checked Then
            nHigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign
        ElseIf optUsePreviousFullBar.Checked Then
            nHigherTimeframesMethod = enuHigherTimeframesMethod.enuUsePreviousBar
        Else
            nHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar
        End If

        ' Example: a text of 75 gives 0.75.
        fFilterPct = CSng(Me.txtFilterPct.Text) / 100
        sSymbol = Trim(Me.txtSymbol.Text)
        nTimeFrame = mnTimeFrame

        ctlOptimization.GetValues(oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy)
    End Sub

    ''' <summary>
    ''' Order matters: first the percentage and authorization checks, then the name root's scripts
    ''' are cleaned and every enabled filter's conditions are saved again, then the compile. Saving
    ''' happens even when no compile is flagged. Returning False at any check leaves the form open.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        mbReCompiled = False
        'validate %
        If IsNumeric(txtFilterPct.Text) = False Then
            MsgBox(ZenveLor.modLocalize.TL("The consensus percentage needs to be a numeric value!"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Invalid consensus value"))
            Return False
        End If

        Dim bHadOptimize As Boolean
        ' Example: 75 gives 0.75 and passes, 120 gives 1.2 and is rejected; 0 and 100 are both
        ' accepted.
        Dim fPct As Single = (CSng(txtFilterPct.Text) / 100)

        ' Checked after IsNumeric, so the CSng conversion above never sees text that IsNumeric
        ' rejects.
        If fPct < 0 Or fPct > 1 Then
            MsgBox(ZenveLor.modLocalize.TL("The consensus percentage needs to be between 0% and 100%!"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Invalid consensus value"))
            Return False
        End If

        Dim j As Integer
        Dim sErrMsg As String
        Dim sQueriedErrorList As String = String.Empty
        Dim vFilesHavingErrors As VTVBA110.CIDE.VBAErrorMsg()

        ' Reads the sorted view, which by default shows only current rows, so deleted filters are
        ' not counted.
        If goSecurity.AuthorizedRunAdvancedStrategies = False Then    'Check code level
            'NOT Licensed
            For j = 0 To mdvFilters.Count - 1
                If CBool(mdvFilters(j)("Optimize")) Then
                    bHadOptimize = True
                End If
            Next
            If bHadOptimize Then
                MsgBox(ZenveLor.modLocalize.TL("You're not authorized to optimize filter parameters. This block is disabled!"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Not Authorized"))
                Return False
            End If
        End If

        ' The project name is msPath's file name without extension; the same name is used for
        ' cleanup, saving and compiling.
        Dim sProjName As String = System.IO.Path.GetFileNameWithoutExtension(msPath)
        CBlockFilter.CleanPartCollection(msNameRoot)
        ' CleanPartCollection and DeleteScriptsOfThisBlock receive the name root before any
        ' filter's scripts are saved again.
        CStrategyManager.DeleteScriptsOfThisBlock(sProjName, VTVBA110.CIDE.ScriptNameFix(msNameRoot))

        'SAVING SCRIPTS OF THE CONDITIONS
        For j = 0 To mdtFilters.Rows.Count - 1
            ' Deleted rows are skipped because reading fields of a deleted DataRow throws.
            ' Disabled filters get no script.
            If mdtFilters.Rows(j).RowState <> DataRowState.Deleted Then
                If CBool(mdtFilters.Rows(j)("Enabled")) Then
                    ' Condition rows come through the table's Conditions relation, not through
                    ' mdvConditions, so that view's current RowFilter has no effect here.
                    SaveFilterConditions(CStr(mdtFilters.Rows(j)("Name")), mdtFilters.Rows(j).GetChildRows("Conditions"))
                End If
            End If
        Next

        ' Compiles only when something changed since the last accepted compile.
        If mbReCompile Then
            VTVBA110.CIDE.GetInstance.Compile(ZenveLor.enuVBACompileProject.enuCompileStrategies, sProjName, False, False, False, True, Date.MinValue, sQueriedErrorList)

            ' A Nothing, empty or blank error list counts as success.
            If Not (sQueriedErrorList Is Nothing OrElse sQueriedErrorList.Trim.Length = 0) Then    'It has some errors
                vFilesHavingErrors = VTVBA110.CIDE.GetFailedFileVBAErrorMsg(sQueriedErrorList)

                'Get the error description for all failed files
                sErrMsg = VTVBA110.CIDE.ConvertErrorMsgIntoString(vFilesHavingErrors, False, True, "Filter")

                ' Answering No deletes the failing scripts and their entries and returns False
                ' with mbReCompile still set, so the next OK compiles again. Yes falls through and
                ' marks the compile done.
                If MsgBox(ZenveLor.modLocalize.TL("The following files have compiling errors: %1 Do you still want to save them?", vbNewLine & sErrMsg & vbNewLine), MsgBoxStyle.YesNo, ZenveLor.modLocalize.TL("Compile errors")) = MsgBoxResult.No Then
                    'Delete failed files
                    VTVBA110.CIDE.DeleteFailedScripts(vFilesHavingErrors, ZenveLor.enumVBAScriptType.enuFilter, sProjName)
                    CBlockFilter.CleanPartCollection(vFilesHavingErrors, msNameRoot)
                    Return False
                End If
            End If
            ' Cleared only after an accepted compile, so a declined one is retried.
            mbReCompile = False
            mbReCompiled = True
        End If

        ' Even after a successful compile the optimization control can still reject the input.
        Return ctlOptimization.ValidateInput
    End Function

    ''' <summary>
    ''' Turns each condition row of one filter into one script, long or short according to its bLong
    ''' flag.
    ''' </summary>
    Private Sub SaveFilterConditions(ByVal sFilterName As String, ByVal oRows() As DataRow)
        Dim i As Integer

        For i = 0 To oRows.Length - 1
            ' The bLong flag picks the _Long or _Short script name inside SaveCondition.
            If CBool(oRows(i)("bLong")) Then
                SaveCondition(True, CStr(oRows(i)("Expression")), sFilterName)
            Else
                SaveCondition(False, CStr(oRows(i)("Expression")), sFilterName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Central refresh after any selection change. With exactly one selected filter it records
    ''' msCurrentFilterName, limits the parameter view to that filter and reloads the flags and
    ''' condition text. With zero or several, no parameters are shown and the condition area is
    ''' disabled.
    ''' </summary>
    Private Sub DisplayParameters()
        ' Returns before Initialize has set msUniqueID, when the views do not exist yet.
        If Len(msUniqueID) = 0 Then Exit Sub
        Dim nRow As Integer
        Dim sFilterName As String

        ' show all parameters for the selected filter
        If tdbFilters.SelectedRows.Count = 1 Then
            ' The first selected grid row gives the filter name through the Filter column's cell
            ' text.
            nRow = tdbFilters.SelectedRows.Item(0)
            sFilterName = tdbFilters.Columns("Filter").CellText(nRow)
            msCurrentFilterName = sFilterName
            'filter the list of param with the filter name
            mdvParameters.RowFilter = "Name='" & VelnoMex.modDBUtils.SQLFixup(sFilterName) & "'"
            ' Adding a parameter needs a current filter, and is never allowed when a delegate is
            ' set.
            cmdAddParam.Enabled = (mdelAddParam Is Nothing)
            cmdDelParam.Enabled = False

            ' Delete is enabled only for a single selected parameter whose index lies inside the
            ' newly filtered view.
            If tdbParameters.SelectedRows.Count = 1 Then
                nRow = tdbParameters.SelectedRows.Item(0)
                If nRow < mdvParameters.Count Then
                    cmdDelParam.Enabled = (mdelAddParam Is Nothing)
                End If
            End If

            ' Flags and conditions are loaded after msCurrentFilterName is set, because condition
            ' edits rely on that name.
            Me.GetFlags()               'enabled & optimize flags
            Me.GetCondition(sFilterName)
        Else
            mdvParameters.RowFilter = "Name=''"
            cmdAddParam.Enabled = False
            cmdDelParam.Enabled = False
            Me.DisableCondition()
        End If
    End Sub

    ''' <summary>
    ''' Clears both boxes, then fills them from this filter's condition rows and resets the
    ''' snapshots, so a filter with no long row shows an empty long box. Any error is passed on to
    ''' the caller, and the lock is released in Finally either way.
    ''' </summary>
    Private Sub GetCondition(ByVal sFilterName As String)
        Try
            ' mbConditionLock stays true while the boxes are being loaded.
            mbConditionLock = True
            Dim i As Integer

            ' Narrows the shared view to this filter; AddCondition and DeleteCondition set the
            ' same filter again before they use it.
            mdvConditions.RowFilter = "Name='" & VelnoMex.modDBUtils.SQLFixup(sFilterName) & "'"
            ' enable the controls
            txtShortCondition.ReadOnly = False
            txtLongCondition.ReadOnly = False
            txtShortCondition.Text = ""
            txtLongCondition.Text = ""
            cmdEditLong.Enabled = True
            cmdEditShort.Enabled = True
            CtlLibraryLong.Enabled = True
            CtlLibraryShort.Enabled = True

            cmdDelete.Enabled = (mdelAddParam Is Nothing)

            ' If several rows existed for one side, the last one would be the one shown.
            ' AddCondition keeps a single row per side.
            For i = 0 To mdvConditions.Count - 1
                If CBool(mdvConditions(i)("bLong")) Then
                    txtLongCondition.Text = CStr(mdvConditions(i)("Expression"))
                    msLongOldScript = txtLongCondition.Text
                Else
                    txtShortCondition.Text = CStr(mdvConditions(i)("Expression"))
                    msShortOldScript = txtShortCondition.Text
                End If
            Next i

        Catch ex As Exception
            Throw ex
        Finally
            mbConditionLock = False
        End Try
    End Sub

    ''' <summary>
    ''' Makes both condition boxes read-only and empty, and turns off the edit, library and delete
    ''' buttons, for when no single filter is selected.
    ''' </summary>
    Private Sub DisableCondition()
        Me.cmdEditLong.Enabled = False
        Me.cmdEditShort.Enabled = False
        Me.CtlLibraryLong.Enabled = False
        Me.CtlLibraryShort.Enabled = False
        Me.cmdDelete.Enabled = False
        Me.txtLongCondition.ReadOnly = True
        Me.txtShortCondition.ReadOnly = True
        Me.txtLongCondition.Text = ""
        Me.txtShortCondition.Text = ""
    End Sub

    ''' <summary>
    ''' Uses the first selected row; with none selected, both check boxes keep their current state.
    ''' The cell text goes through CBool, so it must be a boolean form.
    ''' </summary>
    Private Sub GetFlags()
        If tdbFilters.SelectedRows.Count > 0 Then
            Dim nRow As Integer

            nRow = tdbFilters.SelectedRows.Item(0)
            chkEnable.Checked = CBool(tdbFilters.Columns("Enabled").CellText(nRow))
            chkOptimize.Checked = CBool(tdbFilters.Columns("Optimize").CellText(nRow))
        End If
    End Sub

    ''' <summary>
    ''' New filters start enabled and not optimized. AddNew and EndEdit on a fresh view commit the
    ''' row straight into mdtFilters.
    ''' </summary>
    Private Sub AddFilter(ByVal sNewName As String)
        Dim dvFilters As New DataView(Me.mdtFilters)
        Dim dvParameters As New DataView(Me.mdtParameters)
        Dim drv As DataRowView

        ' add new row to filter table
        drv = dvFilters.AddNew
        ' The name comes from GetUniqueFilterName, which guarantees it is not already a key in the
        ' table.
        drv.Item("Name") = sNewName
        drv.Item("Enabled") = True
        drv.Item("Optimize") = False
        drv.EndEdit()
    End Sub

    ''' <summary>
    ''' Appends one parameter row for the filter named in tParam, using the dialog's minimum,
    ''' maximum, increment and default.
    ''' </summary>
    Private Sub AddParameter(ByVal tParam As CBlockFilter.FilterParameters)
        Dim dvParameters As New DataView(Me.mdtParameters)
        Dim drv As DataRowView

        ' add new row to parameters table
        drv = dvParameters.AddNew
        drv.Item("Name") = tParam.sFilterName
        ' New parameters start flagged for optimization.
        drv.Item("Optimize") = True
        drv.Item("ParameterName") = tParam.sName
        drv.Item("MinValue") = tParam.fMin
        drv.Item("MaxValue") = tParam.fMax
        drv.Item("Increment") = tParam.fIncrement
        drv.Item("DefaultValue") = tParam.fDefault
        drv.EndEdit()
    End Sub

    ''' <summary>
    ''' Deletes only when exactly one row carries the name. The shared parameter and condition views
    ''' are reused to remove dependent rows and are left filtered on this name, which
    ''' DisplayParameters resets in cmdDelete_Click.
    ''' </summary>
    Private Sub DeleteFilter(ByVal sName As String)
        Dim dv As DataView
        ' delete the selected filter and all other reference to it
        dv = New DataView(Me.mdtFilters)
        dv.RowFilter = "Name = '" & VelnoMex.modDBUtils.SQLFixup(sName) & "'"
        If dv.Count = 1 Then
            dv.Item(0).Delete()
            ' delete reference in mdvParameters
            mdvParameters.RowFilter = "Name = '" & VelnoMex.modDBUtils.SQLFixup(sName) & "'"
            ' Each Delete(0) removes the row from the filtered view, so the count shrinks and the
            ' loop ends when none remain.
            While (mdvParameters.Count > 0)
                mdvParameters.Delete(0)
            End While
            ' delete references in mdvConditions
            mdvConditions.RowFilter = "Name = '" & VelnoMex.modDBUtils.SQLFixup(sName) & "'"
            While (mdvConditions.Count > 0)
                mdvConditions.Delete(0)
            End While
            ' Set only when a filter was actually removed; no match leaves everything unchanged.
            Me.mbReCompile = True
        End If
    End Sub

    ''' <summary>
    ''' Matches on both the current filter and the parameter name, since parameter names can repeat
    ''' across filters. Nothing happens unless exactly one row matches.
    ''' </summary>
    Private Sub DeleteParams(ByVal sName As String)
        Dim dv As DataView
        ' delete the selected parameter
        dv = New DataView(Me.mdtParameters)
        dv.RowFilter = "Name ='" & VelnoMex.modDBUtils.SQLFixup(msCurrentFilterName) & "' And ParameterName ='" & VelnoMex.modDBUtils.SQLFixup(sName) & "'"

        If dv.Count = 1 Then
            dv.Item(0).Delete()
        End If
    End Sub

    ''' <summary>
    ''' Turns off the condition edit and library buttons, both parameter buttons and filter deletion
    ''' together.
    ''' </summary>
    Private Sub DisableControls()
        ' disable all buttons
        Me.cmdEditLong.Enabled = False
        Me.cmdEditShort.Enabled = False
        Me.CtlLibraryLong.Enabled = False
        Me.CtlLibraryShort.Enabled = False
        Me.cmdAddParam.Enabled = False
        Me.cmdDelParam.Enabled = False

        Me.cmdDelete.Enabled = False
    End Sub
    ''' <summary>
    ''' Compares old and new text trimmed and without regard to case; for example "rsi() " against
    ''' "RSI()" counts as unchanged and does nothing. Any real change sets mbReCompile. Blank new
    ''' text removes that side's condition row, and other text replaces it.
    ''' </summary>
    Private Sub EditCondition(ByVal sOldScript As String, ByVal sNewScript As String, ByVal bLong As Boolean)
        ' A missing snapshot is treated as an empty string, so a first condition counts as a
        ' change.
        If sOldScript Is Nothing Then sOldScript = ""

        If StrComp(sOldScript.Trim, sNewScript.Trim, CompareMethod.Text) <> 0 Then
            mbReCompile = True
            If sNewScript Is Nothing OrElse sNewScript.Trim.Length = 0 Then
                ' delete condition
                DeleteCondition(bLong)
            Else
                ' add a rule to the new condition or change existing one
                AddCondition(bLong, sNewScript)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the first existing row for this side of the current filter, then appends a new one.
    ''' Replacing the row instead of editing it keeps at most one row per side.
    ''' </summary>
    Private Sub AddCondition(ByVal bLong As Boolean, ByVal sScript As String)
        mdvConditions.RowFilter = "Name ='" & VelnoMex.modDBUtils.SQLFixup(msCurrentFilterName) & "'"
        Dim i As Integer
        ' Only the first matching row is removed before Exit For.
        For i = 0 To mdvConditions.Count - 1
            If CBool(mdvConditions.Item(i).Item("bLong")) Then
                If bLong Then
                    mdvConditions.Item(i).Delete()
                    Exit For
                End If
            Else
                If Not bLong Then
                    mdvConditions.Item(i).Delete()
                    Exit For
                End If
            End If
        Next i
        ' The new row is appended whether or not an old one was found, so a first condition for a
        ' side is created here too.
        AddANewConditionRow(bLong, sScript)
    End Sub

    ''' <summary>
    ''' Sets the row's Name explicitly to msCurrentFilterName, so the new row belongs to that filter
    ''' whatever the view's RowFilter is.
    ''' </summary>
    Private Sub AddANewConditionRow(ByVal bLong As Boolean, ByVal sScript As String)
        Dim drv As DataRowView

        ' add new row to condition table
        drv = mdvConditions.AddNew
        drv.Item("Name") = msCurrentFilterName
        drv.Item("bLong") = bLong
        drv.Item("Expression") = sScript
        drv.EndEdit()
    End Sub

    ''' <summary>
    ''' Builds the script name as name root plus filter name, passed through ScriptNameFix and
    ''' trimmed, with _Long or _Short appended. Then the filter's parameters are sorted, turned
    ''' together with their defaults into a parameter string for the script, and the script is saved
    ''' to the project named by msPath.
    ''' </summary>
    Private Sub SaveCondition(ByVal bLong As Boolean, ByVal sScript As String, ByVal sFilterName As String)
        Dim sScriptName As String
        Dim atParams() As CBlockFilter.FilterParameters
        Dim oRows() As DataRow
        ' An empty filter name falls back to the current selection.
        If sFilterName Is Nothing OrElse sFilterName.Length = 0 Then
            sFilterName = msCurrentFilterName
        End If
        sScriptName = msNameRoot & sFilterName
        sScriptName = VTVBA110.CIDE.ScriptNameFix(sScriptName).Trim
        If bLong Then
            sScriptName &= "_Long"
        Else
            sScriptName &= "_Short"
        End If

        ' An empty or Nothing script saves nothing, although the name has already been built.
        If sScript Is Nothing Then Exit Sub
        If sScript.Length = 0 Then Exit Sub

        ' Sort and get Parameters with their default value
        Dim sParamString As String
        Dim sFilter As String = "Name ='" & VelnoMex.modDBUtils.SQLFixup(sFilterName) & "'"
        ' Select takes rows from the table itself, so a RowFilter on mdvParameters has no effect
        ' here.
        oRows = mdtParameters.Select(sFilter)

        'Sort the oRows
        Array.Sort(oRows, New CBlockFilter.ParameterComparator())
        ' Sorting with ParameterComparator first puts the parameters in a set order before their
        ' defaults are read.
        atParams = CBlockFilter.LoadParamsNameWithDefaultValues(oRows)

        'Add the parameters with their default values
        sParamString = CBlockFilter.AddParametersIntoScript(atParams, sScript)

        ' Text starting with an apostrophe, the Visual Basic comment mark, is not saved.
        If Not sScript.StartsWith("'") Then
            CBlockFilter.SaveScript(sScriptName, sScript, sParamString, enumVBAScriptType.enuFilter, System.IO.Path.GetFileNameWithoutExtension(msPath), True, bLong)
        End If
    End Sub

    ''' <summary>
    ''' Removes the first row for the chosen side of the current filter; the other side's row stays.
    ''' </summary>
    Private Sub DeleteCondition(ByVal bLong As Boolean)
        Dim i As Integer
        mdvConditions.RowFilter = "Name ='" & VelnoMex.modDBUtils.SQLFixup(msCurrentFilterName) & "'"
        For i = 0 To mdvConditions.Count - 1
            If bLong Then
                If CBool(mdvConditions.Item(i).Item("bLong")) Then
                    mdvConditions.Item(i).Delete()
                    Exit For
                End If
            Else
                If Not CBool(mdvConditions.Item(i).Item("bLong")) Then
                    mdvConditions.Item(i).Delete()
                    Exit For
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Starts at the row count and counts up until Rows.Find reports no match. For example, with
    ''' Filter0, Filter1 and Filter2 present it returns Filter3 on the first try; if Filter3 also
    ''' existed it would try Filter4.
    ''' </summary>
    Private Function GetUniqueFilterName() As String
        Dim sName As String
        Dim i As Integer

        i = mdtFilters.Rows.Count
        sName = "Filter" & CStr(i)
        ' Rows.Find searches by the table's primary key, so the result is unique only when that
        ' key is the Name column.
        Do While Not mdtFilters.Rows.Find(sName) Is Nothing
            i = i + 1
            sName = "Filter" & CStr(i)
        Loop

        GetUniqueFilterName = sName
    End Function

    ''' <summary>
    ''' Align and previous-bar modes need a higher timeframe, so they are enabled only when
    ''' mnTimeFrame is above 0. If either is checked with 0 or below, forming bar is chosen instead.
    ''' With enforced checks and a positive timeframe, align is forced on.
    ''' </summary>
    Private Sub UpdateTimeframesMethodUI(ByVal bEnforceChecks As Boolean)
        optAlignHigherTimeframes.Enabled = (mnTimeFrame > 0)
        optUsePreviousFullBar.Enabled = (mnTimeFrame > 0)

        ' Example: timeframe -1 with align checked switches to forming bar whatever bEnforceChecks
        ' is.
        If (optAlignHigherTimeframes.Checked OrElse optUsePreviousFullBar.Checked) AndAlso mnTimeFrame <= 0 Then
            optFormingBar.Checked = True
        ElseIf bEnforceChecks AndAlso mnTimeFrame > 0 Then
            optAlignHigherTimeframes.Checked = True
        End If
    End Sub


    ''' <summary>
    ''' Builds and shows the named formula menu for the long side.
    ''' </summary>
    Private Sub ctlLibraryLong_DropdownClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CtlLibraryLong.DropdownClick
        Dim sDetailedC As String = String.Empty
        Try

            HandleClickDropDown(True)
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds and shows the named formula menu for the short side.
    ''' </summary>
    Private Sub ctlLibraryShort_DropdownClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CtlLibraryShort.DropdownClick
        Dim sDetailedC As String = String.Empty
        Try

            HandleClickDropDown(False)

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the criteria library modally. Each insert click appends the chosen formula to the long
    ''' box through InsertLibraryRuleClick, and the handler is detached after the library closes.
    ''' </summary>
    Private Sub ctlLibraryLong_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CtlLibraryLong.Click
        Dim sDetailedC As String = String.Empty
        Try


            ' A new library form on every click, so no handlers remain from an earlier one.
            Dim oForm As New VTVBA110.frmCriteriaLibrary
            AddHandler oForm.InsertButtonClick, AddressOf InsertLibraryRuleClick
            oForm.Initialize(False)
            oForm.LongCondition = True
            oForm.ShowDialog()
            ' Detached after ShowDialog returns, so inserts only reach this form while the library
            ' is open.
            RemoveHandler oForm.InsertButtonClick, AddressOf InsertLibraryRuleClick

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the long library button, but the library's LongCondition is False, so inserts go to
    ''' the short box.
    ''' </summary>
    Private Sub ctlLibraryShort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CtlLibraryShort.Click
        Dim sDetailedC As String = String.Empty
        Try


            Dim oForm As New VTVBA110.frmCriteriaLibrary
            AddHandler oForm.InsertButtonClick, AddressOf InsertLibraryRuleClick
            oForm.Initialize(False)
            oForm.LongCondition = False
            oForm.ShowDialog()
            RemoveHandler oForm.InsertButtonClick, AddressOf InsertLibraryRuleClick

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' The sending library's LongCondition flag, set before it was shown, tells which box to
    ''' extend.
    ''' </summary>
    Private Sub InsertLibraryRuleClick(ByVal sender As System.Object, ByVal e As VTVBA110.NamedFormulaEventArgs)
        Dim sDetailedC As String = String.Empty
        Try

            InsertLibraryRule(e.NamedFormula.FormulaName, CType(sender, VTVBA110.frmCriteriaLibrary).LongCondition)
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the rule name as a call after a space. For example, long text "A()" plus rule "B"
    ''' becomes "A() B()". The trimmed old text is passed as the snapshot, so EditCondition sees the
    ''' added call as a change and rewrites the condition row.
    ''' </summary>
    Private Sub InsertLibraryRule(ByVal sRule As String, ByVal bLong As Boolean)
        If bLong Then
            Dim sOldText As String = Me.txtLongCondition.Text.Trim
            ' With an empty box the result has a leading space, which EditCondition trims before
            ' comparing.
            Me.txtLongCondition.Text = sOldText & " " & sRule.Trim & "()"

            ' add the rule
            EditCondition(sOldText, Me.txtLongCondition.Text, True)
        Else

            Dim sOldText As String = Me.txtShortCondition.Text.Trim
            Me.txtShortCondition.Text = sOldText & " " & sRule.Trim & "()"

            ' add the rule
            EditCondition(sOldText, Me.txtShortCondition.Text, False)

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the menu on each dropdown: the formula names from the named formula manager, a
    ''' separator when any names exist, and an entry that opens the full library. Handlers for the
    ''' chosen side are attached, the menu is shown, then the handlers are detached and the items
    ''' cleared so the next dropdown starts empty.
    ''' </summary>
    Private Sub HandleClickDropDown(ByVal bLong As Boolean)
        Dim i As Integer
        Dim oNFMgr As VTVBA110.CNamedFormulaMgr = VTVBA110.CNamedFormulaMgr.GetInstance

        ' Initialize is called before the collection is read, so the list reflects the manager's
        ' current state.
        oNFMgr.Initialize()
        Dim oFormulas As SortedList = oNFMgr.TechnicalFormulaCollection
        Dim oItem As MenuItem

        ' A Nothing collection adds no names; the menu then holds only the library entry.
        If oFormulas IsNot Nothing Then
            For i = 0 To oFormulas.Count - 1
                oItem = mnuNamedFormulas.MenuItems.Add(CStr(oFormulas.GetKey(i)))
                If bLong Then
                    AddHandler oItem.Click, AddressOf ClickLibraryItemLong
                Else
                    AddHandler oItem.Click, AddressOf ClickLibraryItemShort
                End If
            Next
        End If

        ' The separator is added only when formula names exist, so the library entry is never
        ' preceded by a lone separator.
        If mnuNamedFormulas.MenuItems.Count > 0 Then mnuNamedFormulas.MenuItems.Add("-")

        ' This last item is found again below by its position, as the final menu item.
        oItem = mnuNamedFormulas.MenuItems.Add("Open Criteria Library...")
        If bLong Then
            AddHandler oItem.Click, AddressOf ctlLibraryLong_Click
            CtlLibraryLong.ShowContextMenu()
        Else
            AddHandler oItem.Click, AddressOf ctlLibraryShort_Click
            CtlLibraryShort.ShowContextMenu()
        End If

        ' Stops before the last two items, the separator and the library entry.
        For i = 0 To mnuNamedFormulas.MenuItems.Count - 3
            oItem = mnuNamedFormulas.MenuItems.Item(i)
            If bLong Then
                RemoveHandler oItem.Click, AddressOf ClickLibraryItemLong
            Else
                RemoveHandler oItem.Click, AddressOf ClickLibraryItemShort
            End If
        Next
        If bLong Then
            RemoveHandler mnuNamedFormulas.MenuItems.Item(mnuNamedFormulas.MenuItems.Count - 1).Click, AddressOf ctlLibraryLong_Click
        Else
            RemoveHandler mnuNamedFormulas.MenuItems.Item(mnuNamedFormulas.MenuItems.Count - 1).Click, AddressOf ctlLibraryLong_Click
        End If
        ' Clearing the items leaves an empty menu for the next dropdown to rebuild.
        mnuNamedFormulas.MenuItems.Clear()

    End Sub

    ''' <summary>
    ''' The clicked item's caption is the formula name, added to the long condition.
    ''' </summary>
    Private Sub ClickLibraryItemLong(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sDetailedC As String = String.Empty
        Try

            Dim oItem As MenuItem = CType(sender, MenuItem)

            InsertLibraryRule(oItem.Text, True)
            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' The clicked item's caption is the formula name, added to the short condition.
    ''' </summary>
    Private Sub ClickLibraryItemShort(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sDetailedC As String = String.Empty
        Try


            Dim oItem As MenuItem = CType(sender, MenuItem)

            InsertLibraryRule(oItem.Text, False)

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the Add button's handler, so the popup follows the same path as the button.
    ''' </summary>
    Private Sub RightClickAddFilter(ByVal sender As Object, ByVal e As EventArgs)
        Dim sDetailedC As String = String.Empty
        Try


            Me.cmdAdd_Click(sender, e)

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the Delete button's handler, including its one-selection rule and confirmation.
    ''' </summary>
    Private Sub RightClickDelFilter(ByVal sender As Object, ByVal e As EventArgs)
        Dim sDetailedC As String = String.Empty
        Try


            Me.cmdDelete_Click(sender, e)

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a new name until it is not already used; blank or unchanged input at any prompt
    ''' cancels. The row is renamed through the key lookup, then the view is refreshed, listeners
    ''' are told, and a recompile is flagged since script names contain the filter name.
    ''' </summary>
    Private Sub RightClickRename(ByVal sender As Object, ByVal e As EventArgs)
        Dim sDetailedC As String = String.Empty
        Try

            ' Exactly one filter must be selected, as for deletion.
            If tdbFilters.SelectedRows.Count > 1 Then
                MsgBox(TL("Select only 1 filter, which you want to rename."), MsgBoxStyle.OkOnly, TL("Too many filters selected"))
                Exit Sub
            ElseIf tdbFilters.SelectedRows.Count = 0 Then
                MsgBox(TL("Select a filter, which you want to rename."), MsgBoxStyle.OkOnly, TL("No filter selected"))
                Exit Sub
            End If
            Dim sOldName As String
            Dim sNewName As String
            Dim drNew As DataRow     'to find the new row
            sOldName = tdbFilters.Columns("Filter").CellText(tdbFilters.SelectedRows.Item(0)).Trim
            ' The prompt starts with the current name, so accepting it unchanged cancels the
            ' rename.
            sNewName = InputBox("Please enter a filter name", "Enter a filter name", sOldName).Trim    'Actually not change yet
            ' The comparison ignores case, so changing only the letter case counts as unchanged
            ' and is skipped.
            If sNewName.Length > 0 AndAlso StrComp(sOldName, sNewName, CompareMethod.Text) <> 0 Then    'Renamed
                ' Rows.Find checks the new name against the table's primary key.
                drNew = mdtFilters.Rows.Find(sNewName)
                ' Repeats while the name is taken; each new entry is checked again before the
                ' rename happens.
                Do Until drNew Is Nothing
                    MsgBox(TL("This name has been used, please give another one !"), MsgBoxStyle.Exclamation, Nothing)
                    sNewName = InputBox("Please enter a filter name", "Enter a filter name", sOldName).Trim
                    If sNewName.Length = 0 OrElse StrComp(sOldName, sNewName, CompareMethod.Text) = 0 Then
                        Exit Sub
                    End If
                    drNew = mdtFilters.Rows.Find(sNewName)
                Loop
                'rename it
                mdtFilters.Rows.Find(sOldName).Item("Name") = sNewName
                'display Parameters
                DisplayParameters()
                ' Raised only after the row is renamed and the panels refreshed.
                RaiseEvent UpdateVBAFunctionName(sOldName, sNewName)
                ' set recompile
                Me.mbReCompile = True
            End If

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

    ''' <summary>
    ''' Warns only when the user, not Initialize, picks forming bar while a higher timeframe is set.
    ''' The choice is not blocked.
    ''' </summary>
    Private Sub optFormingBar_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optFormingBar.CheckedChanged
        Dim sDetailedC As String = String.Empty
        Try


            ' Skips the programmatic setup in Initialize and the unchecking half of the change
            ' event.
            If mbUISetProgrammatic = True OrElse optFormingBar.Checked = False Then Exit Sub

            ' A timeframe of 0 or below means the current timeframe, where forming bar is the only
            ' enabled choice, so no warning is shown.
            If Me.mnTimeFrame > 0 Then
                MsgBox(ZenveLor.modLocalize.TL("Forming bar option with a higher timeframe should not be used for strategy testing."), MsgBoxStyle.Exclamation, Me.msUniqueID & " " & ZenveLor.modLocalize.TL("Block"))
            End If

            Exit Sub
        Catch ex As System.Exception When ZenveLor.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sDetailedC)
            ZenveLor.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDetailedC, True)
        End Try
    End Sub

End Class

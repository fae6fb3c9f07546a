' Shows a list of trading systems and the parameters of the selected one, bound to two grids,
' together with symbol, relative timeframe, higher-timeframe method, optimization settings and
' signal direction. Initialize must run first: it stores the data tables, restores grid layouts
' from settings, binds sorted and filtered views, and sets every control from the values passed
' in. While the user works, selecting a system re-filters the parameter view by its Name, and the
' checkboxes and buttons edit rows of the shared tables in place. GetValues reads the settings
' back, and Terminate saves grid layouts. When an add-parameter delegate is supplied, the control
' switches to a picking mode: edits are cancelled and clicks report identifier paths to that
' delegate instead.
Imports System.Data
Imports System.Runtime.InteropServices
Imports C1.Win.C1TrueDBGrid
Imports ZenveLor
Imports VelnoMex.modUtility
Imports VelnoMex.modDBUtils
Imports ZenveLor.CStrategyBlockBase
Imports ZenveLor.CSignalsBase
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modTypes
Imports ZenveLor.CStopBase
Imports VelnoMex

Friend Class ctlBlockSystemTesting
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Raised only after the advanced dialog is accepted, carrying the new relative timeframe.
    ''' </summary>
    Public Event TimeframeChanged(ByVal nNewTimeframs As Integer)

    ''' <summary>
    ''' Embedded optimization settings control; it is sized and placed using the lblctlOptimization
    ''' label as a placeholder.
    ''' </summary>
    Private WithEvents ctlOptimization As New ctlOptimizationMetrics

    ''' <summary>
    ''' When not Nothing, grid edits are cancelled, the editing buttons are disabled, and clicks
    ''' pass an identifier array plus type and range to this delegate. Terminate sets it back to
    ''' Nothing.
    ''' </summary>
    Public mdelAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' mdtSystems holds one row per system, keyed by Name. mdvSystems is the sorted view bound to
    ''' tdbSystems, and its row indices are what Find and SelectRow use.
    ''' </summary>
    Private mdtSystems As DataTable, mdvSystems As DataView
    ''' <summary>
    ''' Parameter rows point to their system through the Name column; several rows per system.
    ''' </summary>
    Private mdtParameters As DataTable
    ''' <summary>
    ''' Bound to tdbParameters. Its RowFilter is changed by DisplayParameters, ResetParameters and
    ''' DeleteSystem, so whichever ran last decides what the grid shows.
    ''' </summary>
    Private mdvParameters As DataView

    ''' <summary>
    ''' Together these locate the CIni section holding grid layouts. An empty msUniqueID makes
    ''' DisplayParameters return early and Terminate skip saving.
    ''' </summary>
    Private msPath As String, msUniqueID As String

    ''' <summary>
    ''' Relative timeframe: 0 is the current one, positive values are higher and negative values
    ''' lower, as InitTimeFrame displays them.
    ''' </summary>
    Private mnTimeFrame As Integer
    ''' <summary>
    ''' When True, the align and previous-bar options stay enabled even if mnTimeFrame is 0 or
    ''' negative.
    ''' </summary>
    Private mbHigherTimeframesFromOutside As Boolean

    Private WithEvents moGridSystems As CGrid
    Private WithEvents moGridParameters As CGrid

    ''' <summary>
    ''' Confirmation mode sorts enabled systems first, hides Force and changes the signal texts.
    ''' </summary>
    Private mbConfirmationDisplay As Boolean
    Private mbEnableAlignTimeframes As Boolean
    ''' <summary>
    ''' True while Initialize sets controls in code, so optFormingBar does not show its warning for
    ''' those changes.
    ''' </summary>
    Private mbUISetProgrammatic As Boolean

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    Protected Overrides Sub InitializeNSComponents()
        ' The optimization control takes its position and size from the placeholder label.
        ctlOptimization.SetControlSize(lblctlOptimization)
    End Sub

    Protected Overrides Sub TranslateForm()
        fraConfirmation.Text = TL("Symbol && Timeframe")
        fraParameters.Text = TL("Parameters")
        lblSymbol.Text = TL("Symbol:")
        lblTimeFrame.Text = TL("Timeframe:")

        cmdDuplicate.Text = TL("D&uplicate")
        cmdDelete.Text = TL("D&elete")
        cmdDefault.Text = TL("&Defaults")

        chkEnable.Text = TL("&Enable")
        chkForce.Text = TL("&Force")
        chkOptimize.Text = TL("O&ptimize")

        If (mbConfirmationDisplay) Then
            fraEnterTrades.Text = TL("Type of signals to generate to confirm with")
        Else
            fraEnterTrades.Text = TL("Type of signals to generate")
        End If
        optEnterBoth.Text = TL("&Both")
        optEnterLongs.Text = TL("L&ongs")
        optEnterShorts.Text = TL("S&horts")

        ToolTip1.SetToolTip(cmdDuplicate, TL("Duplicate the selected system."))
        ToolTip1.SetToolTip(cmdDelete, TL("Delete the selected system."))
        ToolTip1.SetToolTip(cmdDefault, TL("Reset the parameters to the default values."))

        ToolTip1.SetToolTip(chkEnable, TL("Enable the selected systems."))
        ToolTip1.SetToolTip(chkForce, TL("Force the selected systems."))
        ToolTip1.SetToolTip(chkOptimize, TL("Optimize the selected systems."))

        ToolTip1.SetToolTip(txtSymbol, TL("Specific symbol to analyze, or blank to analyze the current symbol."))
        ToolTip1.SetToolTip(txtTimeFrame, TL("Relative timeframe to analyze."))
        ToolTip1.SetToolTip(cmdAdvanced, TL("Edit advanced settings."))

        If (Me.mbConfirmationDisplay) Then
            ToolTip1.SetToolTip(optEnterBoth, TL("Generate both long and short signals to confirm with."))
            ToolTip1.SetToolTip(optEnterLongs, TL("Generate only long signals to confirm with."))
            ToolTip1.SetToolTip(optEnterShorts, TL("Generate only short signals to confirm with."))
        Else
            ' In picking mode, each option's numeric enumAcceptableSignals value is appended. This
            ' is the same value range, enuBoth to enuShorts, that optEnterBoth_Click reports to
            ' the delegate.
            If (Not mdelAddParam Is Nothing) Then
                ToolTip1.SetToolTip(optEnterBoth, TL("Generate both long and short signals (" & enumAcceptableSignals.enuBoth & ")."))
                ToolTip1.SetToolTip(optEnterLongs, TL("Generate long signals only (" & enumAcceptableSignals.enuLongs & ")."))
                ToolTip1.SetToolTip(optEnterShorts, TL("Generate short signals only (" & enumAcceptableSignals.enuShorts & ")."))
            Else
                ToolTip1.SetToolTip(optEnterBoth, TL("Generate both long and short signals."))
                ToolTip1.SetToolTip(optEnterLongs, TL("Generate long signals only."))
                ToolTip1.SetToolTip(optEnterShorts, TL("Generate short signals only."))
            End If
        End If
    End Sub

    Private Sub chkEnable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEnable.Click
        Dim sProcedureName As String = String.Empty

        Try
            ' Applies the checkbox state to the Enabled field of the selected systems, matching
            ' grid rows to mdtSystems rows by the Name column. Multi-select on tdbSystems lets one
            ' click change several systems.
            CGrid.SetFields(tdbSystems, "Name", mdtSystems, "Enabled", chkEnable.Checked)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub chkForce_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkForce.Click
        Dim sProcedureName As String = String.Empty

        Try
            ' Same as Enable, but for the Force column, which is hidden in confirmation mode.
            CGrid.SetFields(tdbSystems, "Name", mdtSystems, "Force", chkForce.Checked)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub chkOptimize_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOptimize.Click
        Dim sProcedureName As String = String.Empty

        Try
            ' Same as Enable, but for the Optimize column.
            CGrid.SetFields(tdbSystems, "Name", mdtSystems, "Optimize", chkOptimize.Checked)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub


    Private Sub cmdAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdvanced.Click
        Dim sProcedureName As String = String.Empty

        Try
            Dim F As frmSymbolTimeframe
            F = New frmSymbolTimeframe()
            ' The dialog starts from the current symbol text and the stored timeframe.
            F.Initialize(txtSymbol.Text, mnTimeFrame)
            If (F.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                Dim sSymbol As String
                ' GetValues writes straight into mnTimeFrame by reference, so the field already
                ' holds the new value when InitTimeFrame and UpdateTimeframesMethodUI read it.
                F.GetValues(sSymbol, mnTimeFrame)
                txtSymbol.Text = sSymbol
                ' bEnforceChecks is True here, so a positive timeframe switches the method to
                ' Align.
                Me.InitTimeFrame(mnTimeFrame, True)
                RaiseEvent TimeframeChanged(mnTimeFrame)
            End If
            ' Reached only when no exception occurs, for both OK and cancel.
            F.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub cmdDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDefault.Click
        Dim sProcedureName As String = String.Empty

        Try
            ' Reset needs exactly one selected system. More than one and none get separate
            ' messages.
            If (tdbSystems.SelectedRows.Count > 1) Then
                MsgBox(TL("Select only 1 system, which you want to reset to default values."), , TL("Too many systems selected"))
            ElseIf (tdbSystems.SelectedRows.Count = 0) Then
                MsgBox(TL("Select a system, which you want to reset to default values."), , TL("No system selected"))
            Else
                Dim nRow As Integer, sBaseSystem As String, sName As String
                nRow = tdbSystems.SelectedRows.Item(0)
                ' The hidden SystemBaseName column supplies the key that ResetParameters looks up
                ' in gcolAllSystems.
                sBaseSystem = tdbSystems.Columns("SystemBaseName").CellValue(nRow)
                sName = tdbSystems.Columns("Name").CellValue(nRow)

                Dim nReturn As MsgBoxResult
                nReturn = MsgBox(TL("Do you want to reset the parameters for system '%1' to its default values?", sName), MsgBoxStyle.YesNoCancel, TL("Reset to default?"))
                If (nReturn = MsgBoxResult.Yes) Then
                    ' Only Yes resets; No and Cancel leave the parameters unchanged.
                    ResetParameters(sName, sBaseSystem)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim sProcedureName As String = String.Empty

        Try
            If (tdbSystems.SelectedRows.Count > 1) Then
                MsgBox(TL("Select only 1 system, which you want to delete."), , TL("Too many systems selected"))
            ElseIf (tdbSystems.SelectedRows.Count = 0) Then
                MsgBox(TL("Select a system, which you want to delete."), , TL("No system selected"))
            Else
                Dim nExist As DataView
                Dim nRow As Integer, sBaseSystem As String, sName As String
                nRow = tdbSystems.SelectedRows.Item(0)
                sBaseSystem = tdbSystems.Columns("SystemBaseName").CellValue(nRow)
                sName = tdbSystems.Columns("Name").CellValue(nRow)
                nExist = New DataView(mdtSystems)
                ' Counts all systems built on the same base. For example, "MA" and "MA:1" both on
                ' base MA give 2, so deletion is allowed; a lone copy gives 1 and is refused.
                nExist.RowFilter = "System = '" & SQLFixup(sBaseSystem) & "'"

                If (nExist.Count <= 1) Then
                    MsgBox(TL("The system cannot be deleted. At least one copy of each system needs to exist." & "\n" & "\n" & "You can disable the system though."), , TL("Can't delete system"))
                Else
                    Dim nReturn As MsgBoxResult
                    nReturn = MsgBox(TL("Do you want to delete system '%1'?", sName), MsgBoxStyle.YesNoCancel, TL("Delete system?"))
                    If (nReturn = MsgBoxResult.Yes) Then
                        DeleteSystem(sName, sBaseSystem)
                        ' The deleted row is gone, so the first row is selected and the parameter
                        ' filter is rebuilt from it.
                        moGridSystems.SelectRow(0)
                        Me.DisplayParameters()
                    End If
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub cmdDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDuplicate.Click
        Dim sProcedureName As String = String.Empty

        Try
            If (tdbSystems.SelectedRows.Count > 1) Then
                MsgBox(TL("Select only 1 system, which you would to duplicate."), , TL("Too many systems selected"))
            ElseIf (tdbSystems.SelectedRows.Count = 0) Then
                MsgBox(TL("Select a system, which you would to delete."), , TL("No system selected"))
            Else
                Dim bEnabled As Boolean
                Dim nExist As DataView, nNumber As Integer
                Dim nRow As Integer, sBaseSystem As String, sName As String, sNewName As String, sDescription As String, sNewDescription As String
                nRow = tdbSystems.SelectedRows.Item(0)
                sBaseSystem = tdbSystems.Columns("SystemBaseName").CellValue(nRow)
                bEnabled = tdbSystems.Columns("Enabled").CellValue(nRow)
                sName = tdbSystems.Columns("Name").CellValue(nRow)
                sDescription = tdbSystems.Columns("Description").CellValue(nRow)
                nExist = New DataView(mdtSystems)
                ' Searches for the first free name. nNumber starts at 0, so the base name is tried
                ' first. Example: with "MA" and "MA:1" taken, the loop tests "MA", "MA:1", then
                ' "MA:2", and stops because no row has that name.
                Do
                    sNewName = sBaseSystem & IIf((nNumber > 0), ":" & nNumber, "")
                    nExist.RowFilter = "Name = '" & SQLFixup(sNewName) & "'"
                    nNumber = nNumber + 1
                Loop While (nExist.Count > 0)

                ' The InputBox is prefilled with the source description. An empty or blank result,
                ' which cancelling also returns, aborts before anything is added.
                sNewDescription = InputBox(TL("Enter a description for the new system %1.", sNewName), TL("Description for %1", sNewName), sDescription)
                If (Len(Trim(sNewDescription)) = 0) Then Exit Sub
                DuplicateSystem(sName, sNewName, sNewDescription)

                If (mbConfirmationDisplay) Then
                    ' mdvSystems is sorted on "Enabled DESC, Name ASC" in confirmation display, so
                    ' Find needs both keys there. The copy takes Enabled from the source row, so
                    ' bEnabled matches it.
                    nRow = mdvSystems.Find(New Object() {bEnabled, sNewName})
                Else
                    ' Outside confirmation mode the view is sorted by Name alone, so one key finds
                    ' the new row's view index.
                    nRow = mdvSystems.Find(sNewName)
                End If
                ' The new copy becomes the single selection, and its parameters are shown next.
                moGridSystems.SelectRow(nRow)
                Me.DisplayParameters()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub optUseFormingBar_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optFormingBar.CheckedChanged
        Dim sProcedureName As String = String.Empty

        Try
            ' Warns only on user clicks, and only when a higher timeframe (mnTimeFrame > 0) is
            ' set.
            If (Not mbUISetProgrammatic) AndAlso optFormingBar.Checked Then
                If (mnTimeFrame > 0) Then
                    MsgBox(TL("Forming bar option with a higher timeframe should not be used for strategy testing."), MsgBoxStyle.Exclamation, msUniqueID & " " & TL("Block"))
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub moGridSystems_SelectionChanged() Handles moGridSystems.SelectionChanged
        Dim sProcedureName As String = String.Empty

        Try
            ' Any selection change re-filters parameters and, for a single selection, resyncs the
            ' checkboxes.
            DisplayParameters()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub tdbSystems_Change(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tdbSystems.Change
        Dim sProcedureName As String = String.Empty

        Try
            ' After a grid edit, the checkboxes are re-read from the first selected row.
            GetFlags()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub tdbSystems_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbSystems.HeadClick
        Dim sProcedureName As String = String.Empty

        Try
            ' A header click resets the selection by passing -1 instead of a row index.
            moGridSystems.SelectRow(-1)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub tdbSystems_BeforeColUpdate(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbSystems.BeforeColUpdate
        Dim sProcedureName As String = String.Empty

        Try
            Dim sField As String
            ' The bound DataField names the table column, whose DataType drives validation.
            sField = e.Column.DataColumn.DataField
            If (mdelAddParam Is Nothing) Then
                ' On failed validation, the cell text is set back to the old value and the edit is
                ' not committed by this handler.
                If (Not CGrid.ValidateGridData(e, mdtSystems.Columns(sField).DataType, tdbSystems.Columns(e.ColIndex).Text)) Then
                    tdbSystems.Columns(e.ColIndex).Text = e.OldValue
                    Exit Sub
                End If
            Else
                ' In picking mode every edit is cancelled. Only a click on the Enabled column is
                ' reported, as the path {Nothing, Nothing, system name, "Enabled"}, a boolean with
                ' range 0 to 1.
                e.Cancel = True
                If (StrComp(e.Column.Name, "Enabled", vbTextCompare) = 0) Then
                    Dim sID As String
                    sID = tdbSystems.Columns("Name").Text
                    mdelAddParam(New String() {Nothing, Nothing, sID, "Enabled"}, ZenveLor.enuFieldType.enuFieldTypeBoolean, True, -1, 0, 1)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub tdbParameters_BeforeColUpdate(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbParameters.BeforeColUpdate
        Dim sProcedureName As String = String.Empty

        Try
            Dim sField As String
            sField = e.Column.DataColumn.DataField
            If (mdelAddParam Is Nothing) Then
                If (Not CGrid.ValidateGridData(e, mdtParameters.Columns(sField).DataType, tdbParameters.Columns(e.ColIndex).Text)) Then
                    tdbParameters.Columns(e.ColIndex).Text = e.OldValue
                    Exit Sub
                End If
            Else
                ' Parameter edits are always cancelled in picking mode; tdbParameters_MouseUp
                ' reports the click instead.
                e.Cancel = True
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub tdbParameters_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbParameters.MouseUp
        Dim sProcedureName As String = String.Empty

        Try
            ' Only in picking mode, and only when exactly one system is selected.
            If (mdelAddParam Is Nothing) Then Exit Sub
            If (tdbSystems.SelectedRows.Count <> 1) Then Exit Sub
            Dim nRow As Integer, sName As String, sParameter As String
            nRow = tdbSystems.SelectedRows.Item(0)
            sName = tdbSystems.Columns("Name").CellValue(nRow)
            ' RowContaining returns a negative value when the click is not on a row, for example
            ' below the last one.
            nRow = tdbParameters.RowContaining(e.Y)
            If (nRow < 0) Then Exit Sub
            ' The parameter index is read from the grid's current row.
            sParameter = tdbParameters.Columns("Parameter").CellValue(tdbParameters.Row)
            Dim sID() As String
            sID = New String() {Nothing, Nothing, sName, sParameter, "DefaultValue"}
            ' Reports the parameter's DefaultValue under the selected system's name, as a
            ' long-typed value.
            mdelAddParam(sID, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Private Sub optEnterBoth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optEnterShorts.Click, optEnterLongs.Click, optEnterBoth.Click
        Dim sProcedureName As String = String.Empty

        Try

            ' Outside picking mode, a click that leaves the sender unchecked forces exactly one
            ' option on. For example, clicking an unchecked Longs gives Longs True, Shorts False
            ' and Both False, because only the sender's own expression can be True.
            If (mdelAddParam Is Nothing) Then
                If (Not DirectCast(sender, RadioButton).Checked) Then
                    optEnterLongs.Checked = (Not optEnterLongs.Checked) AndAlso (sender Is optEnterLongs)
                    optEnterShorts.Checked = (Not optEnterShorts.Checked) AndAlso (sender Is optEnterShorts)
                    optEnterBoth.Checked = (Not optEnterBoth.Checked) AndAlso (sender Is optEnterBoth)
                    Exit Sub
                End If
            Else
                ' In picking mode, any of the three buttons reports one SignalDirection value
                ' ranging from enuBoth to enuShorts.
                mdelAddParam(New String() {Nothing, Nothing, "SignalDirection"}, ZenveLor.enuFieldType.enuFieldTypeLong, True, 0, enumAcceptableSignals.enuBoth, enumAcceptableSignals.enuShorts)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcedureName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcedureName, True)
        End Try
    End Sub

    Public Sub Terminate()

        ' Layouts are saved only when both the path and the unique ID are non-empty; the same CIni
        ' section is used by InitGrids.
        If (Len(msPath) > 0 And Len(msUniqueID) > 0) Then
            ' Create a CIni object
            Dim oSettings As CIni = New CIni(msPath, msUniqueID)

            ' Save position of grid columns
            CGrid.SaveGrid(oSettings, tdbSystems)
            CGrid.SaveGrid(oSettings, tdbParameters)
            oSettings.Dispose()
        End If
        ' Releasing the delegate ends picking mode; nothing in this control calls it afterwards.
        mdelAddParam = Nothing
    End Sub

    Public Sub Initialize(ByVal sPath As String, ByVal sUniqueID As String, ByVal bConfirmationDisplay As Boolean, ByVal dtSystems As DataTable, ByVal dtParameters As DataTable, ByVal sSymbol As String, ByVal nTimeFrame As Integer, ByVal bEnableAlignTimeframes As Boolean, ByVal bHigherTimeframesFromOutside As Boolean, ByVal nHigherTimeframesMethod As enuHigherTimeframesMethod, ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, ByVal bReversingSignals As Boolean, ByVal nOptimizeBy As enuCalculationType, ByVal nAcceptableSignals As enumAcceptableSignals, ByVal delAddParam As DelegateAddStrategyFinderParameter)
        ' Stored first, because TranslateForm, ctlOptimization.Initialize and the cursor and
        ' enable settings below all depend on it.
        mdelAddParam = delAddParam

        msPath = sPath
        mbConfirmationDisplay = bConfirmationDisplay
        msUniqueID = sUniqueID

        mdtSystems = dtSystems
        mdtParameters = dtParameters
        txtSymbol.Text = sSymbol
        mnTimeFrame = nTimeFrame
        mbHigherTimeframesFromOutside = bHigherTimeframesFromOutside

        If (Not mdelAddParam Is Nothing) Then
            tdbSystems.Cursor = Cursors.Hand
            tdbParameters.Cursor = Cursors.Hand
            optEnterLongs.Cursor = Cursors.Hand
            optEnterShorts.Cursor = Cursors.Hand
            optEnterBoth.Cursor = Cursors.Hand
        End If

        ' Raised before any radio button is set in code and lowered at the very end, so setup
        ' never triggers the forming-bar warning.
        mbUISetProgrammatic = True

        ' InitGrids must come first, because it creates moGridSystems, which InitData uses to
        ' select row 0.
        InitGrids(sPath, bConfirmationDisplay)
        InitData(bConfirmationDisplay)

        ctlOptimization.Initialize(oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy, mdelAddParam)
        ' Runs after mbConfirmationDisplay and mdelAddParam are set, since both change the texts.
        TranslateForm()

        mbEnableAlignTimeframes = bEnableAlignTimeframes

        If (bEnableAlignTimeframes) Then
            ' Each radio button is checked only when its enum value matches; an unlisted method
            ' leaves all three unchecked.
            optAlignHigherTimeframes.Checked = (nHigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign)
            optUsePreviousFullBar.Checked = (nHigherTimeframesMethod = enuHigherTimeframesMethod.enuUsePreviousBar)
            optFormingBar.Checked = (nHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar)
        Else
            ' With alignment off, the higher-timeframe frame is collapsed by cutting
            ' fraConfirmation off at that frame's top. The optimization placeholder and signals
            ' frame are moved up 5 pixels apart, and all three options end up unchecked, so
            ' GetValues returns enuUseCurrentBar.
            optFormingBar.Checked = True

            fraConfirmation.Height = fraHigherTimeframes.Top + 5
            lblctlOptimization.Top = fraConfirmation.Top + fraConfirmation.Height + 5
            Me.ctlOptimization.SetControlSize(lblctlOptimization)
            fraEnterTrades.Top = lblctlOptimization.Top + lblctlOptimization.Height + 5

            optAlignHigherTimeframes.Checked = False
            optUsePreviousFullBar.Checked = False
            optFormingBar.Checked = False
        End If
        fraHigherTimeframes.Visible = bEnableAlignTimeframes

        ' bEnforceChecks is False so the method passed in is kept, though a non-positive timeframe
        ' without outside higher timeframes still falls back to forming bar.
        InitTimeFrame(nTimeFrame, False)

        chkForce.Visible = (Not bConfirmationDisplay)

        If (bConfirmationDisplay) Then
            ' Optimize takes the slot of the hidden Force checkbox.
            chkOptimize.Left = chkForce.Left
        End If

        ' Advanced symbol and timeframe settings need goSecurity authorization.
        If (Not goSecurity.AuthorizedRunAdvancedStrategies()) Then
            cmdAdvanced.Enabled = False
        End If

        ' An unmatched value checks no option; GetValues then reports enuBoth.
        Select Case nAcceptableSignals
            Case enumAcceptableSignals.enuBoth
                optEnterBoth.Checked = True
            Case enumAcceptableSignals.enuLongs
                optEnterLongs.Checked = True
            Case enumAcceptableSignals.enuShorts
                optEnterShorts.Checked = True
        End Select

        ' Picking mode locks every control that would change the tables or settings directly.
        If (Not mdelAddParam Is Nothing) Then
            chkEnable.Enabled = False
            chkForce.Enabled = False
            chkOptimize.Enabled = False
            cmdDelete.Enabled = False
            cmdDuplicate.Enabled = False
            cmdDefault.Enabled = False
            fraConfirmation.Enabled = False
            ctlOptimization.Enabled = False
        End If

        mbUISetProgrammatic = False
    End Sub

    Private Sub InitTimeFrame(ByVal nTimeFrame As Integer, ByVal bEnforceChecks As Boolean)
        ' Examples: 0 shows "Current", 2 shows "Current +2", and -1 shows "Current -1", because
        ' the negative number carries its own sign.
        If (nTimeFrame = 0) Then
            txtTimeFrame.Text = TL("Current")
        ElseIf (nTimeFrame > 0) Then
            txtTimeFrame.Text = TL("Current +%1", nTimeFrame)
        Else
            txtTimeFrame.Text = TL("Current %1", nTimeFrame)
        End If
        If (Me.mbEnableAlignTimeframes) Then
            UpdateTimeframesMethodUI(bEnforceChecks)
        End If
    End Sub

    Private Sub UpdateTimeframesMethodUI(ByVal bEnforceChecks As Boolean)
        Dim bEnable As Boolean
        ' Example: mnTimeFrame 0 with higher timeframes from outside enables the options;
        ' mnTimeFrame -1 without them disables them.
        bEnable = (mnTimeFrame > 0) OrElse mbHigherTimeframesFromOutside
        optAlignHigherTimeframes.Enabled = bEnable
        optUsePreviousFullBar.Enabled = bEnable

        If (Not bEnable) Then
            ' A disabled choice that is still checked is replaced by the forming bar, keeping one
            ' valid method selected.
            If (optAlignHigherTimeframes.Checked OrElse optUsePreviousFullBar.Checked) Then
                optFormingBar.Checked = True
            End If
        Else
            If (bEnforceChecks) Then
                ' Enforced only after the advanced dialog. When the options are enabled only by
                ' outside higher timeframes, nothing is forced.
                If (mnTimeFrame > 0) Then
                    optAlignHigherTimeframes.Checked = True
                End If
            End If
        End If
    End Sub

    Private Sub InitGrids(ByVal sPath As String, ByVal bConfirmationDisplay As Boolean)

        ' Create a CIni object
        Dim oSettings As CIni = New CIni(sPath, msUniqueID)
        ' Column width arrays handed to CGrid.LoadGrid, one per grid.
        Dim nSysColumnWidth() As Integer = {42, 42, 42, 55, 1, 40}
        Dim nParamColumnSize() As Integer = {130, 32, 32, 32, 32, 40}

        ' Initialize the text in the Grids
        CGrid.InitGrid(tdbSystems)
        CGrid.InitGrid(tdbParameters)

        ' Load position of grid columns
        CGrid.LoadGrid(oSettings, tdbSystems, nSysColumnWidth)
        CGrid.LoadGrid(oSettings, tdbParameters, nParamColumnSize)

        oSettings.Dispose()

        ' Extended multi-select lets the checkboxes update several systems at once; parameters
        ' allow no multi-select.
        moGridSystems = New CGrid(tdbSystems, CGrid.enuMultiSelect.enuMultiSelectExtended, True)
        moGridParameters = New CGrid(tdbParameters, CGrid.enuMultiSelect.enuMultiSelectNone, False)

        ' Name is the key linking parameters and the value Find searches, so it is read-only in
        ' the grid. SystemBaseName is only read by code.
        tdbSystems.Splits(0).DisplayColumns("Name").Locked = True
        tdbSystems.Splits(0).DisplayColumns("Description").Locked = True
        tdbSystems.Splits(0).DisplayColumns("SystemBaseName").Visible = False
        tdbParameters.Splits(0).DisplayColumns("Parameter").Locked = True

        ' Force has no meaning in confirmation mode, so its column is hidden just like its
        ' checkbox.
        tdbSystems.Splits(0).DisplayColumns("Force").Visible = (Not bConfirmationDisplay)
    End Sub

    Private Sub InitData(ByVal bConfirmationDisplay As Boolean)
        mdvSystems = New DataView(mdtSystems)
        ' Confirmation mode sorts on "Enabled DESC, Name ASC", otherwise on "Name ASC".
        ' cmdDuplicate_Click's Find keys must match these sort keys.
        mdvSystems.Sort = IIf(bConfirmationDisplay, "Enabled DESC, ", "") & "Name ASC"
        tdbSystems.SetDataBinding(mdvSystems, "", True)

        ' Sets the grid's sort indicators to match the view's sort.
        If (bConfirmationDisplay) Then tdbSystems.Splits(0).DisplayColumns("Enabled").DataColumn.SortDirection = SortDirEnum.Descending
        tdbSystems.Splits(0).DisplayColumns("Name").DataColumn.SortDirection = SortDirEnum.Ascending

        mdvParameters = New DataView(mdtParameters)
        tdbParameters.SetDataBinding(mdvParameters, "", True)

        ' Selecting the first row fills the parameter grid and checkboxes from the start.
        moGridSystems.SelectRow(0)
    End Sub

    Public Sub GetValues(ByRef sSymbol As String, ByRef nTimeFrame As Integer, ByRef nHigherTimeframesMethod As enuHigherTimeframesMethod, ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, ByRef bReversingSignals As Boolean, ByRef nOptimizeBy As enuCalculationType, ByRef nAcceptableSignals As enumAcceptableSignals)
        ' Get back time frame settings

        sSymbol = Trim(txtSymbol.Text)
        nTimeFrame = mnTimeFrame

#If ST_DEBUG Then
#Else
        ' When ST_DEBUG is defined, this block is skipped and nHigherTimeframesMethod keeps the
        ' caller's value. Otherwise the Else branch covers both forming bar and all options
        ' unchecked.
        If (optAlignHigherTimeframes.Checked) Then
            nHigherTimeframesMethod = enuHigherTimeframesMethod.enuAlign
        ElseIf (optUsePreviousFullBar.Checked) Then
            nHigherTimeframesMethod = enuHigherTimeframesMethod.enuUsePreviousBar
        Else
            nHigherTimeframesMethod = enuHigherTimeframesMethod.enuUseCurrentBar
        End If
#End If
        ' Stops, reversing and optimize-by values come from the embedded optimization control.
        ctlOptimization.GetValues(oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy)

        ' Select Case True takes the first checked option in the order Both, Longs, Shorts, and
        ' defaults to Both.
        Select Case (True)
            Case optEnterBoth.Checked
                nAcceptableSignals = enumAcceptableSignals.enuBoth
            Case optEnterLongs.Checked
                nAcceptableSignals = enumAcceptableSignals.enuLongs
            Case optEnterShorts.Checked
                nAcceptableSignals = enumAcceptableSignals.enuShorts
            Case Else
                nAcceptableSignals = enumAcceptableSignals.enuBoth
        End Select
    End Sub

    Friend Function ValidateInput() As Boolean
        ' All validation is delegated to the optimization control; grids and timeframe are not
        ' checked here.
        Return ctlOptimization.ValidateInput
    End Function

    Private Sub DisplayParameters()
        ' Returns before Initialize has set the ID, so selection events during setup do nothing.
        If (Len(msUniqueID) = 0) Then Exit Sub
        If (tdbSystems.SelectedRows.Count = 1) Then
            Dim nRow As Integer
            nRow = tdbSystems.SelectedRows.Item(0)

            Dim sName As String
            ' Builds an exact match on the selected row's Name, escaped by SQLFixup, for the
            ' parameter view.
            sName = "Name='" & SQLFixup(tdbSystems.Columns("Name").CellText(nRow)) & "'"

            mdvParameters.RowFilter = sName
            GetFlags()
        Else
            ' With zero or several systems selected, the filter shows no parameter rows, unless a
            ' system has an empty name.
            mdvParameters.RowFilter = "Name=''"
        End If

        ' Defaults is available only for a single selection outside picking mode.
        cmdDefault.Enabled = (tdbSystems.SelectedRows.Count = 1) AndAlso (mdelAddParam Is Nothing)
    End Sub

    Private Sub GetFlags()
        ' Uses the first selected row. The range and visibility checks skip indices that no longer
        ' point to a displayed row, for example right after a delete.
        If (tdbSystems.SelectedRows.Count > 0) Then
            Dim nRow As Integer
            nRow = tdbSystems.SelectedRows.Item(0)
            If (nRow >= 0 And nRow < tdbSystems.Splits(0).Rows.Count) Then
                If (tdbSystems.Splits(0).Rows(nRow).Visible) Then
                    ' CellText is converted to Boolean implicitly, so the column text must be a
                    ' Boolean literal.
                    chkEnable.Checked = tdbSystems.Columns("Enabled").CellText(nRow)
                    chkOptimize.Checked = tdbSystems.Columns("Optimize").CellText(nRow)
                    chkForce.Checked = tdbSystems.Columns("Force").CellText(nRow)
                End If
            End If
        End If
    End Sub

    Private Sub ResetParameters(ByVal sName As String, ByVal sSystemBaseName As String)
        Dim nRow As DataRowView, oSystemBase As CSystemBase, sClass As String, nParameter As Integer

        ' Get System Base Object
        sClass = CStr(gcolAllSystems(sSystemBaseName))
        oSystemBase = CVotingEngineLib.CreateSystemObject(sClass)

        ' Delete all the records for the selected system.
        mdvParameters.RowFilter = "Name='" & SQLFixup(sName) & "'"
        ' Each delete removes the row from the filtered view, so index 0 is always the next one to
        ' remove.
        Do While mdvParameters.Count > 0
            mdvParameters(0).Delete()
        Loop

        For nParameter = 0 To oSystemBase.NumParameters - 1
            ' Timeframe and enum parameters get no rows. Parameter stores the object's own index,
            ' so indices can skip: with 3 parameters where index 1 is a timeframe, rows 0 and 2
            ' are created.
            If (oSystemBase.ParameterType(nParameter) <> enuParamType.enuParamTypeTimeframe) And (oSystemBase.ParameterType(nParameter) <> enuParamType.enuParamTypeEnum) Then
                ' Each new row is committed by EndEdit before the next AddNew.
                nRow = mdvParameters.AddNew()
                nRow("Name") = sName
                nRow("Parameter") = nParameter
                nRow("ParameterName") = oSystemBase.ParameterName(nParameter)
                nRow("Optimize") = oSystemBase.ParameterOptimized(nParameter)
                nRow("MinValue") = oSystemBase.ParameterMinValue(nParameter)
                nRow("MaxValue") = oSystemBase.ParameterMaxValue(nParameter)
                nRow("Increment") = oSystemBase.ParameterIncrementValue(nParameter)
                nRow("DefaultValue") = oSystemBase.ParameterFixedValue(nParameter)
                nRow.EndEdit()
            End If
        Next

    End Sub

    Private Sub DeleteSystem(ByVal sName As String, ByVal sSystemBaseName As String)
        Dim nRows As DataView

        ' Delete the system
        nRows = New DataView(mdtSystems)
        nRows.RowFilter = "Name = '" & SQLFixup(sName) & "'"
        ' Deletes only when exactly one row has the name; with zero or duplicate matches nothing
        ' changes.
        If (nRows.Count = 1) Then
            nRows.Item(0).Delete()

            ' Delete the parameters.
            mdvParameters.RowFilter = "Name = '" & SQLFixup(sName) & "'"
            Do While (mdvParameters.Count > 0)
                mdvParameters.Delete(0)
            Loop
        End If

    End Sub

    Private Sub DuplicateSystem(ByVal sName As String, ByVal sNewName As String, ByVal sNewDescription As String)
        Dim nViewSys As DataView, nViewParam As DataView, nParameter As Integer
        Dim oNewSysRow As DataRowView, oNewParamRow As DataRowView

        ' Private views keep the filter of the bound mdvParameters untouched.
        nViewSys = New DataView(mdtSystems)
        nViewParam = New DataView(mdtParameters)

        ' Get data from original system
        nViewSys.RowFilter = "[Name] = '" & SQLFixup(sName) & "'"

        ' Create new system
        oNewSysRow = nViewSys.AddNew()
        oNewSysRow("Name") = sNewName
        oNewSysRow("System") = nViewSys.Item(0).Item("System")
        oNewSysRow("Description") = sNewDescription
        ' The copy takes the source's Enabled flag, which cmdDuplicate_Click relies on when it
        ' looks up the new row in confirmation mode.
        oNewSysRow("Enabled") = nViewSys.Item(0).Item("Enabled")
        oNewSysRow("Optimize") = nViewSys.Item(0).Item("Optimize")
        oNewSysRow("Force") = nViewSys.Item(0).Item("Force")
        oNewSysRow.EndEdit()

        ' Get parameters
        nViewParam.RowFilter = "[Name] = '" & SQLFixup(sName) & "'"
        ' The For bound is read once, and each copy carries sNewName, so it leaves the filtered
        ' view at EndEdit. Indices 0 to Count-1 therefore keep pointing to the source rows.
        For nParameter = 0 To nViewParam.Count - 1
            oNewParamRow = nViewParam.AddNew()
            oNewParamRow("Name") = sNewName
            oNewParamRow("Parameter") = nViewParam.Item(nParameter).Item("Parameter")
            oNewParamRow("ParameterName") = nViewParam.Item(nParameter).Item("ParameterName")
            oNewParamRow("Optimize") = nViewParam.Item(nParameter).Item("Optimize")
            oNewParamRow("MinValue") = nViewParam.Item(nParameter).Item("MinValue")
            oNewParamRow("MaxValue") = nViewParam.Item(nParameter).Item("MaxValue")
            oNewParamRow("Increment") = nViewParam.Item(nParameter).Item("Increment")
            oNewParamRow("DefaultValue") = nViewParam.Item(nParameter).Item("DefaultValue")
            oNewParamRow.EndEdit()
        Next

    End Sub

End Class

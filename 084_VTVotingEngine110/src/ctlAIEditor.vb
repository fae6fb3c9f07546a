' Provides a grid editor for a list of AI inputs: formula measurements, boolean formulas and
' trading-system measurements, used by neural network, genetic algorithm and fuzzy logic setups.
' Initialize loads a Collection or a 1-based array into matInputs and builds a DataTable whose
' columns depend on the AI type. InitData then writes one row per input into a DataView sorted by
' Number, where Number is the input's array index, and GetValues later copies the grid-edited
' columns back into matInputs and returns them. Inputs are added and edited through dialogs:
' ParseMultiInput expands start:end:step ranges, and formula inputs are compile-checked as
' temporary VBA scripts before they are stored. In post-training mode rows can be filtered to one
' long/short side, disabled inputs are painted gray, and several commands raise events for the
' host instead of changing data here.
Option Strict Off
Option Explicit On
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modAITypes
Imports C1.Win.C1TrueDBGrid
Imports ZenveLor.modLocalize
Public Class ctlAIEditor
    Inherits ctlBase

    ''' <summary>
    ''' Despite its name, this is raised after local edits, additions, deletions, condition changes
    ''' and disable toggles, so the host can treat it as a general "inputs changed" notification.
    ''' </summary>
    Public Event AddNewInput()
    ''' <summary>
    ''' Raised by the selection handler whenever exactly one grid row is selected, even when that
    ''' row index falls outside the view.
    ''' </summary>
    Friend Event SelectedInputChanged()
    ''' <summary>
    ''' Raised from AfterColUpdate when a genetic algorithm gene is narrowed from Both to one side.
    ''' bLong is True when the user picked Short, that is, when the gene leaves the long side.
    ''' </summary>
    Friend Event RemoveGeneFromKBs(ByVal nGene As Integer, ByVal bLong As Boolean)
    ''' <summary>
    ''' Raised by the delete button in post-training mode in place of DeleteSelectedInputs, leaving
    ''' the removal to the host.
    ''' </summary>
    Friend Event RemoveListOfInputs()
    ''' <summary>
    ''' Raised by the three add-menu handlers in genetic algorithm post-training mode, carrying the
    ''' measurement type the user picked, instead of opening a dialog here.
    ''' </summary>
    Friend Event AddGeneToKBs(ByVal nType As enuAIMeasurementType)

    ''' <summary>
    ''' Selects the side in use: which disabled flag (bDisabledLong or bDisabledShort) is read and
    ''' written, and in post-training mode which single-sided inputs InitData shows.
    ''' </summary>
    Private mbShowLong As Boolean
    ''' <summary>
    ''' Sorted by Number, so grid row r normally holds input r + 1. cmdEdit, cmdCondition,
    ''' AddSystem, AddMeasurement, AddBoolean and DeleteSelectedInputs all rely on that mapping when
    ''' every input has a row.
    ''' </summary>
    Private mdvAIEditor As DataView
    Private mdtAIEditor As DataTable
    ''' <summary>
    ''' 1-based: slot 0 is never filled. Every code path that adds, deletes or shifts inputs sets
    ''' nNumber to the slot index, and GetValues depends on that to match rows to inputs.
    ''' </summary>
    Private matInputs() As TypeInput
    Private msProject As String
    Private msVBABaseName As String
    Private mnAIType As enuAIType
    ''' <summary>
    ''' When set, new boolean and system inputs start with bRequired True, the measurement menu
    ''' entry is removed, and the Req column is captioned "Use".
    ''' </summary>
    Private mbDataFilters As Boolean
    ''' <summary>
    ''' Read-only display mode: edit buttons, toolbar and copy/paste are off, the editable columns
    ''' are locked, and no CGrid wrapper is created.
    ''' </summary>
    Private mbDisplay As Boolean
    ''' <summary>
    ''' Gates the right-click copy/paste menu in MouseUp. Initialize sets it to the opposite of
    ''' display mode, and it is cleared again in picker mode.
    ''' </summary>
    Private mbCopyPaste As Boolean
    ''' <summary>
    ''' Post-training mode: it changes which rows InitData shows, turns on owner-draw graying, and
    ''' routes add and delete actions to host events.
    ''' </summary>
    Private mbPostTraining As Boolean
    ''' <summary>
    ''' Created only in edit mode by InitGrids, so SelectionChanged is never raised while the
    ''' control is in display mode.
    ''' </summary>
    Private WithEvents moGridAIEditor As CGrid
    ''' <summary>
    ''' When set, the grid works as a picker: clicking one row passes that input's title to this
    ''' delegate, and adding, editing, deleting and copy/paste are disabled.
    ''' </summary>
    Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' Localizes the tooltips through TL when the base control asks for translation.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        ToolTip1.SetToolTip(tdbAIEditor, TL("Enter input formulas and applicable symbol and signal type."))
        ToolTip1.SetToolTip(ToolBar1, TL("Add an input formula."))
        ToolTip1.SetToolTip(cmdDelete, TL("Delete the selected input."))
        ToolTip1.SetToolTip(cmdEdit, TL("Edit the selected input."))
    End Sub

    ''' <summary>
    ''' Any finished cell edit is reported through AddNewInput. The values reach matInputs only when
    ''' GetValues is called.
    ''' </summary>
    Private Sub tdbAIEditor_AfterColEdit(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbAIEditor.AfterColEdit
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            RaiseEvent AddNewInput()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            ' Pops the add menu at the toolbar's left edge, 2 pixels below the bottom of its
            ' buttons.
            mnuAdd.Show(Me, New System.Drawing.Point(ToolBar1.Left, ToolBar1.Top + ToolBar1.ButtonSize.Height + 2))

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the disable checkbox in step with the single selected input for the current side. With
    ''' zero or several rows selected, the checkbox is disabled.
    ''' </summary>
    Private Sub moChromosome_SelectionChanged() Handles moGridAIEditor.SelectionChanged
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim nRow As Integer
            Dim nInput As Integer
            Dim oRowView As DataRowView
            Dim colSelected As Collection

            If tdbAIEditor.SelectedRows.Count = 1 Then
                nRow = tdbAIEditor.SelectedRows.Item(0)
                If nRow >= 0 And nRow < mdvAIEditor.Count Then
                    oRowView = mdvAIEditor.Item(nRow)
                    ' Column 0 is Number, which is the input's index in matInputs.
                    nInput = oRowView.Item(0)
                    chkDisable.Enabled = True
                    ' Assigning Checked fires chkDisable_CheckedChanged when the value differs,
                    ' and that handler writes the same flag back and raises AddNewInput.
                    chkDisable.Checked = IIf(mbShowLong, matInputs(nInput).bDisabledLong, matInputs(nInput).bDisabledShort)
                Else
                    chkDisable.Enabled = False
                End If
                RaiseEvent SelectedInputChanged()
            Else
                chkDisable.Enabled = False
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Owner-draw is switched on for the first eight columns only in post-training mode, by
    ''' InitGrids. Cells of inputs disabled on the current side are painted gray.
    ''' </summary>
    Private Sub tdbAIEditor_OwnerDrawCell(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.OwnerDrawCellEventArgs) Handles tdbAIEditor.OwnerDrawCell
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim nInput As Integer
            Dim oRowView As DataRowView

            oRowView = mdvAIEditor.Item(e.Row)
            nInput = oRowView.Item(0)

            ' Skips rows whose Number no longer has a slot, for example while matInputs is being
            ' shrunk.
            If nInput > matInputs.Length - 1 Then Exit Sub

            If IIf(mbShowLong, matInputs(nInput).bDisabledLong, matInputs(nInput).bDisabledShort) Then
                e.Style.BackColor = Color.Gray
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Without a picker delegate, a right-click opens the copy/paste menu. With a delegate, a click
    ''' on exactly one row hands that row to the delegate as a parameter source.
    ''' </summary>
    Private Sub tdbAIEditor_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbAIEditor.MouseUp
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim nRow As Integer
            Dim sInput() As String
            Dim atInputs(0) As TypeInputCopy
            Dim sTitle As String
            If mdelAddParam Is Nothing Then
                ' Display mode or disabled copy/paste means no context menu at all.
                If mbDisplay Or Not mbCopyPaste Then Exit Sub
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    mnuCopy.Visible = (tdbAIEditor.SelectedRows.Count > 0)
                    ' Paste is offered only when the clipboard holds a TypeInputCopy array, the
                    ' same type that mnuCopy_Click stores.
                    mnuPaste.Visible = System.Windows.Forms.Clipboard.GetDataObject.GetDataPresent(atInputs.GetType)
                    mnuCopyPaste.Show(Me.tdbAIEditor, New System.Drawing.Point(e.X, e.Y))
                End If
            Else
                moGridAIEditor.UpdateRowSelections(False)
                If tdbAIEditor.SelectedRows.Count <> 1 Then Exit Sub
                nRow = tdbAIEditor.SelectedRows.Item(0)
                ' The title is built from the "#" cell of the selected row, so it shows the
                ' input's displayed number.
                sTitle = "Input " & CStr(tdbAIEditor.Columns("#").CellValue(nRow))
                sInput = New String() {Nothing, Nothing, sTitle}
                ' The title goes in the third element of the string array. The other arguments are
                ' fixed for every call.
                mdelAddParam.Invoke(sInput, enuFieldType.enuFieldTypeSingle, True, -1, 0, 1)
                Exit Sub
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the checkbox state into the disabled flag of the current side for the single selected
    ''' input, then repaints so OwnerDrawCell can gray or un-gray the row.
    ''' </summary>
    Private Sub chkDisable_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDisable.CheckedChanged
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim nRow As Integer
            Dim nInput As Integer
            Dim oRowView As DataRowView

            If tdbAIEditor.SelectedRows.Count = 1 Then
                nRow = tdbAIEditor.SelectedRows.Item(0)
                If nRow >= 0 And nRow < mdvAIEditor.Count Then
                    oRowView = mdvAIEditor.Item(nRow)
                    nInput = oRowView.Item(0)
                    If mbShowLong Then
                        matInputs(nInput).bDisabledLong = chkDisable.Checked
                    Else
                        matInputs(nInput).bDisabledShort = chkDisable.Checked
                    End If
                End If
                ' Raised whenever exactly one row is selected, even if the row index failed the
                ' range check and nothing was stored.
                RaiseEvent AddNewInput()
            End If
            tdbAIEditor.Refresh()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Applies only to genetic algorithm inputs after training, and only to the Signal column. A
    ''' gene may be narrowed from Both to Long or Short after the user confirms; any other change is
    ''' reverted.
    ''' </summary>
    Private Sub tdbAIEditor_AfterColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbAIEditor.AfterColUpdate
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            If mbPostTraining And mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm Then
                Dim sColumnName As String

                sColumnName = e.Column.DataColumn.DataField

                If sColumnName = "Signal" Then
                    Dim sValue As String
                    Dim sMatInputValue As String
                    Dim nRow As Integer
                    Dim nGene As Integer
                    Dim oRowView As DataRowView
                    Dim sTitle As String
                    Dim bUpdateGeneKBs As Boolean

                    ' Scans all rows for the first whose Signal cell differs from the stored
                    ' nSignal; that is the row the user just changed. The loop stops after
                    ' handling it.
                    For nRow = 0 To mdvAIEditor.Count - 1
                        oRowView = mdvAIEditor.Item(nRow)
                        nGene = oRowView.Item(0)
                        Select Case matInputs(nGene).nSignal
                            Case modAITypes.enuAISignalType.enuBoth
                                sMatInputValue = "Both"
                            Case modAITypes.enuAISignalType.enuLong
                                sMatInputValue = "Long"
                            Case modAITypes.enuAISignalType.enuShort
                                sMatInputValue = "Short"
                            Case Else
                                sMatInputValue = "?"
                        End Select
                        sValue = oRowView.Item(sColumnName)
                        ' Example: gene 4 is stored as Both and the user picks Short. After the
                        ' user says Yes, RemoveGeneFromKBs(4, True) is raised, nSignal becomes
                        ' Short, and the grid is rebuilt.
                        If sMatInputValue <> sValue Then
                            If sMatInputValue = "Both" Then
                                sTitle = TL("The knowledge bases will be edited and rules may be lost.  " & ControlChars.NewLine & "This operation will affect all rules, regardless of your 'Target Accuracy' settings, and is irreversible.  " & ControlChars.NewLine & "Do you want to proceed?")
                                If MsgBox(sTitle, MsgBoxStyle.YesNo, TL("AI")) = vbYes Then
                                    ' "Short" gives True and "Long" gives False. This matches
                                    ' RemoveInputs, where bLong True turns a Both input into
                                    ' Short.
                                    RaiseEvent RemoveGeneFromKBs(nGene, sValue <> "Long")
                                    Select Case sValue
                                        Case "Long"
                                            matInputs(nGene).nSignal = modAITypes.enuAISignalType.enuLong
                                        Case "Short"
                                            matInputs(nGene).nSignal = modAITypes.enuAISignalType.enuShort
                                    End Select
                                    bUpdateGeneKBs = True
                                Else
                                    ' On No, the cell goes back to Both and the knowledge bases
                                    ' are left alone.
                                    oRowView.Item(sColumnName) = sMatInputValue
                                    oRowView.EndEdit()
                                End If
                            Else
                                ' Inputs already limited to Long or Short can't be changed here,
                                ' so the cell is reset to the stored value.
                                oRowView.Item(sColumnName) = sMatInputValue
                                oRowView.EndEdit()
                            End If
                            Exit For
                        End If
                    Next nRow
                    ' Rebuilding is needed because a gene that is now single-sided may no longer
                    ' belong in the current side's view. It also drops any other grid edits not
                    ' yet read by GetValues.
                    If bUpdateGeneKBs Then InitData(mbShowLong)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected inputs to the clipboard as a TypeInputCopy array. Live system objects
    ''' become a ProgID plus a parameter array, so paste can recreate them.
    ''' </summary>
    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            If tdbAIEditor.SelectedRows.Count = 0 Then Exit Sub

            Dim oRowView As DataRowView
            Dim nRow As Integer
            Dim nInput As Integer
            Dim atInputs(tdbAIEditor.SelectedRows.Count - 1) As TypeInputCopy
            Dim i As Integer
            Dim format As System.Windows.Forms.DataFormats.Format
            Dim data As System.Windows.Forms.IDataObject

            For nRow = 0 To tdbAIEditor.SelectedRows.Count - 1
                oRowView = mdvAIEditor.Item(tdbAIEditor.SelectedRows.Item(nRow))
                ' The Number column maps the view row to its slot in matInputs, whatever order the
                ' rows were selected in.
                nInput = oRowView.Item("Number")
                atInputs(nRow).sFormula = matInputs(nInput).sFormula
                ' A missing condition is stored as an empty string, so the copy never carries
                ' Nothing there.
                If matInputs(nInput).sCondition Is Nothing Then
                    atInputs(nRow).sCondition = ""
                Else
                    atInputs(nRow).sCondition = matInputs(nInput).sCondition
                End If
                If Not (matInputs(nInput).oSystem Is Nothing) Then
                    ' The value gcolAllSystems holds under the system's ShortName is stored as
                    ' sProgID. mnuPaste_Click passes it to CreateSystemObject.
                    atInputs(nRow).sProgID = gcolAllSystems.Item(matInputs(nInput).oSystem.ShortName)
                    ' ReDim sizes the array by upper bound, so it has NumParameters + 1 slots, and
                    ' the loop fills the first NumParameters of them.
                    ReDim atInputs(nRow).afParameters(matInputs(nInput).oSystem.NumParameters)
                    For i = 0 To matInputs(nInput).oSystem.NumParameters - 1
                        atInputs(nRow).afParameters(i) = matInputs(nInput).oSystem.ParameterValue(i)
                    Next i
                End If
                atInputs(nRow).nIndexSystemMeas = matInputs(nInput).nIndexSystemMeas
                atInputs(nRow).sSymbol = matInputs(nInput).sSymbol
                atInputs(nRow).nTimeframe = matInputs(nInput).nTimeframe
                atInputs(nRow).bDynamic = matInputs(nInput).bDynamic
                atInputs(nRow).nTolerance = matInputs(nInput).nTolerance
                atInputs(nRow).nSignal = matInputs(nInput).nSignal
                atInputs(nRow).nType = matInputs(nInput).nType
                atInputs(nRow).bRequired = matInputs(nInput).bRequired
            Next nRow

            ' The clipboard format is named after the array type's full name. That is the same
            ' name GetDataPresent(Type) checks in MouseUp and in paste, so the two sides match.
            format = System.Windows.Forms.DataFormats.GetFormat(atInputs.GetType.FullName)
            data = New System.Windows.Forms.DataObject
            ' autoConvert is False, so the data is offered only under this custom format.
            data.SetData(format.Name, False, atInputs)
            System.Windows.Forms.Clipboard.SetDataObject(data)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds each copied input and appends it through the same add routines as the dialogs.
    ''' Formula inputs are therefore compiled again, and one that fails shows its error while the
    ''' rest continue.
    ''' </summary>
    Private Sub mnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPaste.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim nInput As Integer
            Dim atInputs(0) As TypeInputCopy
            Dim sys As CSystemBase
            Dim data As System.Windows.Forms.IDataObject
            Dim tInput As TypeInput
            data = System.Windows.Forms.Clipboard.GetDataObject()

            ' Nothing is pasted unless the clipboard holds the exact TypeInputCopy array format.
            If Not data.GetDataPresent(atInputs.GetType) Then Exit Sub

            ' tBinSettings is not part of the copy, so pasted inputs get whatever a New TypeInput
            ' holds there.
            atInputs = data.GetData(atInputs.GetType)
            For Each tInputCopy As TypeInputCopy In atInputs
                tInput = New TypeInput
                tInput.sFormula = tInputCopy.sFormula
                tInput.sCondition = tInputCopy.sCondition
                ' The parameters are restored by index onto a fresh system object, reading as many
                ' values as that new object reports.
                If Not tInputCopy.sProgID Is Nothing AndAlso tInputCopy.sProgID.Length > 0 Then
                    sys = CVotingEngineLib.CreateSystemObject(tInputCopy.sProgID)
                    For nInput = 0 To sys.NumParameters - 1
                        sys.ParameterValue(nInput) = tInputCopy.afParameters(nInput)
                    Next nInput
                    tInput.oSystem = sys
                End If
                tInput.nIndexSystemMeas = tInputCopy.nIndexSystemMeas
                tInput.sSymbol = tInputCopy.sSymbol
                tInput.nTimeframe = tInputCopy.nTimeframe
                tInput.bDynamic = tInputCopy.bDynamic
                tInput.nTolerance = tInputCopy.nTolerance
                tInput.nSignal = tInputCopy.nSignal
                tInput.nType = tInputCopy.nType
                tInput.bRequired = tInputCopy.bRequired
                ' All three routines append a new row, because bEdit is False. AddMeasurement and
                ' AddBoolean also overwrite nType and set nTolerance to -1.
                Select Case tInput.nType
                    Case modAITypes.enuAIMeasurementType.enuBinary
                        AddBoolean(tInput, False, 0, False)
                    Case modAITypes.enuAIMeasurementType.enuContinuous
                        AddMeasurement(tInput, False, 0)
                    ' Select Case runs only the first matching Case, so enuContinuous always goes
                    ' to AddMeasurement, and only enuSystemMeas reaches this branch.
                    Case modAITypes.enuAIMeasurementType.enuSystemMeas, modAITypes.enuAIMeasurementType.enuContinuous
                        AddSystem(tInput, False, 0)
                End Select
            Next tInputCopy
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' In post-training mode the host removes the inputs after the RemoveListOfInputs event;
    ''' otherwise the selected rows are deleted here and the inputs renumbered.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            If mbPostTraining Then
                RaiseEvent RemoveListOfInputs()
            Else
                DeleteSelectedInputs()
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one or more measurement inputs from a single formula. A range such as 10:30:10 inside
    ''' the brackets is expanded by ParseMultiInput into one input per value.
    ''' </summary>
    Private Sub mnuMeasurement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuMeasurement.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim asFormulas() As String
            Dim nInput As Integer
            Dim sError As String
            Dim frmFormula As New VTVBA110.frmFormulaBuilder
            Dim nRows As Integer
            Dim tInput As TypeInput
            ' Genetic algorithm post-training adds the gene through the host instead of a dialog
            ' here.
            If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm AndAlso mbPostTraining Then
                RaiseEvent AddGeneToKBs(modAITypes.enuAIMeasurementType.enuContinuous)
            Else
                nRows = mdtAIEditor.Rows.Count
                ' Example: with 4 rows the dialog is titled "Add Measurement Input 5".
                frmFormula.Initialize(TL("Add Measurement Input " & nRows + 1), Editor.Enums.UserType.None)
                frmFormula.ShowSaveToLibraryButton = False
                If frmFormula.ShowDialog = Windows.Forms.DialogResult.OK Then
                    tInput.sCondition = ""
                    tInput.sSymbol = frmFormula.Symbol
                    tInput.bDynamic = True
                    ' Measurement inputs always start as not required. The boolean and system
                    ' handlers use mbDataFilters instead.
                    tInput.bRequired = False
                    tInput.tBinSettings.Initialize()
                    If ParseMultiInput(frmFormula.FormulaText, asFormulas, sError) Then
                        For nInput = 0 To asFormulas.Length - 1
                            tInput.sFormula = asFormulas(nInput)
                            ' Stops at the first expanded formula that fails to compile. Inputs
                            ' added before it stay in the list.
                            If Not AddMeasurement(tInput, False, 0) Then Exit For
                        Next nInput
                    Else
                        MsgBox(TL(sError), MsgBoxStyle.Exclamation, TL("AI"))
                    End If
                End If
                frmFormula.Dispose()
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as mnuMeasurement_Click, but each expanded formula goes through AddBoolean, and
    ''' bRequired follows mbDataFilters.
    ''' </summary>
    Private Sub mnuBoolean_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBoolean.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim asFormulas() As String
            Dim nInput As Integer
            Dim sError As String
            Dim frmFormula As New VTVBA110.frmFormulaBuilder
            Dim nRows As Integer
            Dim tInput As TypeInput
            If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm AndAlso mbPostTraining Then
                RaiseEvent AddGeneToKBs(modAITypes.enuAIMeasurementType.enuBinary)
            Else
                nRows = mdtAIEditor.Rows.Count
                frmFormula.Initialize(TL("Add Boolean Input " & nRows + 1), Editor.Enums.UserType.None)
                frmFormula.ShowSaveToLibraryButton = False
                If frmFormula.ShowDialog = Windows.Forms.DialogResult.OK Then
                    tInput.sCondition = ""
                    tInput.sSymbol = frmFormula.Symbol
                    tInput.bDynamic = True
                    tInput.bRequired = mbDataFilters
                    tInput.tBinSettings.Initialize()
                    If ParseMultiInput(frmFormula.FormulaText, asFormulas, sError) Then
                        For nInput = 0 To asFormulas.Length - 1
                            tInput.sFormula = asFormulas(nInput)
                            If Not AddBoolean(tInput, False, 0, False) Then Exit For
                        Next nInput
                    Else
                        MsgBox(TL(sError), MsgBoxStyle.Exclamation, TL("AI"))
                    End If
                End If
                frmFormula.Dispose()
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one system-measurement input per system chosen in the selection dialog. All of them
    ''' share the formula, tolerance and symbol the dialog returns.
    ''' </summary>
    Private Sub mnuSystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSystem.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim asForms As String
            Dim asSym As String
            Dim anTolerance As Integer
            Dim asFormulas() As String
            Dim anTolerances() As Integer
            Dim aoSystem() As CSystemBase
            Dim asSymbols() As String
            Dim nInput As Integer
            Dim frmSystems As New frmAISystemSelection
            Dim tInput As TypeInput
            If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm AndAlso mbPostTraining Then
                RaiseEvent AddGeneToKBs(modAITypes.enuAIMeasurementType.enuSystemMeas)
            Else
                frmSystems.Initialize(True)
                If frmSystems.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' GetValues fills the formula, the array of selected systems, the tolerance
                    ' and the symbol through ByRef arguments.
                    frmSystems.GetValues(tInput.sFormula, aoSystem, tInput.nTolerance, tInput.sSymbol)
                    tInput.sCondition = ""
                    tInput.bDynamic = True
                    tInput.bRequired = mbDataFilters
                    tInput.tBinSettings.Initialize()
                    For nInput = 0 To aoSystem.Length - 1
                        tInput.oSystem = aoSystem(nInput)
                        ' AddSystem does no compiling, so every selected system is added without
                        ' further checks.
                        AddSystem(tInput, False, 0)
                    Next nInput
                End If
                frmSystems.Dispose()
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the dialog that matches the input type for the single selected row and stores the
    ''' result in place. Boolean and measurement formulas are recompiled, and system inputs are
    ''' rebuilt from the selection dialog.
    ''' </summary>
    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim nRow As Integer
            Dim nType As Integer
            Dim frmFormula As VTVBA110.frmFormulaBuilder
            Dim aoSystems() As CSystemBase
            Dim frmSystem As frmAISystemSelection
            Dim sSymbol As String
            Dim tInput As TypeInput
            ' Left empty: Initialize hides cmdEdit whenever bPostTraining is set.
            If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm AndAlso mbPostTraining Then

            Else
                If tdbAIEditor.SelectedRows.Count = 1 Then
                    nRow = tdbAIEditor.SelectedRows.Item(0)
                    ' Row r holds input r + 1 here, because outside post-training every input has
                    ' a row, in Number order.
                    tInput = matInputs(nRow + 1)
                    sSymbol = IIf(Convert.IsDBNull(mdvAIEditor.Item(nRow)("Symbol")), "", mdvAIEditor.Item(nRow)("Symbol"))
                    Select Case tInput.nType
                        Case modAITypes.enuAIMeasurementType.enuBinary
                            frmFormula = New VTVBA110.frmFormulaBuilder
                            frmFormula.Initialize("Edit Boolean Input " & nRow + 1, Editor.Enums.UserType.None)
                            frmFormula.ShowSaveToLibraryButton = False
                            frmFormula.FormulaText = tInput.sFormula
                            frmFormula.Symbol = sSymbol
                            If frmFormula.ShowDialog = Windows.Forms.DialogResult.OK Then
                                ' The case-sensitive comparison means the input is recompiled only
                                ' when the formula or symbol text actually changed.
                                If [String].Compare(tInput.sFormula, frmFormula.FormulaText, False) <> 0 OrElse [String].Compare(tInput.sSymbol, frmFormula.Symbol, False) <> 0 Then
                                    tInput.sFormula = frmFormula.FormulaText
                                    tInput.sSymbol = frmFormula.Symbol
                                    AddBoolean(tInput, True, nRow, False)
                                End If
                            End If
                            frmFormula.Dispose()
                        Case modAITypes.enuAIMeasurementType.enuContinuous
                            frmFormula = New VTVBA110.frmFormulaBuilder
                            frmFormula.Initialize("Edit Measurement Input " & nRow + 1, Editor.Enums.UserType.None)
                            frmFormula.ShowSaveToLibraryButton = False
                            frmFormula.FormulaText = tInput.sFormula
                            frmFormula.Symbol = sSymbol
                            If frmFormula.ShowDialog = Windows.Forms.DialogResult.OK Then
                                If [String].Compare(tInput.sFormula, frmFormula.FormulaText, False) <> 0 OrElse [String].Compare(tInput.sSymbol, frmFormula.Symbol, False) <> 0 Then
                                    tInput.sFormula = frmFormula.FormulaText
                                    tInput.sSymbol = frmFormula.Symbol
                                    AddMeasurement(tInput, True, nRow)
                                End If
                            End If
                            frmFormula.Dispose()
                        ' Select Case runs only the first matching Case, so enuContinuous is
                        ' handled by the branch above and only enuSystemMeas reaches here.
                        Case modAITypes.enuAIMeasurementType.enuContinuous, modAITypes.enuAIMeasurementType.enuSystemMeas
                            frmSystem = New frmAISystemSelection
                            frmSystem.Initialize(tInput.sFormula, tInput.oSystem, tInput.nTolerance, sSymbol, False)
                            If frmSystem.ShowDialog = Windows.Forms.DialogResult.OK Then
                                frmSystem.GetValues(tInput.sFormula, aoSystems, tInput.nTolerance, tInput.sSymbol)
                                ' The dialog can return several systems, but an edit keeps only
                                ' the first.
                                tInput.oSystem = aoSystems(0)
                                AddSystem(tInput, True, nRow)
                            End If
                            frmSystem.Dispose()
                    End Select
                Else
                    MsgBox(TL("Select one input to edit!"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("AI"))
                End If
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Converts a 1-based array into the Collection the public overload takes. Slot 0 is skipped.
    ''' </summary>
    Friend Sub Initialize(ByVal atInputs() As TypeInput, ByVal sProject As String, ByVal sVBABAseName As String, ByVal bDisplay As Boolean, ByVal nAIType As enuAIType, ByVal bDataFilters As Boolean, ByVal bPostTraining As Boolean, ByVal bShowLong As Boolean, ByVal bReset As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        Dim colInputs As New Collection
        Dim nInput As Integer

        For nInput = 1 To atInputs.Length - 1
            ' With Option Strict Off, the integer index becomes the string key "1", "2" and so on,
            ' so every key is unique.
            colInputs.Add(atInputs(nInput), nInput)
        Next nInput

        Initialize(colInputs, sProject, sVBABAseName, bDisplay, nAIType, bDataFilters, bPostTraining, bShowLong, bReset, delAddParam)
    End Sub

    ''' <summary>
    ''' Stores the mode flags and builds the table, grid and data. It then shows, hides and locks
    ''' buttons and columns according to display, post-training, AI type, data-filter and picker
    ''' modes.
    ''' </summary>
    Public Sub Initialize(ByVal colInputs As Collection, ByVal sProject As String, ByVal sVBABAseName As String, ByVal bDisplay As Boolean, ByVal nAIType As enuAIType, ByVal bDataFilters As Boolean, ByVal bPostTraining As Boolean, ByVal bShowLong As Boolean, ByVal bReset As Boolean, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim sTitle As String

            mdelAddParam = delAddParam
            msProject = sProject
            msVBABaseName = sVBABAseName
            mnAIType = nAIType
            mbDataFilters = bDataFilters
            mbDisplay = bDisplay
            mbPostTraining = bPostTraining
            mbShowLong = bShowLong
            ' Copy/paste starts enabled in edit mode. The picker branch below turns it off again.
            mbCopyPaste = Not bDisplay

            ' Order matters: the table needs mnAIType for its columns, InitGrids reads the mode
            ' flags, the view must be bound before InitData adds rows to it, and InitData fills
            ' matInputs.
            InitializeDataTable()

            InitGrids()

            BindDataTables()

            InitData(colInputs, mbShowLong)

            Select Case mnAIType
                Case modAITypes.enuAIType.enuNeuralNetwork
                    sTitle = "Input"
                Case modAITypes.enuAIType.enuGeneticAlgorithm
                    ' Genetic algorithm inputs are called "Data Filter" in data-filter mode and
                    ' "Gene" otherwise.
                    sTitle = IIf(bDataFilters, "Data Filter", "Gene")
                Case Else
                    sTitle = "Variable"
            End Select

            ' Fuzzy logic narrows the Input column a second time, by 66 pixels, but only when it
            ' is still wider than 200 pixels after InitGrids.
            If mnAIType = modAITypes.enuAIType.enuFuzzyLogic And tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Input").Width > 200 Then
                tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Input").Width -= 66
            End If

            tdbAIEditor.Columns("Input").Caption = sTitle
            cmdDelete.Visible = Not bDisplay
            cmdEdit.Visible = Not bDisplay And Not bPostTraining
            cmdAdd.Visible = Not bDisplay
            ' The condition button applies to fuzzy logic only, and only outside display and
            ' post-training modes.
            cmdCondition.Visible = Not bDisplay And mnAIType = modAITypes.enuAIType.enuFuzzyLogic And Not bPostTraining

            If bDataFilters Then
                mnuAdd.MenuItems.Remove(mnuMeasurement)
                tdbAIEditor.Columns("Req").Caption = "Use"
            End If
            ToolBar1.Visible = Not bDisplay
            If bPostTraining Then
                ' cmdEdit is hidden in post-training mode, so the toolbar moves left into its
                ' place.
                ToolBar1.Location = New System.Drawing.Point(cmdEdit.Location.X, ToolBar1.Location.Y)
                If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm Then
                    tdbAIEditor.Splits(0).DisplayColumns("Req").Locked = True
                    tdbAIEditor.Splits(0).DisplayColumns("Req").AllowFocus = False
                Else
                    ' For the non-genetic types after training, adding is allowed only when bReset
                    ' is set, and the toolbar itself is hidden.
                    mnuBoolean.Enabled = bReset
                    mnuMeasurement.Enabled = bReset
                    mnuSystem.Enabled = bReset
                    tdbAIEditor.Splits(0).DisplayColumns("Signal").Locked = True
                    tdbAIEditor.Splits(0).DisplayColumns("Signal").AllowFocus = False
                    tdbAIEditor.Splits(0).DisplayColumns("Req").Visible = False
                    ToolBar1.Visible = False
                End If
                tdbAIEditor.Splits(0).DisplayColumns("Symbol").Locked = True
                tdbAIEditor.Splits(0).DisplayColumns("Symbol").AllowFocus = False
                tdbAIEditor.Splits(0).DisplayColumns("Timeframe").Locked = True
                tdbAIEditor.Splits(0).DisplayColumns("Timeframe").AllowFocus = False
                tdbAIEditor.Splits(0).DisplayColumns("Dynamic").Locked = True
                tdbAIEditor.Splits(0).DisplayColumns("Dynamic").AllowFocus = False
            End If
            ' The disable checkbox appears only for genetic algorithm inputs after training,
            ' outside display mode.
            chkDisable.Visible = Not bDisplay AndAlso bPostTraining AndAlso mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm
            chkDisable.Enabled = (tdbAIEditor.SelectedRows.Count = 1)
            ' Picker mode: the grid serves only as a source of parameters for the delegate, so
            ' every editing path is switched off and a hand cursor hints that rows are clickable.
            If Not mdelAddParam Is Nothing Then
                cmdAdd.Enabled = False
                cmdEdit.Enabled = False
                cmdDelete.Enabled = False
                EnableCopyPaste = False
                tdbAIEditor.Cursor = System.Windows.Forms.Cursors.Hand
            End If
            ' Display mode hides the buttons and toolbar, and the grid is made 46 pixels taller.
            If bDisplay Then tdbAIEditor.Height += 46
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the inputs as a 1-based array: slot 0 keeps its default value and slots 1 to Count
    ''' hold the collection items in order.
    ''' </summary>
    Friend Sub GetValues(ByRef atInputs() As TypeInput)
        Dim colInputs As Collection
        Dim nInput As Integer

        GetValues(colInputs)

        ReDim atInputs(colInputs.Count)
        For nInput = 1 To colInputs.Count
            atInputs(nInput) = colInputs(nInput)
        Next nInput
    End Sub

    ''' <summary>
    ''' Writes the grid-editable columns (Symbol, Timeframe, Dynamic, Signal, Req) back into
    ''' matInputs and returns every input in a new Collection keyed by nNumber.
    ''' </summary>
    Public Sub GetValues(ByRef colInputs As Collection)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            colInputs = New Collection

            Dim nInput As Integer
            Dim nRow As Integer
            Dim oRowView As DataRowView
            Dim sTemp As String
            For nInput = 1 To matInputs.Length - 1
                For nRow = 0 To mdvAIEditor.Count - 1
                    oRowView = mdvAIEditor.Item(nRow)
                    ' Rows carry the array index in Number, so this match relies on each input's
                    ' nNumber equaling its slot.
                    If CInt(oRowView.Item("Number")) = matInputs(nInput).nNumber Then
                        ' A DBNull symbol leaves the stored symbol unchanged instead of clearing
                        ' it.
                        If Not Convert.IsDBNull(oRowView.Item("Symbol")) Then
                            matInputs(nInput).sSymbol = oRowView.Item("Symbol")
                        End If
                        sTemp = oRowView.Item("Timeframe").ToString
                        ' The text comes from TimeframeToString, and the part after "Current" is
                        ' parsed: "Current +3" gives 3 and "Current -12" gives -12.
                        If sTemp <> "Current" Then
                            matInputs(nInput).nTimeframe = CInt(sTemp.Replace("Current", "").Trim)
                        Else
                            matInputs(nInput).nTimeframe = 0
                        End If
                        matInputs(nInput).bDynamic = oRowView.Item("Dynamic")
                        sTemp = oRowView.Item("Signal")
                        If sTemp = "Both" Then
                            matInputs(nInput).nSignal = modAITypes.enuAISignalType.enuBoth
                        ElseIf sTemp = "Long" Then
                            matInputs(nInput).nSignal = modAITypes.enuAISignalType.enuLong
                        ElseIf sTemp = "Short" Then
                            matInputs(nInput).nSignal = modAITypes.enuAISignalType.enuShort
                        End If
                        ' Req exists only in the genetic algorithm table, so other types keep
                        ' their stored bRequired.
                        If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm AndAlso Not Convert.IsDBNull(oRowView.Item("Req")) Then
                            matInputs(nInput).bRequired = oRowView.Item("Req")
                        End If
                        ' System measurements always leave this method with nIndexSystemMeas set
                        ' to -1.
                        If matInputs(nInput).nType = modAITypes.enuAIMeasurementType.enuSystemMeas Then matInputs(nInput).nIndexSystemMeas = -1
                    End If
                Next nRow
                ' Every input is added, including inputs with no row in a post-training side view,
                ' so hidden inputs keep their stored values.
                colInputs.Add(matInputs(nInput), matInputs(nInput).nNumber)
            Next nInput
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Grid columns are configured by name. Input and "#" are locked because they change only
    ''' through dialogs; Condition appears only for fuzzy logic, and Req only for genetic
    ''' algorithms.
    ''' </summary>
    Private Sub InitGrids()
        CGrid.InitGrid(tdbAIEditor)
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("#").Locked = True
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Input").Locked = True
        If mnAIType = modAITypes.enuAIType.enuFuzzyLogic Then
            tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Condition").Locked = True
            ' Fuzzy logic gives part of the Input column's width to Condition: 60 percent of
            ' Condition's width is taken from Input.
            tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Input").Width -= CInt(tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Condition").Width * 0.6)
        Else
            tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Condition").Visible = False
        End If
        ' In display mode the normally editable columns are locked and can't take focus.
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Symbol").Locked = mbDisplay
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Timeframe").Locked = mbDisplay
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Timeframe").AllowFocus = Not mbDisplay
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Dynamic").Locked = mbDisplay
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Dynamic").AllowFocus = Not mbDisplay
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Signal").Locked = mbDisplay
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Signal").AllowFocus = Not mbDisplay
        If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm Then
            tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Req").Locked = mbDisplay
            tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Req").AllowFocus = Not mbDisplay
        Else
            tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Req").Visible = False
        End If

        ' Bin settings are stored in the neural network table so they survive a rebuild, but they
        ' are never shown.
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Method").Visible = False
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("BinsSamples").Visible = False
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Min").Visible = False
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Max").Visible = False
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("BinsSize").Visible = False
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Custom").Visible = False

        If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
            tdbAIEditor.Splits.Item(0).DisplayColumns.Item("Signal").Visible = False
        End If

        ' Row positions stand for input positions elsewhere (cmdEdit, DeleteSelectedInputs). That
        ' holds only while rows stay in Number order, so column sorting is switched off.
        tdbAIEditor.AllowSort = False
        ' Owner-draw on the first eight columns is what lets OwnerDrawCell gray disabled inputs,
        ' so it is on only after training.
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item(0).OwnerDraw = mbPostTraining
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item(1).OwnerDraw = mbPostTraining
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item(2).OwnerDraw = mbPostTraining
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item(3).OwnerDraw = mbPostTraining
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item(4).OwnerDraw = mbPostTraining
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item(5).OwnerDraw = mbPostTraining
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item(6).OwnerDraw = mbPostTraining
        tdbAIEditor.Splits.Item(0).DisplayColumns.Item(7).OwnerDraw = mbPostTraining
        If Not mbDisplay Then
            ' Edit mode wraps the grid in a CGrid with extended multi-select. Display mode allows
            ' no selection at all.
            moGridAIEditor = New CGrid(tdbAIEditor, CGrid.enuMultiSelect.enuMultiSelectExtended, False)
            tdbAIEditor.AllowRowSelect = True
        Else
            tdbAIEditor.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.None
            tdbAIEditor.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        End If
    End Sub
    ''' <summary>
    ''' Builds the table behind the grid. Condition is added only for fuzzy logic, Req and the
    ''' disabled flags only for genetic algorithms, and bin settings only for neural networks.
    ''' </summary>
    Private Sub InitializeDataTable()
        mdtAIEditor = New DataTable

        ' Number is stored as Int16, so it holds input indexes up to 32767.
        mdtAIEditor.Columns.Add("Number", Type.GetType("System.Int16"))
        mdtAIEditor.Columns.Add("Input", Type.GetType("System.String"))
        If mnAIType = modAITypes.enuAIType.enuFuzzyLogic Then
            mdtAIEditor.Columns.Add("Condition", Type.GetType("System.String"))
        End If
        mdtAIEditor.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtAIEditor.Columns.Add("Timeframe", Type.GetType("System.String"))
        mdtAIEditor.Columns.Add("Dynamic", Type.GetType("System.Boolean"))
        mdtAIEditor.Columns.Add("Signal", Type.GetType("System.String"))
        If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm Then
            mdtAIEditor.Columns.Add("Req", Type.GetType("System.Boolean"))
            mdtAIEditor.Columns.Add("DisabledLong", Type.GetType("System.Boolean"))
            mdtAIEditor.Columns.Add("DisabledShort", Type.GetType("System.Boolean"))
        End If
        If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
            mdtAIEditor.Columns.Add("Method", Type.GetType("System.Int16"))
            mdtAIEditor.Columns.Add("BinsSamples", Type.GetType("System.Int16"))
            mdtAIEditor.Columns.Add("Min", Type.GetType("System.Single"))
            mdtAIEditor.Columns.Add("Max", Type.GetType("System.Single"))
            mdtAIEditor.Columns.Add("BinsSize", Type.GetType("System.Int16"))
            mdtAIEditor.Columns.Add("Custom", Type.GetType("System.String"))
        End If
    End Sub
    Private Sub BindDataTables()
        ' Sorting on Number keeps the view's row order equal to the input order, whatever order
        ' rows are added in.
        mdvAIEditor = New DataView(mdtAIEditor)
        mdvAIEditor.Sort = "Number"
        tdbAIEditor.SetDataBinding(mdvAIEditor, "", True)
    End Sub

    ''' <summary>
    ''' Replaces matInputs with the collection's items, taken by position into slots 1 to Count, and
    ''' rebuilds the grid. Rows get Number equal to that position, so each item's nNumber should
    ''' match it for GetValues to find its row.
    ''' </summary>
    Public Sub InitData(ByVal colInputs As Collection, ByVal bShowLong As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim nInput As Integer
            ' ReDim sizes by upper bound, giving Count + 1 slots with slot 0 unused.
            ReDim matInputs(colInputs.Count)
            For nInput = 1 To colInputs.Count
                matInputs(nInput) = colInputs(nInput)
            Next nInput
            InitData(bShowLong)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds every grid row from matInputs. Cell edits not yet copied back by GetValues are
    ''' discarded.
    ''' </summary>
    Public Sub InitData(ByVal bShowLong As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim sFormula As String
            Dim nRow As Integer
            Dim svalue As String
            Dim oRowView As DataRowView
            Dim nInput As Integer
            Dim oSystem As CSystemBase
            Dim tInput As TypeInput
            mbShowLong = bShowLong
            mdtAIEditor.Clear()

            For nInput = 1 To matInputs.Length - 1
                tInput = matInputs(nInput)
                ' Outside post-training every input is shown. After training, Both inputs always
                ' appear, while Long inputs appear only in the long view and Short inputs only in
                ' the short view.
                If Not (mbPostTraining AndAlso tInput.nSignal <> modAITypes.enuAISignalType.enuBoth) Or ((mbShowLong And tInput.nSignal = modAITypes.enuAISignalType.enuLong) Or (Not mbShowLong And tInput.nSignal = modAITypes.enuAISignalType.enuShort)) Then
                    oRowView = mdvAIEditor.AddNew()
                    oRowView.Item("Number") = nInput
                    sFormula = tInput.sFormula

                    ' A tolerance of -1 marks formula inputs, because AddMeasurement and
                    ' AddBoolean set it, so they show the bare formula. Example: a system with
                    ' parameters 10 and 20 and tolerance 3 shows as formula(10, 20)[3].
                    If Not tInput.nTolerance = -1 Then
                        If Not tInput.oSystem Is Nothing Then
                            oSystem = tInput.oSystem
                            ' Proprietary systems never show their parameter values.
                            If Not oSystem.Proprietary AndAlso oSystem.NumParameters > 0 Then
                                sFormula += "("
                                For nRow = 0 To oSystem.NumParameters - 1
                                    sFormula += CStr(oSystem.ParameterValue(nRow)) + ", "
                                Next nRow
                                ' Drops the trailing ", " left by the loop.
                                sFormula = sFormula.Substring(0, sFormula.Length - 2)
                                sFormula &= ")"
                            End If
                            oSystem = Nothing
                        End If
                        If tInput.nTolerance > 0 Then sFormula &= "[" & tInput.nTolerance & "]"
                    End If
                    oRowView.Item("Input") = sFormula
                    If mnAIType = modAITypes.enuAIType.enuFuzzyLogic Then
                        oRowView.Item("Condition") = tInput.sCondition
                    End If
                    oRowView.Item("Symbol") = tInput.sSymbol
                    oRowView.Item("Timeframe") = TimeframeToString(tInput.nTimeframe)
                    oRowView.Item("Dynamic") = tInput.bDynamic
                    Select Case tInput.nSignal
                        Case modAITypes.enuAISignalType.enuBoth
                            oRowView.Item("Signal") = "Both"
                        Case modAITypes.enuAISignalType.enuLong
                            oRowView.Item("Signal") = "Long"
                        Case modAITypes.enuAISignalType.enuShort
                            oRowView.Item("Signal") = "Short"
                    End Select
                    If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm Then
                        oRowView.Item("Req") = tInput.bRequired
                    End If
                    If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
                        oRowView.Item("Method") = tInput.tBinSettings.nBinningMethod
                        oRowView.Item("BinsSamples") = tInput.tBinSettings.nNumBinsSamples
                        oRowView.Item("Min") = tInput.tBinSettings.fMinBin
                        oRowView.Item("Max") = tInput.tBinSettings.fMaxBin
                        oRowView.Item("BinsSize") = tInput.tBinSettings.nNumBinsSize
                        oRowView.Item("Custom") = tInput.tBinSettings.sCustomBoundaries
                    End If
                    oRowView.EndEdit()
                End If
            Next nInput

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Expands bracketed start:end:step ranges into one formula per value and returns True, or
    ''' returns False with sError set. Example: "Average(10:30:10, C)" gives "Average(10, C)",
    ''' "Average(20, C)" and "Average(30, C)".
    ''' </summary>
    Private Function ParseMultiInput(ByVal sFormula As String, ByRef asFormulas() As String, ByRef sError As String) As Boolean
        Dim nStartBracket As Integer = 0
        Dim nStartInputNumber As Single
        Dim nEndInputNumber As Single
        Dim nIncrement As Single
        Dim asSplitFormula1() As String
        Dim asSplitFormula2() As String
        Dim nPlaceholderFormula As Integer
        Dim nCount As Integer
        Dim nNumFormulas As Integer
        Dim asFormulasTemp() As String
        Dim sTemp As String
        Dim nEndParameter As Integer
        Dim nEndBracket As Integer
        ' Both characters must appear after position 0. Otherwise the formula comes back as a
        ' one-element array, unchanged.
        If sFormula.IndexOf(":"c) > 0 AndAlso sFormula.IndexOf("("c) > 0 Then
            Try
                ReDim asFormulas(0)
                asFormulas(0) = sFormula
                ' Each pass expands one range and repeats while the first formula still contains a
                ' colon. nStartBracket is not reset between passes, so later passes search only
                ' after the bracket found earlier.
                While asFormulas(0).IndexOf(":"c) > 0
                    nNumFormulas = 0
                    sFormula = asFormulas(0)

                    ' Walks the "(" positions until the first argument of a bracket group has at
                    ' least two colons, or no "(" remains. nEndParameter ends that argument at the
                    ' nearer of the next "," and ")".
                    Do
                        nStartBracket = sFormula.IndexOf("("c, nStartBracket + 1)
                        nEndBracket = sFormula.IndexOf(")"c, nStartBracket + 1)
                        If nStartBracket > 0 Then
                            ' IndexOf gives -1 when no comma follows, and Min would pick it, so
                            ' the next line falls back to the closing bracket.
                            nEndParameter = System.Math.Min(nEndBracket, sFormula.IndexOf(","c, nStartBracket + 1))
                            If nEndParameter < 0 Then nEndParameter = nEndBracket
                        Else
                            nEndParameter = nEndBracket
                        End If
                        asSplitFormula2 = sFormula.Substring(nStartBracket + 1, nEndBracket - nStartBracket - 1).Split(","c)
                    Loop While asSplitFormula2(0).Split(":"c).Length <= 2 AndAlso nStartBracket > 0
                    '' This loops through the paramaters (until it finds the ":")
                    For nPlaceholderFormula = 0 To asFormulas.Length - 1
                        ' Bracket and argument positions come from the first formula in the list
                        ' but are applied to every formula produced so far.
                        sFormula = asFormulas(nPlaceholderFormula)
                        For nCount = 0 To asSplitFormula2.Length - 1
                            asSplitFormula1 = asSplitFormula2(nCount).Split(":"c)
                            If asSplitFormula1.Length > 2 Then

                                ' This loops through and creates multi-inputs
                                nStartInputNumber = CSng(asSplitFormula1(0))
                                ' CSng throws on non-numeric parts, and the Catch below turns that
                                ' into the parser error.
                                nEndInputNumber = CSng(asSplitFormula1(1))
                                nIncrement = CSng(asSplitFormula1(2))
                                Do
                                    ' Only text before nEndParameter is searched for the range,
                                    ' and the rest of the formula is appended unchanged. The
                                    ' Do...Loop While body runs once even when start exceeds end,
                                    ' yielding one formula with the start value.
                                    sTemp = sFormula.Substring(0, nEndParameter).Replace(asSplitFormula2(nCount), nStartInputNumber.ToString) + sFormula.Substring(nEndParameter)
                                    ReDim Preserve asFormulasTemp(nNumFormulas)
                                    asFormulasTemp(nNumFormulas) = sTemp
                                    nStartInputNumber += nIncrement
                                    nNumFormulas += 1

                                    ' The count covers every formula built in this pass. A range
                                    ' of 1:101:1 reaches 101 and fails, and a zero or negative
                                    ' step with start at or below end can only stop here.
                                    If nNumFormulas > 100 Then
                                        sError = "Cannot enter more than 100 inputs at one time."
                                        ParseMultiInput = False
                                        Exit Function
                                    End If
                                Loop While nStartInputNumber <= nEndInputNumber
                                Exit For
                            End If
                        Next nCount
                    Next nPlaceholderFormula
                    ' The expanded list becomes the input of the next pass, which looks for
                    ' another range.
                    asFormulas = asFormulasTemp
                End While
            Catch ex As Exception
                ' Any exception in the parse becomes this generic message with a False result.
                sError = TL("The multi-input parser generated an error.")
                Return False
            End Try
        Else
            ReDim asFormulas(0)
            asFormulas(0) = sFormula
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds or updates a system-measurement input without compiling anything. With bEdit it
    ''' rewrites input nRow + 1 and that row's Input and Symbol cells; otherwise it appends a fully
    ''' filled row and grows matInputs by one.
    ''' </summary>
    Private Sub AddSystem(ByVal tInput As TypeInput, ByVal bEdit As Boolean, ByVal nRow As Integer)
        Dim nInput As Integer
        Dim sName As String
        Dim oSystem As CSystemBase
        Dim i As Integer
        Dim oRowView As DataRowView = Nothing
        If Not bEdit Then
            tInput.nType = modAITypes.enuAIMeasurementType.enuSystemMeas
            oRowView = mdvAIEditor.AddNew
            ' Slot 0 is unused, so the last index equals the current input count, and the new
            ' input takes the next number.
            nInput = matInputs.Length - 1
            oRowView.Item("Number") = nInput + 1
        End If

        sName = tInput.sFormula
        If Not tInput.oSystem Is Nothing Then
            oSystem = tInput.oSystem
            ' The display name is built the same way as in InitData. Example: parameters 14 and 3
            ' give formula(14, 3), and a tolerance of 2 then appends [2].
            If Not oSystem.Proprietary AndAlso oSystem.NumParameters > 0 Then
                sName = sName + "("
                For i = 0 To oSystem.NumParameters - 1
                    sName = sName + CStr(oSystem.ParameterValue(i)) + ", "
                Next i
                sName = sName.Substring(0, sName.Length - 2)
                sName = sName + ")"
            End If
            oSystem = Nothing
        End If

        If tInput.nTolerance > 0 Then sName = sName + "[" + CStr(tInput.nTolerance) + "]"

        If bEdit Then
            ' An edit changes only the Input and Symbol cells. Timeframe, Dynamic, Signal and Req
            ' keep whatever the grid shows.
            matInputs(nRow + 1) = tInput
            oRowView = mdvAIEditor.Item(nRow)
            oRowView.Item("Input") = sName
            If tInput.sSymbol Is Nothing Then
                oRowView.Item("Symbol") = ""
            Else
                oRowView.Item("Symbol") = tInput.sSymbol
            End If
            oRowView.EndEdit()
            matInputs(nRow + 1) = tInput
        Else
            oRowView.Item("Input") = sName
            oRowView.Item("Symbol") = tInput.sSymbol
            oRowView.Item("Timeframe") = TimeframeToString(tInput.nTimeframe)
            oRowView.Item("Dynamic") = tInput.bDynamic
            Select Case tInput.nSignal
                Case modAITypes.enuAISignalType.enuLong
                    oRowView.Item("Signal") = "Long"
                Case modAITypes.enuAISignalType.enuShort
                    oRowView.Item("Signal") = "Short"
                Case Else
                    ' Any signal value other than Long or Short is shown as Both.
                    oRowView.Item("Signal") = "Both"
            End Select
            If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm Then
                oRowView.Item("Req") = tInput.bRequired
            End If
            If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
                oRowView.Item("Method") = tInput.tBinSettings.nBinningMethod
                oRowView.Item("BinsSamples") = tInput.tBinSettings.nNumBinsSamples
                oRowView.Item("Min") = tInput.tBinSettings.fMinBin
                oRowView.Item("Max") = tInput.tBinSettings.fMaxBin
                oRowView.Item("BinsSize") = tInput.tBinSettings.nNumBinsSize
                oRowView.Item("Custom") = tInput.tBinSettings.sCustomBoundaries
            End If
            oRowView.EndEdit()
            ' Growing by one and setting nNumber to the new index keeps nNumber equal to the slot.
            ReDim Preserve matInputs(nInput + 1)
            tInput.nNumber = nInput + 1
            matInputs(nInput + 1) = tInput
        End If
        RaiseEvent AddNewInput()
    End Sub

    ''' <summary>
    ''' Validates a measurement formula by saving it as a temporary "Return formula" script and
    ''' compiling the project, then stores the input on success. Returns False, leaving grid and
    ''' array untouched, when compilation reports errors.
    ''' </summary>
    Private Function AddMeasurement(ByVal tInput As TypeInput, ByVal bEdit As Boolean, ByVal nRow As Integer) As Boolean
        Dim nInput As Integer
        Dim oRowView As DataRowView
        Dim sScriptName As String
        Dim sError As String
        Dim asErrors() As VTVBA110.CIDE.VBAErrorMsg
        Dim sFile As String
        Dim sSubName As String
        Dim bError As Boolean
        Dim sDummy As String

        nInput = matInputs.Length - 1
        ' "+" binds tighter than "&", so the suffix is the 1-based number. With four inputs a new
        ' measurement uses msVBABaseName followed by 5, and editing grid row 2 uses the suffix 3.
        sScriptName = msVBABaseName & CInt(IIf(bEdit, nRow, nInput)) + 1
        ' Line breaks become spaces so the formula fits on the single "Return" line of the script.
        tInput.sFormula = tInput.sFormula.Replace(ControlChars.NewLine, " ")
        ' For neural networks any earlier float or bool script of that name is removed first. The
        ' formula is saved as a bool function and only the strategies are compiled.
        If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
            VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuFloatFunc, msProject)
            VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuBoolFunc, msProject)

            sDummy = VTVBA110.CIDE.SaveScript(enumVBAScriptType.enuBoolFunc, msProject, sScriptName, "Return " & tInput.sFormula, True)
            VTVBA110.CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileStrategies, msProject, False, False, False, False, Date.MinValue, sError)
        Else
            If bEdit Then VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuFloatFunc, msProject)
            sDummy = VTVBA110.CIDE.SaveScript(enumVBAScriptType.enuFloatFunc, msProject, sScriptName, "Return " & tInput.sFormula, True)
            VTVBA110.CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileAll, msProject, False, False, False, False, Date.MinValue, sError)
        End If

        ' Any non-blank text returned by the compiler counts as a failure.
        bError = (Not sError Is Nothing) AndAlso (sError.Trim.Length > 0)
        If bError Then
            asErrors = VTVBA110.CIDE.GetFailedFileVBAErrorMsg(sError)
            ' Scripts named in the compiler errors are deleted before the errors are shown.
            VTVBA110.CIDE.DeleteFailedScripts(asErrors, enumVBAScriptType.enuFloatFunc, msProject)
            sFile = VTVBA110.CIDE.ConvertErrorMsgIntoString(asErrors, False, True, msProject)
            MsgBox(TL("This measurement input has compiling errors: %1", ControlChars.NewLine & sFile & ControlChars.NewLine), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Compile error"))
        Else

            If bEdit Then
                oRowView = mdvAIEditor.Item(nRow)
                oRowView.Item("Input") = tInput.sFormula
                If tInput.sSymbol Is Nothing Then
                    oRowView.Item("Symbol") = ""
                Else
                    oRowView.Item("Symbol") = tInput.sSymbol
                End If
                oRowView.EndEdit()
                matInputs(nRow + 1) = tInput
            Else
                ' A tolerance of -1 marks a formula input, so InitData shows it without a
                ' parameter list or bracketed tolerance.
                tInput.nTolerance = -1
                tInput.nType = modAITypes.enuAIMeasurementType.enuContinuous
                oRowView = mdvAIEditor.AddNew()
                oRowView.Item("Number") = nInput + 1
                oRowView.Item("Input") = tInput.sFormula
                If mnAIType = modAITypes.enuAIType.enuFuzzyLogic Then
                    oRowView.Item("Condition") = tInput.sCondition
                End If

                If tInput.sSymbol Is Nothing Then
                    oRowView.Item("Symbol") = ""
                Else
                    oRowView.Item("Symbol") = tInput.sSymbol
                End If
                oRowView.Item("Timeframe") = TimeframeToString(tInput.nTimeframe)
                oRowView.Item("Dynamic") = tInput.bDynamic
                Select Case tInput.nSignal
                    Case modAITypes.enuAISignalType.enuLong
                        oRowView.Item("Signal") = "Long"
                    Case modAITypes.enuAISignalType.enuShort
                        oRowView.Item("Signal") = "Short"
                    Case Else
                        oRowView.Item("Signal") = "Both"
                End Select
                If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm Then
                    oRowView.Item("Req") = tInput.bRequired
                End If
                If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
                    oRowView.Item("Method") = tInput.tBinSettings.nBinningMethod
                    oRowView.Item("BinsSamples") = tInput.tBinSettings.nNumBinsSamples
                    oRowView.Item("Min") = tInput.tBinSettings.fMinBin
                    oRowView.Item("Max") = tInput.tBinSettings.fMaxBin
                    oRowView.Item("BinsSize") = tInput.tBinSettings.nNumBinsSize
                    oRowView.Item("Custom") = tInput.tBinSettings.sCustomBoundaries
                End If
                oRowView.EndEdit()
                ReDim Preserve matInputs(nInput + 1)
                tInput.nNumber = nInput + 1
                matInputs(nInput + 1) = tInput
            End If
            RaiseEvent AddNewInput()
        End If
        ' The temporary script is deleted whether or not it compiled, so compilation serves only
        ' as a check.
        If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
            VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuBoolFunc, msProject)
        Else
            VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuFloatFunc, msProject)
        End If
        Return Not bError
    End Function

    ''' <summary>
    ''' Edits the condition of one fuzzy logic variable. A non-blank condition is compile-checked
    ''' through AddBoolean; a blank one is cleared directly without compiling.
    ''' </summary>
    Private Sub cmdCondition_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCondition.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            If mnAIType <> modAITypes.enuAIType.enuFuzzyLogic Then Exit Sub

            Dim nRow As Integer
            Dim oFForm As VTVBA110.frmFormulaBuilder
            Dim tInput As TypeInput
            Dim oRowView As DataRowView
            Dim sError As String = TL("Select one variable to add a condition for")
            If tdbAIEditor.SelectedRows.Count <> 1 Then
                MsgBox(sError, MsgBoxStyle.Exclamation, TL("Consensus"))
                Exit Sub
            End If

            nRow = tdbAIEditor.SelectedRows.Item(0)
            ' Rows 0 to Count - 1 map to inputs 1 to Count, so a larger row index has no input.
            If nRow >= matInputs.Length - 1 Then
                MsgBox(sError, MsgBoxStyle.Exclamation, TL("Consensus"))
                Exit Sub
            End If

            tInput = matInputs(nRow + 1)
            oFForm = New VTVBA110.frmFormulaBuilder
            oFForm.Initialize("Edit Condition " & nRow + 1, Editor.Enums.UserType.None)
            oFForm.ShowSaveToLibraryButton = False
            oFForm.ShowSymbolButton = False
            oFForm.FormulaText = tInput.sCondition

            If oFForm.ShowDialog() = DialogResult.OK Then
                tInput.sCondition = oFForm.FormulaText
                ' Whitespace-only text counts as clearing the condition.
                If tInput.sCondition.Trim.Length > 0 Then
                    AddBoolean(tInput, True, nRow, True)
                Else
                    oRowView = mdvAIEditor.Item(nRow)
                    oRowView.Item("Condition") = ""
                    oRowView.EndEdit()
                    matInputs(nRow + 1) = tInput
                    RaiseEvent AddNewInput()
                End If
            End If
            oFForm.Dispose()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same compile-then-store flow as AddMeasurement for boolean formulas, or for a fuzzy logic
    ''' condition when bCondition is set. Outside neural networks the script is saved as a filter.
    ''' </summary>
    Private Function AddBoolean(ByVal tInput As TypeInput, ByVal bEdit As Boolean, ByVal nRow As Integer, ByVal bCondition As Boolean) As Boolean
        Dim nInput As Integer
        Dim oRowView As DataRowView
        Dim sScriptName As String
        Dim sError As String
        Dim asErrors() As VTVBA110.CIDE.VBAErrorMsg
        Dim sFile As String
        Dim sSubName As String
        Dim bError As Boolean
        Dim sDummy As String
        Dim sFormula As String

        nInput = matInputs.Length - 1
        If bCondition Then
            ' Condition scripts use the base name without its last four characters, then
            ' "Condition" and the 1-based number. A base shorter than four characters makes Remove
            ' throw.
            sScriptName = msVBABaseName.Remove(msVBABaseName.Length - 4) & "Condition" & (CInt(IIf(bEdit, nRow, nInput)) + 1)
            tInput.sCondition = tInput.sCondition.Replace(ControlChars.NewLine, " ")
            ' In condition mode the condition text, not the formula, is what gets compiled.
            sFormula = tInput.sCondition
        Else
            sScriptName = msVBABaseName & CInt(IIf(bEdit, nRow, nInput)) + 1
            tInput.sFormula = tInput.sFormula.Replace(ControlChars.NewLine, " ")
            sFormula = tInput.sFormula
        End If
        If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
            VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuFloatFunc, msProject)
            VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuBoolFunc, msProject)

            sDummy = VTVBA110.CIDE.SaveScript(enumVBAScriptType.enuFloatFunc, msProject, sScriptName, "Return " & sFormula, True)
            VTVBA110.CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileStrategies, msProject, False, False, False, False, Date.MinValue, sError)
        Else
            If bEdit Then
                VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuFilter, msProject)
            End If

            sDummy = VTVBA110.CIDE.SaveScript(enumVBAScriptType.enuFilter, msProject, sScriptName, "Return " & sFormula, True)
            VTVBA110.CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileAll, msProject, False, False, False, False, Date.MinValue, sError)
        End If

        bError = (Not sError Is Nothing) AndAlso (sError.Trim.Length > 0)
        If bError Then
            asErrors = VTVBA110.CIDE.GetFailedFileVBAErrorMsg(sError)
            VTVBA110.CIDE.DeleteFailedScripts(asErrors, enumVBAScriptType.enuFilter, msProject)
            sFile = VTVBA110.CIDE.ConvertErrorMsgIntoString(asErrors, False, True, msProject)
            MsgBox(TL("This boolean input has compiling errors: %1", ControlChars.NewLine & sFile & ControlChars.NewLine), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Compile error"))
        Else
            If bEdit Then
                oRowView = mdvAIEditor.Item(nRow)
                oRowView.Item("Input") = tInput.sFormula
                If mnAIType = modAITypes.enuAIType.enuFuzzyLogic Then
                    oRowView.Item("Condition") = tInput.sCondition
                End If
                If tInput.sSymbol Is Nothing Then
                    oRowView.Item("Symbol") = ""
                Else
                    oRowView.Item("Symbol") = tInput.sSymbol
                End If
                oRowView.EndEdit()
                matInputs(nRow + 1) = tInput
            Else
                ' New boolean inputs get tolerance -1 and type Binary whatever they arrived with,
                ' as pasted items do too.
                tInput.nTolerance = -1
                tInput.nType = modAITypes.enuAIMeasurementType.enuBinary
                oRowView = mdvAIEditor.AddNew()
                oRowView.Item("Number") = nInput + 1
                oRowView.Item("Input") = tInput.sFormula
                If tInput.sSymbol Is Nothing Then
                    oRowView.Item("Symbol") = ""
                Else
                    oRowView.Item("Symbol") = tInput.sSymbol
                End If
                oRowView.Item("Timeframe") = TimeframeToString(tInput.nTimeframe)
                oRowView.Item("Dynamic") = tInput.bDynamic
                Select Case tInput.nSignal
                    Case modAITypes.enuAISignalType.enuLong
                        oRowView.Item("Signal") = "Long"
                    Case modAITypes.enuAISignalType.enuShort
                        oRowView.Item("Signal") = "Short"
                    Case Else
                        oRowView.Item("Signal") = "Both"
                End Select
                If mnAIType = modAITypes.enuAIType.enuGeneticAlgorithm Then
                    oRowView.Item("Req") = tInput.bRequired
                End If
                If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
                    oRowView.Item("Method") = tInput.tBinSettings.nBinningMethod
                    oRowView.Item("BinsSamples") = tInput.tBinSettings.nNumBinsSamples
                    oRowView.Item("Min") = tInput.tBinSettings.fMinBin
                    oRowView.Item("Max") = tInput.tBinSettings.fMaxBin
                    oRowView.Item("BinsSize") = tInput.tBinSettings.nNumBinsSize
                    oRowView.Item("Custom") = tInput.tBinSettings.sCustomBoundaries
                End If
                oRowView.EndEdit()
                ReDim Preserve matInputs(nInput + 1)
                tInput.nNumber = nInput + 1
                matInputs(nInput + 1) = tInput
            End If
            RaiseEvent AddNewInput()
        End If
        If mnAIType = modAITypes.enuAIType.enuNeuralNetwork Then
            VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuFloatFunc, msProject)
        Else
            VTVBA110.CIDE.DeleteScript(sScriptName, enumVBAScriptType.enuFilter, msProject)
        End If
        Return Not bError
    End Function

    ''' <summary>
    ''' Deletes the selected rows, moves later inputs down one slot and renumbers them, so Number
    ''' and nNumber stay equal to the slot index. Raises AddNewInput once per deleted row.
    ''' </summary>
    Sub DeleteSelectedInputs()
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim anIndex() As Integer
            Dim nRow As Integer
            Dim nInput As Integer
            Dim nCount As Integer
            Dim nOffset As Integer
            Dim oRowView As DataRowView

            If tdbAIEditor.SelectedRows.Count > 0 Then
                nCount = mdvAIEditor.Count

                ReDim anIndex(tdbAIEditor.SelectedRows.Count - 1)

                For nInput = 0 To tdbAIEditor.SelectedRows.Count - 1
                    anIndex(nInput) = tdbAIEditor.SelectedRows.Item(nInput)
                Next nInput

                ' Deleting in ascending order lets nOffset correct each later index for the rows
                ' already removed.
                Array.Sort(anIndex)

                For nInput = 0 To anIndex.Length - 1
                    ' Example: with 5 inputs and rows 1 and 3 selected, row 1 goes first, and the
                    ' second target becomes row 3 - 1 = 2, which now holds the input formerly
                    ' numbered 4.
                    nRow = anIndex(nInput) - nOffset
                    If nRow >= 0 And nRow < mdvAIEditor.Count Then
                        oRowView = mdvAIEditor.Item(nRow)
                        oRowView.Delete()
                        nCount = mdvAIEditor.Count

                        ' Each following row's Number drops by one, lowest first. That keeps the
                        ' sort order, so row positions in the view don't move during the loop.
                        For nRow = nRow To nCount - 1
                            oRowView = mdvAIEditor.Item(nRow)
                            oRowView.BeginEdit()
                            oRowView.Item("Number") = nRow + 1
                            oRowView.EndEdit()
                            matInputs(nRow + 1) = matInputs(nRow + 2)
                            matInputs(nRow + 1).nNumber = nRow + 1
                        Next nRow
                        ' Drops the now-duplicated last slot, leaving nCount inputs in slots 1 to
                        ' nCount.
                        ReDim Preserve matInputs(nCount)
                        RaiseEvent AddNewInput()
                        nOffset += 1
                    End If
                Next nInput
            Else
                MsgBox(TL("Select one input to delete!"), MsgBoxStyle.Exclamation, TL("AI"))
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Produces the text that GetValues parses back. The sign is written explicitly and Math.Abs
    ''' stops a negative value from getting a second minus.
    ''' </summary>
    Private Function TimeframeToString(ByVal nTimeframe As Integer) As String
        Dim sTemp As String
        sTemp = "Current"
        If nTimeframe > 0 Then
            sTemp &= " +" & nTimeframe
        ElseIf nTimeframe < 0 Then
            sTemp &= " -" & Math.Abs(nTimeframe)
        End If
        Return sTemp
    End Function

    ''' <summary>
    ''' Counts view rows, which after training may be fewer than the inputs, because single-sided
    ''' inputs of the other side are hidden.
    ''' </summary>
    Public Function Count() As Integer
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Return mdvAIEditor.Count
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the input numbers of the selected rows in ascending order, or Nothing when no row is
    ''' selected. Rows outside the view leave 0 in their slot, which sorts first.
    ''' </summary>
    Public Function GetSelection() As Integer()
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim nRow As Integer
            Dim nExRow As Integer
            Dim nExInput As Integer
            Dim oRowView As DataRowView
            Dim anExSelected() As Integer
            If tdbAIEditor.SelectedRows.Count > 0 Then
                ReDim anExSelected(tdbAIEditor.SelectedRows.Count - 1)
                For nExRow = 0 To tdbAIEditor.SelectedRows.Count - 1
                    nRow = tdbAIEditor.SelectedRows.Item(nExRow)
                    If nRow >= 0 And nRow < mdvAIEditor.Count Then
                        oRowView = mdvAIEditor.Item(nRow)
                        nExInput = oRowView.Item("Number")
                        anExSelected(nExRow) = nExInput
                    End If
                Next nExRow
                ' Ascending order suits the binary search in GrayOutInputs and the shifting offset
                ' in RemoveInputs.
                Array.Sort(anExSelected)
                Return anExSelected
            Else
                Return Nothing
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Sets the disabled flag for the current side on every visible input: True when its number is
    ''' in anList, False otherwise. Nothing re-enables them all. Hidden inputs keep their flags.
    ''' </summary>
    Public Sub GrayOutInputs(ByVal anList() As Integer)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim nRow As Integer
            Dim nExInput As Integer
            Dim oRowView As DataRowView
            Dim bDisabled As Boolean
            For nRow = 0 To mdvAIEditor.Count - 1
                oRowView = mdvAIEditor.Item(nRow)
                nExInput = oRowView.Item("Number")
                If anList Is Nothing Then
                    bDisabled = False
                Else
                    ' BinarySearch needs anList sorted ascending, or matches can be missed.
                    bDisabled = (Array.BinarySearch(anList, nExInput) >= 0)
                End If
                If mbShowLong Then
                    matInputs(nExInput).bDisabledLong = bDisabled
                Else
                    matInputs(nExInput).bDisabledShort = bDisabled
                End If
            Next nRow
            tdbAIEditor.Refresh()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the listed inputs from one side. A Both input is narrowed to the other side; a
    ''' single-sided input is deleted from matInputs and later inputs are shifted down and
    ''' renumbered. The list must be sorted ascending.
    ''' </summary>
    Public Sub RemoveInputs(ByVal anInputList() As Integer, ByVal bLong As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Dim nCount As Integer
            Dim nInput As Integer
            Dim nRemoved As Integer
            Dim nNewInput As Integer
            If anInputList Is Nothing Then Exit Sub
            For nCount = 0 To anInputList.Length - 1
                ' Each earlier removal shifts later inputs down one slot, so nRemoved converts an
                ' original number into its current slot.
                nInput = anInputList(nCount) - nRemoved
                If matInputs(nInput).nSignal = modAITypes.enuAISignalType.enuBoth Then
                    ' bLong True leaves the input on the Short side, and False leaves it on Long.
                    matInputs(nInput).nSignal = IIf(bLong, modAITypes.enuAISignalType.enuShort, modAITypes.enuAISignalType.enuLong)
                Else
                    nNewInput = matInputs.Length - 1
                    ' The limit is read before the loop variable starts at nInput, so the loop
                    ' runs to the second-to-last slot and leaves the variable equal to the old
                    ' last index.
                    For nNewInput = nInput To nNewInput - 1
                        matInputs(nNewInput) = matInputs(nNewInput + 1)
                        matInputs(nNewInput).nNumber = nNewInput
                    Next nNewInput
                    ' Drops the last slot, which now duplicates its neighbour.
                    ReDim Preserve matInputs(nNewInput - 1)
                    nRemoved += 1
                End If
            Next nCount
            ' Rebuilds the grid, because narrowed or deleted inputs may no longer belong in the
            ' current side's view.
            InitData(mbShowLong)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Turns the right-click copy/paste menu on or off. Initialize sets it from display mode and
    ''' clears it in picker mode.
    ''' </summary>
    Public Property EnableCopyPaste() As Boolean
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try

                Return mbCopyPaste
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeExceptionInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbCopyPaste = Value
        End Set
    End Property
End Class

' A user control for editing a block's exit stops. One grid is bound to a view of the caller's
' stops table, sorted by name. A second grid shows the parameters table, filtered to the one
' selected stop, and option buttons and a unit combo write back into that stop's row. Initialize
' must run first: it stores the tables and delegate, builds the grids, views and one stop object
' per row, then restores the execution choice. Selecting a stop row calls DisplayParameters, which
' refreshes every dependent control. When an add-parameter delegate is supplied, direct edits are
' cancelled and clicks are forwarded to the delegate instead. The host reads results through
' GetValues, ValidateInput and DataChanged.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize
Imports VelnoMex.modDBUtils
Imports VTGeneticAlgorithmSolver110
Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices

Public Class ctlBlockStopsExits

    ''' <summary>
    ''' When set, the control works as a picker rather than an editor. Grid edits are cancelled,
    ''' most controls are disabled, and clicks on the Enabled column or a parameter row are passed
    ''' to this delegate. The array it receives holds two Nothing slots, the stop name, then the
    ''' field or parameter name.
    ''' </summary>
    Friend mdelAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' Kept from Initialize so that GenericExitExecution_CheckedChanged re-enables the optimization
    ''' columns only when that UI is shown.
    ''' </summary>
    Private mbOptimizationUI As Boolean
    ''' <summary>
    ''' Stop objects keyed by each object's Name with a case-insensitive comparer, so grid text that
    ''' differs only in case still finds its stop. DisplayParameters reads descriptions and images
    ''' from it, and tdbParameters_BeforeColUpdate uses it to test typed values.
    ''' </summary>
    Private mcolStops As SortedList
    ''' <summary>
    ''' The caller's table itself. Edits made through the views and handlers land in it, which is
    ''' what DataChanged detects through GetChanges.
    ''' </summary>
    Private mdtStops As DataTable
    ''' <summary>
    ''' Sorted on Stop so that mdvStops.Find(name) in the option handlers can locate a stop's row.
    ''' The stop grid is bound to this view.
    ''' </summary>
    Private mdvStops As DataView
    Private mdtParameters As DataTable
    ''' <summary>
    ''' Its RowFilter is replaced on every selection and by ResetParameters, so the parameter grid
    ''' shows only one stop's rows at a time.
    ''' </summary>
    Private mdvParameters As DataView

    ''' <summary>
    ''' Wrapper around tdbStops whose SelectionChanged event drives DisplayParameters.
    ''' </summary>
    Private WithEvents moGridStops As VelnoMex.CGrid
    Private WithEvents moGridParameters As VelnoMex.CGrid


#Region " ENUMS "
#End Region

#Region " EVENT DEFINITIONS "
#End Region

#Region " EVENT PROCEDURES "
    ''' <summary>
    ''' Sets every caption through TL. The ampersands mark the mnemonic key of each option or
    ''' button.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Text = TL("Exits")
        fraExitExecution.Text = TL("Execution")
        fraParameters.Text = TL("Parameters")
        fraStopDescription.Text = TL("Stop Description")
        fraEntryCalcOptions.Text = TL("Adjust entry stop level based on:")
        lblPriorBar.Text = TL("Prior Bar:")
        lblCurrentBar.Text = TL("Current Bar:")
        fraCalcOptions.Text = TL("Adjust stop after entry  based on:")
        cmdDefaultExitParam.Text = TL("&Defaults")
        optExitMarketReversal.Text = TL("Market Reversal")
        optExitMarketOnClose.Text = TL("M&arket on Close (current bar)")
        optExitMarketOnOpen.Text = TL("&Market on Open (next bar)")
        optExitStopMarket.Text = TL("&Stop Market")
        optExitMarketOnCloseThruStop.Text = TL("&Market on Close (current bar) Through Stop")
        optEntryHighLow.Text = TL("High\Low Price")
        optEntryClose.Text = TL("Close Price")
        optEntryEntry.Text = TL("Entry Price")
        optEntryOpen.Text = TL("Open Price")
        optHighLow.Text = TL("High\Low Prices")
        optClose.Text = TL("Close Prices")
        lblUnits.Text = TL("Units:")
    End Sub

    ''' <summary>
    ''' Resets exactly one stop. It needs a single selected row, reads that row's name from the Stop
    ''' column and asks for confirmation. Only Yes calls ResetParameters; No and Cancel change
    ''' nothing.
    ''' </summary>
    Private Sub cmdDefaultExitParam_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDefaultExitParam.Click
        Dim lAns As MsgBoxResult
        Dim sName As String
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            '**************************************************************
            '****** make sure they've selected one and only one stop ******
            '**************************************************************
            If tdbStops.SelectedRows.Count > 1 Then
                MsgBox(TL("Select only 1 stop, which you want to reset to default values."), MsgBoxStyle.OkOnly, TL("Too many stops selected"))
                Exit Sub
            ElseIf tdbStops.SelectedRows.Count = 0 Then
                MsgBox(TL("Select a stop, which you want to reset to default values."), MsgBoxStyle.OkOnly, TL("No stop selected"))
                Exit Sub
            Else
                Dim nActive As Integer
                nActive = tdbStops.SelectedRows(0)
                sName = tdbStops.Columns.Item("Stop").CellValue(nActive)
            End If

            lAns = MsgBox(TL("Do you want to reset the parameters for stop '%1' to its default values?", sName), MsgBoxStyle.YesNoCancel, TL("Reset to default?"))
            If lAns = MsgBoxResult.Yes Then
                ResetParameters(sName)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the chosen unit in the selected stop's hidden Unit column. The column is one-based
    ''' while the combo index is zero-based: ATR at index 0 is stored as 1, PIP at index 3 as 4.
    ''' </summary>
    Private Sub cmbUnits_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbUnits.SelectedIndexChanged
        Dim sName As String
        Dim oView As DataView
        Dim nSelected As Integer
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' Events can fire before Initialize has stored the tables, and there is nothing to
            ' update then.
            If mdtStops Is Nothing Then Exit Sub

            If tdbStops.SelectedRows.Count = 1 Then

                nSelected = tdbStops.SelectedRows(0)

                If nSelected >= 0 Then

                    sName = tdbStops.Columns("Stop").CellValue(nSelected)

                    'create a dataview to find the strategy in the data table
                    oView = New DataView(mdtStops)
                    ' The stop name, passed through SQLFixup, sits inside single quotes in the
                    ' filter expression. A temporary view is used so mdvStops keeps its own sort
                    ' and position.
                    oView.RowFilter = "[Stop] = " & "'" & SQLFixup(sName) & "'"

                    'if found make sure the unit value is correct
                    If oView.Count = 1 Then
                        ' The row is written only when the value differs, so DisplayParameters
                        ' setting the combo to the stored unit leaves the row untouched. For
                        ' example, stored Unit 3 becomes index 2, and 2 + 1 = 3 matches.
                        If CInt(oView(0).Item("Unit")) <> cmbUnits.SelectedIndex + 1 Then
                            oView(0).Item("Unit") = cmbUnits.SelectedIndex + 1
                        End If
                    End If
                    oView.Dispose()

                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only optClose is handled, and the stored flag is simply its Checked value. Choosing High\Low
    ''' is therefore recorded as False when unchecking optClose raises this event.
    ''' </summary>
    Private Sub optClose_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optClose.CheckedChanged
        Dim sStop As String
        Dim oRowView As DataRowView
        Dim nIndex As Integer
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            If mdtStops Is Nothing Then Exit Sub

            If tdbStops.SelectedRows.Count = 1 Then
                nIndex = tdbStops.SelectedRows(0)
                If nIndex >= 0 Then
                    sStop = tdbStops.Columns.Item("Stop").CellValue(nIndex)
                    ' Find works because mdvStops is sorted on Stop. It turns the grid's stop name
                    ' into that view's row index.
                    nIndex = mdvStops.Find(sStop)
                    ' DisplayParameters sets these buttons from the stored value, which raises
                    ' this event. The comparison keeps that from rewriting an unchanged row.
                    If CBool(mdvStops(nIndex).Item("ClosePrices")) <> optClose.Checked Then
                        oRowView = mdvStops(nIndex)
                        ' BeginEdit and EndEdit commit the new value to the underlying row in one
                        ' step.
                        oRowView.BeginEdit()
                        oRowView.Item("ClosePrices") = optClose.Checked
                        oRowView.EndEdit()
                    End If
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by all four entry options. A switch raises the event for the button losing its check
    ''' as well as the one gaining it. Select Case True takes the first checked button, and its enum
    ''' value is stored as an integer in EntryCalcOption.
    ''' </summary>
    Private Sub optEntryClose_CheckChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optEntryClose.CheckedChanged, optEntryEntry.CheckedChanged, optEntryHighLow.CheckedChanged, optEntryOpen.CheckedChanged
        Dim sStop As String
        Dim oRowView As DataRowView
        Dim nIndex As Integer
        Dim nEntryCalcOpt As ZenveLor.INSStops.enuEntryCalcOptions
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            If mdtStops Is Nothing Then Exit Sub

            If tdbStops.SelectedRows.Count = 1 Then
                nIndex = tdbStops.SelectedRows(0)
                If nIndex >= 0 Then
                    sStop = tdbStops.Columns.Item("Stop").CellValue(nIndex)
                    nIndex = mdvStops.Find(sStop)
                    Select Case True
                        Case optEntryHighLow.Checked
                            nEntryCalcOpt = ZenveLor.INSStops.enuEntryCalcOptions.enuHighLow
                        Case optEntryClose.Checked
                            nEntryCalcOpt = ZenveLor.INSStops.enuEntryCalcOptions.enuClose
                        Case optEntryEntry.Checked
                            nEntryCalcOpt = ZenveLor.INSStops.enuEntryCalcOptions.enuEntry
                        Case optEntryOpen.Checked
                            nEntryCalcOpt = ZenveLor.INSStops.enuEntryCalcOptions.enuOpen
                    End Select
                    ' The value is written only when it differs from the stored one, so
                    ' redisplaying a stop does not mark its row as changed.
                    If CInt(mdvStops(nIndex).Item("EntryCalcOption")) <> nEntryCalcOpt Then
                        oRowView = mdvStops(nIndex)
                        oRowView.BeginEdit()
                        oRowView.Item("EntryCalcOption") = nEntryCalcOpt
                        oRowView.EndEdit()
                    End If
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Market Reversal needs no stops, so choosing it disables both grids, their columns and the
    ''' related frames. Any other execution choice enables them again. The Min, Max, Increment and
    ''' parameter Optimize columns come back only when the optimization UI is shown.
    ''' </summary>
    Private Sub GenericExitExecution_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optExitMarketOnClose.CheckedChanged, optExitMarketOnCloseThruStop.CheckedChanged, optExitMarketOnOpen.CheckedChanged, optExitStopMarket.CheckedChanged, optExitMarketReversal.CheckedChanged
        Dim bEnable As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            bEnable = Not optExitMarketReversal.Checked

            'disable stops grid
            tdbStops.Enabled = bEnable
            ' The Stop and Parameter columns pass False to EnableColumn, while the editable
            ' columns pass True.
            If bEnable Then
                VelnoMex.CGrid.EnableColumn(tdbStops, "Enabled", True)
                VelnoMex.CGrid.EnableColumn(tdbStops, "Optimize", True)
                VelnoMex.CGrid.EnableColumn(tdbStops, "Stop", False)
            Else
                VelnoMex.CGrid.DisableColumn(tdbStops, "Enabled")
                VelnoMex.CGrid.DisableColumn(tdbStops, "Optimize")
                VelnoMex.CGrid.DisableColumn(tdbStops, "Stop")
            End If
            tdbParameters.Enabled = bEnable
            If bEnable Then
                VelnoMex.CGrid.EnableColumn(tdbParameters, "Parameter", False)
                If mbOptimizationUI Then
                    VelnoMex.CGrid.EnableColumn(tdbParameters, "Optimize", True)
                    VelnoMex.CGrid.EnableColumn(tdbParameters, "Min Value", True)
                    VelnoMex.CGrid.EnableColumn(tdbParameters, "Max Value", True)
                    VelnoMex.CGrid.EnableColumn(tdbParameters, "Increment", True)
                End If
                VelnoMex.CGrid.EnableColumn(tdbParameters, "Default", True)

            Else
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Parameter")
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Optimize")
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Min Value")
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Max Value")
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Increment")
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Default")
            End If

            fraParameters.Enabled = bEnable
            fraStopDescription.Enabled = bEnable
            fraStopsOptimization.Enabled = bEnable

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Every selection change in the stop grid passes through here.
    ''' </summary>
    Private Sub moGridStops_SelectionChanged() Handles moGridStops.SelectionChanged
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            'each time a stop is clicked call DisplayParameters() to correctly display the parameters for that stop
            DisplayParameters()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' A header click passes -1 to SelectRow rather than a row index.
    ''' </summary>
    Private Sub tdbStops_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbStops.HeadClick
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            moGridStops.SelectRow(-1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Without a delegate, typed text is checked against the data type of the bound DataTable
    ''' column, and the old text is put back if the check fails. Focus then returns to the grid.
    ''' </summary>
    Private Sub tdbStops_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbStops.BeforeColUpdate
        Dim sFieldName As String
        Dim sNativeExceptionInfo As String = String.Empty

        'All enable changes come through the "add" method
        Try

            sFieldName = e.Column.DataColumn.DataField

            If mdelAddParam Is Nothing Then

                If Not VelnoMex.CGrid.ValidateGridData(e, mdtStops.Columns.Item(sFieldName).DataType, tdbStops.Columns.Item(e.ColIndex).Text) Then
                    tdbStops.Columns.Item(e.ColIndex).Text = e.OldValue
                End If
                tdbStops.Select()

            Else

                'prevent the user from being able to directly modify the grid
                e.Cancel = True


                Dim sStrategy As String
                ' In picker mode only the Enabled column is forwarded. It is passed as a boolean
                ' field together with the current row's stop name; clicks on other columns are
                ' simply cancelled.
                If StrComp(e.Column.Name, "Enabled", CompareMethod.Text) = 0 Then

                    sStrategy = tdbStops.Columns("Stop").Text

                    Call mdelAddParam(New String() {Nothing, Nothing, sStrategy, "Enabled"}, ZenveLor.enuFieldType.enuFieldTypeBoolean, True, -1, 0, 1)
                End If
            End If


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks edits to the parameter grid. A Default value that passes the type check is also
    ''' assigned to the selected stop's object and read back; if the object holds a different value
    ''' afterwards, the old text is restored and a message names the parameter.
    ''' </summary>
    Private Sub tdbParameters_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbParameters.BeforeColUpdate
        Dim sDataFieldName As String
        Dim sSearchField As String
        Dim sStop As String
        Dim fValue As Single
        Dim oStop As ZenveLor.CStopBase
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            sDataFieldName = e.Column.DataColumn.DataField
            sSearchField = ""

            If mdelAddParam Is Nothing Then

                If VelnoMex.CGrid.ValidateGridData(e, mdtParameters.Columns.Item(sDataFieldName).DataType, tdbParameters.Columns.Item(e.ColIndex).Text) Then

                    If StrComp(e.Column.Name, "Default", CompareMethod.Text) = 0 Then
                        If IsNumeric(tdbParameters.Columns.Item(e.ColIndex).Text) Then
                            ' Option Strict Off lets the grid text convert implicitly to Single
                            ' here. IsNumeric has already rejected text that would fail.
                            fValue = tdbParameters.Columns.Item(e.ColIndex).Text

                            ' Get indicator to see if parameter value is valid
                            sStop = tdbStops.Columns("Stop").CellText(tdbStops.SelectedRows(0))

                            oStop = mcolStops.Item(sStop)

                            If oStop IsNot Nothing Then
                                ' The Parameter column holds the index into the stop's full
                                ' parameter list, not the grid row. ResetParameters skips string
                                ' and plot parameters, so these indexes can have gaps.
                                Dim nParam As Integer = CInt(mdvParameters(tdbParameters.Bookmark).Item("Parameter"))
                                oStop.ParameterValue(nParam) = fValue

                                ' For example, if the stop object keeps 5 when 5.5 is entered, the
                                ' read-back differs and the edit is undone. The assigned value
                                ' stays on the object held in mcolStops.
                                If fValue <> oStop.ParameterValue(nParam) Then
                                    tdbParameters.Columns.Item(e.ColIndex).Text = e.OldValue
                                    MsgBox(TL("The parameter value you entered for '%1' is invalid.  Please re-enter.", oStop.ParameterName(nParam)), MsgBoxStyle.Exclamation, TL("Invalid Parameter Value"))
                                End If
                            End If
                        End If
                    End If

                Else
                    tdbParameters.Columns.Item(e.ColIndex).Text = e.OldValue
                End If

            Else

                'prevent the user from being able to directly modify the grid
                e.Cancel = True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Picker mode only. A mouse-up over a parameter row sends the selected stop and that
    ''' parameter's Default field to the delegate as a single-precision field.
    ''' </summary>
    Private Sub tdbParameters_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbParameters.MouseUp
        Dim aParams() As String
        Dim sParamName As String
        Dim nRow As Integer
        Dim sStop As String
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            If tdbStops.SelectedRows.Count <> 1 Then Exit Sub

            nRow = tdbStops.SelectedRows(0)
            sStop = tdbStops.Columns("Stop").CellValue(nRow)

            ' RowContaining returns a negative value when the click is not on a row, for example
            ' below the last row. The name is then taken from the grid's current row.
            nRow = tdbParameters.RowContaining(e.Y)
            If nRow >= 0 Then
                sParamName = tdbParameters.Columns("Parameter").CellValue(tdbParameters.Row)

                aParams = New String() {Nothing, Nothing, sStop, sParamName, "Default"}

                mdelAddParam.Invoke(aParams, ZenveLor.enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub
#End Region

#Region " PROPERTY DEFINITIONS "
    ''' <summary>
    ''' Returns the same table object passed to Initialize, or Nothing before Initialize has run.
    ''' </summary>
    Public ReadOnly Property Stops() As DataTable
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Dim oDT As DataTable

            Try
                oDT = mdtStops

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try

            Return oDT
        End Get
    End Property

    ''' <summary>
    ''' Returns the parameters table passed to Initialize, including rows that ResetParameters added
    ''' or deleted.
    ''' </summary>
    Public ReadOnly Property Parameters() As DataTable
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Dim oDT As DataTable

            Try
                oDT = mdtParameters

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try

            Return oDT
        End Get
    End Property
#End Region

#Region " PROTECTED METHODS "
#End Region

#Region " PUBLIC METHODS "

    ''' <summary>
    ''' The order matters. The delegate and tables are stored before any setup reads them, InitGrids
    ''' creates moGridStops before InitData selects a row through it, and InitExecution comes last.
    ''' Checking an execution option there raises GenericExitExecution_CheckedChanged.
    ''' </summary>
    Public Sub Initialize(ByVal nExitExecution As CBlockStops.enumExitExecution, ByVal nOptimizeExitsBy As ZenveLor.enuCalculationType, ByVal dtStops As DataTable, ByVal dtParameters As DataTable, ByVal bOptimizationUI As Boolean, ByVal bExecutionUI As Boolean, ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            mdelAddParam = delAddParam

            ' Get a reference to the unit data.
            mdtStops = dtStops
            mdtParameters = dtParameters

            ' Added in the order that matches the one-based Unit column: 1 ATR, 2 Percent, 3
            ' Points, 4 PIP.
            cmbUnits.Items.Add(TL("ATR"))
            cmbUnits.Items.Add(TL("Percent"))
            cmbUnits.Items.Add(TL("Points"))
            cmbUnits.Items.Add(TL("PIP"))

            InitGrids()
            InitData()
            InitExecution(nExitExecution, nOptimizeExitsBy)

            ' reposition Grid if execution UI changes
            If Not bExecutionUI Then
                ' With the execution frame hidden, the stop grid moves up and stretches to the
                ' bottom. For example, with fraParameters.Top 20 and Height 400, the grid gets Top
                ' 25 and Height 371.
                tdbStops.Top = fraParameters.Top + 5
                tdbStops.Height = Height - tdbStops.Top - 4
                fraExitExecution.Visible = False
            End If


            mbOptimizationUI = bOptimizationUI
            If Not bOptimizationUI Then
                fraStopsOptimization.Visible = False
                VelnoMex.CGrid.DisableColumn(tdbStops, "Optimize")
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Optimize")
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Min Value")
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Max Value")
                VelnoMex.CGrid.DisableColumn(tdbParameters, "Increment")
            End If

            ' In picker mode only the two grids react, through the delegate, so every other input
            ' is disabled. DisplayParameters keeps the Defaults button and unit combo disabled as
            ' well.
            If Not mdelAddParam Is Nothing Then
                tdbStops.Cursor = Cursors.Hand
                tdbParameters.Cursor = Cursors.Hand
                fraEntryCalcOptions.Enabled = False
                fraExitExecution.Enabled = False
                fraStopsOptimization.Enabled = False
                fraCalcOptions.Enabled = False
                cmdDefaultExitParam.Enabled = False
                cmbUnits.Enabled = False

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Disposes each stop object, then replaces the list with an empty case-insensitive one so
    ''' later lookups find nothing instead of disposed objects.
    ''' </summary>
    Private Sub Terminate()
        Dim oStop As ZenveLor.CStopBase

        If mcolStops Is Nothing Then
            Exit Sub
        End If

        For Each oStop In mcolStops.Values
            oStop.Dispose()
        Next

        mcolStops = New SortedList(New CaseInsensitiveComparer)
    End Sub

    ''' <summary>
    ''' Reads the execution choice and optimize-by setting back for the host; this is the reverse of
    ''' InitExecution. If no execution option is checked, nExitExecution keeps the value the caller
    ''' passed in.
    ''' </summary>
    Friend Sub GetValues(ByRef nExitExecution As CBlockStops.enumExitExecution, ByRef nOptimizeExitsBy As ZenveLor.enuCalculationType)
        ' Set the exit type.
        Select Case True
            Case optExitMarketReversal.Checked
                nExitExecution = CBlockStops.enumExitExecution.enuMarketReversal
            Case optExitMarketOnClose.Checked
                nExitExecution = CBlockStops.enumExitExecution.enuMarketOnClose
            Case optExitMarketOnOpen.Checked
                nExitExecution = CBlockStops.enumExitExecution.enuMarketOnOpen
            Case optExitStopMarket.Checked
                nExitExecution = CBlockStops.enumExitExecution.enuStopMarket
            Case optExitMarketOnCloseThruStop.Checked
                nExitExecution = CBlockStops.enumExitExecution.enuMarketOnCloseThruStop
        End Select

        nOptimizeExitsBy = ctlOptimizationMetrics.GetOptimizeByComboBoxValue(cmbOptimizeExitsBy)

    End Sub

    ''' <summary>
    ''' Returns False when the user lacks authorization for advanced strategies and any stop in
    ''' mdvStops has Optimize set. mdvStops is never filtered, so every stop row is checked. If an
    ''' exception is caught, the result also stays False.
    ''' </summary>
    Public Function ValidateInput() As Boolean
        Dim bAns As Boolean
        Dim bOptimizeUI As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Display warning message if this block is optimized.
            If Not goSecurity.AuthorizedRunAdvancedStrategies() Then

                For i As Integer = 0 To mdvStops.Count - 1
                    If CBool(mdvStops(i).Item("Optimize")) Then
                        bOptimizeUI = True
                    End If
                Next
                If bOptimizeUI Then
                    MsgBox(TL("You're not authorized to optimize stop parameters. This block is disabled!"), MsgBoxStyle.Exclamation, TL("Not Authorized"))
                    bAns = False
                    Return bAns
                End If
            End If

            bAns = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try

        Return bAns
    End Function

    Public Function DataChanged() As Boolean
        Dim bAns As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' GetChanges returns Nothing when a table has no added, modified or deleted rows. Or
            ' evaluates both sides, so each table is checked.
            bAns = Not mdtStops.GetChanges Is Nothing Or Not mdtParameters.GetChanges Is Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

        End Try
        Return bAns
    End Function

    ''' <summary>
    ''' Checking an option raises GenericExitExecution_CheckedChanged, so the grids' enabled state
    ''' follows the restored choice. An unknown value leaves every option unchecked.
    ''' </summary>
    Private Sub InitExecution(ByVal nExitExecution As CBlockStops.enumExitExecution, ByVal nOptimizeExitsBy As ZenveLor.enuCalculationType)
        Select Case nExitExecution
            Case CBlockStops.enumExitExecution.enuMarketReversal
                optExitMarketReversal.Checked = True
            Case CBlockStops.enumExitExecution.enuMarketOnClose
                optExitMarketOnClose.Checked = True
            Case CBlockStops.enumExitExecution.enuMarketOnOpen
                optExitMarketOnOpen.Checked = True
            Case CBlockStops.enumExitExecution.enuStopMarket
                optExitStopMarket.Checked = True
            Case CBlockStops.enumExitExecution.enuMarketOnCloseThruStop
                optExitMarketOnCloseThruStop.Checked = True
        End Select

        ctlOptimizationMetrics.SetOptimizeByComboBox(cmbOptimizeExitsBy, nOptimizeExitsBy)
    End Sub

    ''' <summary>
    ''' Prepares both grids and wraps them in CGrid objects. Only the stop wrapper is declared
    ''' WithEvents and handled here, so only selection in the stop grid drives the display.
    ''' </summary>
    Private Sub InitGrids()
        VelnoMex.CGrid.InitGrid(tdbStops)
        VelnoMex.CGrid.InitGrid(tdbParameters)
        moGridStops = New VelnoMex.CGrid(tdbStops, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectNone, True)
        moGridParameters = New VelnoMex.CGrid(tdbParameters, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectNone, False)

        'freeze the stop column
        tdbStops.Splits(0).DisplayColumns("Stop").Locked = True

        ' Unit, ClosePrices and EntryCalcOption are edited through the combo and option buttons
        ' rather than shown as columns.
        tdbStops.Splits(0).DisplayColumns("Unit").Visible = False
        tdbStops.Splits(0).DisplayColumns("ClosePrices").Visible = False
        tdbStops.Splits(0).DisplayColumns("EntryCalcOption").Visible = False
        tdbParameters.Splits(0).DisplayColumns("Parameter").Locked = True
        ' The captions the handlers name the parameter columns by (the grid layout, PropBag, is not read).
        tdbParameters.Columns("MinValue").Caption = "Min Value"
        tdbParameters.Columns("MaxValue").Caption = "Max Value"
        tdbParameters.Columns("DefaultValue").Caption = "Default"

    End Sub

    ''' <summary>
    ''' Binds the grids through views and builds one stop object per stop row. Each row's Stop value
    ''' is looked up in gcolAllStops to get the name given to CreateStopObject. A duplicate object
    ''' Name makes SortedList.Add throw, which ends InitData inside Initialize's Try.
    ''' </summary>
    Private Sub InitData()
        Dim i As Integer
        Dim oStop As ZenveLor.CStopBase
        Dim sStopName As String

        ' Create dataviews using sorting
        mdvStops = New DataView(mdtStops)
        mdvStops.Sort = "Stop"
        tdbStops.SetDataBinding(mdvStops, "", True)

        mdvParameters = New DataView(mdtParameters)
        tdbParameters.SetDataBinding(mdvParameters, "", True)

        mcolStops = New SortedList(New CaseInsensitiveComparer)

        ' Loop through the indexes and create an object for each one
        For i = 0 To mdtStops.Rows.Count - 1
            sStopName = CStr(gcolAllStops.Item(mdtStops.Rows(i).Item("Stop")))
            oStop = CVotingEngineLib.CreateStopObject(sStopName)
            mcolStops.Add(oStop.Name, oStop)
        Next i

        ' Selecting the first row raises SelectionChanged, which calls DisplayParameters for that
        ' stop.
        moGridStops.SelectRow(0)
        ' you need to call this line of code in the event that the Stop table is empty.
        ' otherwise, the Parameters control will not load
        If mdtStops.Rows.Count = 0 Then DisplayParameters()

    End Sub

    ''' <summary>
    ''' Refreshes everything that depends on the selected stop. With exactly one selected row it
    ''' filters the parameters, shows the description and image, and sets the unit combo and options
    ''' from that row. Setting them raises their handlers, which write nothing because the values
    ''' already match.
    ''' </summary>
    Private Sub DisplayParameters()
        Dim sStop As String
        Dim oStop As ZenveLor.CStopBase
        Dim nIndex As Integer

        If mdtStops Is Nothing Then
            Exit Sub
        End If

        If tdbStops.SelectedRows.Count = 1 Then
            nIndex = tdbStops.SelectedRows(0)
            sStop = tdbStops.Columns("Stop").CellText(nIndex)

            '****** filter the parameter table by the selected stop ******
            mdvParameters.RowFilter = "Stop='" & SQLFixup(sStop) & "'"

            oStop = mcolStops.Item(sStop)

            lblStopDescription.Text = oStop.Description
            ' The one-based Unit value becomes a combo index; for example, a stored 3 selects
            ' index 2, Points.
            cmbUnits.SelectedIndex = CInt(tdbStops.Columns("Unit").CellText(nIndex)) - 1

            'get optimization info
            optClose.Enabled = oStop.CalcOptionUsed
            optHighLow.Enabled = oStop.CalcOptionUsed
            If tdbStops.Columns("ClosePrices").Value Then optClose.Checked = True Else optHighLow.Checked = True

            Select Case CInt(tdbStops.Columns("EntryCalcOption").Value)
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuHighLow
                    optEntryHighLow.Checked = True
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuClose
                    optEntryClose.Checked = True
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuEntry
                    optEntryEntry.Checked = True
                Case ZenveLor.INSStops.enuEntryCalcOptions.enuOpen
                    optEntryOpen.Checked = True
            End Select

            If oStop.DescriptiveImage Is Nothing Then
                picStop.Visible = False
            Else
                picStop.Visible = True
                picStop.Image = oStop.DescriptiveImage
            End If
        Else
            ' The filter keeps only rows whose Stop is empty, so with no single selection the
            ' parameter grid is normally blank.
            mdvParameters.RowFilter = "Stop=''"
            ' blank out all the infor for this stop
            lblStopDescription.Text = ""
            picStop.Visible = False
        End If

        ' Both stay disabled unless exactly one stop is selected and the control is not in picker
        ' mode.
        cmdDefaultExitParam.Enabled = (tdbStops.SelectedRows.Count = 1) And (mdelAddParam Is Nothing)
        cmbUnits.Enabled = (tdbStops.SelectedRows.Count = 1) And (mdelAddParam Is Nothing)


    End Sub

    ''' <summary>
    ''' Replaces one stop's parameter rows with the defaults from a newly created stop object. That
    ''' object is separate from the one in mcolStops and is disposed at the end. The filter stays on
    ''' sName afterwards, so the grid shows the new rows.
    ''' </summary>
    Private Sub ResetParameters(ByVal sName As String)
        Dim i As Integer
        Dim oStop As ZenveLor.CStopBase
        Dim vFullName As Object
        Dim oView As DataRowView

        '****** create a persistent instance of the specified type ******
        vFullName = gcolAllStops.Item(sName)
        oStop = CVotingEngineLib.CreateStopObject(vFullName)

        '****** delete the parameters for the specified stop ******
        '****** filter the parameter table by the selected stop ******
        mdvParameters.RowFilter = "Stop='" & SQLFixup(sName) & "'"

        '****** clear the default parameters from the table ******
        While mdvParameters.Count > 0
            mdvParameters.Item(0).Delete()
        End While

        ' A row is added only for parameters that are neither string nor plot types. Parameter
        ' stores the index i, so if parameter 1 is a string, the rows hold 0 and 2.
        For i = 0 To oStop.NumParameters - 1
            '****** if the parameter is not an indicator or code block, add it to the grid ******
            If (oStop.ParameterType(i) <> ZenveLor.enuParamType.enuParamTypeString) And (oStop.ParameterType(i) <> ZenveLor.enuParamType.enuParamTypePlot) Then

                '****** add a new line to the parameter data table ******
                oView = mdvParameters.AddNew
                oView.Item("Stop") = sName
                oView.Item("Parameter") = i
                oView.Item("ParameterName") = oStop.ParameterName(i)
                oView.Item("Optimize") = oStop.ParameterOptimized(i)
                oView.Item("MinValue") = oStop.ParameterMinValue(i)
                oView.Item("MaxValue") = oStop.ParameterMaxValue(i)
                oView.Item("Increment") = oStop.ParameterIncrementValue(i)
                oView.Item("DefaultValue") = oStop.ParameterFixedValue(i)
                ' EndEdit commits the new row to mdvParameters' table; it matches the current
                ' filter, so it appears in the grid.
                oView.EndEdit()

            End If
        Next i

        oStop.Dispose()

    End Sub

#End Region


End Class

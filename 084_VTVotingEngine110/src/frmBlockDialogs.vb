' Builds in code the settings and probe dialogs of several strategy blocks on one common frame,
' frmBlockDialog, which owns the body panel, the OK and Cancel buttons and the layout helpers the
' subclasses share. The settings dialogs that have Initialize create their editing controls there,
' so Initialize must run before GetValues, which reads those same controls back. The probe and
' assistant dialogs do all their work in the constructor: they format what they are given into one
' read-only monospaced text view and hide Cancel. OK closes a dialog only when ValidateInput,
' which subclasses may override, accepts the input.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modLocalize
Imports VelnoMex

''' <summary>
''' The settings and probe dialogs of the blocks that had none among the files: each a frmBase with
''' its panel or text and OK/Cancel, built in code. frmBlockDialog gives them the common frame.
''' </summary>
Public Class frmBlockDialog
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' cmdOK has no DialogResult of its own, so clicking it leaves the form open unless cmdOK_Click
    ''' sets one; that is what lets a failed validation keep the dialog up.
    ''' </summary>
    Protected WithEvents cmdOK As New Button
    Protected WithEvents cmdCancel As New Button
    ''' <summary>
    ''' Subclasses place their content here, either directly or through AddText and AddTable.
    ''' </summary>
    Protected pnlBody As New Panel

    Public Sub New()
        MyBase.New()
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(420, 360)
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        ' Cancel closes the dialog with a Cancel result without any handler, and the same happens
        ' through CancelButton when Escape is pressed.
        cmdCancel.DialogResult = Windows.Forms.DialogResult.Cancel
        Dim pnlButtons As New FlowLayoutPanel
        pnlButtons.Dock = DockStyle.Bottom
        ' Right-to-left flow puts the first control added, Cancel, at the right edge and OK to its
        ' left.
        pnlButtons.FlowDirection = FlowDirection.RightToLeft
        pnlButtons.Height = 36
        pnlButtons.Controls.Add(cmdCancel)
        pnlButtons.Controls.Add(cmdOK)
        pnlBody.Dock = DockStyle.Fill
        ' WinForms docks controls in reverse order of the collection, so the body is added first
        ' and fills only the space left after the bottom button strip has taken its 36 pixels.
        ' Swapping these two Add calls would let the body run under the buttons.
        Me.Controls.Add(pnlBody)
        Me.Controls.Add(pnlButtons)
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        ' The icon is set only when the file exists beside the application, so a missing bitmap
        ' folder leaves the default icon instead of throwing.
        If IO.File.Exists(AppPath() & "\Bitmaps\VelmeVik.ico") Then Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub

    ''' <summary>Whether the values may be taken: a read-only block's dialog keeps the settings.</summary>
    Protected Overridable Function ValidateInput() As Boolean
        ' The base dialog accepts anything; overrides show their own message and return False to
        ' keep the dialog open.
        Return True
    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' When mbBlockReadOnly is set, OK acts like Cancel, so callers that only apply values on
        ' an OK result leave the block unchanged; ValidateInput is not even called in that case.
        If mbBlockReadOnly Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        ElseIf ValidateInput() Then
            ' Assigning DialogResult closes a modal form, so only this branch ends the dialog with
            ' OK; a False from ValidateInput leaves the result unset and the form open.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>A read-only text view filling the dialog (the probes and the assistant).</summary>
    Protected Function AddText(ByVal sText As String) As TextBox
        Dim txt As New TextBox
        txt.Multiline = True
        txt.ReadOnly = True
        txt.ScrollBars = ScrollBars.Both
        txt.WordWrap = False
        ' A monospaced font and no word wrap keep columns of the probe text aligned, with scroll
        ' bars covering long lines.
        txt.Font = New Font(FontFamily.GenericMonospace, 9)
        txt.Dock = DockStyle.Fill
        txt.Text = sText
        pnlBody.Controls.Add(txt)
        Return txt
    End Function

    ''' <summary>A label and a control in a row of a table laid out from the top.</summary>
    Protected Shared Sub AddRow(ByVal tbl As TableLayoutPanel, ByVal sLabel As String, ByVal oControl As Control)
        Dim lbl As New Label
        lbl.Text = sLabel
        lbl.AutoSize = True
        lbl.Anchor = AnchorStyles.Left
        ' Anchoring left and right stretches the control across its column, while the label keeps
        ' its natural width.
        oControl.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        ' With two columns the table fills cells row by row, so each label lands in the first
        ' column and its control in the second, and a new row is started for every pair.
        tbl.Controls.Add(lbl)
        tbl.Controls.Add(oControl)
    End Sub

    Protected Function AddTable() As TableLayoutPanel
        Dim tbl As New TableLayoutPanel
        tbl.ColumnCount = 2
        tbl.Dock = DockStyle.Fill
        ' AutoScroll lets long parameter lists scroll instead of being clipped by the fixed dialog
        ' size.
        tbl.AutoScroll = True
        tbl.Padding = New Padding(6)
        pnlBody.Controls.Add(tbl)
        Return tbl
    End Function

    ''' <summary>A drop-down of an enum's members, showing the value given.</summary>
    Protected Shared Function EnumCombo(ByVal oType As Type, ByVal oValue As Object) As ComboBox
        Dim cmb As New ComboBox
        cmb.DropDownStyle = ComboBoxStyle.DropDownList
        ' Items are the boxed enum members in declaration order, so SelectedItem later casts
        ' straight back to the enum type.
        For Each oItem As Object In [Enum].GetValues(oType)
            cmb.Items.Add(oItem)
        Next
        ' Enum.ToObject turns an integer or enum value into a boxed member of oType so it compares
        ' equal to one of the items; a value that matches no member leaves nothing selected, and
        ' casting that empty selection back to the enum yields 0.
        cmb.SelectedItem = [Enum].ToObject(oType, oValue)
        Return cmb
    End Function

End Class

''' <summary>
''' The assistant of a block or system: its name, period, description, parameters and statistics
''' as text.
''' </summary>
Public Class FrmSystemAssistant
    Inherits frmBlockDialog

    Public Sub New(ByVal sTitle As String, ByVal oSystem As Object, ByVal sName As String, ByVal sPeriod As String, ByVal sDescription As String, _
                   ByVal sParameters As String, ByVal sStatistics As String, ByVal bSystem As Boolean, ByVal nClass As enuSystemClass)
        MyBase.New()
        Me.Text = sTitle
        ' The assistant is read-only text, so only OK is offered.
        cmdCancel.Visible = False
        Dim oText As New System.Text.StringBuilder
        oText.AppendLine(sName)
        If Len(sPeriod) > 0 Then oText.AppendLine(sPeriod)
        ' The class line appears only for systems; for a block nClass is ignored.
        If bSystem Then oText.AppendLine(TL("Class: %1", nClass.ToString()))
        ' Each non-empty section follows a blank line, so empty ones add no gap. For example, with
        ' no period and no parameters the text is the name, a blank line, the description, a blank
        ' line and the statistics.
        For Each sPart As String In New String() {sDescription, sParameters, sStatistics}
            If Len(sPart) > 0 Then
                oText.AppendLine()
                oText.AppendLine(sPart)
            End If
        Next
        AddText(oText.ToString())
    End Sub

End Class

''' <summary>The system testing block's settings: its panel ctlBlockSystemTesting1.</summary>
Friend Class frmBlockSystemTesting
    Inherits frmBlockDialog

    Friend ctlBlockSystemTesting1 As New ctlBlockSystemTesting

    Public Sub New()
        MyBase.New()
        Me.Text = TL("System Testing")
        ' This panel needs more room than the default 420 by 360 client size.
        Me.ClientSize = New Size(640, 520)
        ctlBlockSystemTesting1.Dock = DockStyle.Fill
        pnlBody.Controls.Add(ctlBlockSystemTesting1)
    End Sub

End Class

''' <summary>The system ranking block's settings: its panel ctlBlockSystemRanking1.</summary>
Friend Class frmBlockSystemRanking
    Inherits frmBlockDialog

    Friend ctlBlockSystemRanking1 As New ctlBlockSystemRanking

    Public Sub New()
        MyBase.New()
        Me.Text = TL("System Ranking")
        ctlBlockSystemRanking1.Dock = DockStyle.Fill
        pnlBody.Controls.Add(ctlBlockSystemRanking1)
    End Sub

    Protected Overrides Function ValidateInput() As Boolean
        ' Validation is delegated to the panel, so a False there keeps the dialog open.
        Return ctlBlockSystemRanking1.ValidateInput()
    End Function

End Class

''' <summary>The system testing probe: the panel it creates is handed to the caller to fill.</summary>
Friend Class frmBlockSystemTestingProbe
    Inherits frmBlockDialog

    ''' <summary>
    ''' oProbe is passed ByRef so the caller gets the panel created here and can fill it after
    ''' construction; the dialog holds it through pnlBody.
    ''' </summary>
    Public Sub New(ByRef oProbe As ctlBlockSystemTestingProbe)
        MyBase.New()
        Me.Text = TL("System Testing Probe")
        Me.ClientSize = New Size(560, 420)
        cmdCancel.Visible = False
        oProbe = New ctlBlockSystemTestingProbe
        oProbe.Dock = DockStyle.Fill
        pnlBody.Controls.Add(oProbe)
    End Sub

End Class

''' <summary>
''' The stops block's settings: the entry side (which trades, how they are entered and
''' re-entered) and the stops and exits panel.
''' </summary>
Friend Class frmBlockStops
    Inherits frmBlockDialog

    Private ctlStops As New ctlBlockStopsExits
    Private cmbEnterTrades As ComboBox
    Private cmbEntryExecution As ComboBox
    Private cmbReEntryExecution As ComboBox
    ''' <summary>
    ''' The optimize-by values have no control in this dialog; they are kept from Initialize and
    ''' returned unchanged by GetValues.
    ''' </summary>
    Private mnEntryOptimizeBy As enuCalculationType
    Private mnReEntryOptimizeBy As enuCalculationType

    Public Sub New()
        MyBase.New()
        Me.Text = TL("Orders")
        Me.ClientSize = New Size(640, 560)
    End Sub

    Friend Sub Initialize(ByVal sPath As String, ByVal sUniqueID As String, _
                          ByVal nEnterTrades As CBlockStops.enumEnterTrades, ByVal nEntryExecution As CBlockStops.enumEntryExecution, ByVal nEntryOptimizeBy As enuCalculationType, _
                          ByVal nExitExecution As CBlockStops.enumExitExecution, ByVal nExitOptimizeBy As enuCalculationType, _
                          ByVal nReEntryExecution As CBlockStops.enumReEntryExecution, ByVal nReEntryOptimizeBy As enuCalculationType, _
                          ByVal dtStops As DataTable, ByVal dtParameters As DataTable, ByVal dtEntryParameters As DataTable, ByVal dtReEntryParameters As DataTable, _
                          ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        Me.Text = TL("Orders: %1", sUniqueID)
        Dim tbl As TableLayoutPanel = AddTable()
        ' Redocked to the top with a fixed height so the three combo rows stay above the stops
        ' panel that fills the rest.
        tbl.Dock = DockStyle.Top
        tbl.Height = 100
        cmbEnterTrades = EnumCombo(GetType(CBlockStops.enumEnterTrades), nEnterTrades)
        cmbEntryExecution = EnumCombo(GetType(CBlockStops.enumEntryExecution), nEntryExecution)
        cmbReEntryExecution = EnumCombo(GetType(CBlockStops.enumReEntryExecution), nReEntryExecution)
        AddRow(tbl, TL("Enter trades:"), cmbEnterTrades)
        AddRow(tbl, TL("Entry execution:"), cmbEntryExecution)
        AddRow(tbl, TL("Re-entry:"), cmbReEntryExecution)
        mnEntryOptimizeBy = nEntryOptimizeBy
        mnReEntryOptimizeBy = nReEntryOptimizeBy
        ctlStops.Dock = DockStyle.Fill
        pnlBody.Controls.Add(ctlStops)
        ' Bringing the stops panel to the front makes it the last control docked, so its Fill
        ' takes only the space below the 100-pixel table instead of covering it.
        ctlStops.BringToFront()
        ctlStops.Initialize(nExitExecution, nExitOptimizeBy, dtStops, dtParameters, True, True, delAddParam)
    End Sub

    Friend Sub GetValues(ByRef nEnterTrades As CBlockStops.enumEnterTrades, ByRef nEntryExecution As CBlockStops.enumEntryExecution, ByRef nEntryOptimizeBy As enuCalculationType, _
                         ByRef nExitExecution As CBlockStops.enumExitExecution, ByRef nExitOptimizeBy As enuCalculationType, _
                         ByRef nReEntryExecution As CBlockStops.enumReEntryExecution, ByRef nReEntryOptimizeBy As enuCalculationType)
        ' These combos exist only after Initialize; each selected item is a boxed enum member, so
        ' the cast returns it directly.
        nEnterTrades = CType(cmbEnterTrades.SelectedItem, CBlockStops.enumEnterTrades)
        nEntryExecution = CType(cmbEntryExecution.SelectedItem, CBlockStops.enumEntryExecution)
        nEntryOptimizeBy = mnEntryOptimizeBy
        nReEntryExecution = CType(cmbReEntryExecution.SelectedItem, CBlockStops.enumReEntryExecution)
        nReEntryOptimizeBy = mnReEntryOptimizeBy
        ' The exit settings are read back from the stops panel, which received them in Initialize.
        ctlStops.GetValues(nExitExecution, nExitOptimizeBy)
    End Sub

End Class

''' <summary>
''' The stops probe: at record nRec, the voted signal, the entry, exit and re-entry executions and
''' the stops in use with their parameters.
''' </summary>
Friend Class frmBlockStopsProbe
    Inherits frmBlockDialog

    Friend Sub New(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oPeriod As CPeriod, ByVal nRec As Integer, _
                   ByVal tEntry As CBlockStops.TypeEntryExecution, ByVal dtEntryParameters As DataTable, _
                   ByVal tExit As CBlockStops.TypeExitExecution, ByVal dtStops As DataTable, _
                   ByVal tReEntry As CBlockStops.TypeReEntryExecution, ByVal dtReEntryParameters As DataTable)
        MyBase.New()
        Me.Text = TL("Orders Probe")
        cmdCancel.Visible = False
        Dim oText As New System.Text.StringBuilder
        Dim anSig() As Integer = Nothing, anLong() As Short = Nothing, anShort() As Short = Nothing
        oText.AppendLine(TL("%1 %2, bar of %3", oDP.Symbol, oPeriod.DescriptionTL, oDP.Date(nRec)))
        ' A positive return from VotedSignalsRange means signals were produced for the requested
        ' single bar starting at nRec, and only then is anSig read at nRec.
        If oSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, nRec, 1, anSig, anLong, anShort) > 0 Then
            oText.AppendLine(TL("Signal: %1", modSignals.SigSign(anSig(nRec)).ToString()))
        Else
            oText.AppendLine(TL("No signal"))
        End If
        oText.AppendLine()
        oText.AppendLine(TL("Entry: %1 (%2)", tEntry.mnExecution.ToString(), tEntry.mnEnterTrades.ToString()))
        oText.AppendLine(TL("Exit: %1", tExit.mnExecution.ToString()))
        oText.AppendLine(TL("Re-entry: %1", tReEntry.mnExecution.ToString()))
        oText.AppendLine()
        If dtStops IsNot Nothing Then
            For Each oRow As DataRow In dtStops.Rows
                ' Deleted rows are tested first, because reading a field of a deleted DataRow
                ' throws; OrElse stops the check before the Enabled column is read.
                If oRow.RowState = DataRowState.Deleted OrElse Not CBool(oRow("Enabled")) Then Continue For
                oText.Append(CStr(oRow("Stop")))
                ' Parameters come from the child rows of the relation named Parameters, each
                ' appended after two spaces as name=default, giving a line such as a stop name
                ' followed by "  Bars=5".
                For Each oParam As DataRow In oRow.GetChildRows("Parameters")
                    oText.Append("  " & CStr(oParam("ParameterName")) & "=" & CStr(oParam("DefaultValue")))
                Next
                oText.AppendLine()
            Next
        End If
        AddText(oText.ToString())
    End Sub

End Class

''' <summary>The seasonality block's settings.</summary>
Friend Class frmBlockSeasonality
    Inherits frmBlockDialog

    Private cmbPeriod As ComboBox
    Private chkMarketRelative As New CheckBox
    Private txtSymbol As New TextBox
    Private numLookback As New NumericUpDown

    Public Sub New()
        MyBase.New()
        Me.Text = TL("Seasonality")
    End Sub

    Friend Sub Initialize(ByVal nPeriod As enuSeasonalityPeriodicity, ByVal bMarketRelative As Boolean, ByVal sSymbol As String, ByVal nLookback As Integer, _
                          ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        Dim tbl As TableLayoutPanel = AddTable()
        cmbPeriod = EnumCombo(GetType(enuSeasonalityPeriodicity), nPeriod)
        ' Like the other settings dialogs, these controls are filled here, and GetValues reads
        ' them back.
        chkMarketRelative.Checked = bMarketRelative
        txtSymbol.Text = sSymbol
        numLookback.Maximum = 100000
        ' A negative lookback is shown as 0, so -5 appears and is returned as 0.
        numLookback.Value = Math.Max(0, nLookback)
        AddRow(tbl, TL("Seasonality:"), cmbPeriod)
        AddRow(tbl, TL("Market relative:"), chkMarketRelative)
        AddRow(tbl, TL("Symbol:"), txtSymbol)
        AddRow(tbl, TL("Lookback:"), numLookback)
    End Sub

    Friend Sub GetValues(ByRef nPeriod As enuSeasonalityPeriodicity, ByRef bMarketRelative As Boolean, ByRef sSymbol As String, ByRef nLookback As Integer)
        nPeriod = CType(cmbPeriod.SelectedItem, enuSeasonalityPeriodicity)
        bMarketRelative = chkMarketRelative.Checked
        ' Surrounding spaces are removed, so a symbol typed as " SPY " is returned as "SPY".
        sSymbol = txtSymbol.Text.Trim
        nLookback = CInt(numLookback.Value)
    End Sub

End Class

''' <summary>A new parameter of a filter: its name, range, default and whether it is optimized.</summary>
Friend Class frmFilterParameters
    Inherits frmBlockDialog

    Private msFilterName As String
    Private mdtParameters As DataTable
    Private txtName As New TextBox
    Private txtMin As New TextBox, txtMax As New TextBox, txtIncrement As New TextBox, txtDefault As New TextBox
    Private chkOptimize As New CheckBox

    Public Sub New()
        MyBase.New()
        Me.Text = TL("Filter Parameter")
    End Sub

    Friend Sub Initialize(ByVal dtParameters As DataTable, ByVal sFilterName As String)
        mdtParameters = dtParameters
        msFilterName = sFilterName
        Dim tbl As TableLayoutPanel = AddTable()
        ' The form opens with a range of 0 to 100, step 1 and default 0, which the user edits
        ' before OK.
        txtMin.Text = "0" : txtMax.Text = "100" : txtIncrement.Text = "1" : txtDefault.Text = "0"
        AddRow(tbl, TL("Name:"), txtName)
        AddRow(tbl, TL("Minimum:"), txtMin)
        AddRow(tbl, TL("Maximum:"), txtMax)
        AddRow(tbl, TL("Increment:"), txtIncrement)
        AddRow(tbl, TL("Default:"), txtDefault)
        AddRow(tbl, TL("Optimize:"), chkOptimize)
    End Sub

    ''' <summary>A name not yet used by the filter, and numbers in every field.</summary>
    Protected Overrides Function ValidateInput() As Boolean
        Dim sName As String = txtName.Text.Trim
        ' The checks run in order, name, then numbers, then duplicates, and the first failure
        ' shows its message and keeps the dialog open.
        If sName.Length = 0 Then
            MsgBox(TL("The parameter needs a name!"), MsgBoxStyle.Exclamation)
            Return False
        End If
        For Each txt As TextBox In New TextBox() {txtMin, txtMax, txtIncrement, txtDefault}
            If Not IsNumeric(txt.Text) Then
                MsgBox(TL("The values need to be numeric!"), MsgBoxStyle.Exclamation)
                Return False
            End If
        Next
        ' Single quotes are doubled because DataTable.Select takes a string expression, so a
        ' filter named O'Brien becomes 'O''Brien' instead of breaking the expression. A match
        ' means this filter already has a parameter of that name.
        If mdtParameters IsNot Nothing AndAlso mdtParameters.Select("Name = '" & msFilterName.Replace("'", "''") & "' AND ParameterName = '" & sName.Replace("'", "''") & "'").Length > 0 Then
            MsgBox(TL("The filter already has a parameter named %1!", sName), MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Meant to be read after an OK result, when ValidateInput has confirmed that every field
    ''' parses as a number.
    ''' </summary>
    Friend Function GetValues() As CBlockFilter.FilterParameters
        Dim tParam As CBlockFilter.FilterParameters
        tParam.sFilterName = msFilterName
        tParam.sName = txtName.Text.Trim
        tParam.fMin = CSng(txtMin.Text)
        tParam.fMax = CSng(txtMax.Text)
        tParam.fIncrement = CSng(txtIncrement.Text)
        tParam.fDefault = CSng(txtDefault.Text)
        tParam.bOptimize = chkOptimize.Checked
        Return tParam
    End Function

End Class

''' <summary>
''' The neural network scoring probe: the signal and its score at the bar, the prediction against
''' the actual target, the inputs and the exit the score was trained on.
''' </summary>
Friend Class frmBlockScoringProbe
    Inherits frmBlockDialog

    Friend Sub New(ByVal nSignal As enuSignals, ByVal nScore As Integer, ByVal colInputs As Collection, ByVal sInfo As String, _
                   ByVal nTargetType As VTNeuralNetworkSolver110.CNeuralNetwork.enuTargetType, ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, _
                   ByVal oProbe As CAIProbe, ByVal fPrediction As Single, ByVal fActualTarget As Single, ByVal nActualScore As Integer)
        MyBase.New()
        Me.Text = TL("Scoring Probe")
        cmdCancel.Visible = False
        Dim oText As New System.Text.StringBuilder
        oText.AppendLine(TL("Signal: %1   Score: %2", nSignal.ToString(), nScore))
        oText.AppendLine(TL("Prediction: %1   Target (%2): %3   Actual score: %4", fPrediction, nTargetType.ToString(), fActualTarget, nActualScore))
        ' Each exit is listed only when present and enabled, so none, one or two exit lines may
        ' appear.
        If oStopNBar IsNot Nothing AndAlso oStopNBar.Enabled Then oText.AppendLine(TL("Exit: %1", oStopNBar.Name))
        If oStopNPP IsNot Nothing AndAlso oStopNPP.Enabled Then oText.AppendLine(TL("Exit: %1", oStopNPP.Name))
        ' Only the number of inputs is shown, not their values.
        If colInputs IsNot Nothing Then oText.AppendLine(TL("%1 inputs", colInputs.Count))
        If Len(sInfo) > 0 Then
            oText.AppendLine()
            oText.AppendLine(sInfo)
        End If
        AddText(oText.ToString())
    End Sub

End Class

''' <summary>The NSP blocks' settings: whether short signals are taken.</summary>
Friend Class frmNSPFilter
    Inherits frmBlockDialog

    Private chkAllowShorts As New CheckBox

    Public Sub New()
        MyBase.New()
        Me.Text = TL("NSP")
        Me.ClientSize = New Size(300, 120)
    End Sub

    Friend Sub Initialize(ByVal bAllowShorts As Boolean, ByVal bEnabled As Boolean)
        chkAllowShorts.Text = TL("Allow short signals")
        chkAllowShorts.AutoSize = True
        ' A single control at a fixed position, so no table is used here.
        chkAllowShorts.Location = New Point(12, 12)
        chkAllowShorts.Checked = bAllowShorts
        ' When bEnabled is False the box cannot be changed, and GetValues returns the value given
        ' to Initialize.
        chkAllowShorts.Enabled = bEnabled
        pnlBody.Controls.Add(chkAllowShorts)
    End Sub

    Friend Sub GetValues(ByRef bAllowShorts As Boolean)
        bAllowShorts = chkAllowShorts.Checked
    End Sub

End Class

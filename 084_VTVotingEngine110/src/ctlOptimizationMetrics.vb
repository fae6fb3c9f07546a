' A user control that edits how optimizations measure performance: either an N-bars stop with a
' bar count or a next-pivot-point stop with a short, medium or long term, plus a reversing-signals
' flag and the metric to optimize by. The shared LoadSettings and SaveSettings methods move these
' values between an INI object and the stop objects. Initialize copies the stops into the
' controls, ValidateInput checks the bar count, and GetValues writes the controls back into the
' stops. ValidateInput must succeed before GetValues, because GetValues converts the bar text with
' CSng. When a parameter delegate is stored, clicks on the controls report a named parameter to
' that delegate instead of editing values.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VTStops110

Friend Class ctlOptimizationMetrics
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Pairs a calculation type with its caption. ToString returns the caption, so the combo box
    ''' shows the text while SelectedItem still carries the enum value.
    ''' </summary>
    Private Structure TypeOptimizeBy

        Dim msCaption As String 'Caption to display in combo box
        Dim mnOptimizeBy As enuCalculationType   'optimize by option.


        Public Sub New(ByVal nOptimizeBy As enuCalculationType, ByVal sCaption As String)
            msCaption = sCaption
            mnOptimizeBy = nOptimizeBy
        End Sub

        Public Overrides Function ToString() As String
            ToString = msCaption
        End Function


    End Structure

    ''' <summary>
    ''' Set only by Initialize. When it is not Nothing, the event handlers below report parameters
    ''' instead of editing. When it is Nothing, the control works as a plain editor.
    ''' </summary>
    Friend mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

    'INITIALIZE INSTANCE OF CONTROL
    Friend Sub Initialize(ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, ByVal bReversingSignals As Boolean, ByVal nOptimizeBy As enuCalculationType, ByVal delAddparam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        ' Without authorization the field is not assigned, so a fresh control keeps Nothing and
        ' stays in editing mode.
        If goSecurity.AuthorizedStrategyWizard3() Then
            mdelAddParam = delAddparam
        End If

        'Set the TERM controls next to the REVERSING SIGNAL control (if applicable)
        panTerm.Location = New Point(panTerm.Location.X, chkReversingSignals.Top)
        ' Both panels sit on the same row as the reversing checkbox.
        ' cmbPerformance_SelectedValueChanged keeps only the one that matches the chosen metric
        ' visible.
        panNumberBars.Location = New Point(panNumberBars.Location.X, chkReversingSignals.Top)

        'Add choices to choose between showing NBAR or NPP performance
        With cmbPerformance
            .Items.Clear()
            .Items.Add(TL("N-bars"))
            .Items.Add(TL("Next Pivot Point"))
            ' Index 0 means N-bars and index 1 means Next Pivot Point. GetStopsInformation and the
            ' SelectedValueChanged handler both rely on this order. Because the list was just
            ' cleared, setting the index raises SelectedValueChanged.
            .SelectedIndex = IIf(oStopNBar.Enabled = True, 0, 1)
        End With

        'Set the number of bars (if applicable)
        If oStopNBar.NumParameters >= 1 Then
            ' Parameter 0 of the N-bar stop holds the bar count. If the stop has no parameters,
            ' the text box keeps its current text.
            txtNumBars.Text = oStopNBar.ParameterValue(0).ToString()
        End If

        'Set the term 
        Select Case oStopNPP.Term
            ' A term other than these three leaves all option buttons as they were.
            Case enuTerm.enuTermShort : optTermShort.Checked = True
            Case enuTerm.enuTermMedium : optTermMedium.Checked = True
            Case enuTerm.enuTermLong : optTermLong.Checked = True
        End Select

        'Set reversing signals
        chkReversingSignals.Checked = bReversingSignals

        'Set optimize by
        SetOptimizeByComboBox(cmbOptimizeBy, nOptimizeBy)

        ' The hand cursor marks the controls whose clicks report a parameter in delegate mode.
        If mdelAddParam IsNot Nothing Then
            cmbPerformance.Cursor = Cursors.Hand
            chkReversingSignals.Cursor = Cursors.Hand
            optTermShort.Cursor = Cursors.Hand
            optTermMedium.Cursor = Cursors.Hand
            optTermLong.Cursor = Cursors.Hand
            cmbOptimizeBy.Cursor = Cursors.Hand
        End If

    End Sub

    ''' <summary>
    ''' Fills the two stops and the ByRef outputs from the current control state.
    ''' </summary>
    Public Sub GetValues(ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, ByRef bReversingSignals As Boolean, ByRef nOptimizeBy As enuCalculationType)
        bReversingSignals = chkReversingSignals.Checked
        nOptimizeBy = GetOptimizeByComboBoxValue(cmbOptimizeBy)
        GetStopsInformation(oStopNBar, oStopNPP)
    End Sub


    'VALIDATE CONTROL
    Friend Function ValidateInput() As Boolean

        Dim nNumBars As Integer

        ' IsNumeric accepts decimals, and CInt then rounds them: "0.4" becomes 0 and is rejected,
        ' while "2.7" becomes 3 and passes.
        If IsNumeric(Me.txtNumBars.Text) = False Then
            MsgBox(TL("The 'Number of Bars' value needs to be a numeric value!"), MsgBoxStyle.Exclamation)
            ' Leaving without a Return gives the default result, False.
            Exit Function
        Else
            nNumBars = CInt(txtNumBars.Text)
            If nNumBars < 1 Then
                MsgBox(TL("The 'Number of Bars' value needs to be positive!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        Return True

    End Function

    'LOAD SETTINGS
    Friend Shared Sub LoadSettings(ByVal oIni As VelnoMex.CIni, ByRef oStops As CBlockStops, ByRef oStopNBar As CStopBase, ByRef oStopNPP As CStopBase, ByVal bDefNBar As Boolean, ByRef bReversingSignals As Boolean, ByVal bDefaultReversing As Boolean, ByRef nOptimizeBy As enuCalculationType, ByVal nDefaultOptimizeBy As enuCalculationType)

        'Initialize the stops
        oStops = New CBlockStops
        ' Each stop loads from its own INI section. bDefNBar decides which stop defaults to
        ' enabled when the Enabled key is missing: N-bar gets bDefNBar and next pivot point gets
        ' its negation.
        oStopNBar = New CStops_NBar
        LoadStop(oIni, oStopNBar, bDefNBar)
        oStopNPP = New CStops_NextPivotPoint
        LoadStop(oIni, oStopNPP, Not bDefNBar)

        'Make sure at least one is enabled and if not, set to default 
        If Not oStopNBar.Enabled And Not oStopNPP.Enabled Then
            oStopNBar.Enabled = bDefNBar
            oStopNPP.Enabled = Not bDefNBar
        End If

        ' The next-pivot-point stop is added before the N-bar stop, so that is their order in
        ' oStops when both are enabled.
        If oStopNPP.Enabled = True Then oStops.AddStop(oStopNPP)

        If oStopNBar.Enabled = True Then oStops.AddStop(oStopNBar)


        'Reversing Signals
        bReversingSignals = oIni.LoadData("General", "ReversingSignals", bDefaultReversing)
        ' The flag goes both to the caller and to the new stops block.
        oStops.ReversingSignals = bReversingSignals

        'Optimize By 
        nOptimizeBy = CType(oIni.LoadData("General", "OptimizeBy", CInt(nDefaultOptimizeBy)), enuCalculationType)


    End Sub

    'SAVE SETTINGS
    Public Shared Sub SaveSettings(ByVal oIni As VelnoMex.CIni, ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase, ByVal bReversingSignals As Boolean, ByVal nOptimizeBy As enuCalculationType)

        'Optimize By
        oIni.SaveData("General", "OptimizeBy", CInt(nOptimizeBy))

        'Reversing Signals
        oIni.SaveData("General", "ReversingSignals", bReversingSignals)

        ' These writes use the same keys LoadSettings and LoadStop read: General/OptimizeBy,
        ' General/ReversingSignals, and one section per stop named by its Name.
        SaveStop(oIni, oStopNBar)
        SaveStop(oIni, oStopNPP)

    End Sub

    ''' <summary>
    ''' Items always go in the order Hit Rate, APR, Net Profit, Profit per Trade, and SelectedIndex
    ''' follows that order. For example, Net Profit selects index 2, and any unlisted value selects
    ''' index 1 (APR).
    ''' </summary>
    Public Shared Sub SetOptimizeByComboBox(ByVal cmbBox As ComboBox, ByVal nSelect As enuCalculationType)
        cmbBox.Items.Clear()
        cmbBox.Items.Insert(0, New TypeOptimizeBy(enuCalculationType.enuCalculationTypeHitRate, TL("Hit Rate")))
        cmbBox.Items.Insert(1, New TypeOptimizeBy(enuCalculationType.enuCalculationTypeAPR, TL("APR")))
        cmbBox.Items.Insert(2, New TypeOptimizeBy(enuCalculationType.enuCalculationTypeNetProfit, TL("Net Profit")))
        cmbBox.Items.Insert(3, New TypeOptimizeBy(enuCalculationType.enuCalculationTypeAvgPerTrade, TL("Profit per Trade")))

        Select Case nSelect
            Case enuCalculationType.enuCalculationTypeHitRate : cmbBox.SelectedIndex = 0
            Case enuCalculationType.enuCalculationTypeAPR : cmbBox.SelectedIndex = 1
            Case enuCalculationType.enuCalculationTypeNetProfit : cmbBox.SelectedIndex = 2
            Case enuCalculationType.enuCalculationTypeAvgPerTrade : cmbBox.SelectedIndex = 3
            Case Else
                cmbBox.SelectedIndex = 1
        End Select

    End Sub

    Public Shared Function GetOptimizeByComboBoxValue(ByVal cmbBox As ComboBox) As enuCalculationType
        ' Relies on a TypeOptimizeBy item having been selected, as SetOptimizeByComboBox ensures.
        Return CType(cmbBox.SelectedItem, TypeOptimizeBy).mnOptimizeBy

    End Function

    'Load settings for given stop
    Private Shared Sub LoadStop(ByVal oIni As VelnoMex.CIni, ByVal oStop As CStopBase, ByVal bDefEnabled As Boolean)
        ' When a key is missing, Enabled falls back to the argument and the other settings keep
        ' the stop's current values.
        oStop.Enabled = oIni.LoadData(oStop.Name, "Enabled", bDefEnabled)
        oStop.UseClosePrice = oIni.LoadData(oStop.Name, "UseClosePrice", oStop.UseClosePrice)
        oStop.Unit = CType(oIni.LoadData(oStop.Name, "Unit", CInt(oStop.Unit)), enuPriceUnit)

        For n As Integer = 0 To oStop.NumParameters - 1
            ' Parameters are stored as Param_0, Param_1 and so on, defaulting to each parameter's
            ' fixed value.
            oStop.ParameterValue(n) = oIni.LoadData(oStop.Name, "Param_" & n, oStop.ParameterFixedValue(n))
        Next
        If oStop.TermUsed = True Then
            ' Only stops that use a term read it, with Medium as the default.
            oStop.Term = CType(oIni.LoadData(oStop.Name, "Term", CInt(enuTerm.enuTermMedium)), enuTerm)
        End If
    End Sub


    'Save settings for given stop
    Private Shared Sub SaveStop(ByVal oIni As VelnoMex.CIni, ByVal oStop As CStopBase)

        ' Writes the same keys LoadStop reads, so a saved stop loads back unchanged.
        oIni.SaveData(oStop.Name, "Enabled", oStop.Enabled)
        oIni.SaveData(oStop.Name, "UseClosePrice", oStop.UseClosePrice)
        oIni.SaveData(oStop.Name, "Unit", CInt(oStop.Unit))
        For n As Integer = 0 To oStop.NumParameters - 1
            oIni.SaveData(oStop.Name, "Param_" & n, oStop.ParameterValue(n))
        Next
        If oStop.TermUsed = True Then
            oIni.SaveData(oStop.Name, "Term", CInt(oStop.Term))
        End If
    End Sub

    Private Sub GetStopsInformation(ByVal oStopNBar As CStopBase, ByVal oStopNPP As CStopBase)


        ' Index 0 enables only the N-bar stop and index 1 only the next-pivot-point stop. The bar
        ' count and term are written whichever stop is enabled.
        oStopNBar.Enabled = cmbPerformance.SelectedIndex = 0
        If oStopNBar.NumParameters >= 1 Then
            oStopNBar.ParameterValue(0) = CSng(txtNumBars.Text)
        End If

        oStopNPP.Enabled = cmbPerformance.SelectedIndex = 1
        ' Select Case True takes the first checked option. If none is checked, the stop's Term is
        ' not changed.
        Select Case True

            Case optTermShort.Checked = True : oStopNPP.Term = enuTerm.enuTermShort
            Case optTermMedium.Checked = True : oStopNPP.Term = enuTerm.enuTermMedium
            Case optTermLong.Checked = True : oStopNPP.Term = enuTerm.enuTermLong

        End Select

    End Sub

    ''' <summary>
    ''' Captions and tooltips pass through TL. The ampersands in the option captions set keyboard
    ''' accelerators.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        fraOptimization.Text = TL("Performance")
        lblPerformance.Text = TL("Performance Metric:")
        lblNumbars.Text = TL("Number of Bars:")
        optTermLong.Text = TL("&Long")
        optTermMedium.Text = TL("&Medium")
        optTermShort.Text = TL("&Short")
        lblOptimizeBy.Text = TL("Optimize Using:")
        ToolTip1.SetToolTip(chkReversingSignals, TL("Enable the reversing signals."))
        ToolTip1.SetToolTip(cmbOptimizeBy, TL("Select the optimization method."))
        ToolTip1.SetToolTip(cmbPerformance, TL("Select the performance metric to use for optimizations."))
        ToolTip1.SetToolTip(txtNumBars, TL("Enter the number of bars to calculate performance over."))
        ToolTip1.SetToolTip(optTermShort, TL("Use short term next pivot points for performance calculations."))
        ToolTip1.SetToolTip(optTermMedium, TL("Use medium term next pivot points for performance calculations."))
        ToolTip1.SetToolTip(optTermLong, TL("Use long term next pivot points for performance calculations."))
    End Sub

    Private Sub cmbPerformance_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPerformance.SelectedValueChanged
        Dim sProc As String = String.Empty

        Try

            ' In delegate mode the panels are not toggled, so their visibility stays as it was.
            If Me.mdelAddParam IsNot Nothing Then
                Exit Sub
            End If

            ' Index -1 (no selection) hides both panels.
            Me.panNumberBars.Visible = (Me.cmbPerformance.SelectedIndex = 0)
            Me.panTerm.Visible = (Me.cmbPerformance.SelectedIndex = 1)


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub cmbPerformance_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbPerformance.MouseUp
        Dim sProc As String = String.Empty

        Try

            If Me.mdelAddParam Is Nothing Then
                Exit Sub
            End If

            ' Each delegate call passes a string array whose third element names the setting, plus
            ' a field type and numeric arguments. The handlers differ only in that name and those
            ' arguments.
            Call Me.mdelAddParam(New String() {Nothing, Nothing, "Performance"}, enuFieldType.enuFieldTypeBoolean, True, 0, 1, 1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub


    Private Sub cmbOptimizeBy_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbOptimizeBy.MouseUp
        Dim sProc As String = String.Empty

        Try

            If Me.mdelAddParam Is Nothing Then
                Exit Sub
            End If

            Call Me.mdelAddParam(New String() {Nothing, Nothing, "OptimizeBy"}, enuFieldType.enuFieldTypeBoolean, True, 0, 4, 1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub optConflict_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTermLong.Click, optTermMedium.Click, optTermShort.Click
        Dim sProc As String = String.Empty

        Try

            If Me.mdelAddParam Is Nothing Then
                ' In editing mode the clicked option is checked and the other two are cleared
                ' explicitly, so exactly one term stays selected.
                Me.optTermLong.Checked = (sender Is Me.optTermLong)
                Me.optTermMedium.Checked = (sender Is Me.optTermMedium)
                Me.optTermShort.Checked = (sender Is Me.optTermShort)
                Exit Sub
            End If

            ' In delegate mode the option states are not touched; the click only reports the Term
            ' parameter.
            Call Me.mdelAddParam(New String() {Nothing, Nothing, "Term"}, enuFieldType.enuFieldTypeBoolean, True, 0, 2, 1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub chkReversingSignals_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkReversingSignals.Click
        Dim sProc As String = String.Empty

        Try

            If Me.mdelAddParam Is Nothing Then
                ' In editing mode the checkbox state is flipped here in code. In delegate mode it
                ' is left as it was, and the click only reports ReversingSignal.
                Me.chkReversingSignals.Checked = Not Me.chkReversingSignals.Checked
                Exit Sub
            End If

            Call Me.mdelAddParam(New String() {Nothing, Nothing, "ReversingSignal"}, enuFieldType.enuFieldTypeBoolean, False, -1, 0, 1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub txtNumBars_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumBars.Click
        Dim sProc As String = String.Empty

        Try

            If Me.mdelAddParam Is Nothing Then
                Exit Sub
            End If

            ' In delegate mode clicking the bar-count box reports NumBars instead of starting an
            ' edit.
            Call Me.mdelAddParam(New String() {Nothing, Nothing, "NumBars"}, enuFieldType.enuFieldTypeBoolean, False, -1, 5, 1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub chkReversingSignals_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles chkReversingSignals.KeyDown, txtNumBars.KeyDown
        Dim sProc As String = String.Empty

        Try

            If Me.mdelAddParam Is Nothing Then
                Exit Sub
            End If

            ' Suppressing key presses in delegate mode stops typing in the text box and keyboard
            ' toggling of the checkbox, so neither value can change there.
            e.SuppressKeyPress = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub


End Class

' Edits a confirmation block's settings: the bar tolerances before and after a signal, the
' confirmation method (any, all, or at least a percentage) and that percentage. The control works
' in one of two modes, chosen by whether Initialize receives a parameter delegate. Without it, the
' fields are edited normally. With it, clicking a field or option reports that setting as a
' parameter row through the delegate, and typing into the boxes is suppressed. Callers should run
' ValidateInput before GetValues, because GetValues converts the text boxes without any checks.
' The percentage appears as 0–100 in the box but is passed in and out as a 0–1 fraction.
Imports ZenveLor.enuFieldType
Imports VTVotingEngine110.CBlockConfirmation
Imports ZenveLor.CStrategyBlockBase
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

Friend Class ctlBlockConfirmation
	Inherits ZenveLor.ctlBase
    ''' <summary>
    ''' Selects the mode for the whole control: Nothing means plain editing, and any other value
    ''' means parameter-selection mode. It is assigned only by Initialize.
    ''' </summary>
    Public mdelAddParam As DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' Runs for each of the three option buttons, so a switch fires it for the one unchecked and
    ''' the one checked; either way the percentage box ends up enabled exactly while At Least is
    ''' checked.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAll.CheckedChanged, optPercent.CheckedChanged, optAny.CheckedChanged
        Dim sSTACK As String = ""

        Try
            txtConfirmPct.Enabled = optPercent.Checked

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSTACK)
            ' The Catch only takes effect when FilterNativeException returns True for this
            ' exception; otherwise the exception keeps propagating. The same pattern guards every
            ' handler below.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK, True)
        End Try

      
    End Sub

    'Strategy -> confirm by $Any, $All, $Percentage(n%).
    Private Sub optAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAll.Click, optPercent.Click, optAny.Click
        Dim sSTACK As String = ""

        Try

            'mdelAddParam is only set in the form context (-> strategy properties dlg)
            'we don't want the user to be able to select multiple options at once
            If mdelAddParam Is Nothing Then
                ' In editing mode this acts only when the clicked button is still unchecked: the
                ' sender gets True (Not False AndAlso True) and the other two get False. Example:
                ' with All checked, clicking Any leaves All False, Any True and At Least False. A
                ' click on an already checked button changes nothing.
                If Not CType(sender, System.Windows.Forms.RadioButton).Checked Then
                    optAll.Checked = Not optAll.Checked AndAlso sender Is optAll
                    optAny.Checked = Not optAny.Checked AndAlso sender Is optAny
                    optPercent.Checked = Not optPercent.Checked AndAlso sender Is optPercent
                End If
            Else
                ' The same ConfirmMethod row is sent whichever of the three buttons was clicked,
                ' because the three buttons set one single parameter; only the third slot of the
                ' row holds the name.
                Dim sFieldRow(2) As String
                sFieldRow(0) = vbNullString
                sFieldRow(1) = vbNullString
                sFieldRow(2) = "ConfirmMethod"
                Call mdelAddParam(sFieldRow, enuFieldType.enuFieldTypeLong, True, 0, 2, 1)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK, True)
        End Try

      
    End Sub

    ''' <summary>
    ''' In parameter mode, a click on the box offers the before-signal tolerance as a Long
    ''' parameter. In editing mode it does nothing.
    ''' </summary>
    Private Sub txtToleranceBefore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtToleranceBefore.Click
        Dim sSTACK As String = ""

        Try

            'mdelAddParam is only set in the form context (-> strategy properties dlg)
            If Not mdelAddParam Is Nothing Then
                Dim sFieldRow(2) As String
                sFieldRow(0) = vbNullString
                sFieldRow(1) = vbNullString
                sFieldRow(2) = "ToleranceBefore"
                Call mdelAddParam(sFieldRow, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK, True)
        End Try

      
    End Sub
	
    ''' <summary>
    ''' Same as the before-signal handler, but for the after-signal tolerance.
    ''' </summary>
    Private Sub txtToleranceAfter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtToleranceAfter.Click
        Dim sSTACK As String = ""

        Try

            'mdelAddParam is only set in the form context (-> strategy properties dlg)
            If Not mdelAddParam Is Nothing Then
                Dim sFieldRow(2) As String
                sFieldRow(0) = vbNullString
                sFieldRow(1) = vbNullString
                sFieldRow(2) = "ToleranceAfter"
                Call mdelAddParam(sFieldRow, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK, True)
        End Try

      
    End Sub

    ''' <summary>
    ''' Offers the confirmation percentage as a parameter. Unlike the tolerances, it is reported as
    ''' a Single because the value is fractional.
    ''' </summary>
    Private Sub txtConfirmPct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtConfirmPct.Click
        Dim sSTACK As String = ""

        Try

            'mdelAddParam is only set in the form context (-> strategy properties dlg)
            If Not mdelAddParam Is Nothing Then
                Dim sFieldRow(2) As String
                sFieldRow(0) = vbNullString
                sFieldRow(1) = vbNullString
                sFieldRow(2) = "ConfirmPct"
                Call mdelAddParam(sFieldRow, enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK, True)
        End Try

      
    End Sub

    ''' <summary>
    ''' One handler covers both tolerance boxes, so in parameter mode they behave alike.
    ''' </summary>
    Private Sub txtToleranceAfter_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtToleranceAfter.KeyDown, txtToleranceBefore.KeyDown
        Dim sSTACK As String = ""

        Try

            'mdelAddParam is only set in the form context (-> strategy properties dlg)
            If Not mdelAddParam Is Nothing Then

                ' Only in parameter mode. Outside it, these boxes are filtered by
                ' txtTolerance_KeyPress.
                e.Handled = True

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK, True)
        End Try

      
    End Sub

    ''' <summary>
    ''' Runs in both modes. It rejects every character outside '0' to '9' except Backspace, so a
    ''' minus sign or a decimal point cannot be typed; this fits the non-negative whole-number check
    ''' in ValidateInput.
    ''' </summary>
    Private Sub txtTolerance_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtToleranceAfter.KeyPress, txtToleranceBefore.KeyPress
        Dim sSTACK As String = ""

        Try

            'allow only numeric tolerance
            If ((e.KeyChar < "0"c Or e.KeyChar > "9"c) And e.KeyChar <> ControlChars.Back) Then e.Handled = True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK, True)
        End Try

      
    End Sub

    ''' <summary>
    ''' Nothing filters keys in editing mode, so a non-numeric percentage typed there is caught
    ''' later by ValidateInput.
    ''' </summary>
    Private Sub txtConfirmPct_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtConfirmPct.KeyPress
        Dim sSTACK As String = ""

        Try

            'mdelAddParam is only set in the form context (-> strategy properties dlg)
            If Not mdelAddParam Is Nothing Then

                ' In parameter mode every key is swallowed, so the box acts only as a click
                ' target.
                e.Handled = True

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSTACK)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSTACK, True)
        End Try

      
    End Sub
	
    ''' <summary>
    ''' A negative timeframe disables the after-signal box and its label and forces the value to
    ''' "0", so no after tolerance carries through. Example: -1 disables the box and sets its text
    ''' to "0"; 0 or more enables it and keeps the text.
    ''' </summary>
    Friend Sub UpdateToleranceUI(ByVal nTimeframe As Integer)
        txtToleranceAfter.Enabled = nTimeframe >= 0
        lblVotingToleranceAfter.Enabled = nTimeframe >= 0
        If nTimeframe < 0 Then
            txtToleranceAfter.Text = "0"
        End If
    End Sub

    ''' <summary>
    ''' Applies the localized captions and tooltips through TL; the &amp; in the option captions
    ''' marks their keyboard access keys. Initialize calls this as its last step.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        fraTolerance.Text = TL("Confirmation Tolerance")
        fraConfirmation.Text = TL("Minimum number of Signals")

        lblVotingToleranceBefore.Text = TL("Before signal:")
        lblVotingToleranceAfter.Text = TL("After signal:")

        lblBarsBefore.Text = TL("bars")
        lblBarsAfter.Text = TL("bars")

        lblPercent.Text = TL("%")

        optAny.Text = TL("An&y")
        optAll.Text = TL("&All")
        optPercent.Text = TL("At &Least")
        
        ToolTip1.SetToolTip(optAny, TL("A single signal is enough to confirm."))
        ToolTip1.SetToolTip(optAll, TL("All need to fire to confirm."))
        ToolTip1.SetToolTip(optPercent, TL("The specified percentage of signals is required to confirm."))
        ToolTip1.SetToolTip(txtToleranceBefore, TL("Enter the number of bars prior to the signal, in which period signals are considered for confirmation."))
        ToolTip1.SetToolTip(txtToleranceAfter, TL("Enter the number of bars after the signal, in which period signals are considered for confirmation."))
        ToolTip1.SetToolTip(txtConfirmPct, TL("Enter the percentage of signals required to confirm."))
    End Sub

    ''' <summary>
    ''' Stores the mode delegate, loads every field and option from the given values, marks the
    ''' clickable controls in parameter mode, and then localizes the captions.
    ''' </summary>
    Friend Sub Initialize(nToleranceBefore As Integer, nToleranceAfter As Integer, nTimeframe As Integer, nConfirmMethod As enuConfirmationMethod, fConfirmPct As Single, delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        mdelAddParam = delAddParam

        txtToleranceBefore.Text = nToleranceBefore.ToString()
        txtToleranceAfter.Text = nToleranceAfter.ToString()
        ' Called after the after-signal text is set, so a negative timeframe overrides the loaded
        ' value with "0".
        UpdateToleranceUI(nTimeframe)
        ' The stored fraction becomes a percentage for display, so 0.6 is shown as 60.
        txtConfirmPct.Text = (100 * fConfirmPct).ToString()

        ' Setting an option's Checked raises CheckedChanged, and that handler enables the
        ' percentage box to match. A method outside the three cases leaves the options as they
        ' are.
        Select Case nConfirmMethod
            Case enuConfirmationMethod.enuAny
                optAny.Checked = True
            Case enuConfirmationMethod.enuAll
                optAll.Checked = True
            Case enuConfirmationMethod.enuPercentage
                optPercent.Checked = True
        End Select

        ' The hand cursor marks the controls that report a parameter when clicked.
        If Not mdelAddParam Is Nothing Then
            txtToleranceBefore.Cursor = System.Windows.Forms.Cursors.Hand
            txtToleranceAfter.Cursor = System.Windows.Forms.Cursors.Hand
            txtConfirmPct.Cursor = System.Windows.Forms.Cursors.Hand
            optAny.Cursor = System.Windows.Forms.Cursors.Hand
            optAll.Cursor = System.Windows.Forms.Cursors.Hand
            optPercent.Cursor = System.Windows.Forms.Cursors.Hand
        End If
	
        Call TranslateForm()
    End Sub

    ''' <summary>
    ''' CInt and CSng throw on non-numeric text, so callers should pass ValidateInput first. The
    ''' percentage is scaled back to a fraction: "60" becomes 0.6.
    ''' </summary>
    Friend Sub GetValues(ByRef nToleranceBefore As Integer, ByRef nToleranceAfter As Integer, ByRef nConfirmMethod As CBlockConfirmation.enuConfirmationMethod, ByRef fConfirmPct As Single)
        nToleranceBefore = CInt(txtToleranceBefore.Text)
        nToleranceAfter = CInt(txtToleranceAfter.Text)
        fConfirmPct = CSng(txtConfirmPct.Text) / 100

        ' The first checked option wins. If none is checked, nConfirmMethod keeps the value the
        ' caller passed in.
        Select Case True
            Case optAny.Checked : nConfirmMethod = enuConfirmationMethod.enuAny
            Case optAll.Checked : nConfirmMethod = enuConfirmationMethod.enuAll
            Case optPercent.Checked : nConfirmMethod = enuConfirmationMethod.enuPercentage
        End Select
    End Sub

    ''' <summary>
    ''' Checks the fields in order and stops at the first problem: it shows that message and returns
    ''' False. It returns True only when all three fields pass.
    ''' </summary>
    Friend Function ValidateInput() As Boolean
        Dim fConfirmPct As Single
        Dim nVal As Integer
        If Not IsNumeric(txtToleranceBefore.Text) Then
            MsgBox(TL("The confirmation tolerance 'Before signal' needs to be a numeric value!"), vbExclamation)
            Return False
        End If
        ' IsNumeric also accepts decimal text; CInt rounds it to the nearest whole number before
        ' the sign check.
        nVal = CInt(txtToleranceBefore.Text)
        If nVal < 0 Then
            MsgBox(TL("The confirmation tolerance 'Before signal' cannot be negative!"), vbExclamation)
            Return False
        End If
        If Not IsNumeric(txtToleranceAfter.Text) Then
            MsgBox(TL("The confirmation tolerance 'After signal' needs to be a numeric value!"), vbExclamation)
            Return False
        End If
        nVal = CInt(txtToleranceAfter.Text)
        If nVal < 0 Then
            MsgBox(TL("The confirmation tolerance 'After signal' cannot be negative!"), vbExclamation)
            Return False
        End If
        If Not IsNumeric(txtConfirmPct.Text) Then
            MsgBox(TL("The confirmation percentage needs to be a numeric value!"), vbExclamation)
            Return False
        End If
        fConfirmPct = CSng(txtConfirmPct.Text) / 100
        ' Compares the fraction, not the typed number: "100" gives 1 and is accepted, while "150"
        ' gives 1.5 and is rejected.
        If fConfirmPct < 0 Or fConfirmPct > 1 Then
            MsgBox(TL("The confirmation percentage needs to be between 0% and 100%!"), vbExclamation)
            Return False
        End If
        Return True
    End Function
End Class

' A user control for editing an AI block's training target. The target is either an N-bars stop, a
' next-pivot-point stop or the strategy's own exits, with a bar count or pivot term, plus a
' calculation type, an optional numeric parameter and long/short formula scripts. Initialize loads
' the controls from two stop objects and scalar settings. The caller should run ValidateInput
' before GetValues writes the controls back into those stops and the ByRef outputs. When an
' add-parameter delegate is supplied, the formula controls are locked and mouse clicks on fields
' report them through the delegate. Change handlers raise a dirty flag that Initialize clears
' last.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTVBA110

Friend Class ctlAITarget
    Inherits ctlBase

    ''' <summary>
    ''' Chooses the GA wording for captions and the third calculation item, and suppresses the extra
    ''' calculation items.
    ''' </summary>
    Private mbGA As Boolean
    ''' <summary>
    ''' Set by the change handlers, cleared at the end of Initialize, and read through Dirty.
    ''' </summary>
    Private mbDirty As Boolean
    ''' <summary>
    ''' Gates both the visibility and the numeric validation of txtParameter.
    ''' </summary>
    Private mbExtraTargets As Boolean
    ''' <summary>
    ''' Project and base script name that formula scripts are saved under; the base name gets "Long"
    ''' or "Short" appended.
    ''' </summary>
    Private msProject As String
    Private msVBABaseName As String
    ''' <summary>
    ''' Non-Nothing puts the control in parameter-picking mode: hand cursors, formula editing
    ''' disabled, and MouseUp handlers calling this delegate.
    ''' </summary>
    Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' Must be called before GetValues or ValidateInput, since it fills both combo lists that the
    ''' index checks elsewhere depend on.
    ''' </summary>
    Friend Sub Initialize(ByVal sProject As String, _
                          ByVal sVBABaseName As String, _
                          ByVal oStopNBar As CStopBase, _
                          ByVal oStopNPP As CStopBase, _
                          ByVal nTargetType As Integer, _
                          ByVal bGA As Boolean, _
                          ByVal bExtraTargets As Boolean, _
                          ByVal fParameter As Single, _
                          ByVal sVBATargetLong As String, _
                          ByVal sVBATargetShort As String, _
                          ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        mdelAddParam = delAddParam
        msProject = sProject
        msVBABaseName = sVBABaseName
        mbGA = bGA
        mbExtraTargets = bExtraTargets

        ' IIf returns Object; Option Strict Off lets it convert to String here.
        fraTarget.Text = IIf(mbGA, "Fitness Function", "Target Measurement")
        lblPerformance.Text = IIf(mbGA, "Fitness:", "Calculation:")
        ' Stacks panTerm on top of panNumberBars; cmbTarget_SelectedValueChanged shows at most one
        ' of them.
        panTerm.Location = New Point(panNumberBars.Location.X, panNumberBars.Location.Y)

        ' The standard calculations occupy indexes 0 to 6. Index 6, the formula, is the one that
        ' enables the long/short formula boxes throughout this class.
        cmbFitness.Items.Clear()
        cmbFitness.Items.Add(TL("Profit per Trade"))                                'Standard
        cmbFitness.Items.Add(TL("APR"))                                             'Standard
        cmbFitness.Items.Add(TL(IIf(mbGA, "Hit Rate", "Direction")))                'Standard
        cmbFitness.Items.Add(TL("Signal to Noise Ratio"))                           'Standard
        cmbFitness.Items.Add(TL("Profit vs. Excursion"))                            'Standard
        cmbFitness.Items.Add(TL("Signal vs. Wilders Risk"))                         'Standard
        cmbFitness.Items.Add(TL("OmniLanguage Formula"))                            'Standard
        ' Indexes 7 to 11 exist only in non-GA mode with extra targets. Otherwise the list has
        ' seven items and nTargetType must be 0 to 6, or assigning SelectedIndex throws.
        If mbGA = False And bExtraTargets Then
            cmbFitness.Items.Add(TL("Range"))                                       'Gaussian and Genetic
            cmbFitness.Items.Add(TL("Net Range"))                                   'Gaussian and Genetic
            cmbFitness.Items.Add(TL("Range Sign Changes"))                          'Gaussian and Genetic
            cmbFitness.Items.Add(TL("Direction Changes"))                           'Gaussian and Genetic
            cmbFitness.Items.Add(TL("Hurst Exponent"))                              'Gaussian and Genetic
        End If

        cmbTarget.Items.Clear()

        cmbTarget.Items.Add(TL("N-bars"))
        cmbTarget.Items.Add(TL("Next Pivot Point"))
        cmbTarget.Items.Add(TL("Strategy's Exits"))

        ' Takes the first enabled stop: if both stops are enabled, N-bars wins, and if neither is,
        ' "Strategy's Exits" (index 2) is chosen. Each assignment fires
        ' cmbTarget_SelectedValueChanged, which shows the matching panel.
        Select Case True
            Case oStopNBar.Enabled
                cmbTarget.SelectedIndex = 0

            Case oStopNPP.Enabled
                cmbTarget.SelectedIndex = 1

            Case Else
                cmbTarget.SelectedIndex = 2

        End Select

        ' Only the first stop parameter is shown as the bar count, and only when the stop has one;
        ' otherwise the designer text stays.
        If oStopNBar.NumParameters >= 1 Then txtNumBars.Text = oStopNBar.ParameterValue(0).ToString

        ' A Term outside these three values leaves every term option unchecked.
        Select Case oStopNPP.Term
            Case enuTerm.enuTermShort
                optTermShort.Checked = True

            Case enuTerm.enuTermMedium
                optTermMedium.Checked = True

            Case enuTerm.enuTermLong
                optTermLong.Checked = True

        End Select

        'Fitness Criteria
        cmbFitness.SelectedIndex = nTargetType
        ' The SelectedIndex assignment above also fires cmbFitness_SelectedIndexChanged. In
        ' delegate mode that handler does nothing, so the state is set explicitly here.
        txtParameter.Text = CStr(fParameter)
        ' Only "Range" (7), "Net Range" (8) and "Hurst Exponent" (11) take a parameter; for
        ' example, nTargetType 9 hides it.
        txtParameter.Visible = mbExtraTargets And (nTargetType = 7 Or nTargetType = 8 Or nTargetType = 11)

        txtVBATargetLong.Text = sVBATargetLong
        txtVBATargetShort.Text = sVBATargetShort

        ' Formula boxes and their buttons are enabled only for the formula calculation (index 6).
        txtVBATargetLong.Enabled = nTargetType = 6
        cmdLongFormula.Enabled = nTargetType = 6

        txtVBATargetShort.Enabled = nTargetType = 6
        cmdShortFormula.Enabled = nTargetType = 6

        ' In parameter-picking mode all formula controls are locked regardless of the calculation
        ' chosen.
        If Not delAddParam Is Nothing Then
            cmbFitness.Cursor = Cursors.Hand
            cmbTarget.Cursor = Cursors.Hand
            txtNumBars.Cursor = Cursors.Hand
            optTermLong.Cursor = Cursors.Hand
            optTermMedium.Cursor = Cursors.Hand
            optTermShort.Cursor = Cursors.Hand

            cmdLongFormula.Enabled = False
            cmdShortFormula.Enabled = False
            txtVBATargetLong.Enabled = False
            txtVBATargetShort.Enabled = False
        End If

        ' Cleared last because the assignments above fire handlers that set the flag.
        mbDirty = False
    End Sub

    ''' <summary>
    ''' Writes control state into the caller's stops and outputs. CSng on non-numeric text throws,
    ''' so ValidateInput should pass first.
    ''' </summary>
    Friend Sub GetValues(ByRef oStopNBar As CStopBase, _
                         ByRef oStopNPP As CStopBase, _
                         ByRef nType As Integer, _
                         ByRef fParameter As Single, _
                         ByRef sVBATargetLong As String, _
                         ByRef sVBATargetShort As String)

        ' Index 0 enables only N-bars and index 1 only the pivot stop; index 2 (strategy exits)
        ' disables both.
        oStopNBar.Enabled = cmbTarget.SelectedIndex = 0
        ' The bar count is stored as Single, e.g. "10" becomes 10.0.
        If oStopNBar.NumParameters >= 1 Then oStopNBar.ParameterValue(0) = CSng(txtNumBars.Text)

        oStopNPP.Enabled = cmbTarget.SelectedIndex = 1
        ' With no term option checked, the stop keeps its previous Term.
        Select Case True
            Case optTermShort.Checked
                oStopNPP.Term = enuTerm.enuTermShort
            Case optTermMedium.Checked
                oStopNPP.Term = enuTerm.enuTermMedium
            Case optTermLong.Checked
                oStopNPP.Term = enuTerm.enuTermLong
        End Select

        'Fitness criteria
        nType = cmbFitness.SelectedIndex
        ' Converted even when the parameter box is hidden, so its text must still be numeric.
        fParameter = CSng(txtParameter.Text)
        sVBATargetLong = txtVBATargetLong.Text
        sVBATargetShort = txtVBATargetShort.Text
    End Sub

    ''' <summary>
    ''' Shows a message box and returns False at the first failing check, in this order: bar count,
    ''' long formula, short formula, parameter.
    ''' </summary>
    Friend Function ValidateInput() As Boolean
        Dim sTitle As String
        Dim nNumBars As Integer

        sTitle = TL("AI Block")

        'Check Target Number of Bars parameter
        If Not IsNumeric(txtNumBars.Text) OrElse CInt(txtNumBars.Text) < 1 Then
            ' The bar count is checked even when N-bars is not the selected target. CInt rounds,
            ' so "0.4" gives 0 and is rejected, while "2.6" gives 3 and passes.
            MsgBox(TL("The 'Number of Bars' value needs to be a positive numeric value!"), MsgBoxStyle.Exclamation, sTitle)
            Return False
        Else
            nNumBars = CInt(txtNumBars.Text)
            If nNumBars < 1 Then
                MsgBox(TL("The 'Number of Bars' value needs to be positive!"), MsgBoxStyle.Exclamation, sTitle)
                Return False
            End If
        End If

        'Check target VBA formulas
        If cmbFitness.SelectedIndex = 6 Then

            ' The long formula is compiled first; if it fails, the short one is not compiled.
            If Not ValidateVBAFormula(True) Then
                Return False
            End If

            If Not ValidateVBAFormula(False) Then
                Return False
            End If

        End If

        ' The parameter is checked only with extra targets enabled, whichever calculation is
        ' selected.
        If mbExtraTargets AndAlso Not IsNumeric(txtParameter.Text) Then
            MsgBox(TL("The 'Target Parameter' value needs to be a numeric value!"), MsgBoxStyle.Exclamation, TL("AI"))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Saves the chosen formula as a float-function script whose body is "Return " plus the text,
    ''' and compiles the whole project. On errors it deletes the failing scripts, shows the messages
    ''' and returns False.
    ''' </summary>
    Private Function ValidateVBAFormula(ByVal bLong As Boolean) As Boolean
        Dim sTarget As String
        Dim sCompileError As String = Nothing
        Dim sErrors As String
        Dim oErrors() As CIDE.VBAErrorMsg
        Dim sSource As String

        ' Suffix for both the script name and the message, e.g. base name plus "Long".
        Dim sWhat As String = IIf(bLong, "Long", "Short")

        If bLong Then
            sSource = txtVBATargetLong.Text
        Else
            sSource = txtVBATargetShort.Text
        End If

        sTarget = CIDE.SaveScript(enumVBAScriptType.enuFloatFunc, msProject, msVBABaseName & sWhat, "Return " & sSource, True)

        ' Compiles the entire project, not just this script; any error text comes back in
        ' sCompileError.
        CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileAll, msProject, False, False, False, True, Date.MinValue, sCompileError)

        ' Nothing or whitespace-only error text counts as a successful compile.
        If Not sCompileError Is Nothing AndAlso sCompileError.Trim.Length > 0 Then
            oErrors = CIDE.GetFailedFileVBAErrorMsg(sCompileError)
            ' Removes the scripts named in the errors from the project. The text box keeps the
            ' formula, so the next validation saves and compiles it again.
            CIDE.DeleteFailedScripts(oErrors, enumVBAScriptType.enuFloatFunc, msProject)
            sErrors = CIDE.ConvertErrorMsgIntoString(oErrors, False, True, "AI")
            MsgBox(TL("The " & sWhat & " target has compiling errors: %1", vbCrLf & sErrors & vbCrLf), MsgBoxStyle.Exclamation, TL("Compile error"))
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Opens the formula builder seeded with the current long or short text. On OK it copies the
    ''' result back, saves and compiles it the same way as ValidateVBAFormula, and reports errors
    ''' without rejecting the text.
    ''' </summary>
    Private Sub EditFormula(ByVal bLong As Boolean)

        Dim fdlg As New VTVBA110.frmFormulaBuilder
        Dim sTarget As String
        Dim sCompileError As String = Nothing
        Dim sErrors As String
        Dim oErrors() As CIDE.VBAErrorMsg
        Dim sWhat As String = IIf(bLong, "Long", "Short")

        fdlg.Initialize(TL("Add " & sWhat & " Target Measurement"), Editor.Enums.UserType.eVBATarget)

        fdlg.ShowSaveToLibraryButton = False
        fdlg.ShowSymbolButton = False

        If bLong Then fdlg.FormulaText = txtVBATargetLong.Text Else fdlg.FormulaText = txtVBATargetShort.Text

        ' Cancel leaves the text box and the saved script unchanged.
        If fdlg.ShowDialog() = Windows.Forms.DialogResult.OK Then

            If bLong Then
                txtVBATargetLong.Text = fdlg.FormulaText
                sTarget = CIDE.SaveScript(enumVBAScriptType.enuFloatFunc, msProject, msVBABaseName & sWhat, "Return " & txtVBATargetLong.Text, True)
            Else
                txtVBATargetShort.Text = fdlg.FormulaText
                sTarget = CIDE.SaveScript(enumVBAScriptType.enuFloatFunc, msProject, msVBABaseName & sWhat, "Return " & txtVBATargetShort.Text, True)
            End If

            'Compile it
            CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileAll, msProject, False, False, False, True, Date.MinValue, sCompileError)

            If Not sCompileError Is Nothing AndAlso sCompileError.Trim.Length > 0 Then
                oErrors = CIDE.GetFailedFileVBAErrorMsg(sCompileError)
                CIDE.DeleteFailedScripts(oErrors, enumVBAScriptType.enuFloatFunc, msProject)
                sErrors = CIDE.ConvertErrorMsgIntoString(oErrors, False, True, "AI")

                MsgBox(TL("The target has compiling errors: %1", vbCrLf & sErrors & vbCrLf), MsgBoxStyle.Exclamation, TL("Compile error"))
            End If


        End If
        ' Runs after both OK and Cancel, releasing the dialog.
        fdlg.Dispose()
    End Sub

#Region "VB.Net Code"

    ''' <summary>
    ''' True once any tracked input changed after Initialize finished.
    ''' </summary>
    Public ReadOnly Property Dirty() As Boolean
        Get
            Return mbDirty
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Sets the captions not already set in Initialize; combo items are translated where they are
    ''' added.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        optTermLong.Text = TL("Long")
        optTermMedium.Text = TL("Medium")
        optTermShort.Text = TL("Short")
        lblTarget.Text = TL("Target:")
        lblNumbars.Text = TL("Number of Bars:")

        ' HELP/TOOLTIPS
        ToolTip1.SetToolTip(cmbTarget, TL("Select the target to use when training the neural network."))
        ToolTip1.SetToolTip(txtNumBars, TL("Enter the number of bars to calculate target over."))
        ToolTip1.SetToolTip(optTermShort, TL("Use short term next pivot points for target calculations."))
        ToolTip1.SetToolTip(optTermMedium, TL("Use medium term next pivot points for target calculations."))
        ToolTip1.SetToolTip(optTermLong, TL("Use long term next pivot points for target calculations."))
    End Sub

#Region "Events"

    ''' <summary>
    ''' cmbFitness.SelectedValueChanged is handled here, so calculation changes mark the control
    ''' dirty even in delegate mode, where cmbFitness_SelectedIndexChanged skips its own flag.
    ''' </summary>
    Private Sub DirtyEvent(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtVBATargetLong.TextChanged, cmbFitness.SelectedValueChanged, txtVBATargetShort.TextChanged, optTermLong.CheckedChanged, optTermMedium.CheckedChanged, optTermShort.CheckedChanged
        Dim sStackTrace As String = String.Empty

        ' This filter pattern recurs in every handler: only exceptions for which
        ' FilterNativeException returns True are caught and logged with the native stack text it
        ' fills in; other exceptions propagate.
        Try
            mbDirty = True
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Any key press in the bar count marks the control dirty, including keys that do not change
    ''' the text.
    ''' </summary>
    Private Sub txtNumBars_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNumBars.KeyPress
        Dim sStackTrace As String = String.Empty

        Try
            mbDirty = True
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Index 0 shows the bar-count panel and index 1 the term panel; index 2 shows neither.
    ''' </summary>
    Private Sub cmbTarget_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTarget.SelectedValueChanged
        Dim sStackTrace As String = String.Empty

        Try
            panNumberBars.Visible = cmbTarget.SelectedIndex = 0
            panTerm.Visible = cmbTarget.SelectedIndex = 1

            mbDirty = True
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Skipped in delegate mode so the formula controls stay locked and the parameter box keeps the
    ''' state Initialize gave it.
    ''' </summary>
    Private Sub cmbFitness_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFitness.SelectedIndexChanged
        Dim sStackTrace As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then
                ' Non-short-circuit And/Or; every comparison is evaluated, which is harmless here.
                txtParameter.Visible = mbExtraTargets And (cmbFitness.SelectedIndex = 7 Or _
                                                            cmbFitness.SelectedIndex = 8 Or _
                                                            cmbFitness.SelectedIndex = 11)
                txtVBATargetLong.Enabled = cmbFitness.SelectedIndex = 6
                cmdLongFormula.Enabled = cmbFitness.SelectedIndex = 6

                txtVBATargetShort.Enabled = cmbFitness.SelectedIndex = 6
                cmdShortFormula.Enabled = cmbFitness.SelectedIndex = 6

                mbDirty = True
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    Private Sub cmdLongFormula_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLongFormula.Click
        Dim sStackTrace As String = String.Empty

        Try
            ' The long formula's editor; the short one below differs only in the flag.
            EditFormula(True)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    Private Sub cmdShortFormula_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdShortFormula.Click
        Dim sStackTrace As String = String.Empty

        Try
            EditFormula(False)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    Private Sub cmbFitness_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbFitness.MouseUp
        Dim sStackTrace As String = String.Empty

        Try
            ' In parameter-picking mode, a click on the calculation list reports the field "Target
            ' Calculation". The first two array slots are left Nothing, and the numbers 0 and 6
            ' match the first and last standard calculation indexes.
            If mdelAddParam IsNot Nothing Then
                Dim sFields() As String = {Nothing, Nothing, "Target Calculation"}

                mdelAddParam(sFields, enuFieldType.enuFieldTypeLong, False, 0, 6, 1)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    Private Sub cmbTarget_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmbTarget.MouseUp
        Dim sStackTrace As String = String.Empty

        Try
            ' Reports "Target" with 0 and 2, matching the three target choices' indexes.
            If mdelAddParam IsNot Nothing Then
                Dim sFields() As String = {Nothing, Nothing, "Target"}

                mdelAddParam(sFields, enuFieldType.enuFieldTypeLong, False, 0, 2, 1)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    Private Sub txtNumBars_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtNumBars.MouseUp
        Dim sStackTrace As String = String.Empty

        Try
            ' Reports "Target Number of Bars" with all three numbers zero, unlike the list fields.
            If mdelAddParam IsNot Nothing Then
                Dim sFields() As String = {Nothing, Nothing, "Target Number of Bars"}

                mdelAddParam(sFields, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

    Private Sub optTerm_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optTermLong.MouseUp, optTermMedium.MouseUp, optTermShort.MouseUp
        Dim sStackTrace As String = String.Empty

        Try
            ' Shared by all three term options, which report one field, "Target NPP Term", with 0
            ' and 2 for the three terms.
            If mdelAddParam IsNot Nothing Then
                Dim sFields() As String = {Nothing, Nothing, "Target NPP Term"}

                mdelAddParam(sFields, enuFieldType.enuFieldTypeLong, False, 0, 2, 1)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sStackTrace, True)
        End Try
    End Sub

#End Region

End Class

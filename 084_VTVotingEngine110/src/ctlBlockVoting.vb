' A WinForms user control that edits the settings of a voting block: a lookback tolerance in bars,
' a voting method, and a conflict rule, the last two with optional percentages. Initialize loads
' the given values into radio buttons and text boxes, stores the wording flag and an optional
' parameter delegate, and sets hand cursors when the delegate is present. GetValues reads the
' controls back, turning percent text into fractions, and ValidateInput checks those texts first
' so the conversions in GetValues have numeric input. With a delegate set, clicks on fields call
' it with a field name and range instead of changing the selection, and typing into the fields is
' suppressed.
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.CStrategyBlockBase
Imports ZenveLor.enuFieldType

Friend Class ctlBlockVoting
    Inherits ZenveLor.ctlBase


    ''' <summary>
    ''' Selects between two sets of wording: strategy terms ("Vote Line", Strategy Rank, Advisor
    ''' Rating) when True, generic input terms ("Signal Line", Rank, Score) when False; it is
    ''' assigned only in Initialize, so TranslateForm shows the strategy wording only if it runs
    ''' after that.
    ''' </summary>
    Private mbStrategyVoting As Boolean
    ''' <summary>
    ''' When not Nothing, the control is in pick mode: option and text box clicks register a
    ''' parameter through this delegate, cursors become hands and key presses are swallowed; Nothing
    ''' means ordinary editing of the values.
    ''' </summary>
    Private mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' Both branches set the same controls, so the later tooltip and text code can rely on every
    ''' option having a caption; only the line name and the rating terms differ, and several strings
    ''' are identical in the two branches.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        'Voting Engine Lite label modification
        fraVotingTolerance.Text = TL("Voting Tolerance")
        fraFilter.Text = TL("Voting Method")
        fraConflictResolution.Text = TL("Conflict Resolution")
        lblVotingTolerance.Text = TL("Lookback period:")
        lblBars.Text = TL("bars")

        ' The frame titles and lookback labels above are shared by both modes; from here on each
        ' caption depends on mbStrategyVoting.
        If mbStrategyVoting Then
            lblVotingMethod.Text = TL("Generate Vote Line signals using:")
            optBestAdvisorRating.Text = TL("B&est signal according to Advisor Rating")
            optBestRank.Text = TL("&Best signal according to Strategy Rank")
            optAny.Text = TL("&Majority of Longs (or Shorts)")
            optAll.Text = TL("&All strategies below Vote Line must fire Long (or Short)")
            optPercent.Text = TL("At &Least")
            lblPercent.Text = TL("% of All Strategies below the Vote Line must fire Long (or Short)")
            lblConflict.Text = TL("In the event of conflicting signals within the Lookback Period,")
            optIgnore.Text = TL("&Generate signals anyway (ignore the conflict)")
            optNeither.Text = TL("&Do not generate a signal")
            optAtLeast.Text = TL("A&t least")
            lblAtLeast.Text = TL("% of all signals below the Vote Line must fire Long (or Short) in the direction of the signal")
        Else
            lblVotingMethod.Text = TL("Generate signals using:")
            optBestAdvisorRating.Text = TL("B&est signal according to Score")
            optBestRank.Text = TL("&Best signal according to Rank")
            optAny.Text = TL("&Majority of Longs (or Shorts)")
            optAll.Text = TL("&All inputs below Signal Line must fire Long (or Short)")
            optPercent.Text = TL("At &Least")
            lblPercent.Text = TL("% of all inputs below the Signal Line must fire Long (or Short)")
            lblConflict.Text = TL("In the event of conflicting signals within the Lookback Period,")
            optIgnore.Text = TL("&Generate signals anyway (ignore the conflict)")
            optNeither.Text = TL("&Do not generate a signal")
            optAtLeast.Text = TL("A&t least")
            lblAtLeast.Text = TL("% of all signals below the Signal Line must fire Long (or Short) in the direction of the signal")
        End If

        'Adding Tooltips
        If mbStrategyVoting Then
            ToolTip1.SetToolTip(optBestAdvisorRating, TL("Select signals based on the best advisor rating."))
            ToolTip1.SetToolTip(optBestRank, TL("Select signals based on the best strategy."))
            ToolTip1.SetToolTip(optAny, TL("A single signal is enough to pass to the voteline."))
            ToolTip1.SetToolTip(optAll, TL("All need to fire, to pass to the voteline."))
            ToolTip1.SetToolTip(optPercent, TL("The specified percentage of signals is required, to pass to the voteline."))
            ToolTip1.SetToolTip(optIgnore, TL("If a conflict occurs between longs and shorts, ignore the conflict."))
            ToolTip1.SetToolTip(optNeither, TL("If a conflict occurs between longs and shorts, the signal will still pass to the voteline."))
            ToolTip1.SetToolTip(optAtLeast, TL("If a conflict occurs between longs and shorts, a signal will pass to the voteline if the specified percentage is met."))
            ToolTip1.SetToolTip(txtVotingTolerance, TL("Enter the number of bars, in which period the signals are considered for the voteline."))
            ToolTip1.SetToolTip(txtFilterPct, TL("Enter the percentage of signals required, to pass to the voteline."))
            ToolTip1.SetToolTip(txtConflictPct, TL("Enter the percentage of signals required, to pass to the voteline."))
        Else
            ToolTip1.SetToolTip(optBestAdvisorRating, TL("Select signals based on the best score."))
            ToolTip1.SetToolTip(optBestRank, TL("Select signals based on the best system."))
            ToolTip1.SetToolTip(optAny, TL("A single signal is enough to pass to the signal line."))
            ToolTip1.SetToolTip(optAll, TL("All need to fire, to pass to the signal line."))
            ToolTip1.SetToolTip(optPercent, TL("The specified percentage of signals is required, to pass to the signal line."))
            ToolTip1.SetToolTip(optIgnore, TL("If a conflict occurs between longs and shorts, ignore the conflict."))
            ToolTip1.SetToolTip(optNeither, TL("If a conflict occurs between longs and shorts, the signal will still pass to the signal line."))
            ToolTip1.SetToolTip(optAtLeast, TL("If a conflict occurs between longs and shorts, a signal will pass to the signal line if the specified percentage is met."))
            ToolTip1.SetToolTip(txtVotingTolerance, TL("Enter the number of bars, in which period the signals are considered for the signal line."))
            ToolTip1.SetToolTip(txtFilterPct, TL("Enter the percentage of signals required, to pass to the signal line."))
            ToolTip1.SetToolTip(txtConflictPct, TL("Enter the percentage of signals required, to pass to the signal line."))
        End If
    End Sub

    ''' <summary>
    ''' In normal mode the clicked option is made the only checked one of the five by comparing
    ''' sender by reference with each button. In pick mode this handler leaves the checks alone and
    ''' registers "VoteMethod" as a Long field; option groups pass True and text boxes pass False,
    ''' with 0, 4, 1 here against 0, 2, 1 for the three conflict options.
    ''' </summary>
    Private Sub optVotingMethod_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles optAny.Click, optAll.Click, optPercent.Click, optBestRank.Click, optBestAdvisorRating.Click
        Const sPROC As String = "optVotingMethod_Click"
        Dim sNatStack As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then
                optBestAdvisorRating.Checked = sender Is optBestAdvisorRating
                optBestRank.Checked = sender Is optBestRank
                optAny.Checked = sender Is optAny
                optAll.Checked = sender Is optAll
                optPercent.Checked = sender Is optPercent
            Else
                mdelAddParam(New String() {Nothing, Nothing, "VoteMethod"}, enuFieldType.enuFieldTypeLong, True, 0, 4, 1)

            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as the voting method handler for the three conflict options: exclusive checking
    ''' in normal mode, otherwise "ConflictResolution" is registered with 0, 2, 1.
    ''' </summary>
    Private Sub optConflict_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles optIgnore.Click, optNeither.Click, optAtLeast.Click
        Const sPROC As String = "optConflict_Click"
        Dim sNatStack As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then
                optIgnore.Checked = sender Is optIgnore
                optNeither.Checked = sender Is optNeither
                optAtLeast.Checked = sender Is optAtLeast
            Else
                mdelAddParam(New String() {Nothing, Nothing, "ConflictResolution"}, enuFieldType.enuFieldTypeLong, True, 0, 2, 1)

            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' In pick mode every key press on the three text boxes and on optAll is suppressed, so values
    ''' cannot be typed while fields are being picked; in normal mode keys pass through unchanged.
    ''' </summary>
    Private Sub txt_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
            Handles txtConflictPct.KeyDown, txtFilterPct.KeyDown, txtVotingTolerance.KeyDown, optAll.KeyDown
        Const sPROC As String = "txt_KeyDown"
        Dim sNatStack As String = String.Empty

        Try
            If Not mdelAddParam Is Nothing Then e.SuppressKeyPress = True
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Each click in pick mode registers "Tolerance" again, with 0, 10, 1; repeated clicks call the
    ''' delegate repeatedly. In normal mode a click does nothing here.
    ''' </summary>
    Private Sub txtVotingTolerance_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles txtVotingTolerance.Click
        Const sPROC As String = "txtVotingTolerance_Click"
        Dim sNatStack As String = String.Empty

        Try
            If Not mdelAddParam Is Nothing Then mdelAddParam(New String() {Nothing, Nothing, "Tolerance"}, enuFieldType.enuFieldTypeLong, False, 0, 10, 1)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' The text box shows a percentage, so the registered range for "VotePct" is 0 to 100 with 10,
    ''' not the 0 to 1 fraction that GetValues returns.
    ''' </summary>
    Private Sub txtFilterPct_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles txtFilterPct.Click
        Const sPROC As String = "txtFilterPct_Click"
        Dim sNatStack As String = String.Empty

        Try
            If Not mdelAddParam Is Nothing Then mdelAddParam(New String() {Nothing, Nothing, "VotePct"}, enuFieldType.enuFieldTypeLong, False, 0, 100, 10)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Same as txtFilterPct_Click for "ConflictPct"; note that ValidateInput demands at least 50
    ''' for this field while the registered range starts at 0.
    ''' </summary>
    Private Sub txtConflictPct_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles txtConflictPct.Click
        Const sPROC As String = "txtConflictPct_Click"
        Dim sNatStack As String = String.Empty

        Try
            If Not mdelAddParam Is Nothing Then mdelAddParam(New String() {Nothing, Nothing, "ConflictPct"}, enuFieldType.enuFieldTypeLong, False, 0, 100, 10)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Runs for each option whose Checked changes, so a switch raises it twice; it reads the
    ''' current states, not sender, so the result does not depend on event order. The percent box is
    ''' enabled only with At Least, and the conflict frame is disabled only with All.
    ''' </summary>
    Private Sub FilterCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optAll.CheckedChanged, optAny.CheckedChanged, optPercent.CheckedChanged, optBestRank.CheckedChanged, optBestAdvisorRating.CheckedChanged
        Const sPROC As String = "FilterCheckedChanged"
        Dim sNatStack As String = String.Empty

        Try
            txtFilterPct.Enabled = optPercent.Checked
            fraConflictResolution.Enabled = Not optAll.Checked
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Enables the conflict percentage box only while the At least option is checked; like
    ''' FilterCheckedChanged it reads the current state instead of sender.
    ''' </summary>
    Private Sub ConflictResolutionCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optAtLeast.CheckedChanged, optIgnore.CheckedChanged, optNeither.CheckedChanged
        Const sPROC As String = "ConflictResolutionCheckedChanged"
        Dim sNatStack As String = String.Empty

        Try
            txtConflictPct.Enabled = optAtLeast.Checked
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Percentages arrive as fractions and are shown times 100, e.g. fVotePct 0.75 becomes "75".
    ''' Setting Checked below raises the CheckedChanged handlers, so enabled states are already
    ''' correct when this returns.
    ''' </summary>
    Public Sub Initialize(ByVal bStrategyVoting As Boolean, ByVal bEnableBestScore As Boolean, ByVal bARM2 As Boolean, _
                          ByVal nVotingTolerance As Integer, ByVal nVoteMethod As CBlockVoting.enuVoteMethod, _
                          ByVal fVotePct As Single, ByVal nConflictResolution As CBlockVoting.enuConflictResolution, _
                          ByVal fConflictPct As Single, ByVal delAddparam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        optBestAdvisorRating.Enabled = bEnableBestScore
        txtVotingTolerance.Text = nVotingTolerance.ToString
        txtFilterPct.Text = (100 * fVotePct).ToString
        txtConflictPct.Text = (100 * fConflictPct).ToString
        ' Hiding the method frame does not skip loading it; the voting method option is still
        ' checked from nVoteMethod and read back by GetValues.
        If bARM2 Then fraFilter.Visible = False

        ' There is no Case Else: a value not listed leaves every option as it was, and GetValues
        ' would then also leave nVoteMethod untouched.
        Select Case nVoteMethod
            Case CBlockVoting.enuVoteMethod.enuAny
                optAny.Checked = True
            Case CBlockVoting.enuVoteMethod.enuAll
                optAll.Checked = True
            Case CBlockVoting.enuVoteMethod.enuPercent
                optPercent.Checked = True
            Case CBlockVoting.enuVoteMethod.enuBestRank
                optBestRank.Checked = True
            Case CBlockVoting.enuVoteMethod.enuBestScore
                optBestAdvisorRating.Checked = True
        End Select

        Select Case nConflictResolution
            Case CBlockVoting.enuConflictResolution.enuNoSignal
                optNeither.Checked = True
            Case CBlockVoting.enuConflictResolution.enuPercent
                optAtLeast.Checked = True
            Case CBlockVoting.enuConflictResolution.enuIgnore
                optIgnore.Checked = True
        End Select

        ' The flag and delegate are stored only after the options are set; pick mode is shown only
        ' by the hand cursors, and the click handlers check mdelAddParam on each event.
        mbStrategyVoting = bStrategyVoting
        mdelAddParam = delAddparam
        If Not mdelAddParam Is Nothing Then
            txtVotingTolerance.Cursor = Cursors.Hand
            txtConflictPct.Cursor = Cursors.Hand
            txtFilterPct.Cursor = Cursors.Hand
            optBestAdvisorRating.Cursor = Cursors.Hand
            optBestRank.Cursor = Cursors.Hand
            optAny.Cursor = Cursors.Hand
            optAll.Cursor = Cursors.Hand
            optPercent.Cursor = Cursors.Hand
            optIgnore.Cursor = Cursors.Hand
            optNeither.Cursor = Cursors.Hand
            optAtLeast.Cursor = Cursors.Hand
        End If
    End Sub

    ''' <summary>
    ''' The CType calls throw on non-numeric text, so ValidateInput should succeed first. Percent
    ''' text is divided by 100, e.g. "60" yields 0.6, reversing the scaling in Initialize.
    ''' </summary>
    Public Sub GetValues(ByRef nVotingTolerance As Integer, ByRef nVoteMethod As CBlockVoting.enuVoteMethod, _
                         ByRef fVotePct As Single, ByRef nConflictResolution As CBlockVoting.enuConflictResolution, _
                         ByRef fConflictPct As Single)

        nVotingTolerance = CType(txtVotingTolerance.Text, Integer)
        fVotePct = CType(txtFilterPct.Text, Single) / 100
        fConflictPct = CType(txtConflictPct.Text, Single) / 100
        ' Select Case True takes the first checked option in this order; if none is checked, the
        ' ByRef nVoteMethod keeps the caller's value.
        Select Case True
            Case optAny.Checked : nVoteMethod = CBlockVoting.enuVoteMethod.enuAny
            Case optAll.Checked : nVoteMethod = CBlockVoting.enuVoteMethod.enuAll
            Case optPercent.Checked : nVoteMethod = CBlockVoting.enuVoteMethod.enuPercent
            Case optBestRank.Checked : nVoteMethod = CBlockVoting.enuVoteMethod.enuBestRank
            Case optBestAdvisorRating.Checked : nVoteMethod = CBlockVoting.enuVoteMethod.enuBestScore
        End Select

        ' Same first-match rule for conflict resolution; with no option checked the caller's
        ' nConflictResolution is left unchanged.
        Select Case True
            Case optIgnore.Checked : nConflictResolution = CBlockVoting.enuConflictResolution.enuIgnore
            Case optNeither.Checked : nConflictResolution = CBlockVoting.enuConflictResolution.enuNoSignal
            Case optAtLeast.Checked : nConflictResolution = CBlockVoting.enuConflictResolution.enuPercent
        End Select

    End Sub

    ''' <summary>
    ''' The checks are nested, so only the first failing one shows a message; a Function that never
    ''' assigns its result returns False, and only the innermost success sets True. The checks also
    ''' cover fields that are currently disabled.
    ''' </summary>
    Friend Function ValidateInput() As Boolean
        Dim fSingle As Single
        Dim nInt As Integer

        If Not IsNumeric(txtVotingTolerance.Text) Then
            MsgBox(TL("The voting tolerance needs to be a numeric value!"), MsgBoxStyle.Exclamation)

        Else
            ' IsNumeric has already passed, so this conversion gets numeric text; zero is allowed,
            ' only negative tolerances are rejected.
            nInt = CType(txtVotingTolerance.Text, Integer)
            If nInt < 0 Then
                MsgBox(TL("The voting tolerance cannot be negative!"), MsgBoxStyle.Exclamation)

            Else
                If Not IsNumeric(txtFilterPct.Text) Then
                    MsgBox(TL("The 'Minimum number of Signals' percentage needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Else
                    ' Bounds are checked on the fraction: "100" gives 1 and passes, "101" gives
                    ' 1.01 and fails.
                    fSingle = CType(txtFilterPct.Text, Single) / 100
                    If fSingle < 0 Or fSingle > 1 Then
                        MsgBox(TL("The 'Mminimum number of Signals' percentage needs to be between 0% and 100%!"), MsgBoxStyle.Exclamation)
                    Else
                        If Not IsNumeric(txtConflictPct.Text) Then
                            MsgBox(TL("The 'conflict resolution' percentage needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                        Else
                            ' The conflict percentage has a higher floor than the vote percentage:
                            ' "40" gives 0.4, which is below 0.5 and shows the message, while "50"
                            ' through "100" pass.
                            fSingle = CType(txtConflictPct.Text, Single) / 100
                            If fSingle < 0.5 Or fSingle > 1 Then
                                MsgBox(TL("The 'conflict resolution' percentage needs to be between 50% and 100%!"), MsgBoxStyle.Exclamation)
                            Else : ValidateInput = True
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function

End Class

' Edits an advisor cutoff setting, chosen as fixed, optimized or AI score, together with the
' optimization settings held by an embedded ctlOptimizationMetrics. Initialize loads the values
' and an optional parameter delegate, and GetValues reads them back. ValidateInput has to pass
' first, because GetValues converts the cutoff text without checking it. When the delegate is set,
' the control switches to a parameter-picking mode: clicks on the options and on the cutoff box
' call the delegate instead of editing values, and typing is blocked. Which of the cutoff box and
' the embedded control are enabled follows whichever option is checked.
Imports ZenveLor
Imports VelnoMex
Imports VTDataStoreAPI110

Friend Class ctlAdvisorFiltering
    Inherits ctlBase
    ''' <summary>
    ''' Owns the optimization-method and stop settings; Initialize, GetValues and ValidateInput each
    ''' pass through to it.
    ''' </summary>
    Private WithEvents ctlOptimization As New ctlOptimizationMetrics

    ''' <summary>
    ''' Nothing means normal editing; once Initialize sets it, clicks report parameters through it
    ''' instead of changing values.
    ''' </summary>
    Friend mdelAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

    Protected Overrides Sub InitializeNSComponents()
        ctlOptimization.SetControlSize(lblctlOptimization)
    End Sub
    Protected Overrides Sub TranslateForm()
        fraAdvisorCutoff.Text = TL("Advisor Cutoff")
        optFixed.Text = TL("Fixed:")
        optOptimize.Text = TL("Optimized")
        optAIScore.Text = TL("Use AI Score")

        ToolTip1.SetToolTip(optFixed, TL("The advisor cutoff is a fixed value."))
        ToolTip1.SetToolTip(optOptimize, TL("The advisor cutoff value is being optimized, using the specified method."))
        ToolTip1.SetToolTip(optAIScore, TL("The advisor cutoff value is set by an AI block, not the Vote block."))
        ToolTip1.SetToolTip(txtMinAdvisor, TL("Enter the advisor cutoff value. Signals with a lower value, are filtered out."))
    End Sub
    ''' <summary>
    ''' Runs for each of the three options, so the cutoff box is editable only under Fixed and the
    ''' embedded control only under Optimized; under AI Score both are disabled.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optFixed.CheckedChanged, optOptimize.CheckedChanged, optAIScore.CheckedChanged
        Dim sProc As String = String.Empty
        Try
            txtMinAdvisor.Enabled = optFixed.Checked
            ctlOptimization.Enabled = optOptimize.Checked

        Catch ex As Exception When FilterNativeException(
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProc)
            ' Whatever sProc holds after the filter call is appended after the managed stack
            ' trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub
    Private Sub opt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optFixed.Click, optOptimize.Click, optAIScore.Click
        Dim sProc As String = String.Empty
        Try
            ' Without a delegate the checks are set here by hand, so the option matching the
            ' clicked sender ends up checked and the others cleared.
            If mdelAddParam Is Nothing Then
                optOptimize.Checked = sender Is optOptimize
                optFixed.Checked = sender Is optFixed
                optAIScore.Checked = sender Is optAIScore AndAlso optAIScore.Enabled
                Exit Sub
            End If
            ' With a delegate the click registers CutoffType instead; the two calls differ only in
            ' the fifth argument, which is 2 when optAIScore is enabled and 1 otherwise.
            If optAIScore.Enabled Then
                mdelAddParam.Invoke({Nothing, Nothing, "CutoffType"}, enuFieldType.enuFieldTypeLong, True, 0, 2, 1)
            Else
                mdelAddParam.Invoke({Nothing, Nothing, "CutoffType"}, enuFieldType.enuFieldTypeLong, True, 0, 1, 1)
            End If
        Catch ex As Exception When FilterNativeException(
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub


    Private Sub txt_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMinAdvisor.KeyDown
        Dim sProc As String = String.Empty
        Try
            ' In parameter mode the box cannot be typed into; MinAdvisor is reported through the
            ' click handler instead.
            If Not mdelAddParam Is Nothing Then e.SuppressKeyPress = True
        Catch ex As Exception When FilterNativeException(
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub txtMinAdvisor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMinAdvisor.Click
        Dim sProc As String = String.Empty
        Try
            If Not mdelAddParam Is Nothing Then
                mdelAddParam.Invoke({Nothing, Nothing, "MinAdvisor"}, enuFieldType.enuFieldTypeLong, False, 0, 100, 10)
            End If
        Catch ex As Exception When FilterNativeException(
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProc)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Friend Sub Initialize(ByVal nMinAdvisor As Integer, _
                        ByVal nCutoffType As CBlockAdvisorFiltering.enuCutoffType, _
                        ByVal oStopNBar As CStopBase, _
                        ByVal oStopNPP As CStopBase, _
                        ByVal bReversingSignals As Boolean, _
                        ByVal nOptimizeBy As enuCalculationType, _
                        ByVal delAddparam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        ' Checking an option here raises CheckedChanged, which sets what is enabled; a cutoff type
        ' not listed leaves the options as they were.
        Select Case nCutoffType
            Case CBlockAdvisorFiltering.enuCutoffType.enuOptimized : optOptimize.Checked = True
            Case CBlockAdvisorFiltering.enuCutoffType.enuFixed : optFixed.Checked = True
            Case CBlockAdvisorFiltering.enuCutoffType.enuAIScore : optAIScore.Checked = True
        End Select

        ' AI Score is available if any one of the nine authorizations holds.
        optAIScore.Enabled = (goSecurity.AuthorizedARM2Funds() _
                        OrElse goSecurity.AuthorizedARM2Futures() _
                        OrElse goSecurity.AuthorizedARM2Stocks() _
                        OrElse goSecurity.AuthorizedARM3Funds() _
                        OrElse goSecurity.AuthorizedARM3Futures() _
                        OrElse goSecurity.AuthorizedARM3Stocks() _
                        OrElse goSecurity.AuthorizedARM4Funds() _
                        OrElse goSecurity.AuthorizedARM4Futures() _
                        OrElse goSecurity.AuthorizedARM4Stocks())

        txtMinAdvisor.Text = nMinAdvisor.ToString
        ' The same delegate goes to ctlOptimization as well, so both controls work in the same
        ' mode.
        mdelAddParam = delAddparam
        ctlOptimization.Initialize(oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy, delAddparam)

        ' Hand cursors mark the controls that respond to clicks in parameter mode.
        If Not mdelAddParam Is Nothing Then
            optOptimize.Cursor = Cursors.Hand
            optFixed.Cursor = Cursors.Hand
            optAIScore.Cursor = Cursors.Hand
            txtMinAdvisor.Cursor = Cursors.Hand
        End If
    End Sub
    Public Sub GetValues(ByRef nMinAdvisor As Integer, _
                        ByRef nCutoffType As CBlockAdvisorFiltering.enuCutoffType, _
                        ByVal oStopNBar As CStopBase, _
                        ByVal oStopNPP As CStopBase, _
                        ByRef bReversingSignals As Boolean, _
                        ByRef nOptimizeBy As enuCalculationType)

        ' CInt throws on non-numeric text, so ValidateInput must have passed first.
        nMinAdvisor = CInt(txtMinAdvisor.Text)
        ' Select Case True takes the first checked option, so AI Score wins over Fixed, and if
        ' none is checked the result is Optimized.
        Select Case True
            Case optAIScore.Checked : nCutoffType = CBlockAdvisorFiltering.enuCutoffType.enuAIScore
            Case optFixed.Checked : nCutoffType = CBlockAdvisorFiltering.enuCutoffType.enuFixed
            Case Else : nCutoffType = CBlockAdvisorFiltering.enuCutoffType.enuOptimized
        End Select

        ' The stop objects are handed straight to the embedded control along with the ByRef
        ' settings.
        ctlOptimization.GetValues(oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy)
    End Sub
    Friend Function ValidateInput() As Boolean
        Dim nValue As Integer
        ' Each failure path shows a message and exits, returning the default False.
        If Not IsNumeric(txtMinAdvisor.Text) Then
            MsgBox(TL("The advisor cutoff value needs to be a numeric value!"), MsgBoxStyle.Exclamation)
            Exit Function
        End If
        ' CInt rounds half to even, so "100.5" becomes 100 and passes the check. A numeric value
        ' beyond Integer range is clamped first, so it shows the range message.
        nValue = CInt(Math.Max(-1.0, Math.Min(101.0, CDbl(txtMinAdvisor.Text))))
        ' For example, "-3" clamps to -1 and "250" to 101, and both fail here.
        If nValue < 0 Or nValue > 100 Then MsgBox(TL("The advisor cutoff value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation) : Exit Function
        ' The embedded control's own validation runs only once the cutoff is valid, and its result
        ' is returned.
        Return ctlOptimization.ValidateInput
    End Function
End Class

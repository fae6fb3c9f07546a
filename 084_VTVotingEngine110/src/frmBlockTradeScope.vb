''' <summary>
''' A modal dialog edits the TradeScope block settings. These are a symbol-or-market choice and, for
''' each of the long and short sides, a top and a bottom segment count with a percentage cutoff
''' each, plus a minimum sample count. The caller fills the controls with Initialize, shows the
''' dialog, and after an OK result reads them back with GetValues; cmdOK returns OK only once
''' ValidateInput has accepted every field. When Initialize receives a delegate, the form switches
''' to a picking mode: clicking a field reports its name and type to the delegate, and the dialog
''' never returns OK. Each event handler logs exceptions only when FilterNativeException lets the
''' Catch run, attaching the native stack text it gathered.
''' </summary>
Friend Class frmBlockTradeScope
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Passed unchanged to the nested frmTradeScope opened from cmdSettings, together with
    ''' msUniqueID.
    ''' </summary>
    Private msPath As String
    Private msUniqueID As String
    Private mcolInputs As Collection
    Private msSymbol As String
    ''' <summary>
    ''' Cleared at the start of Initialize and set again at its end, so it is False while the
    ''' controls are being filled.
    ''' </summary>
    Private mbInitialized As Boolean
    Private mbTargetCutoff As Boolean
    ''' <summary>
    ''' Nothing in normal editing; a delegate here selects the picking mode, which changes the
    ''' buttons, the cursors and every click handler below.
    ''' </summary>
    Private mdelAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
    End Sub

    ''' <summary>
    ''' Overrides the base hook with an empty body, so this form adds no components there.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()

    End Sub

    ''' <summary>
    ''' Captions pass through TL for localization. The button layout depends on mdelAddParam, so the
    ''' picking layout appears only if this runs after Initialize has stored the delegate.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = ZenveLor.modLocalize.TL("TradeScope")
        fraFilter.Text = ZenveLor.modLocalize.TL("TradeScope Settings")
        lblGreater.Text = ZenveLor.modLocalize.TL(">=")
        If mdelAddParam Is Nothing Then
            cmdOK.Text = ZenveLor.modLocalize.TL("&OK")
            cmdCancel.Text = ZenveLor.modLocalize.TL("&Cancel")
        Else
            ' In picking mode a single Close button remains, because there are no edits to accept
            ' or cancel and the nested settings form is not offered.
            cmdOK.Text = ZenveLor.modLocalize.TL("&Close")
            cmdCancel.Visible = False
            cmdSettings.Visible = False
        End If
        Me.ToolTip1.SetToolTip(cmdOK, ZenveLor.modLocalize.TL("Accept the changes."))
        Me.ToolTip1.SetToolTip(cmdCancel, ZenveLor.modLocalize.TL("Cancel any changes made."))
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeStack As String = String.Empty

        Try
            ' A read-only block discards any edits: setting DialogResult on a modal form closes
            ' it, here with Cancel and without validation.
            If mbBlockReadOnly Then
                DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If

            ' Picking mode also ends with Cancel, so a caller that reads values only after OK does
            ' not call GetValues on this path.
            If Not mdelAddParam Is Nothing Then
                DialogResult = Windows.Forms.DialogResult.Cancel
                Me.Close()
                Exit Sub
            End If

            ' On a failed check the dialog stays open with the offending field's message already
            ' shown by ValidateInput.
            If ValidateInput() Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' Reached only when the exception filter returns True; otherwise the exception keeps
            ' propagating. The managed stack and the native stack text are logged together under
            ' one heading.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens frmTradeScope for the same identifier and path. Its result is not applied to this
    ''' form's controls.
    ''' </summary>
    Private Sub cmdSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSettings.Click
        Dim sNativeStack As String = String.Empty

        Try
            Dim bOK As Boolean

            With New frmTradeScope
                .Initialize(msUniqueID, msPath, True)
                bOK = .ShowDialog() = System.Windows.Forms.DialogResult.OK
                ' Forms shown with ShowDialog are not disposed when they close, so the nested form
                ' is disposed explicitly here.
                .Dispose()
            End With

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeStack As String = String.Empty

        Try
            ' Closing a modal form without setting DialogResult leaves it as Cancel, so the caller
            ' skips GetValues.
            Me.Close()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' This and the handlers after it do nothing in normal editing. In picking mode each one
    ''' reports its field name to the delegate as the third entry of a three-item array whose first
    ''' two entries are Nothing.
    ''' </summary>
    Private Sub txtShortSegmentBottom_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtShortSegmentBottom.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            ' Segment counts are reported as Long fields with False and three zeros for the
            ' remaining arguments.
            mdelAddParam(New String() {Nothing, Nothing, "Short Segment Bottom"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub txtShortSegmentTop_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtShortSegmentTop.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Short Segment Top"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub txtLongSegmentBottom_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtLongSegmentBottom.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Long Segment Bottom"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub txtLongSegmentTop_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtLongSegmentTop.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Long Segment Top"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub txtShortCutoffBottom_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtShortCutoffBottom.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            ' Cutoffs are reported as Single fields, matching the CSng conversion used for them in
            ' GetValues and ValidateInput.
            mdelAddParam(New String() {Nothing, Nothing, "Short Cutoff Bottom"}, ZenveLor.enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub txtShortCutoffTop_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtShortCutoffTop.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Short Cutoff Top"}, ZenveLor.enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub txtLongCutoffBottom_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtLongCutoffBottom.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Long Cutoff Bottom"}, ZenveLor.enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub txtLongCutoffTop_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtLongCutoffTop.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Long Cutoff Top"}, ZenveLor.enuFieldType.enuFieldTypeSingle, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub txtLongMinSamples_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtLongMinSamples.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            ' The minimum sample counts are reported as Long, like the segment counts.
            mdelAddParam(New String() {Nothing, Nothing, "Long Min Samples"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub txtShortMinSamples_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtShortMinSamples.MouseUp
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            mdelAddParam(New String() {Nothing, Nothing, "Short Min Samples"}, ZenveLor.enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Both option buttons are wired here because together they form the single "Symbol Based"
    ''' setting, which GetValues reads from optSymbol.Checked.
    ''' </summary>
    Private Sub optMethod_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSymbol.Click, optMarket.Click
        Dim sNativeStack As String = String.Empty

        Try
            If mdelAddParam Is Nothing Then Exit Sub
            ' Unlike the numeric fields, this report passes True and the values -1, 0 and 1 in the
            ' last three arguments.
            mdelAddParam(New String() {Nothing, Nothing, "Symbol Based"}, ZenveLor.enuFieldType.enuFieldTypeBoolean, True, -1, 0, 1)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The long side takes its top values before its bottom values, while the short side takes
    ''' bottom before top; GetValues uses the same positions, so callers must match the order per
    ''' side. Pass Nothing for delFindParam to edit normally, or a delegate to open in picking mode.
    ''' </summary>
    Public Sub Initialize(ByVal sUniqueID As String, ByVal sPath As String, ByVal bSymbol As Boolean, ByVal nLongSegmentTop As Integer, ByVal fLongCutoffTop As Single, ByVal nLongSegmentBottom As Integer, ByVal fLongCutoffBottom As Single, ByVal nLongMinSamples As Integer, ByVal nShortSegmentBottom As Integer, ByVal fShortCutoffBottom As Single, ByVal nShortSegmentTop As Integer, ByVal fShortCutoffTop As Single, ByVal nShortMinSamples As Integer, ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        'Set up the local variables
        mdelAddParam = delAddParam

        mbInitialized = False
        msUniqueID = sUniqueID
        msPath = sPath

        'Set the control values
        optSymbol.Checked = bSymbol
        ' Both buttons are set explicitly, so exactly one is checked whichever value bSymbol has.
        optMarket.Checked = Not bSymbol

        txtLongSegmentTop.Text = nLongSegmentTop.ToString()
        ' ToString and the later CSng in GetValues both follow the current culture, so a cutoff of
        ' 2.5 shows as "2.5" or "2,5" and parses back to the same value.
        txtLongCutoffTop.Text = fLongCutoffTop.ToString()
        txtLongSegmentBottom.Text = nLongSegmentBottom.ToString()
        txtLongCutoffBottom.Text = fLongCutoffBottom.ToString()
        txtLongMinSamples.Text = nLongMinSamples.ToString()

        txtShortSegmentTop.Text = nShortSegmentTop.ToString()
        txtShortCutoffTop.Text = fShortCutoffTop.ToString()
        txtShortSegmentBottom.Text = nShortSegmentBottom.ToString()
        txtShortCutoffBottom.Text = fShortCutoffBottom.ToString()
        txtShortMinSamples.Text = nShortMinSamples.ToString()

        ' The hand cursor marks the text boxes as clickable for picking. The option buttons keep
        ' their normal cursor even though they also report when clicked.
        If Not mdelAddParam Is Nothing Then
            txtLongSegmentTop.Cursor = Cursors.Hand
            txtLongCutoffTop.Cursor = Cursors.Hand
            txtLongSegmentBottom.Cursor = Cursors.Hand
            txtLongCutoffBottom.Cursor = Cursors.Hand
            txtLongMinSamples.Cursor = Cursors.Hand

            txtShortSegmentTop.Cursor = Cursors.Hand
            txtShortCutoffTop.Cursor = Cursors.Hand
            txtShortSegmentBottom.Cursor = Cursors.Hand
            txtShortCutoffBottom.Cursor = Cursors.Hand
            txtShortMinSamples.Cursor = Cursors.Hand
        End If

        mbInitialized = True

    End Sub

    ''' <summary>
    ''' Converts the control text directly, with no checks of its own. Call it only after the dialog
    ''' returned OK, when ValidateInput has passed. Otherwise non-numeric text makes CInt or CSng
    ''' throw InvalidCastException.
    ''' </summary>
    Public Sub GetValues(ByRef bSymbol As Boolean, ByRef nLongSegmentTop As Integer, ByRef fLongCutoffTop As Single, ByRef nLongSegmentBottom As Integer, ByRef fLongCutoffBottom As Single, ByRef nLongMinSamples As Integer, ByRef nShortSegmentBottom As Integer, ByRef fShortCutoffBottom As Single, ByRef nShortSegmentTop As Integer, ByRef fShortCutoffTop As Single, ByRef nShortMinSamples As Integer)

        bSymbol = optSymbol.Checked

        ' CInt rounds fractional text to the nearest even integer on ties, so a validated "7.5"
        ' comes back as 8 and "6.5" as 6.
        nLongSegmentTop = CInt(txtLongSegmentTop.Text)
        fLongCutoffTop = CSng(txtLongCutoffTop.Text)
        nLongSegmentBottom = CInt(txtLongSegmentBottom.Text)
        fLongCutoffBottom = CSng(txtLongCutoffBottom.Text)
        nLongMinSamples = CInt(txtLongMinSamples.Text)

        nShortSegmentTop = CInt(txtShortSegmentTop.Text)
        fShortCutoffTop = CSng(txtShortCutoffTop.Text)

        nShortSegmentBottom = CInt(txtShortSegmentBottom.Text)
        fShortCutoffBottom = CSng(txtShortCutoffBottom.Text)
        nShortMinSamples = CInt(txtShortMinSamples.Text)
    End Sub

    ''' <summary>
    ''' Checks the fields in a fixed order, all long-side fields first and then the short side, and
    ''' stops at the first failure with one message box. A failing branch ends without Return, so
    ''' the function yields the Boolean default False. OrElse keeps CInt and CSng from running on
    ''' text that IsNumeric rejected.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        ' Segment counts must be at least zero after rounding, so "-0.4" passes because CInt turns
        ' it into 0. A numeric string beyond the Integer range passes IsNumeric, but CInt then
        ' throws OverflowException out of this function.
        If Not IsNumeric(txtLongSegmentTop.Text) OrElse CInt(txtLongSegmentTop.Text) < 0 Then
            MsgBox(ZenveLor.modLocalize.TL("The Long Segments Up value needs to be a numeric value greater than or equal to zero!"), MsgBoxStyle.Exclamation)
        ElseIf Not IsNumeric(txtLongCutoffTop.Text) OrElse CSng(txtLongCutoffTop.Text) < 0 OrElse CSng(txtLongCutoffTop.Text) > 100 Then
            MsgBox(ZenveLor.modLocalize.TL("The Long Top Cutoff value needs to be a number between 0 and 100!"), MsgBoxStyle.Exclamation)
        ElseIf Not IsNumeric(txtLongSegmentBottom.Text) OrElse CInt(txtLongSegmentBottom.Text) < 0 Then
            MsgBox(ZenveLor.modLocalize.TL("The Long Segments Down value needs to be a numeric value greater than or equal to zero!"), MsgBoxStyle.Exclamation)
        ElseIf Not IsNumeric(txtLongCutoffBottom.Text) OrElse CSng(txtLongCutoffBottom.Text) < 0 OrElse CSng(txtLongCutoffBottom.Text) > 100 Then
            MsgBox(ZenveLor.modLocalize.TL("The Long Bottom Cutoff value needs to be a number between 0 and 100!"), MsgBoxStyle.Exclamation)
        ElseIf Not IsNumeric(txtLongMinSamples.Text) OrElse CInt(txtLongMinSamples.Text) < 1 Then
            MsgBox(ZenveLor.modLocalize.TL("The Long Min Samples value needs to be a numeric value greater than or equal to one!"), MsgBoxStyle.Exclamation)

        ElseIf Not IsNumeric(txtShortSegmentBottom.Text) OrElse CInt(txtShortSegmentBottom.Text) < 0 Then
            MsgBox(ZenveLor.modLocalize.TL("The Short Segments Down value needs to be a numeric value greater than or equal to zero!"), MsgBoxStyle.Exclamation)
        ElseIf Not IsNumeric(txtShortCutoffBottom.Text) OrElse CSng(txtShortCutoffBottom.Text) < 0 OrElse CSng(txtShortCutoffBottom.Text) > 100 Then
            MsgBox(ZenveLor.modLocalize.TL("The Short Bottom Cutoff value needs to be a number between 0 and 100!"), MsgBoxStyle.Exclamation)
        ElseIf Not IsNumeric(txtShortSegmentTop.Text) OrElse CInt(txtShortSegmentTop.Text) < 0 Then
            MsgBox(ZenveLor.modLocalize.TL("The Short Segments Up value needs to be a numeric value greater than or equal to one!"), MsgBoxStyle.Exclamation)
        ElseIf Not IsNumeric(txtShortCutoffTop.Text) OrElse CSng(txtShortCutoffTop.Text) < 0 OrElse CSng(txtShortCutoffTop.Text) > 100 Then
            MsgBox(ZenveLor.modLocalize.TL("The Short Top Cutoff value needs to be a number between 0 and 100!"), MsgBoxStyle.Exclamation)
        ElseIf Not IsNumeric(txtShortMinSamples.Text) OrElse CInt(txtShortMinSamples.Text) < 1 Then
            MsgBox(ZenveLor.modLocalize.TL("The Short Min Samples value needs to be a numeric value greater than or equal to one!"), MsgBoxStyle.Exclamation)

        Else
            ' Reached only when every field passed, which lets cmdOK_Click close the dialog with
            ' OK.
            Return True
        End If
    End Function

End Class

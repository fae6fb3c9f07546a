Imports ZenveLor
Imports ZenveLor.modLocalize

''' <summary>
''' Strength definition of the patterns: for each pattern, whether its strengths come from the
''' user's own minimums or from the pattern's automatic ones, and the minimum hits and average
''' profit of each of the five strengths (SetStrengths rates a result by the last strength whose two
''' minimums its classification meets). The caller passes the settings to Initialize, shows the
''' form, and on OK reads the edited values back with GetValues.
''' </summary>
Friend Class frmStrengthDefinition
    Inherits ZenveLor.frmBase

    ''' <summary>Index into the caller's settings of each pattern in the list.</summary>
    Private manPattern() As Integer
    Private mabCustom() As Boolean
    Private maanMinHits()() As Integer
    Private maafMinProfit()() As Single
    Private maanMinHitsAuto()() As Integer
    Private maafMinProfitAuto()() As Single
    ''' <summary>The list entry the grid shows, -1 while none.</summary>
    Private mnShown As Integer = -1

    ''' <summary>
    ''' Lists the patterns of the caller's level that are not custom (custom patterns always rate
    ''' five stars): CPRM3 patterns when bCPRM3 is set, the others otherwise. Returns False when
    ''' there is no such pattern.
    ''' </summary>
    Friend Function Initialize(ByVal sSettingsPath As String, ByVal atPatterns() As CPatternSettings, ByVal bCPRM3 As Boolean) As Boolean
        Dim x As Integer, n As Integer

        If atPatterns Is Nothing Then Return False
        For x = 0 To atPatterns.Length - 1
            If Not atPatterns(x).bCustom AndAlso atPatterns(x).bCPRM3 = bCPRM3 Then
                ReDim Preserve manPattern(n), mabCustom(n), maanMinHits(n), maafMinProfit(n), maanMinHitsAuto(n), maafMinProfitAuto(n)
                manPattern(n) = x
                mabCustom(n) = atPatterns(x).bCustomStrength
                maanMinHits(n) = CType(atPatterns(x).anMinHits.Clone, Integer())
                maafMinProfit(n) = CType(atPatterns(x).afMinProfit.Clone, Single())
                maanMinHitsAuto(n) = atPatterns(x).anMinHitsAuto
                maafMinProfitAuto(n) = atPatterns(x).afMinProfitAuto
                cboPattern.Items.Add(atPatterns(x).oPlotInfo.Plottable.Name)
                n += 1
            End If
        Next x
        If n = 0 Then Return False

        For x = 0 To 4
            grdStrength.Rows.Add(TL("%1 star(s)", CStr(x + 1)), 0, 0.0F)
        Next x
        cboPattern.SelectedIndex = 0
        Return True
    End Function

    ''' <summary>Writes the edited strength settings into the caller's settings.</summary>
    Friend Sub GetValues(ByRef atPatterns() As CPatternSettings)
        Dim n As Integer

        For n = 0 To manPattern.Length - 1
            With atPatterns(manPattern(n))
                .bCustomStrength = mabCustom(n)
                .anMinHits = maanMinHits(n)
                .afMinProfit = maafMinProfit(n)
            End With
        Next n
    End Sub

    ''' <summary>
    ''' Shows entry n: its own minimums, editable, when it uses custom strength, else the pattern's
    ''' automatic minimums, read-only.
    ''' </summary>
    Private Sub ShowPattern(ByVal n As Integer)
        Dim x As Integer

        mnShown = -1
        chkCustom.Checked = mabCustom(n)
        For x = 0 To 4
            If mabCustom(n) Then
                grdStrength.Rows(x).Cells(1).Value = maanMinHits(n)(x)
                grdStrength.Rows(x).Cells(2).Value = maafMinProfit(n)(x)
            Else
                grdStrength.Rows(x).Cells(1).Value = maanMinHitsAuto(n)(x)
                grdStrength.Rows(x).Cells(2).Value = maafMinProfitAuto(n)(x)
            End If
        Next x
        colMinHits.ReadOnly = Not mabCustom(n)
        colMinProfit.ReadOnly = Not mabCustom(n)
        mnShown = n
    End Sub

    ''' <summary>Keeps the grid's minimums of the shown entry when it uses custom strength.</summary>
    Private Sub KeepShown()
        Dim x As Integer

        If mnShown < 0 OrElse Not mabCustom(mnShown) Then Exit Sub
        grdStrength.EndEdit()
        For x = 0 To 4
            maanMinHits(mnShown)(x) = CInt(grdStrength.Rows(x).Cells(1).Value)
            maafMinProfit(mnShown)(x) = CSng(grdStrength.Rows(x).Cells(2).Value)
        Next x
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Pattern Strength")
        lblPattern.Text = TL("&Pattern:")
        chkCustom.Text = TL("&Define my own strengths")
        colStrength.HeaderText = TL("Strength")
        colMinHits.HeaderText = TL("Minimum Hits")
        colMinProfit.HeaderText = TL("Minimum Avg. Profit (%)")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    Private Sub cboPattern_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboPattern.SelectedIndexChanged
        Dim stack As String = String.Empty
        Try
            KeepShown()
            ShowPattern(cboPattern.SelectedIndex)
        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), stack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + stack, True)
        End Try
    End Sub

    ''' <summary>Custom strength starts from the minimums the pattern had when it was last custom.</summary>
    Private Sub chkCustom_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCustom.CheckedChanged
        Dim stack As String = String.Empty
        Try
            If mnShown < 0 Then Exit Sub
            KeepShown()
            mabCustom(mnShown) = chkCustom.Checked
            ShowPattern(mnShown)
        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), stack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + stack, True)
        End Try
    End Sub

    ''' <summary>A value that is not a number of the column's type is refused and the cell stays in edit.</summary>
    Private Sub grdStrength_DataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs) Handles grdStrength.DataError
        e.Cancel = True
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim stack As String = String.Empty
        Try
            KeepShown()
            Me.DialogResult = DialogResult.OK
        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), stack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + stack, True)
        End Try
    End Sub
End Class

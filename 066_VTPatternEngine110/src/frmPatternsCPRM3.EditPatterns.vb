' Event handlers and helpers of the pattern dialog: they add custom patterns from the menus,
' rename a selected custom pattern so its name stays unique, restore default parameters, show
' statistics for the selected pattern, and open the strength and plottable editors. The handlers
' share the array matPatterns, which grid rows reach through the "Index" column of the data views
' mdvPatterns and mdvCustomPatterns. Renames also go through goPatternMgr. Each handler catches an
' exception only when FilterNativeException returns True, and then logs it with the native text
' from sNativeError.
Option Strict Off
Option Explicit On
Imports VTPatternsThree110
Imports VelnoMex
Imports ZenveLor
Imports CyvoVio
Imports VTPatternsFour110
Imports System.ComponentModel

Partial Friend Class frmPatternsCPRM3
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Passes AddCustomPattern a display name, a type name string and a fresh instance of that same
    ''' type, so the name and the object must name the same class.
    ''' </summary>
    Private Sub mnuTrendlines_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTrendlines.Click
        Dim sNativeError As String = String.Empty

        Try
            AddCustomPattern("Custom Trendlines", "VTPatternsThree110.CPatternTrendlines3", New VTPatternsThree110.CPatternTrendlines3)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub


    Private Sub cmdDefaultParams_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDefaultParams.Click
        Dim sNativeError As String = String.Empty

        Try
            ' Calls the parameter-changed handler directly after restoring defaults, so whatever
            ' it does after a user edit also runs for the restored values.
            Me.ctlPlottableSettings1.RestoreDefaultValues(Nothing)
            ctlPlottableSettings_ParamChanged(0)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub

    Private Sub mnuVolume_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuVolume.Click
        Dim sNativeError As String = String.Empty

        Try
            AddCustomPattern("Custom Volume", "VTPatternsThree110.CPatternVolume3", New VTPatternsThree110.CPatternVolume3)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub txtCustomName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtCustomName.KeyPress
        Dim sNativeError As String = String.Empty

        Try
            ' Setting Handled drops typed '.' and ';' keys, so they never reach the custom name
            ' box.
            If CStr(e.KeyChar) = "." OrElse CStr(e.KeyChar) = ";" Then
                e.Handled = True
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub


    ''' <summary>
    ''' Commits the edited custom name when the box loses focus. It acts only when exactly one
    ''' custom row is selected. It maps that row to matPatterns through the view's "Index" column
    ''' and changes the manager, the array entry and the grid cell together.
    ''' </summary>
    Private Sub txtCustomName_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCustomName.Leave
        Dim sNativeError As String = String.Empty

        Dim iPatternIndex As Integer
        Dim i As Integer
        Dim oPattern As CPatternBase
        Dim sOldName As String

        Try
            If tdbCustomPatterns.SelectedRows.Count <> 1 Then
                Exit Sub
            End If

            iPatternIndex = tdbCustomPatterns.SelectedRows.Item(0)

            oPattern = matPatterns(CInt(Me.mdvCustomPatterns(iPatternIndex).Item("Index"))).Pattern

            sOldName = oPattern.CustomName
            ' The new trimmed name is set first so that oPattern.ToString reflects it when
            ' ContainsCustomPattern checks for a clash.
            oPattern.CustomName = Me.txtCustomName.Text.Trim

            ' An empty name or a clash falls back to generated names until one is free, because i
            ' starts at 0. With Name "Flag" the tries are "Custom Flag", then "Custom Flag 2",
            ' then "Custom Flag 3", and so on.
            If txtCustomName.Text.Trim.Length = 0 OrElse goPatternMgr.ContainsCustomPattern(oPattern.ToString, oPattern) Then
                Do
                    i = i + 1
                    oPattern.CustomName = "Custom " & oPattern.Name & CStr(IIf(i = 1, "", " " & CStr(i)))
                Loop While goPatternMgr.ContainsCustomPattern(oPattern.ToString, oPattern)

                ' Shows the generated name in the box, because the steps below read the final name
                ' from the box.
                Me.txtCustomName.Text = oPattern.CustomName

            End If

            ' A pattern added in this dialog is the manager's own object, so it gets its old name back
            ' for the manager to find it by.
            oPattern.CustomName = sOldName
            goPatternMgr.EditCustomName(sOldName, Me.txtCustomName.Text.Trim)

            ' The array entry takes the new name and is flagged as custom, so EditCustomPattern
            ' and the statistics display can find it by that name.
            Me.matPatterns(CInt(Me.mdvCustomPatterns(iPatternIndex).Item("Index"))).Pattern.CustomName = Me.txtCustomName.Text.Trim
            Me.matPatterns(CInt(Me.mdvCustomPatterns(iPatternIndex).Item("Index"))).bCustom = True

            ' Updates the grid's "Pattern" cell and then refreshes the grid so the renamed row
            ' shows at once.
            Me.mdvCustomPatterns(iPatternIndex).Item("Pattern") = Me.txtCustomName.Text

            Me.tdbCustomPatterns.Refresh()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub


    Private Sub tabPatterns_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabPatterns.SelectedIndexChanged
        Dim sNativeError As String = String.Empty

        Try
            Dim iSelectedIndex As Integer
            Dim iRow As Integer

            ' Tab 0 reads the pattern name from the sub-pattern grid cell, while the other tab
            ' uses the entry's CustomName. With anything but one selected row, an empty name is
            ' passed to clear the statistics.
            If tabPatterns.SelectedIndex = 0 Then
                If tdbSubPatterns.SelectedRows.Count = 1 Then
                    iRow = tdbSubPatterns.SelectedRows.Item(0)
                    iSelectedIndex = CInt(Me.mdvPatterns(iRow).Item("Index"))
                    Me.DisplayPatternStatsDataInGrid(CStr(tdbSubPatterns.Columns("Pattern").CellValue(iRow)))
                Else
                    Me.DisplayPatternStatsDataInGrid("")
                End If
            Else
                If tdbCustomPatterns.SelectedRows.Count = 1 Then
                    iRow = tdbCustomPatterns.SelectedRows.Item(0)
                    iSelectedIndex = CInt(Me.mdvCustomPatterns(iRow).Item("Index"))
                    Me.DisplayPatternStatsDataInGrid(Me.matPatterns(iSelectedIndex).Pattern.CustomName)
                Else
                    Me.DisplayPatternStatsDataInGrid("")
                End If
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub

    Private Sub tdbPatterns_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbPatterns.DoubleClick
        Dim sNativeError As String = String.Empty

        Try
            ' Opens the editor only when the double-click lands in the "Pattern" column, compared
            ' case-sensitively through CompareTo.
            If tdbPatterns.Splits(0).DisplayColumns(tdbPatterns.Col).Name.CompareTo("Pattern") = 0 Then
                Me.EditPattern()
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub

    Private Sub tdbCustomPatterns_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbCustomPatterns.DoubleClick
        Dim sNativeError As String = String.Empty

        Try
            If tdbCustomPatterns.Splits(0).DisplayColumns(tdbCustomPatterns.Col).Name.CompareTo("Pattern") = 0 Then
                Me.EditCustomPattern()
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the strength dialog only if Initialize succeeds, and writes the dialog's values back
    ''' into matPatterns only on OK. The dialog is disposed in both cases.
    ''' </summary>
    Private Sub EditStrength()
        Dim dlgStrengths As New frmStrengthDefinition

        If dlgStrengths.Initialize(Me.msSettingsPath, matPatterns, True) Then
            dlgStrengths.ShowDialog()

            If dlgStrengths.DialogResult = System.Windows.Forms.DialogResult.OK Then
                dlgStrengths.GetValues(matPatterns)
            End If

        End If

        dlgStrengths.Dispose()

    End Sub

    ''' <summary>
    ''' The selected row's "Index" cell is used directly as the position in matPatterns. The
    ''' plottable editor is modal, and any changes it makes apply to the plottable object it was
    ''' given.
    ''' </summary>
    Private Sub EditPattern()
        Dim dlgPlottable As VelnoMex.frmPlottable
        Dim iIndex As Integer
        Dim iPatternIndex As Integer

        If Me.tdbPatterns.SelectedRows.Count <> 1 Then
            Exit Sub
        End If

        iPatternIndex = tdbPatterns.SelectedRows.Item(0)

        iIndex = CInt(tdbPatterns.Columns("Index").CellValue(iPatternIndex))

        dlgPlottable = New VelnoMex.frmPlottable
        ' Passes False as the second argument where EditCustomPattern passes True; the other
        ' arguments match.
        dlgPlottable.Initialize(DirectCast(Me.matPatterns(iIndex).oPlotInfo.Plottable, ZenveLor.CPlottableBase), False, False, True, Nothing)
        dlgPlottable.ShowDialog()

        dlgPlottable.Dispose()

    End Sub

    ''' <summary>
    ''' Finds the custom entry by name rather than by position. It scans matPatterns for the first
    ''' entry flagged bCustom whose plottable name matches the grid's "Pattern" cell, ignoring case.
    ''' If nothing matches, no dialog opens.
    ''' </summary>
    Private Sub EditCustomPattern()
        Dim dlgPlottable As VelnoMex.frmPlottable
        Dim iIndex As Integer
        Dim iPatternIndex As Integer
        Dim iTemp As Integer

        If Me.tdbCustomPatterns.SelectedRows.Count <> 1 Then
            Exit Sub
        End If

        iPatternIndex = tdbCustomPatterns.SelectedRows.Item(0)

        iIndex = CInt(tdbCustomPatterns.Columns("Index").CellValue(iPatternIndex))

        For iTemp = 0 To Me.matPatterns.Length - 1
            If Me.matPatterns(iTemp).bCustom AndAlso _
                    String.Compare(CStr(Me.tdbCustomPatterns.Columns("Pattern").CellValue(iPatternIndex)), Me.matPatterns(iTemp).oPlotInfo.Plottable.Name, True) = 0 Then

                dlgPlottable = New VelnoMex.frmPlottable
                dlgPlottable.Initialize(DirectCast(Me.matPatterns(iTemp).oPlotInfo.Plottable, ZenveLor.CPlottableBase), True, False, True, Nothing)
                dlgPlottable.ShowDialog()

                dlgPlottable.Dispose()

                ' Stops after the first match, so a later entry with the same name is never
                ' edited.
                Exit For

            End If
        Next

    End Sub

    Private Sub EnableRightEdge()
        ' Enables the right-edge box when any of the four options is checked: right edge or most
        ' recent, for either pattern or tag visibility.
        Me.txtRightEdge.Enabled = (Me.optPatternVisibilityRightEdge.Checked Or Me.optTagVisibilityRightEdge.Checked Or Me.optPatternVisibilityMostRecent.Checked Or Me.optTagVisibilityMostRecent.Checked)
    End Sub
End Class

' Event handlers for a pattern-settings form, working on the shared matPatterns array, where each
' entry owns a colSubPatterns dictionary keyed by PatternCode. The Enable All, Apply and Restore
' buttons each change sub-pattern Enabled, DisplayInFL and PatternTerm values in that array.
' Enable All sets them all on, Apply filters them against the per-name statistics in
' mcolPatternStatResults, and Restore copies them back from matPatternsCopy. Each of the three
' then runs the same refresh: remember the selected rows, redisplay the grids, refill the
' sub-pattern grid, reselect the rows and redisplay the statistics. Closing validates the
' right-edge tolerance and then saves the grid layouts and form position to the settings ini.
Option Strict Off
Option Explicit On

Imports ZenveLor.modProgSettings
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports ZenveLor.modStatus
Imports ZenveLor.frmBase

Imports VelnoMex.CGrid
Imports VelnoMex.modTrueDBGrid

Imports System.ComponentModel
Imports System.Drawing.Color
Imports System.Runtime.InteropServices

Imports C1.Win.C1TrueDBGrid
Imports VelnoMex.ToolStripConverter
Imports VelnoMex.FormsHelper
Imports VelnoMex.modUtilityMain
Imports ZenveLor.modMain

Partial Friend Class frmPatternsCPRM3
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' CGrid wrappers for the pattern, custom-pattern and sub-pattern grids. Their SelectionChanged
    ''' handlers are also called directly from this file to refill dependent grids after the data
    ''' changes.
    ''' </summary>
    Private WithEvents moGridPatterns As CGrid
    Private WithEvents moGridCustomPatterns As CGrid
    Private WithEvents moGridSubPatterns As CGrid


    'NOTE: this is a DIFFERENT patn than frmPatterns, so you must MANUALLY UPDATE any GUI changes to BOTH!

    Private Sub ctlPlottableSettings_ParamChanged(ByVal nParam As Integer) Handles ctlPlottableSettings1.ParamChanged
        Const sPROC As String = "ctlPlottableSettings_ParamChanged"
        Dim sNative As String = String.Empty

        Dim lNum As Integer
        Dim tPattern As CPatternInfo

        Try

            ' Re-analysis only runs while the tab at index 1 is showing and data sets are loaded;
            ' otherwise a parameter change has no effect here.
            If tabPatterns.SelectedIndex <> 1 Then Exit Sub
            If maoDP Is Nothing Then Exit Sub

            ' One CPatternInfo instance is created and reused by AnalyzePatterns for every data
            ' set in the loop.
            tPattern = New CPatternInfo
            ' Each loaded data set is re-analyzed with the current indicators, and its chart is
            ' then refreshed, looked up by symbol, country, exchange and symbol type.
            For lNum = 0 To maoDP.Length - 1
                'Analyze for patterns
                goPatternMgr.AnalyzePatterns(goWorld.Name, maoDP(lNum), moIndicators, tPattern)
                'now refresh the chart:
                moSignalWatch.RefreshChart(maoDP(lNum).Symbol, maoDP(lNum).Country, maoDP(lNum).Exchange, maoDP(lNum).SymbolType)
            Next lNum

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            ' The Catch only runs when FilterNativeException accepts the exception. That filter
            ' also fills sNative, which is appended to the managed stack trace in the log entry.
            ' Every handler below uses the same pattern.
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub cmdEnableAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEnableAll.Click
        Const sPROC As String = "cmdEnableAll_Click"
        Dim sNative As String = String.Empty

        Dim lNum As Integer
        Dim lSelectPatternRow As Integer
        Dim lSelectedSubPatternRow As Integer
        Dim PatternEx As CSubPatternSettings
        Try

            lSelectPatternRow = -1
            lSelectedSubPatternRow = -1

            'enable all:
            For lNum = 0 To matPatterns.Length - 1
                ' Only entries flagged bCPRM3 are touched. Their own bEnabled and bDisplayInFL
                ' flags stay as they are; only their sub-patterns are switched on.
                If matPatterns(lNum).bCPRM3 = True Then
                    For Each PatternEx In matPatterns(lNum).colSubPatterns.Values
                        matPatterns(lNum).colSubPatterns.Item(PatternEx.PatternCode).Enabled = True
                        matPatterns(lNum).colSubPatterns.Item(PatternEx.PatternCode).DisplayInFL = True
                        ' Setting every term (short, medium and long) means a later Apply can
                        ' strip any term that fails the filters, because Apply only keeps term
                        ' bits that were already set.
                        matPatterns(lNum).colSubPatterns.Item(PatternEx.PatternCode).PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermSML 'to enable interval filtering
                    Next
                End If
            Next lNum

            ' Selected row indexes are captured before the grids are redisplayed, so the same
            ' positions can be reselected afterwards. A value of -1 means nothing was selected and
            ' no reselect happens.
            If tdbPatterns.SelectedRows.Count > 0 Then lSelectPatternRow = tdbPatterns.SelectedRows(0)
            If tdbSubPatterns.SelectedRows.Count > 0 Then lSelectedSubPatternRow = tdbSubPatterns.SelectedRows(0)

            'now redisplay, etc:
            DisplayPatternsDataInGrid()
            'RaiseEvent SelectionChanged on Patterns grid so that the subpatts fill:
            moGridPatterns_SelectionChanged()

            If lSelectPatternRow >= 0 Then moGridPatterns.SelectRow(lSelectPatternRow)
            If lSelectedSubPatternRow >= 0 Then moGridSubPatterns.SelectRow(lSelectedSubPatternRow)

            DisplayPatternStatistics()

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub cmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApply.Click
        Const sPROC As String = "cmdApply_Click"
        Dim sNative As String = String.Empty

        Dim mtResults() As CPatternResults.TypePatternStatResults
        Dim bFilteredOut As Boolean
        Dim eTotalPatternTerm As CPatternPlotManager.enuPatternTerm

        Dim lTmp As Integer
        Dim lSelectPatternRow As Integer
        Dim lSelectedSubPatternRow As Integer
        Dim FL As CPatternSettings
        Dim PatternInfo As CSubPatternSettings

        Try

            lSelectPatternRow = -1
            lSelectedSubPatternRow = -1


            'show error if any PARAMS are filled in incorrectly:
            'any TEXT non empty and not numeric: show error:
            If txtMinNum.Text.Length > 0 Then
                ' Each filter box is optional: empty text skips both its validation and its filter
                ' below. Min # must parse as a non-negative integer.
                If Not IsNumeric(txtMinNum.Text) OrElse CInt(txtMinNum.Text) < 0 Then
                    MsgBox(TL("The 'Min #' needs to be a non-negative numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid Min # value"))
                    Exit Sub
                End If
            End If
            If txtMinPPT.Text.Length > 0 Then
                ' Min PPT accepts negative values, unlike Min #, Min HR and Max ADD.
                If Not IsNumeric(txtMinPPT.Text) Then 'TTP 3893 support for negative PPTs.
                    MsgBox(TL("The 'Min PPT' needs to be a numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid 'Min PPT' value"))
                    Exit Sub
                End If
            End If
            If txtMinHR.Text.Length > 0 Then
                If Not IsNumeric(txtMinHR.Text) OrElse CSng(txtMinHR.Text) < 0.0 Then
                    MsgBox(TL("The 'Min HR' needs to be a non-negative numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid 'Min HR' value"))
                    Exit Sub
                End If
            End If
            If txtMinAPR.Text.Length > 0 Then
                ' Min APR also accepts negative values.
                If Not IsNumeric(txtMinAPR.Text) Then 'TTP 3896 support for negative APR
                    MsgBox(TL("The 'Min APR' needs to be a numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid 'Min APR' value"))
                    Exit Sub
                End If
            End If
            If txtMaxADD.Text.Length > 0 Then
                ' Max ADD is an upper bound; it is compared against the mfWDD statistic further
                ' down.
                If Not IsNumeric(txtMaxADD.Text) OrElse CSng(txtMaxADD.Text) < 0.0 Then
                    MsgBox(TL("The 'Max ADD needs to be a non-negative numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid 'Max ADD' value"))
                    Exit Sub
                End If
            End If

            'apply to all patterns in current patterns dict:
            For Each FL In matPatterns
                With FL
                    If .bEnabled Then
                        For Each PatternInfo In .colSubPatterns.Values()
                            If PatternInfo.Enabled Then
                                ' Statistics are looked up by sub-pattern Name. Sub-patterns with
                                ' no statistics are handled in the Else branch below.
                                If mcolPatternStatResults.ContainsKey(PatternInfo.Name) Then
                                    mtResults = mcolPatternStatResults(PatternInfo.Name)
                                    eTotalPatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermOff
                                    ' Index 0 of the results holds overall statistics; indexes 1,
                                    ' 2 and 3 hold short, medium and long term statistics. For
                                    ' patterns without terms, only index 0 is evaluated before
                                    ' Exit For.
                                    For lTmp = 0 To mtResults.Length - 1
                                        'check to see if totally filtered out:
                                        bFilteredOut = False
                                        ' When Filter All is unchecked, a result with zero
                                        ' occurrences skips every filter and counts as passing.
                                        ' When Filter All is checked, such a result is tested, so
                                        ' any Min # of 1 or more removes it.
                                        If Not (chkFilterAll.Checked = False And mtResults(lTmp).mtStats.mnNumPatterns = 0) Then
                                            'filters:
                                            If txtMinNum.Text.Length > 0 Then bFilteredOut = (mtResults(lTmp).mtStats.mnNumPatterns < CInt(txtMinNum.Text))
                                            If bFilteredOut = False AndAlso txtMinPPT.Text.Length > 0 Then bFilteredOut = (mtResults(lTmp).mtStats.mfPPT < CSng(txtMinPPT.Text))
                                            If bFilteredOut = False AndAlso txtMinHR.Text.Length > 0 Then bFilteredOut = (mtResults(lTmp).mtStats.mfHR < CSng(txtMinHR.Text))
                                            If bFilteredOut = False AndAlso txtMinAPR.Text.Length > 0 Then bFilteredOut = (mtResults(lTmp).mtStats.mfAPR < CSng(txtMinAPR.Text))
                                            If bFilteredOut = False AndAlso txtMaxADD.Text.Length > 0 Then bFilteredOut = (mtResults(lTmp).mtStats.mfWDD > CSng(txtMaxADD.Text))
                                        End If
                                        ' For term-based patterns, a passing term is added to the
                                        ' running total only if that term bit was already set.
                                        ' Apply can therefore remove terms but never add one.
                                        ' Example: PatternTerm = Short+Medium, index 1 passes and
                                        ' index 2 fails, so the total becomes Short.
                                        If FL.Pattern.UsesTerm AndAlso FL.colSubPatterns.Item(PatternInfo.PatternCode).Enabled AndAlso Not bFilteredOut Then
                                            'pattern is filtered out but we want to know the total over all terms... also, we want to update the underlying pattern enums:
                                            If lTmp = 1 Then
                                                If (PatternInfo.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort) Then
                                                    ' Adding an enum value works like a bitwise OR here,
                                                    ' because each term bit is added at most once per
                                                    ' sub-pattern.
                                                    eTotalPatternTerm = eTotalPatternTerm + CPatternPlotManager.enuPatternTerm.enuPatternTermShort
                                                End If
                                            ElseIf lTmp = 2 Then
                                                If (PatternInfo.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium) Then
                                                    eTotalPatternTerm = eTotalPatternTerm + CPatternPlotManager.enuPatternTerm.enuPatternTermMedium
                                                End If
                                            ElseIf lTmp = 3 Then
                                                If (PatternInfo.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong) Then
                                                    eTotalPatternTerm = eTotalPatternTerm + CPatternPlotManager.enuPatternTerm.enuPatternTermLong
                                                End If
                                            End If
                                        ElseIf Not FL.Pattern.UsesTerm Then
                                            'no term, so no need to loop through:
                                            Exit For
                                        End If
                                    Next
                                    ' Term-based patterns store the surviving term set; a total of
                                    ' enuPatternTermOff leaves none. Patterns without terms are
                                    ' switched on or off as a whole, using the index 0 result.
                                    If FL.Pattern.UsesTerm Then
                                        'update the total term for this FL:
                                        FL.colSubPatterns.Item(PatternInfo.PatternCode).PatternTerm = eTotalPatternTerm
                                    Else
                                        FL.colSubPatterns.Item(PatternInfo.PatternCode).Enabled = Not bFilteredOut
                                        FL.colSubPatterns.Item(PatternInfo.PatternCode).DisplayInFL = Not bFilteredOut
                                    End If
                                Else
                                    ' With no statistics for this name, Filter All clears all
                                    ' terms or disables the sub-pattern. Without Filter All, a
                                    ' term-based sub-pattern keeps its terms, while one without
                                    ' terms is forced back to enabled.
                                    If FL.Pattern.UsesTerm Then
                                        'we want to need to uncheck the small and/or medium and/or large terms only if a filter is applied
                                        If chkFilterAll.Checked Then
                                            FL.colSubPatterns.Item(PatternInfo.PatternCode).PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermOff
                                        End If
                                    Else
                                        FL.colSubPatterns.Item(PatternInfo.PatternCode).Enabled = Not chkFilterAll.Checked
                                        FL.colSubPatterns.Item(PatternInfo.PatternCode).DisplayInFL = Not chkFilterAll.Checked
                                    End If
                                End If

                            End If
                        Next
                    End If
                End With
            Next FL

            ' Same capture, redisplay and reselect sequence as in cmdEnableAll_Click, so the
            ' user's selection survives the refresh.
            If tdbPatterns.SelectedRows.Count > 0 Then lSelectPatternRow = tdbPatterns.SelectedRows(0)
            If tdbSubPatterns.SelectedRows.Count > 0 Then lSelectedSubPatternRow = tdbSubPatterns.SelectedRows(0)

            'now redisplay, etc:
            DisplayPatternsDataInGrid()
            'RaiseEvent SelectionChanged on Patterns grid so that the subpatts fill:
            moGridPatterns_SelectionChanged()

            If lSelectPatternRow >= 0 Then moGridPatterns.SelectRow(lSelectPatternRow)
            If lSelectedSubPatternRow >= 0 Then moGridSubPatterns.SelectRow(lSelectedSubPatternRow)

            DisplayPatternStatistics()

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub cmdRestore_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRestore.Click
        Const sPROC As String = "cmdRestore_Click"
        Dim sNative As String = String.Empty

        Dim lNum As Integer
        Dim lSelectPatternRow As Integer
        Dim lSelectedSubPatternRow As Integer
        Dim PatternEx As CSubPatternSettings
        Try

            lSelectPatternRow = -1
            lSelectedSubPatternRow = -1

            'restore all:
            For lNum = 0 To matPatterns.Length - 1
                ' Only bCPRM3 entries are restored. matPatternsCopy must line up with matPatterns
                ' by index and hold the same PatternCode keys, because each value is read from the
                ' copy at the same position and key.
                If matPatterns(lNum).bCPRM3 = True Then
                    ' Unlike Enable All, Restore also resets the entry-level bEnabled and
                    ' bDisplayInFL flags.
                    matPatterns(lNum).bEnabled = matPatternsCopy(lNum).bEnabled
                    matPatterns(lNum).bDisplayInFL = matPatternsCopy(lNum).bDisplayInFL

                    For Each PatternEx In matPatterns(lNum).colSubPatterns.Values
                        matPatterns(lNum).colSubPatterns.Item(PatternEx.PatternCode).Enabled = matPatternsCopy(lNum).colSubPatterns.Item(PatternEx.PatternCode).Enabled
                        matPatterns(lNum).colSubPatterns.Item(PatternEx.PatternCode).DisplayInFL = matPatternsCopy(lNum).colSubPatterns.Item(PatternEx.PatternCode).DisplayInFL
                        matPatterns(lNum).colSubPatterns.Item(PatternEx.PatternCode).PatternTerm = matPatternsCopy(lNum).colSubPatterns.Item(PatternEx.PatternCode).PatternTerm 'to enable interval filtering
                    Next
                End If
            Next lNum

            If tdbPatterns.SelectedRows.Count > 0 Then lSelectPatternRow = tdbPatterns.SelectedRows(0)
            If tdbSubPatterns.SelectedRows.Count > 0 Then lSelectedSubPatternRow = tdbSubPatterns.SelectedRows(0)

            'now redisplay, etc:
            DisplayPatternsDataInGrid()
            'RaiseEvent SelectionChanged on Patterns grid so that the subpatts fill:
            moGridPatterns_SelectionChanged()

            If lSelectPatternRow >= 0 Then moGridPatterns.SelectRow(lSelectPatternRow)
            If lSelectedSubPatternRow >= 0 Then moGridSubPatterns.SelectRow(lSelectedSubPatternRow)

            DisplayPatternStatistics()

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub cmdReport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdReport.Click
        Const sPROC As String = "cmdReport_Click"
        Dim sNative As String = String.Empty

        Dim oForm As frmResults

        Try

            ' Authorized users get the interactive results dialog, which can edit settings.
            ' Otherwise a static report is generated from the same patterns and statistics, and no
            ' settings change.
            If goSecurity.AuthorizedCPRM5() Then
                oForm = New frmResults
                oForm.Initialize(msSettingsPath, matPatterns, mcolPatternStatResults)
                If oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' On OK, the dialog's values are written back into matPatterns. Both the
                    ' pattern and custom-pattern grids are then refreshed through their selection
                    ' handlers.
                    Call oForm.GetValues(matPatterns)
                    'we need to refresh the grids:
                    moGridPatterns_SelectionChanged()
                    moGridCustomPatterns_SelectionChanged()
                End If
                ' The dialog is disposed whichever button closed it.
                oForm.Dispose()
            Else
                'do it the old way:
                Call CPatternResults.GenerateReport(matPatterns, mcolPatternStatResults)
            End If

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub cmdChangeTextColor_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdChangeTextColor.Click
        Const sPROC As String = "cmdChangeTextColor_Click"
        Dim sNative As String = String.Empty

        Dim res As System.Windows.Forms.DialogResult

        Try

            ' The dialog opens on the current color. The label's BackColor is where the chosen
            ' assistant text color is kept, and a cancelled dialog leaves it unchanged.
            dlgColor.Color = lblAssistantTextColor.BackColor
            res = dlgColor.ShowDialog(Me)
            If res = System.Windows.Forms.DialogResult.OK Then
                lblAssistantTextColor.BackColor = dlgColor.Color
            End If

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub chkPivotsST_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPivotsST.CheckedChanged
        Const sPROC As String = "chkPivotsST_CheckedChanged"
        Dim sNative As String = String.Empty

        Try

            ' The three pivot term checkboxes act as a mutually exclusive group that may also be
            ' left all unchecked. Unchecking the others raises their handlers, which do nothing
            ' when unchecked, so no loop forms.
            If chkPivotsST.Checked Then
                chkPivotsMT.Checked = False
                chkPivotsLT.Checked = False
            End If

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub chkPivotsMT_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPivotsMT.CheckedChanged
        Const sPROC As String = "chkPivotsMT_CheckedChanged"
        Dim sNative As String = String.Empty

        Try

            ' Medium-term counterpart of the exclusivity rule in chkPivotsST_CheckedChanged.
            If chkPivotsMT.Checked Then
                chkPivotsST.Checked = False
                chkPivotsLT.Checked = False
            End If

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub chkPivotsLT_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkPivotsLT.CheckedChanged
        Const sPROC As String = "chkPivotsLT_CheckedChanged"
        Dim sNative As String = String.Empty

        Try

            ' Long-term counterpart of the same exclusivity rule.
            If chkPivotsLT.Checked Then
                chkPivotsST.Checked = False
                chkPivotsMT.Checked = False
            End If

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Const sPROC As String = "cmdClose_Click"
        Dim sNative As String = String.Empty

        Try

            ' Close raises the Closing event below, which can still cancel the close if validation
            ' fails.
            Me.Close()


        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try
    End Sub

    Private Sub frmPatterns_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Const sPROC As String = "frmPatterns_Closing"
        Dim sNative As String = String.Empty

        Dim oIni As VelnoMex.CIni

        Try

            'Validate/save right edge tolerance:
            If Not IsNumeric(txtRightEdge.Text) Then
                MsgBox(TL("The right edge tolerance needs to be a numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid right edge tolerance value"))
                eventArgs.Cancel = True
                Exit Sub
            ElseIf CInt(txtRightEdge.Text) < 1 Then
                MsgBox(TL("The right edge tolerance needs to be a positive value!"), MsgBoxStyle.Exclamation, TL("Invalid right edge tolerance value"))
                eventArgs.Cancel = True
                Exit Sub
            End If

            ' Grid layouts and the form position are written to the "Ini" section of the file at
            ' msSettingsPath.
            oIni = New VelnoMex.CIni(msSettingsPath, "Ini")

            'save the grid layouts that this form contains:
            SaveGrid(oIni, tdbPatterns)
            ' All four grids save their layouts through the same ini object before it is disposed.
            SaveGrid(oIni, tdbSubPatterns)
            SaveGrid(oIni, tdbCustomPatterns)
            SaveGrid(oIni, tdbStatistics)

            With oIni
                'save form position
                .SaveFormPosition(Me)

                .Dispose()
            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try
    End Sub

    Private Sub tdbPatterns_AfterUpdate(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles tdbPatterns.AfterUpdate
        Const sPROC As String = "tdbPatterns_AfterUpdate"
        Dim sNative As String = String.Empty

        Try
            ' Committing an edit in the patterns grid runs the patterns-tab update.
            UpdatePatternsTab()

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    ''' <summary>
    ''' Both a column update and a row update in the custom-patterns grid lead to
    ''' UpdateCustomPatternsTab.
    ''' </summary>
    Private Sub tdbCustomPatterns_AfterColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbCustomPatterns.AfterColUpdate
        Const sPROC As String = "CGrid.tdbCustomPatterns_AfterColUpdate"
        Dim sNative As String = String.Empty

        Try

            UpdateCustomPatternsTab()

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub tdbCustomPatterns_AfterUpdate(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles tdbCustomPatterns.AfterUpdate
        Const sPROC As String = "tdbCustomPatterns_AfterUpdate"
        Dim sNative As String = String.Empty

        Try
            UpdateCustomPatternsTab()

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

    Private Sub tdbSubPatterns_AfterUpdate(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles tdbSubPatterns.AfterUpdate
        Const sPROC As String = "tdbSubPatterns_AfterUpdate"
        Dim sNative As String = String.Empty

        Try
            ' Committing an edit in the sub-pattern grid runs UpdateSubPatterns.
            UpdateSubPatterns()

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            Const bRE As Boolean = True
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, bRE)
        End Try

    End Sub

End Class

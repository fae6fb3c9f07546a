' Shows pattern statistics in a grid and lets the user tick which patterns or pattern terms stay
' enabled. The caller hands settings and result lists to Initialize, which works on copies of the
' settings, prepares the grid and has SetupData fill mdtStatistics with one row per custom pattern
' or per sub-pattern term that has results. The check box and grid selection handlers read and
' write the Enabled column through the hidden Index column. GetValues later folds those flags back
' into the copies by matching the Pattern and Term text. Any close saves the grid layout and form
' position to the settings file.
Imports System.Runtime.InteropServices
Imports ZenveLor

Friend Class frmResults
    Inherits ZenveLor.frmBase

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' The icon is read from the Bitmaps folder under the application path each time the form
        ' is built.
        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

    End Sub

    'UPGRADE_NOTE: If this variable is used, it may require additional code to work properly. Click for details: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="7DA566DC-B63D-479C-B8E0-F22B6004EC39"'
    Private matPatternInfo() As CPatternSettings
    'UPGRADE_NOTE: If this variable is used, it may require additional code to work properly. Click for details: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="7DA566DC-B63D-479C-B8E0-F22B6004EC39"'
    Private mbInit As Boolean
    'UPGRADE_NOTE: If this variable is used, it may require additional code to work properly. Click for details: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="7DA566DC-B63D-479C-B8E0-F22B6004EC39"'
    Private msSettingsPath As String
    ''' <summary>
    ''' Built by SetupData and stays Nothing when Initialize returns early; GetValues and
    ''' chkEnable_Click test for Nothing before using it. Each row's Index value equals its position
    ''' here, so Rows(Index) finds the table row behind any grid row.
    ''' </summary>
    Private mdtStatistics As DataTable
    Private mdvStatistics As DataView
    ''' <summary>
    ''' WithEvents lets moGridStatistics_SelectionChanged receive this wrapper's SelectionChanged
    ''' event; the wrapper is created in InitializeGrid.
    ''' </summary>
    Private WithEvents moGridStatistics As VelnoMex.CGrid
    ''' <summary>
    ''' Keyed by the custom name for custom patterns and by the sub-pattern name otherwise.
    ''' SetupData reads only element 0 for a custom pattern, and one element per term for a
    ''' sub-pattern.
    ''' </summary>
    Private mcolPatternStatResults As SortedList(Of String, CPatternResults.TypePatternStatResults())

    Private Sub cmdReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdReport.Click

        Const sPROC As String = "cmdReport_Click"

        Dim sNativeStack As String = String.Empty

        ' The When filter runs before the stack unwinds, while Marshal.GetExceptionPointers can
        ' still reach the native exception. Only exceptions the filter accepts are caught and
        ' logged with the native stack text; any others propagate to the caller.
        Try

            ' The report gets the working copies as Initialize left them, because grid check
            ' changes reach matPatternInfo only when GetValues runs.
            CPatternResults.GenerateReport(matPatternInfo, mcolPatternStatResults)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Sets OK before closing so a caller can tell acceptance from cancel; the Closing handler
    ''' still runs inside Close and saves the layout.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Const sPROC As String = "cmdOK_Click"

        Dim sNativeStack As String = String.Empty

        Try

            'accept changes
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            'hide
            Me.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Closes without setting DialogResult, so a caller does not see OK, and the copies are
    ''' untouched because only GetValues writes grid choices into them.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Const sPROC As String = "cmdCancel_Click"

        Dim sNativeStack As String = String.Empty

        Try
            'user is cancelling
            Me.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Handles every way the form closes, including OK and Cancel. It opens the settings file at
    ''' msSettingsPath under the Ini section, then stores the grid's column layout and the form
    ''' position there.
    ''' </summary>
    Private Sub frmPatterns_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Const sPROC As String = "frmPatterns_Closing"

        Dim sNativeStack As String = String.Empty

        Try

            Dim oINI As VelnoMex.CIni = New VelnoMex.CIni(msSettingsPath, "Ini")

            VelnoMex.CGrid.SaveGrid(oINI, Me.tdbStatistics)

            Call oINI.SaveFormPosition(Me)

            oINI.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Must run before the form is shown: it stores the inputs, copies the settings, then builds
    ''' and binds the grid. The results list is kept by reference, not copied.
    ''' </summary>
    Friend Sub Initialize(ByVal sSettingsPath As String, ByVal atPatternInfo() As CPatternSettings, ByVal colPatternStatResults As SortedList(Of String, CPatternResults.TypePatternStatResults()))
        Dim i As Integer

        msSettingsPath = sSettingsPath
        mcolPatternStatResults = colPatternStatResults

        ' Clone copies the array itself; the loop then puts each element's own Clone into its slot
        ' and assigns Pattern.Custom from the caller's element onto the copy.
        matPatternInfo = CType(atPatternInfo.Clone, CPatternSettings())

        For i = 0 To matPatternInfo.Length - 1
            matPatternInfo(i) = CType(matPatternInfo(i).Clone, CPatternSettings)
            'UPGRADE_WARNING: Couldn't resolve default property of object matPatternInfo().({...}).Pattern.Custom. Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            'UPGRADE_WARNING: Couldn't resolve default property of object atPatternInfo().({...}).Pattern.Custom. Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            matPatternInfo(i).Pattern.Custom = atPatternInfo(i).Pattern.Custom
        Next i

        ' Empty settings or results leave mdtStatistics as Nothing, so no grid is set up and
        ' GetValues returns the copies unchanged.
        If matPatternInfo Is Nothing Then Exit Sub
        If matPatternInfo.Length = 0 Then Exit Sub

        If mcolPatternStatResults Is Nothing Then Exit Sub
        If mcolPatternStatResults.Count = 0 Then Exit Sub

        ' Column locking and layout are done first; SetupData then creates the table and binds it
        ' to the grid.
        Call InitializeGrid()

        Call SetupData()

    End Sub

    ''' <summary>
    ''' Writes the grid's Enabled flags into the working copies and returns them through
    ''' atPatternInfo. Term patterns get their PatternTerm rebuilt as a sum. Other sub-patterns, and
    ''' custom patterns, take the flag from their first matching row.
    ''' </summary>
    Public Sub GetValues(ByRef atPatternInfo() As CPatternSettings)
        Dim bLongTermDefined As Boolean
        Dim bMediumTermDefined As Boolean
        Dim bShortTermDefined As Boolean
        Dim nRow As Integer
        Dim ePatTerm As CPatternPlotManager.enuPatternTerm
        Dim sPatName As String
        ' Without a table there is nothing to read back, so the copies go out exactly as
        ' Initialize made them.
        If mdtStatistics Is Nothing Then
            atPatternInfo = matPatternInfo
            Exit Sub
        End If
        For Each oPatternSetting As CPatternSettings In matPatternInfo
            With oPatternSetting
                For Each oSubPatternSetting In .colSubPatterns.Values
                    ' The previous term value is kept in ePatTerm for the restore step below, and
                    ' PatternTerm is reset to Off so the row loop can add weights to it. The three
                    ' flags record which terms have a row in the grid.
                    If .Pattern.UsesTerm = True Then
                        ePatTerm = oSubPatternSetting.PatternTerm
                        oSubPatternSetting.PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermOff
                        bShortTermDefined = False
                        bMediumTermDefined = False
                        bLongTermDefined = False
                    End If
                    For nRow = 0 To mdtStatistics.Rows.Count - 1
                        ' Must build the same text SetupData put in the Pattern column, the custom
                        ' name or "Name - SubName", or no row matches and nothing changes.
                        sPatName = IIf(oPatternSetting.bCustom = True, oPatternSetting.Pattern.CustomName, oPatternSetting.Pattern.Name & " - " & oSubPatternSetting.Name)
                        ' Rows count only when the setting's bCPRM3 is True; otherwise this
                        ' sub-pattern keeps its reset or current values.
                        If String.Compare(mdtStatistics.Rows(nRow)("Pattern").ToString, sPatName) = 0 AndAlso .bCPRM3 Then
                            ' Non-custom term patterns have up to one row per term, so the loop
                            ' keeps scanning instead of stopping at the first match.
                            If .Pattern.UsesTerm = True AndAlso .bCustom = False Then
                                'UPGRADE_WARNING: Couldn't resolve default property of object mdtStatistics.Rows().Item(). Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                Select Case mdtStatistics.Rows(nRow)("Term").ToString
                                    ' An enabled row adds 1 for Short, 2 for Medium or 4 for Long.
                                    ' For example, if Short and Long are ticked and Medium is not,
                                    ' the result is Off plus 1 plus 4. A row marks its term as
                                    ' defined even when it is unticked.
                                    Case "Short"
                                        'UPGRADE_WARNING: Couldn't resolve default property of object mdtStatistics.Rows().Item(). Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                        If CBool(mdtStatistics.Rows(nRow)("Enabled")) = True Then
                                            oSubPatternSetting.PatternTerm = oSubPatternSetting.PatternTerm + 1
                                        End If
                                        bShortTermDefined = True
                                    Case "Medium"
                                        'UPGRADE_WARNING: Couldn't resolve default property of object mdtStatistics.Rows().Item(). Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                        If CBool(mdtStatistics.Rows(nRow)("Enabled")) = True Then
                                            oSubPatternSetting.PatternTerm = oSubPatternSetting.PatternTerm + 2
                                        End If
                                        bMediumTermDefined = True
                                    Case "Long"
                                        'UPGRADE_WARNING: Couldn't resolve default property of object mdtStatistics.Rows().Item(). Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                        If CBool(mdtStatistics.Rows(nRow)("Enabled")) = True Then
                                            oSubPatternSetting.PatternTerm = oSubPatternSetting.PatternTerm + 4
                                        End If
                                        bLongTermDefined = True
                                End Select
                            Else
                                ' Custom patterns set the pattern-level bEnabled, and non-term
                                ' sub-patterns set their own Enabled; both copy the flag into
                                ' DisplayInFL. Exit For stops at the first matching row.
                                If .bCustom = True Then
                                    'UPGRADE_WARNING: Couldn't resolve default property of object mdtStatistics.Rows().Item(). Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    .bEnabled = CBool(mdtStatistics.Rows(nRow)("Enabled"))
                                    .bDisplayInFL = .bEnabled
                                Else
                                    'UPGRADE_WARNING: Couldn't resolve default property of object mdtStatistics.Rows().Item(). Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                                    oSubPatternSetting.Enabled = CBool(mdtStatistics.Rows(nRow)("Enabled"))
                                    oSubPatternSetting.DisplayInFL = oSubPatternSetting.Enabled
                                End If
                                Exit For
                            End If
                        End If
                    Next

                    ' Terms with no grid row are added back from ePatTerm unless it was Off or one
                    ' of the other two single terms. For example, with ePatTerm Short and only a
                    ' ticked Medium row, Medium adds 2 and the missing Short adds 1; Long is not
                    ' added because ePatTerm was Short alone.
                    If .Pattern.UsesTerm = True Then
                        If bShortTermDefined = False AndAlso Not ePatTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermOff And _
                                Not ePatTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermMedium AndAlso Not ePatTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermLong Then
                            oSubPatternSetting.PatternTerm = oSubPatternSetting.PatternTerm + 1
                        End If
                        If bMediumTermDefined = False AndAlso Not ePatTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermOff And _
                                Not ePatTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermShort AndAlso Not ePatTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermLong Then
                            oSubPatternSetting.PatternTerm = oSubPatternSetting.PatternTerm + 2
                        End If
                        If bLongTermDefined = False AndAlso Not ePatTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermOff And _
                               Not ePatTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermShort AndAlso Not ePatTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermMedium Then
                            oSubPatternSetting.PatternTerm = oSubPatternSetting.PatternTerm + 4
                        End If

                    End If
                Next

            End With

        Next

        ' Returns the array of copies; the caller's original settings objects are not the ones
        ' changed.
        atPatternInfo = matPatternInfo

    End Sub

    ''' <summary>
    ''' Only settings with bEnabled True get rows; rows with zero or fewer patterns are left out.
    ''' Custom patterns give one row with Term "Custom". Other patterns give one row per sub-pattern
    ''' term with a term other than None.
    ''' </summary>
    Private Sub SetupData()
        Dim nPatternTerm As Integer
        Dim sPattern As String
        Dim atPatStaRes() As CPatternResults.TypePatternStatResults
        Dim oRow As DataRow

        mdtStatistics = New DataTable

        ' Column names are the keys used by GetValues, the grid locking in InitializeGrid and the
        ' check box handlers.
        mdtStatistics.Columns.Add("Enabled", Type.GetType("System.Boolean"))
        mdtStatistics.Columns.Add("Pattern", Type.GetType("System.String"))
        mdtStatistics.Columns.Add("Term", Type.GetType("System.String"))
        mdtStatistics.Columns.Add("#", Type.GetType("System.Int32"))
        mdtStatistics.Columns.Add("PPT", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("HR", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("APR", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("ADD", Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Index", Type.GetType("System.Int32"))
        Dim bEnabled As Boolean
        ' nPatternTerm counts added rows only, so each row's Index equals its position in
        ' mdtStatistics.
        nPatternTerm = 0
        For Each oPatternSetting As CPatternSettings In matPatternInfo
            With oPatternSetting
                If .bEnabled = True Then
                    If .bCustom = True Then
                        sPattern = .Pattern.CustomName
                        bEnabled = .bEnabled
                        If (mcolPatternStatResults.ContainsKey(sPattern) = False) Then
                            GoTo SkipThisPattern
                        End If
                        atPatStaRes = mcolPatternStatResults.Item(sPattern)
                        If atPatStaRes Is Nothing Then
                            GoTo SkipThisPattern
                        End If
                        ' Only the first result element is used for a custom pattern; a missing
                        ' key or a Nothing array skips the pattern.
                        With atPatStaRes(0)
                            'does it have pattern results
                            If .mtStats.mnNumPatterns <= 0 Then
                                GoTo SkipThisPattern
                            End If
                            oRow = mdtStatistics.NewRow
                            oRow("Enabled") = bEnabled
                            oRow("Pattern") = sPattern
                            oRow("Term") = "Custom"
                            oRow("#") = .mtStats.mnNumPatterns
                            ' Math.Round to two places rounds a midpoint to the even digit, so
                            ' 1.125 shows as 1.12. The ADD column takes its value from mfWDD.
                            oRow("PPT") = System.Math.Round(.mtStats.mfPPT, 2)
                            oRow("HR") = System.Math.Round(.mtStats.mfHR, 2)
                            oRow("APR") = System.Math.Round(.mtStats.mfAPR, 2)
                            oRow("ADD") = System.Math.Round(.mtStats.mfWDD, 2)
                            oRow("Index") = nPatternTerm
                            nPatternTerm = nPatternTerm + 1
                            mdtStatistics.Rows.Add(oRow)
                        End With
                    Else
                        ' Sub-patterns with no entry under their own name are skipped; each
                        ' entry's elements become separate term rows.
                        For Each oSubPatternSetting In .colSubPatterns.Values
                            If mcolPatternStatResults.ContainsKey(oSubPatternSetting.Name) = False Then
                                Continue For
                            End If
                            Dim iCount As Integer
                            atPatStaRes = mcolPatternStatResults.Item(oSubPatternSetting.Name)
                            sPattern = .Pattern.Name & " - " & oSubPatternSetting.Name
                            For iCount = 0 To atPatStaRes.Length - 1
                                With atPatStaRes(iCount)

                                    If .mnTerm = ZenveLor.enuTerm.enuTermNone Then
                                        GoTo SkipThisTerm
                                    End If
                                    'does it have pattern results
                                    If .mtStats.mnNumPatterns <= 0 Then
                                        GoTo SkipThisTerm
                                    End If
                                    oRow = mdtStatistics.NewRow

                                    If oPatternSetting.Pattern.UsesTerm = True Then
                                        ' A row shows checked when all three terms are on.
                                        ' Otherwise it shows checked unless PatternTerm is Off or equals one
                                        ' of the three values that leave this row's term out.
                                        ' enuTerm1 rows go with the Short flag, enuTerm2 with
                                        ' Medium and enuTerm3 with Long. GetValues reads them back
                                        ' through the text that TermToString writes into Term.
                                        bEnabled = oSubPatternSetting.PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermSML
                                        If bEnabled = False AndAlso oSubPatternSetting.PatternTerm <> CPatternPlotManager.enuPatternTerm.enuPatternTermOff Then
                                            Select Case atPatStaRes(iCount).mnTerm
                                                Case ZenveLor.enuTerm.enuTermShort
                                                    bEnabled = Not (oSubPatternSetting.PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermMedium OrElse oSubPatternSetting.PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermLong OrElse oSubPatternSetting.PatternTerm = (CPatternPlotManager.enuPatternTerm.enuPatternTermMedium Or CPatternPlotManager.enuPatternTerm.enuPatternTermLong))

                                                Case ZenveLor.enuTerm.enuTermMedium
                                                    bEnabled = Not (oSubPatternSetting.PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermShort OrElse oSubPatternSetting.PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermLong OrElse oSubPatternSetting.PatternTerm = (CPatternPlotManager.enuPatternTerm.enuPatternTermShort Or CPatternPlotManager.enuPatternTerm.enuPatternTermLong))
                                                Case ZenveLor.enuTerm.enuTermLong
                                                    bEnabled = Not (oSubPatternSetting.PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermShort OrElse oSubPatternSetting.PatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermMedium OrElse oSubPatternSetting.PatternTerm = (CPatternPlotManager.enuPatternTerm.enuPatternTermShort Or CPatternPlotManager.enuPatternTerm.enuPatternTermMedium))
                                            End Select
                                        End If


                                    Else
                                        ' Patterns without terms show the sub-pattern's own
                                        ' Enabled flag in every row.
                                        bEnabled = oSubPatternSetting.Enabled
                                    End If

                                    oRow("Enabled") = bEnabled
                                    oRow("Pattern") = sPattern
                                    ' TermToString produces the Term text that GetValues later
                                    ' compares with Short, Medium and Long.
                                    oRow("Term") = CPatternResults.TermToString(.mnTerm)
                                    oRow("#") = .mtStats.mnNumPatterns
                                    oRow("PPT") = System.Math.Round(.mtStats.mfPPT, 2)
                                    oRow("HR") = System.Math.Round(.mtStats.mfHR, 2)
                                    oRow("APR") = System.Math.Round(.mtStats.mfAPR, 2)
                                    oRow("ADD") = System.Math.Round(.mtStats.mfWDD, 2)
                                    oRow("Index") = nPatternTerm
                                    nPatternTerm = nPatternTerm + 1
                                    mdtStatistics.Rows.Add(oRow)

SkipThisTerm:

                                End With
                            Next iCount
                        Next
                    End If
                End If
SkipThisPattern:

            End With
        Next

        mdvStatistics = New DataView(mdtStatistics)


        ' The grid is bound straight to the table, so ticks made in the grid or by chkEnable_Click
        ' change mdtStatistics rows directly.
        Me.tdbStatistics.SetDataBinding(mdtStatistics, "", True)


    End Sub

    ''' <summary>
    ''' Locks every column except Enabled, so the tick box is the only editable cell, and hides
    ''' Index. It then applies the saved layout and wraps the grid for selection events.
    ''' </summary>
    Private Sub InitializeGrid()
        Dim oIni As VelnoMex.CIni

        oIni = New VelnoMex.CIni(msSettingsPath, "Ini")

        VelnoMex.CGrid.InitGrid(Me.tdbStatistics)

        Me.tdbStatistics.Splits(0).DisplayColumns.Item("Pattern").Locked = True
        Me.tdbStatistics.Splits(0).DisplayColumns.Item("Term").Locked = True
        Me.tdbStatistics.Splits(0).DisplayColumns.Item("#").Locked = True
        Me.tdbStatistics.Splits(0).DisplayColumns.Item("HR").Locked = True
        Me.tdbStatistics.Splits(0).DisplayColumns.Item("PPT").Locked = True
        Me.tdbStatistics.Splits(0).DisplayColumns.Item("APR").Locked = True
        Me.tdbStatistics.Splits(0).DisplayColumns.Item("ADD").Locked = True

        Me.tdbStatistics.Splits(0).DisplayColumns.Item("Index").Locked = True
        Me.tdbStatistics.Splits(0).DisplayColumns.Item("Index").Visible = False

        Me.tdbStatistics.Splits(0).AllowRowSelect = True

        ' Nine widths are passed, one per column in the order SetupData adds them: 150 for
        ' Pattern, 10 for the hidden Index and 50 for the rest.
        VelnoMex.CGrid.LoadGrid(oIni, Me.tdbStatistics, New Integer() {50, 150, 50, 50, 50, 50, 50, 50, 10})

        oIni.Dispose()

        ' Simple multi-select lets several rows be selected so chkEnable_Click can set them all at
        ' once.
        Me.moGridStatistics = New VelnoMex.CGrid(Me.tdbStatistics, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectSimple, True)

    End Sub

    ''' <summary>
    ''' Uses TL to translate the caption, button texts and tool tips; the ampersand marks each
    ''' button's access key.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Pattern Results")


        cmdCancel.Text = TL("&Cancel")
        cmdOK.Text = TL("&OK")
        ToolTip1.SetToolTip(tdbStatistics, TL("Pattern Results."))
        ToolTip1.SetToolTip(cmdOK, TL("Close form and save changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Close form and cancel changes."))
    End Sub

    ''' <summary>
    ''' Copies the check box state into every selected row. mdtStatistics is Nothing when Initialize
    ''' skipped setup, and then the handler does nothing.
    ''' </summary>
    Private Sub chkEnable_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chkEnable.Click
        Const sPROC As String = "chkEnable_Click"

        Dim sNativeStack As String = String.Empty

        Try

            If mdtStatistics Is Nothing Then GoTo ExitSub

            Dim lRtrn As Integer
            Dim lIndex As Integer

            For lRtrn = 0 To Me.tdbStatistics.SelectedRows.Count - 1
                ' The hidden Index cell of the selected grid row gives the table row to change.
                lIndex = CInt(Me.tdbStatistics.Columns("Index").CellValue(Me.tdbStatistics.SelectedRows(lRtrn)))
                'UPGRADE_WARNING: Couldn't resolve default property of object mdtStatistics.Rows().Item(). Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                mdtStatistics.Rows(lIndex)("Enabled") = Me.chkEnable.Checked
            Next lRtrn

ExitSub:
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Shows the first selected row's Enabled value in the check box, so clicking it next starts
    ''' from that row's state.
    ''' </summary>
    Private Sub moGridStatistics_SelectionChanged() Handles moGridStatistics.SelectionChanged
        Const sPROC As String = "moGridStatistics_SelectionChanged"

        Dim sNativeStack As String = String.Empty

        Try

            If Me.tdbStatistics.SelectedRows.Count < 1 Then GoTo ExitSub

            Dim lRow As Integer

            ' Reads the hidden Index of the first selected row to find its table row.
            lRow = CInt(Me.tdbStatistics.Columns("Index").CellValue(Me.tdbStatistics.SelectedRows(0)))

            ' An Index outside 0 to the row count minus one leaves the check box unchanged.
            If lRow < 0 Then GoTo ExitSub
            If lRow >= mdtStatistics.Rows.Count Then GoTo ExitSub

            'UPGRADE_WARNING: Couldn't resolve default property of object mdtStatistics.Rows().Item(). Click for more: 'ms-help://MS.VSCC.v100/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            Me.chkEnable.Checked = CBool(mdtStatistics.Rows(lRow)("Enabled"))
ExitSub:
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)

        End Try

    End Sub

End Class

' Reacts to selection changes in the patterns, custom-pattern and sub-pattern grids by showing the
' matching details and, when goSecurity.AuthorizedCPRM4 allows, refreshing the statistics grid.
' Visibility option buttons all route to EnableRightEdge, and the sub-pattern checkboxes write
' back through UpdateCheckboxInRow. Initialize must run first: it stores the pattern array and
' helper objects in form fields, builds a separate copy of CPRM3 patterns, lays out the form and
' loads the passed settings into controls. GetDisplaySettings reverses that, reading controls back
' into ByRef parameters. Both stop after the shared settings when CPRM4 is not authorized, so the
' filter fields are neither set nor read.
Option Strict Off
Option Explicit On

Imports VTDataStoreAPI110
Imports CyvoVio
Imports VTPatternsFour110
Imports VTPatternsThree110
Imports VTStops110

Partial Friend Class frmPatternsCPRM3
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Runs whenever the pattern grid selection changes, including when it drops to zero rows or
    ''' grows to several, so every case must leave the edit button and sub-pattern grid consistent.
    ''' </summary>
    Private Sub moGridPatterns_SelectionChanged() Handles moGridPatterns.SelectionChanged
        Dim sLogMsg As String = String.Empty

        Try
            'only allow editing if single row is selected
            Me.cmdEditPattern.Enabled = (tdbPatterns.SelectedRows.Count = 1)

            Dim nPatternIndex As Integer
            ' The grid row number is mapped through mdvPatterns to that row's Index column, so the
            ' value passed on comes from the data rather than the row's position in the grid.
            If tdbPatterns.SelectedRows.Count = 1 Then
                nPatternIndex = CInt(mdvPatterns(tdbPatterns.SelectedRows(0))("Index"))
            Else
                ' With zero or several rows selected, -1 tells DisplaySubPatternsDataInGrid there
                ' is no single pattern; for example, a two-row selection passes -1 and also
                ' disables cmdEditPattern.
                nPatternIndex = -1
            End If

            Me.DisplaySubPatternsDataInGrid(nPatternIndex)

            If goSecurity.AuthorizedCPRM4() Then
                ' An empty name is passed here, while the custom and sub-pattern handlers below
                ' pass a specific pattern name to the same method.
                Me.DisplayPatternStatsDataInGrid("")
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the name, type and parameter editor for a single selected custom pattern and hides
    ''' them otherwise; the index read from mdvCustomPatterns is used directly as a position in
    ''' matPatterns.
    ''' </summary>
    Private Sub moGridCustomPatterns_SelectionChanged() Handles moGridCustomPatterns.SelectionChanged
        Dim sLogMsg As String = String.Empty

        Try
            'only allow editing if single row is selected
            Me.cmdEditCustom.Enabled = (tdbCustomPatterns.SelectedRows.Count = 1)

            If tdbCustomPatterns.SelectedRows.Count = 1 Then

                Dim nRowNum As Integer = tdbCustomPatterns.SelectedRows(0)

                'get the pattern index for the row selected
                Dim nIndex As Integer = CInt(mdvCustomPatterns(nRowNum)("Index"))

                ' The name, type and default-parameter controls are shown and filled on every
                ' single-row selection, before the same-pattern check, so they stay current even
                ' when the editor below is not rebuilt.
                Me.lblCustomName.Visible = True
                Me.txtCustomName.Visible = True
                Me.lblPatternType.Visible = True
                Me.cmdDefaultParams.Visible = True
                Me.cmdHelp.Visible = False

                Me.txtCustomName.Text = Me.matPatterns(nIndex).Pattern.CustomName

                ' The type label shows the localized base pattern Name, while the text box above
                ' shows the user-given CustomName.
                Me.lblPatternType.Text = ZenveLor.modLocalize.TL(Me.matPatterns(nIndex).Pattern.Name)

                'If the last pattern clicked was the same don't do anything but default params
                If mnLastCustomPattern = nIndex Then
                    ' Leaving here keeps the existing ctlPlottableSettings1 and whatever the user
                    ' has changed in it; mnLastCustomPattern is only ever set to -1 in the shown
                    ' code, and -1 never equals a real row index.
                    Exit Sub
                End If

                ' The old settings control is disposed before a fresh one replaces it, and the new
                ' one stays hidden while it is sized and initialized so it appears only once fully
                ' set up.
                Me.ctlPlottableSettings1.Dispose()
                Me.ctlPlottableSettings1 = New VelnoMex.ctlPlottableSettings
                Me.ctlPlottableSettings1.Visible = False

                ' The cast to ZenveLor.ctlBase reaches SetControlSize, which sizes the control
                ' from the placeholder label lblctlPlottableSettings1.
                CType(Me.ctlPlottableSettings1, ZenveLor.ctlBase).SetControlSize(Me.lblctlPlottableSettings1)
                Me.ctlPlottableSettings1.Initialize(Me.matPatterns(nIndex).Pattern, True, False, True, Nothing)

                Me.ctlPlottableSettings1.Visible = True
                ' Refreshing panParameters repaints the area after the control swap.
                Me.panParameters.Refresh()

                If goSecurity.AuthorizedCPRM4() Then
                    Me.DisplayPatternStatsDataInGrid(Me.matPatterns(nIndex).Pattern.CustomName)
                End If
            Else
                ' Zero or several selected rows hide the custom-pattern editor entirely, since no
                ' single pattern can be edited.
                Me.lblCustomName.Visible = False
                Me.txtCustomName.Visible = False
                Me.lblPatternType.Visible = False
                Me.ctlPlottableSettings1.Visible = False
                Me.cmdDefaultParams.Visible = False
                Me.cmdHelp.Visible = False

                ' Resetting to -1 guarantees the next single-row selection rebuilds the settings
                ' control even if it picks the same pattern as before.
                Me.mnLastCustomPattern = -1
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the five checkboxes from the sub-pattern row under the first selected grid row; unlike
    ''' the other two handlers it also acts when several rows are selected.
    ''' </summary>
    Private Sub moGridSubPatterns_SelectionChanged() Handles moGridSubPatterns.SelectionChanged
        Dim sLogMsg As String = String.Empty

        Try
            If tdbSubPatterns.SelectedRows.Count >= 1 Then

                Dim nRowNum As Integer = tdbSubPatterns.SelectedRows(0)

                ' SubIndex is read from the grid cell itself and is a row number in
                ' mdtSubPatterns, not in the grid.
                Dim sIndex As String = CStr(tdbSubPatterns.Columns("SubIndex").CellValue(tdbSubPatterns.SelectedRows(0)))
                ' An empty cell leaves the checkboxes untouched; without this exit CInt would
                ' throw on the empty string.
                If sIndex.Length = 0 Then Exit Sub

                Dim nIndex As Integer = CInt(sIndex)
                ' The bounds check keeps the lookup inside mdtSubPatterns; with 5 rows only
                ' SubIndex values 0 to 4 load anything, and any other value leaves the checkboxes
                ' as they were.
                If (nIndex >= 0 AndAlso nIndex < Me.mdtSubPatterns.Rows.Count) Then

                    ' The write-back handlers below listen to Click, which setting Checked in code
                    ' does not raise, so loading these values does not write them straight back
                    ' into the row.
                    Me.chkEnabled.Checked = CBool(Me.mdtSubPatterns.Rows(nIndex)("Enabled"))
                    Me.chkFL.Checked = CBool(Me.mdtSubPatterns.Rows(nIndex)("FL"))

                    Me.chkShort.Checked = CBool(Me.mdtSubPatterns.Rows(nIndex)("Short"))
                    Me.chkMedium.Checked = CBool(Me.mdtSubPatterns.Rows(nIndex)("Medium"))
                    Me.chkLong.Checked = CBool(Me.mdtSubPatterns.Rows(nIndex)("Long"))

                    If goSecurity.AuthorizedCPRM4() Then
                        ' Statistics are shown for the name held in the row's Pattern column.
                        Me.DisplayPatternStatsDataInGrid(CStr(Me.mdtSubPatterns.Rows(nIndex)("Pattern")))
                    End If

                End If
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' All eight pattern and tag visibility options call EnableRightEdge; CheckedChanged fires
    ''' whenever Checked changes in either direction, so one switch can run it more than once, and
    ''' Initialize triggers it too when it checks an option.
    ''' </summary>
    Private Sub optPatternVisibilityRightEdge_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optPatternVisibilityRightEdge.CheckedChanged
        Dim sLogMsg As String = String.Empty

        Try
            EnableRightEdge()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    Private Sub optPatternVisibilityAll_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optPatternVisibilityAll.CheckedChanged
        Dim sLogMsg As String = String.Empty

        Try
            EnableRightEdge()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    Private Sub optPatternVisibilityMostRecent_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optPatternVisibilityMostRecent.CheckedChanged
        Dim sLogMsg As String = String.Empty

        Try
            EnableRightEdge()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    Private Sub optPatternVisibilityNone_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optPatternVisibilityNone.CheckedChanged
        Dim sLogMsg As String = String.Empty

        Try
            EnableRightEdge()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' The tag options form a second group; Initialize checks one of them from nAssistantVisibility
    ''' and GetDisplaySettings turns the checked one back into nAssistantVisibility.
    ''' </summary>
    Private Sub optTagVisibilityAll_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optTagVisibilityAll.CheckedChanged
        Dim sLogMsg As String = String.Empty

        Try
            EnableRightEdge()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub


    Private Sub optTagVisibilityRightEdge_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optTagVisibilityRightEdge.CheckedChanged
        Dim sLogMsg As String = String.Empty

        Try
            EnableRightEdge()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    Private Sub optTagVisibilityMostRecent_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optTagVisibilityMostRecent.CheckedChanged
        Dim sLogMsg As String = String.Empty

        Try
            EnableRightEdge()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    Private Sub optTagVisibilityNone_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optTagVisibilityNone.CheckedChanged
        Dim sLogMsg As String = String.Empty

        Try
            EnableRightEdge()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Each checkbox handler passes a column name that must match the mdtSubPatterns column read in
    ''' moGridSubPatterns_SelectionChanged, here Enabled.
    ''' </summary>
    Private Sub chkEnabled_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkEnabled.Click
        Dim sLogMsg As String = String.Empty

        Try
            UpdateCheckboxInRow("Enabled", Me.chkEnabled.Checked)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as chkEnabled_Click, writing the FL column; the Short, Medium and Long handlers
    ''' below do the same for their columns.
    ''' </summary>
    Private Sub chkFL_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkFL.Click
        Dim sLogMsg As String = String.Empty

        Try
            UpdateCheckboxInRow("FL", Me.chkFL.Checked)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    Private Sub chkShort_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkShort.Click
        Dim sLogMsg As String = String.Empty

        Try
            UpdateCheckboxInRow("Short", Me.chkShort.Checked)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    Private Sub chkMedium_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkMedium.Click
        Dim sLogMsg As String = String.Empty

        Try
            UpdateCheckboxInRow("Medium", Me.chkMedium.Checked)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    Private Sub chkLong_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkLong.Click
        Dim sLogMsg As String = String.Empty

        Try
            UpdateCheckboxInRow("Long", Me.chkLong.Checked)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sLogMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sLogMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Receives the current settings, stores the pattern array and helper objects in form fields,
    ''' adjusts the layout for the caller's authorization and pushes every setting into its control;
    ''' it has no Try block, so errors reach the caller.
    ''' </summary>
    Friend Sub Initialize(ByVal sSettingsPath As String, _
                          ByVal atPatterns() As CPatternSettings, _
                          ByVal nAssistantVisibility As CPatternPlotManager.enuPatternVisibility, _
                          ByVal nPatternVisibility As CPatternPlotManager.enuPatternVisibility, _
                          ByVal nBarsToRun As Integer, _
                          ByVal nRightEdge As Integer, _
                          ByVal nPivotTerm As ZenveLor.enuTerm, _
                          ByVal bDisplayForming As Boolean, _
                          ByVal nAssistantTextColor As Integer, _
                          ByVal bFibonacciST As Boolean, _
                          ByVal bFibonacciMT As Boolean, _
                          ByVal bFibonacciLT As Boolean, _
                          ByVal nMinPatterns As Integer, _
                          ByVal fMinPPT As Single, _
                          ByVal fMinHR As Single, _
                          ByVal fMinAPR As Single, _
                          ByVal fMaxADD As Single, _
                          ByVal bFilterAll As Boolean, _
                          ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                          ByVal nCompression As Short, _
                          ByVal aoDP() As ZenveLor.IOTDP, _
                          ByVal oIndicators As ZenveLor.INSIndicatorLib, _
                          ByVal oSignalWatch As ZenveLor.IOTSignalWatch)

        ' The ini object is needed for both the form position and InitPatternsGrid, so it is
        ' disposed only after both have used it.
        Dim objIni As VelnoMex.CIni = New VelnoMex.CIni(sSettingsPath, "Ini")
        Dim a As Integer
        Dim oSettings As CSubPatternSettings
        Dim oOld As Windows.Forms.GroupBox

        ' matPatterns holds the caller's array itself rather than a copy, and GetDisplaySettings
        ' returns that same array, so changes made through it reach the caller.
        matPatterns = atPatterns
        msSettingsPath = sSettingsPath
        maoDP = aoDP
        moIndicators = oIndicators
        moSignalWatch = oSignalWatch

        ' Starting at -1 makes the first custom-pattern selection build the settings control.
        mnLastCustomPattern = -1

        'get the windows screen's dimension
        Dim tRC As Rectangle = System.Windows.Forms.Screen.GetBounds(Me)

        ' Removing the tab at position 1 relies on the designer order of tabPatterns.TabPages;
        ' adding or reordering tabs changes which page disappears.
        If Not goSecurity.AuthorizedCPRM5() Then
            Me.tabPatterns.TabPages.RemoveAt(1)
        End If

        If goSecurity.AuthorizedCPRM4() Then
            ' The copy has the same length as matPatterns; an empty array gives ReDim an upper
            ' bound of -1, which makes a zero-length array, and the loop then does nothing.
            ReDim matPatternsCopy(matPatterns.Length - 1)

            For a = 0 To matPatterns.Length - 1
                matPatternsCopy(a) = New CPatternSettings()

                ' Every copy receives bCustom, but only bCPRM3 patterns receive the enabled and FL
                ' flags and sub-patterns; the others keep whatever New CPatternSettings gives
                ' them.
                matPatternsCopy(a).bCustom = matPatterns(a).bCustom

                If matPatterns(a).bCPRM3 Then
                    matPatternsCopy(a).bEnabled = matPatterns(a).bEnabled
                    matPatternsCopy(a).bDisplayInFL = matPatterns(a).bDisplayInFL

                    ' Each sub-pattern is keyed by its PatternCode in the copy, and only Enabled,
                    ' DisplayInFL and PatternTerm are carried over.
                    For Each oSettings In matPatterns(a).colSubPatterns.Values
                        matPatternsCopy(a).colSubPatterns.Add(oSettings.PatternCode, New CSubPatternSettings)

                        'make a copy, do not keep a reference to this object in the copy
                        matPatternsCopy(a).colSubPatterns(oSettings.PatternCode).Enabled = matPatterns(a).colSubPatterns(oSettings.PatternCode).Enabled
                        ' These assignments go through the copy's own new CSubPatternSettings, so
                        ' later edits to matPatterns do not show up in matPatternsCopy.
                        matPatternsCopy(a).colSubPatterns(oSettings.PatternCode).DisplayInFL = matPatterns(a).colSubPatterns(oSettings.PatternCode).DisplayInFL
                        matPatternsCopy(a).colSubPatterns(oSettings.PatternCode).PatternTerm = matPatterns(a).colSubPatterns(oSettings.PatternCode).PatternTerm
                    Next
                End If
            Next

            ' Statistics are calculated from the periodicity and compression before
            ' DisplayPatternStatistics shows them.
            Me.CalculatePatternStatistics(nPeriodicity, nCompression)
            Me.DisplayPatternStatistics()
        Else
            ' Shrinks the form by the height fraStats takes beyond fraAnalyzeSettings; with
            ' fraStats at 200 and fraAnalyzeSettings at 80, the form loses 120.
            Me.Height = Me.Height - (Me.fraStats.Height - Me.fraAnalyzeSettings.Height)

            'move all the other stuff up
            oOld = Me.fraPatterns
            ' Each frame moves up by the full fraStats height, and oOld only serves as a short
            ' handle to the frame being moved.
            oOld.Top = oOld.Top - Me.fraStats.Height

            oOld = Me.fraTags
            oOld.Top = oOld.Top - Me.fraStats.Height

            oOld = Me.fraRightEdge
            oOld.Top = oOld.Top - Me.fraStats.Height

            oOld = Me.fraAssistantDisplay
            oOld.Top = oOld.Top - Me.fraStats.Height

            oOld = Me.fraPivots
            oOld.Top = oOld.Top - Me.fraStats.Height

            oOld = Me.fraFibonacci
            oOld.Top = oOld.Top - Me.fraStats.Height

            Me.fraStats.Visible = False
            Me.fraFilter.Visible = False

            oOld = Me.fraAnalyzeSettings
            ' fraAnalyzeSettings moves down by the pattern and pivot frame heights plus 16; with
            ' heights of 100 and 60 it drops by 176.
            oOld.Top = oOld.Top + Me.fraPatterns.Height + Me.fraPivots.Height + 16

            Me.cmdEnableAll.Visible = False
        End If

        ' Position is restored after the height change, so the reduced size is the one passed; the
        ' screen's top-left corner is passed alongside it.
        objIni.RestoreFormPosition(Me, New Point(tRC.X, tRC.Y), Me.Size)

        ' InitPatternsGrid receives the ini object and must run before it is disposed two lines
        ' below.
        Me.InitPatternsGrid(objIni)
        Me.DisplayPatternsDataInGrid()
        objIni.Dispose()

        'set the assistant setting
        Select Case nAssistantVisibility
            ' A visibility value outside these four cases leaves the option buttons as the
            ' designer set them; GetDisplaySettings falls back to RightEdge if none ends up
            ' checked.
            Case CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityAll
                Me.optTagVisibilityAll.Checked = True
            Case CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge
                Me.optTagVisibilityRightEdge.Checked = True
            Case CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityMostRecent
                Me.optTagVisibilityMostRecent.Checked = True
            Case CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityNone
                Me.optTagVisibilityNone.Checked = True
        End Select

        'set the pattern visibility setting
        Select Case nPatternVisibility
            Case CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityAll
                Me.optPatternVisibilityAll.Checked = True
            Case CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge
                Me.optPatternVisibilityRightEdge.Checked = True
            Case CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityMostRecent
                Me.optPatternVisibilityMostRecent.Checked = True
            Case CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityNone
                Me.optPatternVisibilityNone.Checked = True
        End Select

        'set the pivots setting
        Select Case nPivotTerm
            ' Only one pivot checkbox is set for a known term; any other term clears all three,
            ' which GetDisplaySettings reads back as enuTermNone.
            Case ZenveLor.enuTerm.enuTermShort
                Me.chkPivotsST.Checked = True
            Case ZenveLor.enuTerm.enuTermMedium
                Me.chkPivotsMT.Checked = True
            Case ZenveLor.enuTerm.enuTermLong
                Me.chkPivotsLT.Checked = True
            Case Else
                Me.chkPivotsST.Checked = False
                Me.chkPivotsMT.Checked = False
                Me.chkPivotsLT.Checked = False
        End Select

        'set bars to run
        Me.txtBarsToRun.Text = nBarsToRun.ToString

        'set right edge
        Me.txtRightEdge.Text = nRightEdge.ToString

        'set if display forming patterns
        Me.chkDisplayForming.Checked = bDisplayForming

        'set assistant display settings
        Me.lblAssistantTextColor.BackColor = System.Drawing.ColorTranslator.FromWin32(nAssistantTextColor)

        ' The three Fibonacci flags map one to one onto their checkboxes and are read back
        ' unchanged by GetDisplaySettings.
        Me.chkFibST.Checked = bFibonacciST
        Me.chkFibMT.Checked = bFibonacciMT
        Me.chkFibLT.Checked = bFibonacciLT

        Me.ToolBar1.Top = Me.ToolBar1.Top + 3

        ' Without CPRM4 the method stops here, so the filter text boxes keep their designer text;
        ' this matches the hidden fraFilter and GetDisplaySettings skipping these fields.
        If Not goSecurity.AuthorizedCPRM4() Then
            Exit Sub
        End If

        'set min num, ppt, hr and apr
        Me.txtMinNum.Text = nMinPatterns.ToString
        ' Numbers are written with the current culture's ToString, and the IsNumeric and CSng
        ' checks in GetDisplaySettings read them back with the same culture.
        Me.txtMinPPT.Text = fMinPPT.ToString
        Me.txtMinHR.Text = fMinHR.ToString
        Me.txtMinAPR.Text = fMinAPR.ToString
        Me.txtMaxADD.Text = fMaxADD.ToString

        Me.chkFilterAll.Checked = bFilterAll
    End Sub

    ''' <summary>
    ''' Reads the controls back into the ByRef parameters; a parameter whose text is non-numeric or
    ''' out of range is not assigned, so callers should pass in their current values to keep them as
    ''' defaults.
    ''' </summary>
    Friend Sub GetDisplaySettings(ByRef nAssistantVisibility As CPatternPlotManager.enuPatternVisibility, _
                                  ByRef nPatternVisibility As CPatternPlotManager.enuPatternVisibility, _
                                  ByRef nBarsToRun As Integer, _
                                  ByRef nRightEdge As Integer, _
                                  ByRef nPivotTerm As ZenveLor.enuTerm, _
                                  ByRef bDisplayForming As Boolean, _
                                  ByRef nAssistantTextColor As Integer, _
                                  ByRef bFibonacciST As Boolean, _
                                  ByRef bFibonacciMT As Boolean, _
                                  ByRef bFibonacciLT As Boolean, _
                                  ByRef nMinPatterns As Integer, _
                                  ByRef fMinPPT As Single, _
                                  ByRef fMinHR As Single, _
                                  ByRef fMinAPR As Single, _
                                  ByRef fMaxADD As Single, _
                                  ByRef bFilterAll As Boolean, _
                                  ByRef atPatterns() As CPatternSettings)

        ' The same array reference given to Initialize is handed back, not matPatternsCopy.
        atPatterns = matPatterns

        ' Select Case True takes the first checked box, so if several pivot boxes are checked,
        ' Short wins over Medium and Medium over Long; none checked gives enuTermNone.
        Select Case True
            Case Me.chkPivotsST.Checked
                nPivotTerm = ZenveLor.enuTerm.enuTermShort
            Case Me.chkPivotsMT.Checked
                nPivotTerm = ZenveLor.enuTerm.enuTermMedium
            Case Me.chkPivotsLT.Checked
                nPivotTerm = ZenveLor.enuTerm.enuTermLong
            Case Else
                nPivotTerm = ZenveLor.enuTerm.enuTermNone
        End Select

        'determine the assistant setting
        Select Case True
            Case Me.optTagVisibilityAll.Checked
                nAssistantVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityAll
            Case Me.optTagVisibilityRightEdge.Checked
                nAssistantVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge
            Case Me.optTagVisibilityMostRecent.Checked
                nAssistantVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityMostRecent
            Case Me.optTagVisibilityNone.Checked
                nAssistantVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityNone
            Case Else
                ' RightEdge is the fallback when no tag option is checked, as can happen after
                ' Initialize gets an unknown value.
                nAssistantVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge
        End Select

        'determine the pattern visibility setting
        Select Case True
            Case Me.optPatternVisibilityAll.Checked
                nPatternVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityAll
            Case Me.optPatternVisibilityRightEdge.Checked
                nPatternVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge
            Case Me.optPatternVisibilityMostRecent.Checked
                nPatternVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityMostRecent
            Case Me.optPatternVisibilityNone.Checked
                nPatternVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityNone
            Case Else
                nPatternVisibility = CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge
        End Select

        'determine the bars to run
        If IsNumeric(Me.txtBarsToRun.Text) Then
            ' IsNumeric accepts decimals, and CInt then rounds to even, so "12.6" gives 13 and
            ' "12.5" gives 12; numeric text beyond Integer range raises an OverflowException from
            ' CInt to the caller.
            nBarsToRun = CInt(Me.txtBarsToRun.Text)
        End If

        'determine the right edge
        If IsNumeric(Me.txtRightEdge.Text) Then
            ' The right edge must be at least 1; entering "0" keeps the value the caller passed
            ' in.
            If CInt(Me.txtRightEdge.Text) >= 1 Then
                nRightEdge = CInt(Me.txtRightEdge.Text)
            End If
        End If

        'determine if display forming patterns
        bDisplayForming = Me.chkDisplayForming.Checked

        'get assistant display settings
        nAssistantTextColor = System.Drawing.ColorTranslator.ToWin32(Me.lblAssistantTextColor.BackColor)

        ' The assistant text color has already been converted back with ToWin32, the reverse of
        ' the FromWin32 call in Initialize.
        bFibonacciST = Me.chkFibST.Checked
        bFibonacciMT = Me.chkFibMT.Checked
        bFibonacciLT = Me.chkFibLT.Checked

        ' The filter fields below are read only under CPRM4, matching the early exit in
        ' Initialize.
        If Not goSecurity.AuthorizedCPRM4() Then
            Exit Sub
        End If

        If IsNumeric(Me.txtMinNum.Text) Then
            ' A minimum pattern count of 0 is accepted, while negative counts keep the previous
            ' value.
            If CInt(Me.txtMinNum.Text) >= 0 Then
                nMinPatterns = CInt(Me.txtMinNum.Text)
            End If
        End If

        If IsNumeric(Me.txtMinPPT.Text) Then
            ' PPT and APR, unlike the other filters, take any numeric value, negatives included.
            fMinPPT = CSng(Me.txtMinPPT.Text)
        End If

        If IsNumeric(Me.txtMinHR.Text) Then
            ' HR must be zero or more; "-1" leaves fMinHR unchanged.
            If CSng(Me.txtMinHR.Text) >= 0 Then
                fMinHR = CSng(Me.txtMinHR.Text)
            End If
        End If

        If IsNumeric(Me.txtMinAPR.Text) Then
            fMinAPR = CSng(Me.txtMinAPR.Text)
        End If

        If IsNumeric(Me.txtMaxADD.Text) Then
            ' ADD must be strictly positive, so "0" keeps the caller's value while "0.5" is
            ' accepted.
            If CSng(Me.txtMaxADD.Text) > 0.0 Then
                fMaxADD = CSng(Me.txtMaxADD.Text)
            End If
        End If

        ' The filter-all flag is always copied from its checkbox once CPRM4 is authorized.
        bFilterAll = Me.chkFilterAll.Checked
    End Sub

End Class 'frmPatternsCPRM3
